Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.Routing

' The libraries draw ids from a timer-seeded Rnd and check them before inserting: tests run one
' at a time, as one site's requests would rarely race.
<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What both test projects share: the stand-in's address (the test command sets STANDIN_PORT and
''' MAILDIR), SQL for the rows that only a site writes, the mail that arrived, and URL matching.
''' </summary>
Module Common
    Public Function ConnectionString(database As String) As String
        Return "Data Source=127.0.0.1," & If(Environment.GetEnvironmentVariable("STANDIN_PORT"), "14330") & ";Initial Catalog=" & database & ";User ID=sa;Password=x"
    End Function

    Public Function Unique(prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Public Function Scalar(sql As String, ParamArray values() As Object) As Object
        Using cn As New SqlConnection(Dbcs), cmd = cn.CreateCommand()
            cmd.CommandText = sql
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>The decoded text of the message in the maildir addressed to this address.</summary>
    Public Function MailTo(address As String) As String
        For Each file In Directory.GetFiles(Path.Combine(Environment.GetEnvironmentVariable("MAILDIR"), "new"))
            Dim text = IO.File.ReadAllText(file)
            If Regex.IsMatch(text, "^To: .*" & Regex.Escape(address), RegexOptions.Multiline) Then
                Return Regex.Replace(text.Replace("=" & vbCrLf, "").Replace("=" & vbLf, ""), "=([0-9A-F]{2})", Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)))
            End If
        Next
        Return Nothing
    End Function

    Private Class UrlRequest
        Inherits HttpRequestBase
        Private ReadOnly Url As String
        Sub New(url As String)
            Me.Url = url
        End Sub
        Public Overrides ReadOnly Property AppRelativeCurrentExecutionFilePath As String
            Get
                Return Url
            End Get
        End Property
        Public Overrides ReadOnly Property PathInfo As String
            Get
                Return ""
            End Get
        End Property
    End Class

    Public Class UrlContext
        Inherits HttpContextBase
        Private ReadOnly UrlRequest As HttpRequestBase
        Sub New(url As String)
            UrlRequest = New UrlRequest(url)
        End Sub
        Public Overrides ReadOnly Property Request As HttpRequestBase
            Get
                Return UrlRequest
            End Get
        End Property
    End Class

    Public Function Match(url As String) As RouteData
        Return RouteTable.Routes.GetRouteData(New UrlContext(url))
    End Function

    ''' <summary>The page that a route handler builds.</summary>
    Public Function PagePath(handler As IRouteHandler) As String
        Return handler.GetType().GetField("_virtualPath", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(handler)
    End Function

    ''' <summary>
    ''' Lays out a site whose Global.asax and pages inherit the given compiled classes, with this
    ''' test assembly and the libraries in its bin, and starts ASP.NET on it.
    ''' </summary>
    Public Function StartSite(application As String, page As String, ParamArray pages() As String) As SiteHost
        Dim site = Path.Combine(Path.GetTempPath(), Unique("site"))
        Directory.CreateDirectory(Path.Combine(site, "bin"))
        For Each file In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.dll")
            IO.File.Copy(file, Path.Combine(site, "bin", Path.GetFileName(file)))
        Next
        IO.File.WriteAllText(Path.Combine(site, "Global.asax"), "<%@ Application Inherits=""" & application & """ %>")
        For Each pageFile In pages
            Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(site, pageFile)))
            IO.File.WriteAllText(Path.Combine(site, pageFile), "<%@ Page Inherits=""" & page & """ %>")
        Next
        Return CType(ApplicationHost.CreateApplicationHost(GetType(SiteHost), "/", site), SiteHost)
    End Function

    ''' <summary>Runs requests through ASP.NET in the site's own application domain.</summary>
    Public Class SiteHost
        Inherits MarshalByRefObject
        Public Function Fetch(url As String) As String
            Dim page As New StringWriter()
            HttpRuntime.ProcessRequest(New SimpleWorkerRequest(url, "", page))
            Return page.ToString()
        End Function
    End Class

    ''' <summary>A request whose route carries no values.</summary>
    Public Function EmptyRequest() As RequestContext
        Return New RequestContext(New UrlContext("~/"), New RouteData())
    End Function
End Module
