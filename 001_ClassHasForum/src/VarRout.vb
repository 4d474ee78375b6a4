' Registers the site's URL routes and supplies the route handlers that turn each matched URL into
' an ASP.NET page. RegisterRout reads the SiteHomeRoutUrl setting through
' MyWebSettings.Get_websetting to choose the page for the root URL. It then adds fixed patterns
' for topics, forums, custom pages and user pages. Each handler keeps the virtual path it was
' built with, and creates that page through BuildManager. It passes the captured URL value to the
' page through a small interface that the page class must implement.
Imports System.Web.Routing
Imports System.Web.Compilation

Public Class MyWebRout
    ''' <summary>
    ''' Adds routes to the global RouteTable, where route names must be unique, so a second call
    ''' throws on the duplicate name "SiteHome".
    ''' </summary>
    Public Shared Sub RegisterRout(ByVal dbcs As String)
        Dim websettings = MyWebSettings.Get_websetting("SiteHomeRoutUrl", dbcs)
        ' A missing setting row or a database that cannot be opened both send the root URL to the
        ' install page.
        If websettings.Result Then
            ' The empty pattern matches only the root URL. The stored value is used as the page's
            ' virtual path exactly as stored.
            RouteTable.Routes.Add("SiteHome", New Route("", New RoutSiteHome(websettings.value)))
        Else
            'Go to install Default.aspx
            RouteTable.Routes.Add("SiteHome", New Route("", New RoutSiteHome("~/admin/install/DEFAULT.ASPX")))
        End If
        RouteTable.Routes.Add("RoutTopic", New Route("Topic/{RoutTopicHeading}", New RoutTopic("~/Routing/Topic.aspx")))
        RouteTable.Routes.Add("RoutForum", New Route("Forum/{RoutForumHeading}", New RoutForum("~/Routing/Forum.aspx")))
        RouteTable.Routes.Add("RoutCustomPage", New Route("pages/{Heading}", New RoutCustomPage("~/Routing/CustomPage.aspx")))
        ' This two-segment pattern does not match User/bob/Forum.aspx, which has three segments,
        ' so registering it before the longer User routes is harmless. All six user routes share
        ' RoutUser and differ only in their target page.
        RouteTable.Routes.Add("RoutUserProfile", New Route("User/{UserName}", New RoutUser("~/Routing/User.aspx")))
        RouteTable.Routes.Add("RoutUserForumlist", New Route("User/{UserName}/Forum.aspx", New RoutUser("~/Routing/UserForumList.aspx")))
        RouteTable.Routes.Add("RoutUserTopiclist", New Route("User/{UserName}/Topic.aspx", New RoutUser("~/Routing/UserTopicList.aspx")))
        RouteTable.Routes.Add("RoutUserTopicreplylist", New Route("User/{UserName}/Topicreply.aspx", New RoutUser("~/Routing/UserTopicreply.aspx")))
        RouteTable.Routes.Add("RoutUserfollower", New Route("User/{UserName}/follower.aspx", New RoutUser("~/Routing/Userfollower.aspx")))
        RouteTable.Routes.Add("RoutUserfollowing", New Route("User/{UserName}/Following.aspx", New RoutUser("~/Routing/Userfollowing.aspx")))
        RouteTable.Routes.Add("RoutUserActivity", New Route("User/{UserName}/Activity.aspx", New RoutUser("~/Routing/UserActivity.aspx")))
    End Sub
End Class
Public Interface RoutTopicInterface
    Inherits System.Web.IHttpHandler
    Property RoutFace_RoutTopicHeading() As String
End Interface
Public Class RoutTopic
    Implements IRouteHandler
    Private _virtualPath As String

    ''' <summary>
    ''' The parameterless constructor leaves _virtualPath as Nothing; RegisterRout always uses the
    ''' path overload.
    ''' </summary>
    Sub New()
    End Sub
    Sub New(virtualPath As String)
        _virtualPath = virtualPath
    End Sub

    Public Function GetHttpHandler(requestContext As System.Web.Routing.RequestContext) As System.Web.IHttpHandler Implements System.Web.Routing.IRouteHandler.GetHttpHandler
        ' Route value keys ignore case, so the lower-case "routtopicheading" finds the
        ' {RoutTopicHeading} value.
        If requestContext.RouteData.Values("routtopicheading") IsNot Nothing Then
            Dim Page As RoutTopicInterface
            ' TryCast gives Nothing when the page class created from _virtualPath does not
            ' implement RoutTopicInterface.
            Page = TryCast(BuildManager.CreateInstanceFromVirtualPath(_virtualPath, GetType(System.Web.UI.Page)), RoutTopicInterface) '_virtualpath is the path to your page.
            '  maintain the Type of the page. It is important so the forms authentication can work correctly.
            If Page IsNot Nothing Then
                Page.RoutFace_RoutTopicHeading = requestContext.RouteData.Values("RoutTopicHeading")
                Return Page
            End If
        End If
        ' Reached when the heading is absent or the page lacks the interface; no page is produced
        ' for the request.
        Return Nothing
    End Function
End Class
Public Interface RoutForumInterface
    Inherits System.Web.IHttpHandler
    Property RoutFace_RoutForumHeading() As String
End Interface
''' <summary>
''' Follows the same flow as RoutTopic for Forum/{RoutForumHeading}, passing the heading through
''' RoutForumInterface.
''' </summary>
Public Class RoutForum
    Implements IRouteHandler
    Private _virtualPath As String

    Sub New()
    End Sub
    Sub New(virtualPath As String)
        _virtualPath = virtualPath
    End Sub

    Public Function GetHttpHandler(requestContext As System.Web.Routing.RequestContext) As System.Web.IHttpHandler Implements System.Web.Routing.IRouteHandler.GetHttpHandler
        If requestContext.RouteData.Values("RoutForumHeading") IsNot Nothing Then
            Dim Page As RoutForumInterface
            Page = TryCast(BuildManager.CreateInstanceFromVirtualPath(_virtualPath, GetType(System.Web.UI.Page)), RoutForumInterface) '_virtualpath is the path to your page.
            '  maintain the Type of the page. It is important so the forms authentication can work correctly.
            If Page IsNot Nothing Then
                Page.RoutFace_RoutForumHeading = requestContext.RouteData.Values("RoutForumHeading")
                Return Page
            End If
        End If
        Return Nothing
    End Function
End Class
Public Interface RoutUserInterface
    Inherits System.Web.IHttpHandler
    Property RoutFace_RoutUserName() As String
End Interface
''' <summary>
''' Serves the profile route and the five User/{UserName}/... routes. Each instance targets a
''' different page but sets RoutFace_RoutUserName the same way.
''' </summary>
Public Class RoutUser
    Implements IRouteHandler
    Private _virtualPath As String

    Sub New()
    End Sub
    Sub New(virtualPath As String)
        _virtualPath = virtualPath
    End Sub

    Public Function GetHttpHandler(requestContext As System.Web.Routing.RequestContext) As System.Web.IHttpHandler Implements System.Web.Routing.IRouteHandler.GetHttpHandler
        If requestContext.RouteData.Values("UserName") IsNot Nothing Then
            Dim Page As RoutUserInterface
            Page = TryCast(BuildManager.CreateInstanceFromVirtualPath(_virtualPath, GetType(System.Web.UI.Page)), RoutUserInterface) '_virtualpath is the path to your page.
            '  maintain the Type of the page. It is important so the forms authentication can work correctly.
            If Page IsNot Nothing Then
                Page.RoutFace_RoutUserName = requestContext.RouteData.Values("UserName")
                Return Page
            End If
        End If
        Return Nothing
    End Function
End Class
Public Interface RoutCustomPageInterface
    Inherits System.Web.IHttpHandler
    Property RoutFace_RoutHeading() As String
End Interface
''' <summary>
''' Serves pages/{Heading} and passes that segment to the page through RoutFace_RoutHeading.
''' </summary>
Public Class RoutCustomPage
    Implements IRouteHandler
    Private _virtualPath As String

    Sub New()
    End Sub
    Sub New(virtualPath As String)
        _virtualPath = virtualPath
    End Sub

    Public Function GetHttpHandler(requestContext As System.Web.Routing.RequestContext) As System.Web.IHttpHandler Implements System.Web.Routing.IRouteHandler.GetHttpHandler
        If requestContext.RouteData.Values("Heading") IsNot Nothing Then
            Dim Page As RoutCustomPageInterface
            Page = TryCast(BuildManager.CreateInstanceFromVirtualPath(_virtualPath, GetType(System.Web.UI.Page)), RoutCustomPageInterface) '_virtualpath is the path to your page.
            '  maintain the Type of the page. It is important so the forms authentication can work correctly.
            If Page IsNot Nothing Then
                Page.RoutFace_RoutHeading = requestContext.RouteData.Values("Heading")
                Return Page
            End If
        End If
        Return Nothing
    End Function
End Class
''' <summary>
''' Declares no members, so implementing it only marks a page as able to serve the root URL.
''' </summary>
Public Interface RoutSiteHomeInterface
    Inherits System.Web.IHttpHandler
End Interface
Public Class RoutSiteHome
    Implements System.Web.Routing.IRouteHandler
    Private _virtualPath As String
    Sub New()
    End Sub
    Sub New(ByVal virtualPath As String)
        _virtualPath = virtualPath
    End Sub
    ''' <summary>
    ''' There are no route values to check, so the result depends only on whether the page at
    ''' _virtualPath implements RoutSiteHomeInterface. A configured or install page without it gets
    ''' Nothing back.
    ''' </summary>
    Public Function GetHttpHandler(requestContext As System.Web.Routing.RequestContext) As System.Web.IHttpHandler Implements System.Web.Routing.IRouteHandler.GetHttpHandler
        Dim Page As RoutSiteHomeInterface = TryCast(BuildManager.CreateInstanceFromVirtualPath(_virtualPath, GetType(System.Web.UI.Page)), RoutSiteHomeInterface)
        If Page IsNot Nothing Then
            ' maintain the Type of the page. It is important so the forms authentication can work correctly.
            Return Page
        End If
        Return Nothing
    End Function
End Class
