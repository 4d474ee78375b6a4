' Image id and name a picture page receives as strings.
Imports System.Web

Public Interface RoutPictureInterface
    Inherits IHttpHandler

    Property RoutFace_ImageID() As String
    Property RoutFace_ImageName() As String

End Interface
