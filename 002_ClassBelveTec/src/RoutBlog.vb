' Maps friendly URLs to .aspx pages for blogs, forum boards, forums, forum topics and user pages.
' Register adds named routes to the global RouteTable.Routes, and each route pairs a URL pattern
' with a handler that holds one page's virtual path. When a request matches, that handler's
' GetHttpHandler builds the page through BuildManager and casts it to a small interface. It then
' copies the route's segment values into the interface's string properties and returns the page as
' the request's handler. Registe_PreInstall maps only the empty URL, to an install page.
Imports System.Web
Imports System.Web.Compilation
Imports System.Web.Routing
Imports System.Web.UI

''' <summary>
''' One instance lives in its Route and serves every request that matches Blog/{BlogID}/{Heading}/,
''' so the only state it keeps is the fixed page path.
''' </summary>
Public Class RoutBlog
    Implements IRouteHandler

    ''' <summary>
    ''' Set once by the one-argument constructor; the parameterless constructor leaves it Nothing.
    ''' </summary>
    Private _virtualPath As String

    Sub New()
    End Sub

    Sub New(ByVal virtualPath As String)
        _virtualPath = virtualPath
    End Sub

    ''' <summary>
    ''' Builds a new page instance on every call and returns Nothing when BlogID is absent or the
    ''' page lacks RoutBlogInterface; e.g. Blog/42/My-Post/ gives BlogID "42" and a raw Heading of
    ''' "My-Post".
    ''' </summary>
    Public Function GetHttpHandler(ByVal requestContext As RequestContext) As IHttpHandler Implements IRouteHandler.GetHttpHandler
        If requestContext.RouteData.Values("BlogID") IsNot Nothing Then
            ' Passing GetType(Page) makes BuildManager require a Page-derived type; TryCast then
            ' yields Nothing instead of throwing when the interface is missing.
            Dim page As RoutBlogInterface = TryCast(BuildManager.CreateInstanceFromVirtualPath(_virtualPath, GetType(Page)), RoutBlogInterface)
            If page IsNot Nothing Then

                page.RoutIFace_BlogID = CStr(requestContext.RouteData.Values("BlogID"))
                ' Only this handler passes Heading through BelveTec.ConvertDass2Space; the Forum
                ' and ForumTopic handlers copy it unchanged.
                page.RoutIFace_Heading = BelveTec.ConvertDass2Space(CStr(requestContext.RouteData.Values("Heading")))
                Return page
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
End Class

''' <summary>
''' Same pattern as RoutBlog, for ForumBoard/{BoardID}/{BoardName}/.
''' </summary>
Public Class RoutForumBoard
    Implements IRouteHandler

    Private _virtualPath As String

    Sub New()
    End Sub

    Sub New(ByVal virtualPath As String)
        _virtualPath = virtualPath
    End Sub

    Public Function GetHttpHandler(ByVal requestContext As RequestContext) As IHttpHandler Implements IRouteHandler.GetHttpHandler
        ' The key is written BoardId while the route declares {BoardID}; the lookup still finds it
        ' because RouteValueDictionary compares keys case-insensitively, so the two spellings need
        ' only agree apart from case.
        If requestContext.RouteData.Values("BoardId") IsNot Nothing Then
            Dim page As RoutForumBoardInterface = TryCast(BuildManager.CreateInstanceFromVirtualPath(_virtualPath, GetType(Page)), RoutForumBoardInterface)
            If page IsNot Nothing Then

                page.RoutFace_BoardId = CStr(requestContext.RouteData.Values("BoardId"))
                page.RoutFace_BoardName = CStr(requestContext.RouteData.Values("BoardName"))
                Return page
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
End Class

''' <summary>
''' Same pattern as RoutBlog, for Forum/{ForumID}/{Heading}/, but the heading is not converted.
''' </summary>
Public Class RoutForum
    Implements IRouteHandler

    Private _virtualPath As String

    Sub New()
    End Sub

    Sub New(ByVal virtualPath As String)
        _virtualPath = virtualPath
    End Sub

    Public Function GetHttpHandler(ByVal requestContext As RequestContext) As IHttpHandler Implements IRouteHandler.GetHttpHandler
        If requestContext.RouteData.Values("ForumID") IsNot Nothing Then
            Dim page As RoutForumInterface = TryCast(BuildManager.CreateInstanceFromVirtualPath(_virtualPath, GetType(Page)), RoutForumInterface)
            If page IsNot Nothing Then

                page.RoutFace_Forum_Id = CStr(requestContext.RouteData.Values("ForumID"))
                page.RoutFace_RoutHeading = CStr(requestContext.RouteData.Values("Heading"))
                Return page
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
End Class

''' <summary>
''' Same pattern as RoutBlog, for Forum/Topic/{TopicID}/{Heading}/.
''' </summary>
Public Class RoutForumTopic
    Implements IRouteHandler

    Private _virtualPath As String

    Sub New()
    End Sub

    Sub New(ByVal virtualPath As String)
        _virtualPath = virtualPath
    End Sub

    Public Function GetHttpHandler(ByVal requestContext As RequestContext) As IHttpHandler Implements IRouteHandler.GetHttpHandler
        If requestContext.RouteData.Values("TopicID") IsNot Nothing Then
            Dim page As RoutForumTopicInterface = TryCast(BuildManager.CreateInstanceFromVirtualPath(_virtualPath, GetType(Page)), RoutForumTopicInterface)
            If page IsNot Nothing Then

                page.RoutFace_RoutTopic_Id = CStr(requestContext.RouteData.Values("TopicID"))
                page.RoutFace_RoutTopicHeading = CStr(requestContext.RouteData.Values("Heading"))
                Return page
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
End Class

''' <summary>
''' Serves all ten user routes; each Route holds its own RoutUser with a different page path, while
''' the page always receives just the user name.
''' </summary>
Public Class RoutUser
    Implements IRouteHandler

    Private _virtualPath As String

    Sub New()
    End Sub

    Sub New(ByVal virtualPath As String)
        _virtualPath = virtualPath
    End Sub

    Public Function GetHttpHandler(ByVal requestContext As RequestContext) As IHttpHandler Implements IRouteHandler.GetHttpHandler
        ' Matches the {RoutUsername} placeholder only because RouteValueDictionary looks keys up
        ' case-insensitively.
        If requestContext.RouteData.Values("RoutUserName") IsNot Nothing Then
            Dim page As RoutUserInterface = TryCast(BuildManager.CreateInstanceFromVirtualPath(_virtualPath, GetType(Page)), RoutUserInterface)
            If page IsNot Nothing Then
                page.RoutIFace_RoutUserName = CStr(requestContext.RouteData.Values("RoutUserName"))
                Return page
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
End Class

''' <summary>
''' Both methods add to the process-wide RouteTable.Routes. RouteCollection.Add rejects a name that
''' is already present, so each should run once per application start. Their route names do not
''' overlap, so both may run.
''' </summary>
Public Class RoutRegister
    Public Shared Sub Registe_PreInstall()
        ' The empty pattern matches only the site root; RoutSiteHome reads no route values.
        RouteTable.Routes.Add("SiteHome", New Route("", New RoutSiteHome("~/install/Default.aspx")))
    End Sub

    Public Shared Sub Register()
        'Blog
        RouteTable.Routes.Add("Blog", New Route("Blog/{BlogID}/{Heading}/", New RoutBlog("~/Routing/Blog.aspx")))
        'forum board 
        RouteTable.Routes.Add("ForumBoard", New Route("ForumBoard/{BoardID}/{BoardName}/", New RoutForumBoard("~/Routing/ForumBoard.aspx")))
        ' forum
        RouteTable.Routes.Add("Forum", New Route("Forum/{ForumID}/{Heading}/", New RoutForum("~/Routing/Forum.aspx")))

        ' Routes are tried in the order they were added, and the first match wins;
        ' Forum/Topic/7/Intro/ has one segment more than the Forum pattern, so it falls through to
        ' this route.
        RouteTable.Routes.Add("ForumTopic", New Route("Forum/Topic/{TopicID}/{Heading}/", New RoutForumTopic("~/Routing/ForumTopic.aspx")))
        ' User Profile
        RouteTable.Routes.Add("UserProfile", New Route("User/{RoutUsername}/", New RoutUser("~/Routing/Userprofile.aspx")))
        ' User/{name}/Follower has one segment more than the profile pattern, so the two never
        ' shadow each other; the other suffixed user routes differ from one another by literal
        ' text or by segment count.
        RouteTable.Routes.Add("UserFollower", New Route("User/{RoutUsername}/Follower", New RoutUser("~/Routing/UserFollower.aspx")))
        RouteTable.Routes.Add("UserFollowing", New Route("User/{RoutUsername}/Following", New RoutUser("~/Routing/UserFollowing.aspx")))
        RouteTable.Routes.Add("UserFriend", New Route("User/{RoutUsername}/Friend", New RoutUser("~/Routing/Friends.aspx")))
        RouteTable.Routes.Add("UserFriendRequestSent", New Route("User/{RoutUsername}/Friend/RequestSent", New RoutUser("~/Routing/FriendshipRequested.aspx")))
        RouteTable.Routes.Add("UserFriendRequestReceived", New Route("User/{RoutUsername}/Friend/RequestReceived", New RoutUser("~/Routing/FriendshipReceived.aspx")))
        RouteTable.Routes.Add("UserBlog", New Route("User/{RoutUsername}/Blog", New RoutUser("~/Routing/UserBlog.aspx")))
        RouteTable.Routes.Add("UserForum", New Route("User/{RoutUsername}/Forum", New RoutUser("~/Routing/UserForum.aspx")))
        RouteTable.Routes.Add("UserPicture", New Route("User/{RoutUsername}/Picture", New RoutUser("~/Routing/UserPicture.aspx")))
        RouteTable.Routes.Add("UserMessage", New Route("Message/{RoutUsername}/", New RoutUser("~/Routing/UserMessage.aspx")))
        ' for picture
        RouteTable.Routes.Add("Picture", New Route("Picture/{ImageID}/{ImageName}", New RoutPicture("~/Routing/Picture.aspx")))
        RouteTable.Routes.Add("PictureAlbum", New Route("PictureAlbum/{AlbumID}/{AlbumName}", New RoutPictureAlbum("~/Routing/PictureAlbum.aspx")))
    End Sub
End Class
