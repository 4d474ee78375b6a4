' Properties RoutForum fills with the forum id and raw heading.
Imports System.Web

Public Interface RoutForumInterface
    Inherits IHttpHandler
    Property RoutFace_Forum_Id() As String
    Property RoutFace_RoutHeading() As String
End Interface
