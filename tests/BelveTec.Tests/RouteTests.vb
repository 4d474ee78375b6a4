Imports System.Web.Routing
Imports ClassBelveTec
Imports Xunit

Public Class RouteTests
    <Fact>
    Public Sub RoutesLeadToTheirHandlersAndPages()
        RouteTable.Routes.Clear()
        RoutRegister.Registe_PreInstall()
        RoutRegister.Register()
        RouteTable.Routes.Add("BlogBoard", New Route("BlogBoard/{BoardID}/{BoardName}/", New RoutBlogBoard("~/Routing/BlogBoard.aspx")))
        Dim home = Match("~/")
        Assert.IsType(Of RoutSiteHome)(home.RouteHandler)
        Assert.Equal("~/install/Default.aspx", PagePath(home.RouteHandler))
        Dim blog = Match("~/Blog/12345678/My-First-Post/")
        Assert.IsType(Of RoutBlog)(blog.RouteHandler)
        Assert.Equal("My-First-Post", blog.Values("Heading"))
        Assert.IsType(Of RoutForumBoard)(Match("~/ForumBoard/5/Help/").RouteHandler)
        Assert.Equal("7", Match("~/Forum/7/Help/").Values("ForumID"))
        Dim topic = Match("~/Forum/Topic/9/Intro/")
        Assert.IsType(Of RoutForumTopic)(topic.RouteHandler)
        Assert.Equal("9", topic.Values("TopicID"))
        Dim requests = Match("~/User/ann_lee/Friend/RequestSent")
        Assert.IsType(Of RoutUser)(requests.RouteHandler)
        Assert.Equal("ann_lee", requests.Values("RoutUsername"))
        Assert.Equal("~/Routing/FriendshipRequested.aspx", PagePath(requests.RouteHandler))
        Assert.Equal("~/Routing/UserMessage.aspx", PagePath(Match("~/Message/ann_lee/").RouteHandler))
        Assert.Equal("pic", Match("~/Picture/3/pic").Values("ImageName"))
        Assert.IsType(Of RoutPictureAlbum)(Match("~/PictureAlbum/4/Trip").RouteHandler)
        Assert.IsType(Of RoutBlogBoard)(Match("~/BlogBoard/6/Help-Desk/").RouteHandler)
        Assert.Null(Match("~/Blog/1"))
    End Sub

    <Fact>
    Public Sub HandlersGiveNoPageWithoutTheirValue()
        Dim empty = EmptyRequest()
        Assert.Null(New RoutBlog("~/Routing/Blog.aspx").GetHttpHandler(empty))
        Assert.Null(New RoutForumBoard("~/Routing/ForumBoard.aspx").GetHttpHandler(empty))
        Assert.Null(New RoutForum("~/Routing/Forum.aspx").GetHttpHandler(empty))
        Assert.Null(New RoutForumTopic("~/Routing/ForumTopic.aspx").GetHttpHandler(empty))
        Assert.Null(New RoutUser("~/Routing/Userprofile.aspx").GetHttpHandler(empty))
        Assert.Null(New RoutPicture("~/Routing/Picture.aspx").GetHttpHandler(empty))
        Assert.Null(New RoutPictureAlbum("~/Routing/PictureAlbum.aspx").GetHttpHandler(empty))
        Assert.Null(New RoutBlogBoard("~/Routing/BlogBoard.aspx").GetHttpHandler(empty))
    End Sub
End Class
