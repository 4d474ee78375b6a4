' Album id and name a picture album page receives as strings.
Imports System.Web

Public Interface RoutPictureAlbumInterface
    Inherits IHttpHandler

    Property RoutFace_AlbumID() As String
    Property RoutFace_AlbumName() As String

End Interface
