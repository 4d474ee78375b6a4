''' <summary>
''' Holds the HasForum connection string and seeds the Noreply_System sender account that the mail
''' tests need, inserting it only when no row of that name exists yet; the SyncLock keeps that check
''' and insert together.
''' </summary>
Module Db
    Public ReadOnly Dbcs As String = ConnectionString("HasForum")

    ''' <summary>The site's no-reply account, pointed at the SMTP server on loopback.</summary>
    Public Sub AddNoreplyAccount()
        SyncLock Dbcs
            If CInt(Scalar("select count(*) from table_EmailAddress where EmailName=@p0", "Noreply_System")) = 0 Then
                Scalar("insert into table_EmailAddress (EmailName, EmailAddress, Host, Port, [User], Password) values(@p0, @p1, @p2, @p3, @p4, @p5)", "Noreply_System", "noreply@forum.example", "127.0.0.1", "25", "noreply", "x")
            End If
        End SyncLock
    End Sub
End Module
