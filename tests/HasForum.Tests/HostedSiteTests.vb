Imports System.Web
Imports System.Web.UI
Imports ClassHasForum
Imports Xunit

''' <summary>The site's application: it registers the routes when it starts.</summary>
Public Class SiteApplication
    Inherits HttpApplication
    ''' <summary>
    ''' ASP.NET calls this once when StartSite's host starts, so the routes are read from the
    ''' database before the first Fetch.
    ''' </summary>
    Sub Application_Start()
        MyWebRout.RegisterRout(Dbcs)
    End Sub
End Class

''' <summary>The page that every route of the site shows: it writes what its handler set.</summary>
Public Class RoutePage
    Inherits Page
    Implements RoutTopicInterface, RoutForumInterface, RoutUserInterface, RoutCustomPageInterface, RoutSiteHomeInterface
    ''' <summary>
    ''' One property carries the heading or name for four of the interfaces, so whichever handler
    ''' serves the request, the value it sets is what Render writes out.
    ''' </summary>
    Public Property Value As String Implements RoutTopicInterface.RoutFace_RoutTopicHeading, RoutForumInterface.RoutFace_RoutForumHeading, RoutUserInterface.RoutFace_RoutUserName, RoutCustomPageInterface.RoutFace_RoutHeading
    Protected Overrides Sub Render(writer As HtmlTextWriter)
        ' Writing the page path followed by the value lets each test check both with one string.
        writer.Write(AppRelativeVirtualPath & " " & Value)
    End Sub
End Class

Public Class HostedSiteTests
    <Fact>
    Public Sub HandlersHandTheirPagesTheRouteValues()
        ' The home route is read from the SiteHomeRoutUrl setting, so it has to be stored before
        ' the site starts.
        MyWebSettings.Insert_websetting("SiteHomeRoutUrl", "~/Home.aspx", Dbcs)
        Dim site = StartSite("HasForumTests.SiteApplication", "HasForumTests.RoutePage", "Home.aspx", "Routing/Topic.aspx", "Routing/Forum.aspx", "Routing/User.aspx", "Routing/CustomPage.aspx")
        ' The home page gets no route value, which leaves only a trailing space after its path.
        Assert.Equal("~/Home.aspx ", site.Fetch(""))
        Assert.Equal("~/Routing/Topic.aspx First-topic", site.Fetch("Topic/First-topic"))
        Assert.Equal("~/Routing/Forum.aspx Help-Desk", site.Fetch("Forum/Help-Desk"))
        Assert.Equal("~/Routing/User.aspx ann", site.Fetch("User/ann"))
        Assert.Equal("~/Routing/CustomPage.aspx About-us", site.Fetch("pages/About-us"))
    End Sub
End Class
