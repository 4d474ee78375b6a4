Imports System.Web
Imports System.Web.Routing
Imports ClassHasForum
Imports Xunit

Public Class RouteTests
    <Fact>
    Public Sub RoutesLeadToTheirPages()
        ' RouteTable.Routes is shared by the whole process, so it is cleared before each
        ' registration and only the new routes are matched.
        RouteTable.Routes.Clear()
        ' When the database cannot be opened, registration sends the site root to the install
        ' page.
        MyWebRout.RegisterRout(Dbcs.Replace("HasForum", "NoSuchDatabase"))
        Assert.Equal("~/admin/install/DEFAULT.ASPX", PagePath(Match("~/").RouteHandler))

        RouteTable.Routes.Clear()
        MyWebRout.RegisterRout(Dbcs)
        ' The follower route captures the user name from its second segment.
        Dim followers = Match("~/User/ann/follower.aspx")
        Assert.Equal("ann", followers.Values("UserName"))
        Assert.Equal("~/Routing/Userfollower.aspx", PagePath(followers.RouteHandler))
        ' The topic route takes a single segment, so a URL with two matches no route.
        Assert.Null(Match("~/Topic/a/b"))
    End Sub

    <Fact>
    Public Sub HandlersGiveNoPageWithoutTheirValue()
        ' EmptyRequest carries RouteData with no values, so each handler returns Nothing rather
        ' than a page.
        Dim empty = EmptyRequest()
        Assert.Null(New RoutTopic("~/Routing/Topic.aspx").GetHttpHandler(empty))
        Assert.Null(New RoutForum("~/Routing/Forum.aspx").GetHttpHandler(empty))
        Assert.Null(New RoutUser("~/Routing/User.aspx").GetHttpHandler(empty))
        Assert.Null(New RoutCustomPage("~/Routing/CustomPage.aspx").GetHttpHandler(empty))
    End Sub
End Class
