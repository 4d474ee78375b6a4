Imports System.Web
Imports System.Web.Routing
Imports ClassHasForum
Imports Xunit

Public Class RouteTests
    <Fact>
    Public Sub RoutesLeadToTheirHandlersAndPages()
        RouteTable.Routes.Clear()
        MyWebRout.RegisterRout(Dbcs.Replace("HasForum", "NoSuchDatabase"))
        Assert.Equal("~/admin/install/DEFAULT.ASPX", PagePath(Match("~/").RouteHandler))

        RouteTable.Routes.Clear()
        MyWebSettings.Insert_websetting("SiteHomeRoutUrl", "~/Home.aspx", Dbcs)
        MyWebRout.RegisterRout(Dbcs)
        Dim home = Match("~/")
        Assert.IsType(Of RoutSiteHome)(home.RouteHandler)
        Assert.Equal("~/Home.aspx", PagePath(home.RouteHandler))
        Dim topic = Match("~/Topic/First-topic")
        Assert.IsType(Of RoutTopic)(topic.RouteHandler)
        Assert.Equal("First-topic", topic.Values("RoutTopicHeading"))
        Assert.IsType(Of RoutForum)(Match("~/Forum/Help-Desk").RouteHandler)
        Assert.Equal("About-us", Match("~/pages/About-us").Values("Heading"))
        Dim profile = Match("~/User/ann")
        Assert.IsType(Of RoutUser)(profile.RouteHandler)
        Assert.Equal("~/Routing/User.aspx", PagePath(profile.RouteHandler))
        Dim followers = Match("~/User/ann/follower.aspx")
        Assert.Equal("ann", followers.Values("UserName"))
        Assert.Equal("~/Routing/Userfollower.aspx", PagePath(followers.RouteHandler))
        Assert.Null(Match("~/Topic/a/b"))
    End Sub

    <Fact>
    Public Sub HandlersGiveNoPageWithoutTheirValue()
        Dim empty = EmptyRequest()
        Assert.Null(New RoutTopic("~/Routing/Topic.aspx").GetHttpHandler(empty))
        Assert.Null(New RoutForum("~/Routing/Forum.aspx").GetHttpHandler(empty))
        Assert.Null(New RoutUser("~/Routing/User.aspx").GetHttpHandler(empty))
        Assert.Null(New RoutCustomPage("~/Routing/CustomPage.aspx").GetHttpHandler(empty))
    End Sub
End Class
