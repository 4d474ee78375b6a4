Imports System.Web.Routing
Imports ClassBelveTec
Imports Xunit

Public Class RouteTests
    <Fact>
    Public Sub UserRoutesLeadToTheirPages()
        RouteTable.Routes.Clear()
        RoutRegister.Register()
        Dim requests = Match("~/User/ann_lee/Friend/RequestSent")
        Assert.IsType(Of RoutUser)(requests.RouteHandler)
        Assert.Equal("ann_lee", requests.Values("RoutUsername"))
        Assert.Equal("~/Routing/FriendshipRequested.aspx", PagePath(requests.RouteHandler))
        Assert.Equal("~/Routing/UserMessage.aspx", PagePath(Match("~/Message/ann_lee/").RouteHandler))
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
