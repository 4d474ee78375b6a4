' Serves one fixed page without reading any route values: each call builds the page at its virtual
' path and returns it only if it implements RoutSiteHomeInterface, otherwise Nothing.
Imports System.Web
Imports System.Web.Compilation
Imports System.Web.Routing
Imports System.Web.UI

Public Class RoutSiteHome
    Implements IRouteHandler

    Private _virtualPath As String

    Sub New()
    End Sub

    Sub New(ByVal virtualPath As String)
        _virtualPath = virtualPath
    End Sub

    Public Function GetHttpHandler(ByVal requestContext As RequestContext) As IHttpHandler Implements IRouteHandler.GetHttpHandler
        Dim page As RoutSiteHomeInterface = TryCast(BuildManager.CreateInstanceFromVirtualPath(_virtualPath, GetType(Page)), RoutSiteHomeInterface)
        If page IsNot Nothing Then


            Return page
        Else
            Return Nothing
        End If
    End Function
End Class
