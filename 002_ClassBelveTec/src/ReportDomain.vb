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

    Public Shared Function Reportdoamin(ByVal domain As String, ByVal DBversion As String) As Boolean
        Dim request_Upcoming As HttpWebRequest = WebRequest.Create("http://service.example/API/v3/RegisterDomain.aspx")
        request_Upcoming.Headers.Add("domain", domain)
        request_Upcoming.Headers.Add("DBversion", DBversion)
        request_Upcoming.Method = "GET"
        request_Upcoming.ContentType = "application/x-www-form-urlencoded"
        Dim content_Upcoming As String
        Try
            Dim response_Upcoming As HttpWebResponse = request_Upcoming.GetResponse
            Dim sr_Upcoming As New StreamReader(response_Upcoming.GetResponseStream)
            content_Upcoming = sr_Upcoming.ReadToEnd
            sr_Upcoming.Close()
        Catch ex As Exception
            content_Upcoming = ""
        End Try

    End Function
End Class
