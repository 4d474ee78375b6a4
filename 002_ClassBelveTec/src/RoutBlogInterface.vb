' Properties RoutBlog fills from the route before returning the page.
Imports System.Web

Public Interface RoutBlogInterface
    Inherits IHttpHandler
    Property RoutIFace_BlogID() As String
    Property RoutIFace_Heading() As String
End Interface
