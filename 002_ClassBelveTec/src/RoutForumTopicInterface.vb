' Properties RoutForumTopic fills with the topic id and heading.
Imports System.Web

Public Interface RoutForumTopicInterface
    Inherits IHttpHandler
    Property RoutFace_RoutTopic_Id() As String
    Property RoutFace_RoutTopicHeading() As String
End Interface
