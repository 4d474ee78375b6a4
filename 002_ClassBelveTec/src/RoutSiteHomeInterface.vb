Imports System.Web

''' <summary>
''' RoutSiteHome hands over the site's home or install page that implements this; it sets no
''' property.
''' </summary>
Public Interface RoutSiteHomeInterface
    Inherits IHttpHandler
End Interface
