' Properties RoutForumBoard fills with the board id and name.
Imports System.Web

Public Interface RoutForumBoardInterface
    Inherits IHttpHandler
    Property RoutFace_BoardId() As String
    Property RoutFace_BoardName() As String

End Interface
