Imports System.Web
Imports System.Web.Routing
Imports System.Web.UI
Imports ClassBelveTec
Imports Xunit

''' <summary>The site's application: it registers the routes, its own blog board route too.</summary>
Public Class SiteApplication
    Inherits HttpApplication
    Sub Application_Start()
        RoutRegister.Registe_PreInstall()
        RoutRegister.Register()
        RouteTable.Routes.Add("BlogBoard", New Route("BlogBoard/{BoardID}/{BoardName}/", New RoutBlogBoard("~/Routing/BlogBoard.aspx")))
    End Sub
End Class

''' <summary>The page that every route of the site shows: it writes what its handler set.</summary>
Public Class RoutePage
    Inherits Page
    Implements RoutBlogInterface, RoutBlogBoardInterface, RoutForumBoardInterface, RoutForumInterface, RoutForumTopicInterface, RoutUserInterface, RoutPictureInterface, RoutPictureAlbumInterface, RoutSiteHomeInterface
    Public Property Id As String Implements RoutBlogInterface.RoutIFace_BlogID, RoutBlogBoardInterface.RoutIFace_BoardID, RoutForumBoardInterface.RoutFace_BoardId, RoutForumInterface.RoutFace_Forum_Id, RoutForumTopicInterface.RoutFace_RoutTopic_Id, RoutUserInterface.RoutIFace_RoutUserName, RoutPictureInterface.RoutFace_ImageID, RoutPictureAlbumInterface.RoutFace_AlbumID
    Public Property Name As String Implements RoutBlogInterface.RoutIFace_Heading, RoutBlogBoardInterface.RoutIFace_BoardName, RoutForumBoardInterface.RoutFace_BoardName, RoutForumInterface.RoutFace_RoutHeading, RoutForumTopicInterface.RoutFace_RoutTopicHeading, RoutPictureInterface.RoutFace_ImageName, RoutPictureAlbumInterface.RoutFace_AlbumName
    Protected Overrides Sub Render(writer As HtmlTextWriter)
        writer.Write(AppRelativeVirtualPath & " " & Id & "|" & Name)
    End Sub
End Class

Public Class HostedSiteTests
    <Fact>
    Public Sub HandlersHandTheirPagesTheRouteValues()
        Dim site = StartSite("BelveTecTests.SiteApplication", "BelveTecTests.RoutePage", "install/Default.aspx", "Routing/Blog.aspx", "Routing/BlogBoard.aspx", "Routing/ForumBoard.aspx", "Routing/Forum.aspx", "Routing/ForumTopic.aspx", "Routing/Userprofile.aspx", "Routing/Picture.aspx", "Routing/PictureAlbum.aspx")
        Assert.Equal("~/install/Default.aspx |", site.Fetch(""))
        Assert.Equal("~/Routing/Blog.aspx 12345678|My First Post", site.Fetch("Blog/12345678/My-First-Post/"))
        Assert.Equal("~/Routing/BlogBoard.aspx 6|Help Desk", site.Fetch("BlogBoard/6/Help-Desk/"))
        Assert.Equal("~/Routing/ForumBoard.aspx 5|Help-Desk", site.Fetch("ForumBoard/5/Help-Desk/"))
        Assert.Equal("~/Routing/Forum.aspx 7|Help-Desk", site.Fetch("Forum/7/Help-Desk/"))
        Assert.Equal("~/Routing/ForumTopic.aspx 9|Intro", site.Fetch("Forum/Topic/9/Intro/"))
        Assert.Equal("~/Routing/Userprofile.aspx ann_lee|", site.Fetch("User/ann_lee/"))
        Assert.Equal("~/Routing/Picture.aspx 3|pic", site.Fetch("Picture/3/pic"))
        Assert.Equal("~/Routing/PictureAlbum.aspx 4|Trip", site.Fetch("PictureAlbum/4/Trip"))
    End Sub
End Class
