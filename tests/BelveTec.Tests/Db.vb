Imports ClassBelveTec

Module Db
    Public ReadOnly Dbcs As String = ConnectionString("BelveTec")

    Public Sub AddSetting(name As String, value As String)
        SyncLock Dbcs
            If CInt(Scalar("select count(*) from Table_Websetting where SettingName=@p0", name)) = 0 Then
                Scalar("insert into Table_Websetting (SettingName, SettingValue) values(@p0, @p1)", name, value)
            End If
        End SyncLock
    End Sub

    ''' <summary>The site's service e-mail settings, pointed at the SMTP server on loopback.</summary>
    Public Function ServiceEmail() As Email.StructureEmail
        AddSetting("ServiceEmail_Host", "127.0.0.1")
        AddSetting("ServiceEmail_port", "25")
        AddSetting("ServiceEmail_email", "support@site.example")
        AddSetting("ServiceEmail_Username", "support")
        AddSetting("ServiceEmail_password", "x")
        AddSetting("ServiceEmail_Enabled", "True")
        Return Email.ServiceEmail_Get(Dbcs)
    End Function

    ''' <summary>A new member; returns the UserID and hands back the e-mail.</summary>
    Public Function NewMember(Optional ByRef email As String = Nothing, Optional password As String = "pw") As Long
        email = Unique("m") & "@example.com"
        Return User.Create_User(Unique("Member "), password, User.UserType.Member, email, Dbcs).UserID
    End Function
End Module
