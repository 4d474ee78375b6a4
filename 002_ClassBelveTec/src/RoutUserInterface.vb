' User name RoutUser copies in for each of ten user routes.
Imports System.Web

Public Interface RoutUserInterface
    Inherits IHttpHandler
    Property RoutIFace_RoutUserName() As String
End Interface
