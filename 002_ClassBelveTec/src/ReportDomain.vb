Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls
Imports ClassEnumeration
Imports ClassBelveTec.BelveTec
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Public Class ReportDomain

    ''' <summary>
    ''' Sends the domain and database version as custom request headers on a GET and reads the reply
    ''' body as text. Any exception while requesting or reading is caught and leaves content empty,
    ''' so a failed call never throws to the caller.
    ''' </summary>
    Public Shared Function Reportdoamin(ByVal domain As String, ByVal DBversion As String) As Boolean
        ' WebRequest.Create returns the base type; for an http address the object is an
        ' HttpWebRequest, which is what the implicit narrowing relies on.
        Dim request As HttpWebRequest = WebRequest.Create("http://service.example/API/v3/RegisterDomain.aspx")
        request.Headers.Add("domain", domain)
        request.Headers.Add("DBversion", DBversion)
        request.Method = "GET"
        request.ContentType = "application/x-www-form-urlencoded"
        Dim content As String
        Try
            Dim response As HttpWebResponse = request.GetResponse
            Dim sr As New StreamReader(response.GetResponseStream)
            content = sr.ReadToEnd
            sr.Close()
        Catch ex As Exception
            content = ""
        End Try

    End Function
End Class
