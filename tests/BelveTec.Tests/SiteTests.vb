Imports System.Net
Imports System.Net.Sockets
Imports ClassBelveTec
Imports Xunit

Public Class SiteTests
    <Fact>
    Public Sub SettingsAreUpdatedReadAndLoaded()
        AddSetting("WebSiteName", "Site")
        AddSetting("CopyRight", "(c) Site")
        AddSetting("DatabaseVersion", "7")
        AddSetting("CurrentTheme", "Blue")
        Assert.True(WebSetting.WebSetting_Update("CurrentTheme", "Green", Dbcs).Result)
        Assert.Equal("Green", WebSetting.WebSetting_Get("CurrentTheme", Dbcs).SettingValue)
        Assert.False(WebSetting.WebSetting_Get(Unique("none"), Dbcs).Result)
        Assert.Equal("Failed to Update settings.", WebSetting.WebSetting_Update("CurrentTheme", Nothing, Dbcs).My_Error_message)
        Dim loaded = WebSetting.LoadAppSetting(Dbcs)
        Assert.Equal("Site", loaded.WebSiteName)
        Assert.Equal("(c) Site", loaded.CopyRight)
        Assert.Equal("7", loaded.DatabaseVersion)
        Assert.Equal("Green", loaded.CurrentTheme)
    End Sub

    <Fact>
    Public Sub ActivityIsAdded()
        Dim text = Unique("Ann's post ")
        Assert.True(Activity.AddNewActivity(text, "12345678", 5, Activity.ActivityImportanceEnum.Warning, 0, 0, 0, 0, 0, 0, 0, "it's fine", Dbcs).Result)
        Assert.Equal("it's fine", Scalar("select Activity_ErrorMessage from Table_Activity where Activity=@p0", text))
    End Sub

    <Fact>
    Public Sub ErrorsAreLoggedAndCleared()
        Dim place = Unique("Place")
        Try
            Throw New InvalidOperationException(place & " it's broken")
        Catch ex As Exception
            ReportError.reportError(ex, Dbcs, "App")
        End Try
        ReportError.reportErrorRaw(42, place, "raw's message", Dbcs)
        Assert.Equal(1, CInt(Scalar("select count(*) from Table_ErrorPublic where ErrorLocation=@p0", place)))
        Assert.Equal("0", ReportError.ClearError("raw's", Dbcs, place).OutPutString)
        Assert.Equal("1", ReportError.ClearError("raw's", Dbcs, place, -1).OutPutString)
        Assert.Equal("1", ReportError.ClearError(place & " it's broken", Dbcs, "", -1).OutPutString)
    End Sub

    <Fact>
    Public Sub DomainReportReachesTheService()
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim received = Threading.Tasks.Task.Run(Of String)(Function()
                                                    Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                                                        Dim head As New Text.StringBuilder()
                                                        Dim buffer(4095) As Byte
                                                        Do
                                                            head.Append(Text.Encoding.ASCII.GetString(buffer, 0, stream.Read(buffer, 0, buffer.Length)))
                                                        Loop Until head.ToString().Contains(vbCrLf & vbCrLf)
                                                        Dim answer = Text.Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Length: 2" & vbCrLf & "Connection: close" & vbCrLf & vbCrLf & "OK")
                                                        stream.Write(answer, 0, answer.Length)
                                                        Return head.ToString()
                                                    End Using
                                                End Function)
        Dim saved = WebRequest.DefaultWebProxy
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port)
        Try
            ReportDomain.Reportdoamin("site.example", "7")
        Finally
            WebRequest.DefaultWebProxy = saved
            listener.Stop()
        End Try
        Dim request = received.Result
        Assert.StartsWith("GET http://service.example/API/v3/RegisterDomain.aspx ", request)
        Assert.Contains("domain: site.example" & vbCrLf, request)
        Assert.Contains("DBversion: 7" & vbCrLf, request)
    End Sub
End Class
