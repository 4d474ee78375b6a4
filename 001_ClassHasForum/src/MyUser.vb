Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Web
Imports System.Net
Imports System.Net.Mail

Public Class MyUser

    ''' <summary>
    ''' Holds the user fields plus the outcome of the call. Password holds the text the caller
    ''' passed in Create_User and SignIn_User, and GetDetail_User blanks it, while the table stores
    ''' only HashPassword output.
    ''' </summary>
    Public Structure StructureUserDetails
        Public UserName, UserType, Password, Email, EmailVerified, EmailVCode, AccountStatus As String
        Public Result As Boolean
        Public Sys_Error_Num, Sys_Error_message, My_Error_Num, My_Error_message As String
    End Structure

    ''' <summary>
    ''' status is one of SameUser, Connected, Follower, Following or NotConnected, as set by
    ''' Get_UserRelation.
    ''' </summary>
    Public Structure StructureUserRelation
        Public UserName, Relative_Username As String
        Public User_Following_relative, Relative_Following_User As Boolean
        Public status As String

        Public Result As Boolean
        Public Sys_Error_Num, Sys_Error_message, My_Error_Num, My_Error_message As String
    End Structure

    ''' <summary>
    ''' Turns Nothing into an empty string, so each parameter is sent with a value instead of being
    ''' treated as not supplied.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal cmd As SqlCommand, ByVal name As String, ByVal value As String)
        cmd.Parameters.AddWithValue(name, If(value, ""))
    End Sub


    ''' <summary>
    ''' Inserts the user with a hashed password, and with an 8-digit code from
    ''' GetRandomNumber(10000000, 99999999) as the initial EmailVcode. Any insert failure, such as a
    ''' key violation, returns Result False with the exception message in My_Error_message. Only a
    ''' successful insert logs the "New User Joined" activity.
    ''' </summary>
    Public Shared Function Create_User(ByVal UserName As String, ByVal password As String, ByVal usertype As String, ByVal email As String, ByVal dbcs As String) As StructureUserDetails
        Dim SU As StructureUserDetails

        Dim con As New SqlConnection(dbcs)
        Dim cmd As SqlCommand = con.CreateCommand()


        cmd.CommandText = "insert into table_user (UserName, Password, usertype, Email, EmailVcode ) values(@UserName, @Password, @UserType, @Email, @EmailVcode)"
        AddParameter(cmd, "@UserName", UserName)
        AddParameter(cmd, "@Password", HasForum.HashPassword(password))
        AddParameter(cmd, "@UserType", usertype)
        AddParameter(cmd, "@Email", email)
        AddParameter(cmd, "@EmailVcode", CStr(HasForum.GetRandomNumber(10000000, 99999999)))

        Try
            con.Open()
            Dim dr As SqlDataReader = cmd.ExecuteReader()
            SU.Result = True
            SU.UserName = UserName
            ' The caller gets back the password exactly as it was passed in, not its hash.
            SU.Password = password
            SU.Email = email
            dr.Close()
            con.Close()
        Catch ex As Exception
            SU.Result = False
            SU.My_Error_message = ex.Message
            con.Close()
            Return SU
        End Try


        MyActivity.Create_Activity(UserName, "User", UserName, "New User Joined", dbcs, "Information")


        Return SU

    End Function

    ''' <summary>
    ''' Looks the user up by name and checks the given password with VerifyPassword against the
    ''' stored hash. An unknown name and a wrong password both give Result False with no message.
    ''' AndAlso skips reading the Password column when Read returns False.
    ''' </summary>
    Public Shared Function SignIn_User(ByVal UserName As String, ByVal password As String, ByVal dbcs As String) As StructureUserDetails
        Dim SU As StructureUserDetails

        Dim con As New SqlConnection(dbcs)
        Dim cmd As SqlCommand = con.CreateCommand()
        cmd.CommandText = "select * from table_user where UserName=@UserName"
        AddParameter(cmd, "@UserName", UserName)

        con.Open()

        Dim dr As SqlDataReader = cmd.ExecuteReader()

        Try
            If dr.Read() AndAlso HasForum.VerifyPassword(password, TryCast(dr("Password"), String)) Then

                SU.Result = True
                SU.UserName = UserName
                SU.Password = password

                ' These columns are converted to String implicitly, so a NULL in any of them
                ' throws. The Finally block still closes both the reader and the connection.
                SU.UserType = dr("UserType")
                SU.Email = dr("Email")
                SU.EmailVerified = dr("EmailVerified")
                SU.AccountStatus = dr("AccountStatus")


            Else
                SU.Result = False
            End If
        Finally
            dr.Close()
            con.Close()
        End Try

        ' The activity is written after the connection is closed, and only for a successful
        ' sign-in.
        If SU.Result Then
            MyActivity.Create_Activity(UserName, "User", UserName, UserName & " Just Log into.", dbcs, "Information")
        End If

        Return SU

    End Function

    ''' <summary>
    ''' Returns True when at least one row has usertype Administrator. The value is fixed text, so
    ''' the command takes no parameter.
    ''' </summary>
    Public Shared Function AdminUserExist(ByVal dbcs As String) As Boolean
        Dim isAdminExist As Boolean = False

        Dim con As New SqlConnection(dbcs)
        Dim cmd As SqlCommand = con.CreateCommand()
        cmd.CommandText = "select * from table_user where usertype='" & "Administrator" & "'"
        con.Open()

        Dim dr As SqlDataReader = cmd.ExecuteReader()
        If dr.HasRows Then
            isAdminExist = True
        Else
            isAdminExist = False
        End If
        dr.Close()
        con.Close()


        Return isAdminExist

    End Function

    ''' <summary>
    ''' Checks the current password the same way SignIn_User does, then rewrites the password and
    ''' email on the same connection. The first reader is closed before the update because an open
    ''' reader blocks another command on that connection unless MARS is enabled.
    ''' </summary>
    Public Shared Function Edit_User(ByVal UserName As String, ByVal password As String, ByVal NewPassword As String, ByVal usertype As String, ByVal email As String, ByVal avatar As String, ByVal dbcs As String) As StructureUserDetails
        Dim SU As StructureUserDetails

        Dim con As New SqlConnection(dbcs)
        Dim cmd As SqlCommand = con.CreateCommand()


        con.Open()
        cmd.CommandText = "select * from table_user where UserName=@UserName"
        AddParameter(cmd, "@UserName", UserName)

        Dim dr As SqlDataReader = cmd.ExecuteReader()

        If dr.Read() AndAlso HasForum.VerifyPassword(password, TryCast(dr("Password"), String)) Then
            dr.Close()
            ' Trim treats Nothing as empty, so both a blank and a Nothing NewPassword keep the
            ' current password, which is then hashed again.
            If Trim(NewPassword) = "" Then
                NewPassword = password
            End If

            cmd.Parameters.Clear()
            cmd.CommandText = "Update table_user set password=@NewPassword, email=@Email where UserName=@UserName"
            AddParameter(cmd, "@NewPassword", HasForum.HashPassword(NewPassword))
            AddParameter(cmd, "@Email", email)
            AddParameter(cmd, "@UserName", UserName)
            ' The update's reader replaces the first reader, so the single Close below covers both
            ' branches.
            dr = cmd.ExecuteReader()
            SU.Result = True


        Else
            ' An unknown user and a wrong password both land here with the same message.
            SU.Result = False
            SU.My_Error_message = "UserName Password Not Matched."

        End If

        dr.Close()
        con.Close()


        If SU.Result Then
            MyActivity.Create_Activity(UserName, "User", UserName, UserName & " Just edited profile.", dbcs, "Information")
        End If


        Return SU
    End Function

    ''' <summary>
    ''' Returns the stored user fields, including the EmailVCode that UserAccountVerify compares,
    ''' with Password blanked. Result is False when the name has no row.
    ''' </summary>
    Public Shared Function GetDetail_User(ByVal UserName As String, ByVal dbcs As String) As StructureUserDetails
        Dim SU As StructureUserDetails

        Dim con As New SqlConnection(dbcs)
        Dim cmd As SqlCommand = con.CreateCommand()
        cmd.CommandText = "select * from table_user where UserName=@UserName"
        AddParameter(cmd, "@UserName", UserName)
        con.Open()

        Dim dr As SqlDataReader = cmd.ExecuteReader()

        Try
            If dr.HasRows Then
                dr.Read()

                SU.Result = True
                SU.UserName = UserName
                SU.Password = ""

                SU.UserType = dr("UserType")
                SU.Email = dr("Email")
                SU.EmailVerified = dr("EmailVerified")
                SU.EmailVCode = dr("EmailVCode")
                SU.AccountStatus = dr("AccountStatus")

            Else
                SU.Result = False
            End If
        Finally
            dr.Close()
            con.Close()
        End Try
        Return SU
    End Function

    Public Shared Function ChangePassword_User(ByVal UserName As String, ByVal Oldpassword As String, ByVal NewPassword As String, ByVal dbcs As String) As StructureUserDetails
        Dim SU As StructureUserDetails

        ' All three inputs must be non-blank. Or evaluates every Trim, and Trim handles Nothing,
        ' so no input throws here. On success the confirmation text is also placed in
        ' My_Error_message.
        If Trim(UserName) = "" Or Trim(Oldpassword) = "" Or Trim(NewPassword) = "" Then
            SU.Result = False
            SU.My_Error_message = "Please provide UserName, Old Password and new password. All three needed to change password."

        Else
            Dim con As New SqlConnection(dbcs)
            Dim cmd As SqlCommand = con.CreateCommand()
            con.Open()
            cmd.CommandText = "select Password from table_user where UserName=@UserName"
            AddParameter(cmd, "@UserName", UserName)
            ' TryCast yields Nothing for an unknown user or a NULL Password column.
            Dim stored As String = TryCast(cmd.ExecuteScalar(), String)
            cmd.Parameters.Clear()
            cmd.CommandText = "update table_user set password=@NewPassword where (UserName=@UserName) and  (Password=@OldPassword)"
            AddParameter(cmd, "@NewPassword", HasForum.HashPassword(NewPassword))
            AddParameter(cmd, "@UserName", UserName)
            ' The stored hash is matched only when the old password gives it; NULL matches no row.
            cmd.Parameters.AddWithValue("@OldPassword", If(HasForum.VerifyPassword(Oldpassword, stored), CObj(stored), DBNull.Value))
            Dim dr As SqlDataReader = cmd.ExecuteReader()
            ' The update can match only the one user row whose stored hash was verified, so a
            ' wrong old password or an unknown user changes 0 rows and falls through to the Else
            ' branch.
            If dr.RecordsAffected = 1 Then
                SU.Result = True
                SU.My_Error_message = "Password changed."

            Else
                SU.Result = False
                SU.My_Error_message = "Password change failed. Because username or old password doesnot match."

            End If
            dr.Close()
            con.Close()
        End If

        Return SU

    End Function

    ''' <summary>
    ''' Fetches the user through GetDetail_User and compares the codes after trimming, so " 123456"
    ''' matches "123456". My_Error_Num "1" means the code did not match, and "2" means no such user.
    ''' </summary>
    Public Shared Function UserAccountVerify(ByVal Username As String, ByVal Vcode As String, ByVal DBCS As String) As StructureUserDetails
        Dim UA_SU As StructureUserDetails
        Dim SU As New StructureUserDetails

        UA_SU = GetDetail_User(Username, DBCS)

        If UA_SU.Result Then
            If Trim(UA_SU.EmailVCode) = Trim(Vcode) Then
                Dim con As New SqlConnection(DBCS)
                Dim cmd As SqlCommand = con.CreateCommand()
                con.Open()
                ' The two status values are fixed literals, and only the user name is passed as a
                ' parameter.
                cmd.CommandText = "update table_user set EmailVerified='" & "Yes" & "', AccountStatus='" & "Verified" & "' where username=@UserName"
                AddParameter(cmd, "@UserName", Username)
                Dim dr As SqlDataReader = cmd.ExecuteReader()
                dr.Close()
                con.Close()

                ' Copies every fetched field first, so the caller gets the full record, then
                ' overrides the two fields the update changed.
                SU = UA_SU
                SU.EmailVerified = "Yes"
                SU.AccountStatus = "Verified"

                SU.Result = True

            Else
                SU.Result = False
                SU.Sys_Error_Num = " "
                SU.Sys_Error_message = " "
                SU.My_Error_Num = "1"
                SU.My_Error_message = "Code not matched. Try again or You can get new code by mail."

            End If
        Else
            SU.Result = False
            SU.Sys_Error_Num = " "
            SU.Sys_Error_message = " "
            SU.My_Error_Num = "2"
            SU.My_Error_message = "UserName not found."
        End If

        Return SU


    End Function

    ''' <summary>
    ''' Replaces EmailVcode with a new code from GetRandomNumber(100000, 999999), then mails it from
    ''' the Noreply_System account. The code is stored before sending, so even after a failed send
    ''' the earlier code, including the 8-digit one from Create_User, no longer matches in
    ''' UserAccountVerify.
    ''' </summary>
    Public Shared Function SendEmailVerifyMail(ByVal username As String, ByVal Domain As String, ByVal DBCS As String) As HasForum.StructureResult
        Dim SR As HasForum.StructureResult


        Dim SU As StructureUserDetails = GetDetail_User(username, DBCS)
        If Not SU.Result Then
            SR.Result = False
            SR.My_Error_message = "User Info not found."
            SR.My_Error_Num = 1
        Else

            Dim vcode As Integer
            vcode = HasForum.GetRandomNumber(100000, 999999)
            Dim con As New SqlConnection(DBCS)
            Dim cmd As SqlCommand = con.CreateCommand()
            con.Open()
            cmd.CommandText = "update table_user set EmailVcode=@EmailVcode where username=@UserName"
            AddParameter(cmd, "@EmailVcode", CStr(vcode))
            AddParameter(cmd, "@UserName", username)
            Dim dr As SqlDataReader = cmd.ExecuteReader()
            dr.Close()
            con.Close()

            'sending mail now

            Dim EmailAc As MyEmailAccount.StructureEmailAccount = MyEmailAccount.GetDetail_EmailAccount("Noreply_System", DBCS)
            ' When no Noreply_System account is found, no mail is sent and SR keeps its defaults,
            ' so Result is False with no message.
            If EmailAc.Result Then

                Dim smtpc As New SmtpClient(EmailAc.Host)
                smtpc.UseDefaultCredentials = False
                smtpc.Credentials = New NetworkCredential(EmailAc.User, EmailAc.Password)
                smtpc.DeliveryMethod = SmtpDeliveryMethod.Network

                Dim mail As New MailMessage(EmailAc.EmailAddress, SU.Email)

                mail.Subject = "Verify Account For " & Domain

                mail.IsBodyHtml = True

                ' The code is joined into the HTML body as text, wrapped in single quotes.
                mail.Body = "Hi, <br><br> Your Email Verification Code Is '" & vcode & "'. <br><br> Thank You, <Br> " & Domain

                Try
                    smtpc.Send(mail)
                Catch ex As Exception
                    SR.Result = False
                    SR.My_Error_message = "Failed to send email."

                    ' Err.Clear resets the Visual Basic Err object, while the Catch block has
                    ' already handled the exception itself.
                    Err.Clear()
                    Return SR
                End Try

                SR.Result = True

            End If
        End If

        Return SR
    End Function

    ''' <summary>
    ''' Finds an account whose email or user name matches, creates a new password with
    ''' HasForum.NewPassword, and mails the name, password and email to the stored address. Either
    ''' argument alone can identify the account. When several rows match, only the first row
    ''' returned is used.
    ''' </summary>
    Public Shared Function SendAccountRecoveryMail(ByVal UserName As String, ByVal Email As String, ByVal Domain As String, ByVal DBCS As String) As HasForum.StructureResult

        Dim SR As HasForum.StructureResult

        Dim Password As String

        Dim con As New SqlConnection(DBCS)
        Dim cmd As SqlCommand = con.CreateCommand()
        con.Open()
        cmd.CommandText = "select * from table_user where (email=@Email) or (username=@UserName)"
        AddParameter(cmd, "@Email", Email)
        AddParameter(cmd, "@UserName", UserName)
        Dim dr As SqlDataReader = cmd.ExecuteReader()
        If dr.HasRows Then
            dr.Read()
            ' The arguments are overwritten with stored values, so the mail goes to the stored
            ' address and the later update targets the stored name, whichever argument matched.
            UserName = dr("UserName").ToString
            Password = HasForum.NewPassword()
            Email = dr("Email").ToString

        Else
            SR.Result = False
            SR.My_Error_message = "This Email/UserName does not have any account.  Make sure you have provided right information and try again..."
            dr.Close()
            con.Close()
            Return SR
        End If
        dr.Close()
        con.Close()

        'sending mail
        Dim EmailAc As MyEmailAccount.StructureEmailAccount = MyEmailAccount.GetDetail_EmailAccount("Noreply_System", DBCS)
        ' Without a Noreply_System account nothing is mailed and the stored password stays
        ' unchanged, and SR keeps Result False with no message.
        If EmailAc.Result Then

            Dim smtpc As New SmtpClient(EmailAc.Host)
            smtpc.UseDefaultCredentials = False
            smtpc.Credentials = New NetworkCredential(EmailAc.User, EmailAc.Password)
            smtpc.DeliveryMethod = SmtpDeliveryMethod.Network

            Dim mail As New MailMessage(EmailAc.EmailAddress, Email)

            mail.Subject = "Your " & Domain & " Account Recovery Details."

            mail.IsBodyHtml = True

            mail.Body = "Hi, <br><br> Your " & Domain & " User Details are as followed <br>"
            mail.Body = mail.Body & "UserName -" & UserName & ",<br>New Password -" & Password & ", <br><br>"

            mail.Body = mail.Body & "EMail -" & Email & ", <br><br><br>"

            mail.Body = mail.Body & "Thank You, <Br> " & Domain

            Try
                smtpc.Send(mail)
            Catch ex As Exception

                SR.Result = False
                SR.My_Error_message = "Unable to send details email for some system error, Please contact Administrator."

                Err.Clear()
                Return SR
            End Try

            ' The mailed password replaces the stored one only once the mail has gone.
            cmd.Parameters.Clear()
            cmd.CommandText = "update table_user set password=@Password where UserName=@UserName"
            AddParameter(cmd, "@Password", HasForum.HashPassword(Password))
            AddParameter(cmd, "@UserName", UserName)
            ' The connection was closed after the lookup, so it is reopened for this single
            ' update.
            con.Open()
            cmd.ExecuteNonQuery()
            con.Close()

            SR.Result = True

        End If

        Return SR
    End Function


    ''' <summary>
    ''' Result is always True, and the method reports only the follow state between two users. A
    ''' case-insensitive match after trimming, such as "Bob" and " bob ", returns SameUser without
    ''' running any query.
    ''' </summary>
    Public Shared Function Get_UserRelation(ByVal UserName As String, ByVal Relative_Username As String, ByVal dbcs As String) As StructureUserRelation
        Dim SR As StructureUserRelation
        SR.Result = True
        SR.UserName = UserName
        SR.Relative_Username = Relative_Username

        If Trim(UCase(SR.UserName)) = Trim(UCase(SR.Relative_Username)) Then
            SR.Relative_Following_User = False
            SR.User_Following_relative = False
            SR.status = "SameUser"
            Return SR
        End If

        Dim con As New SqlConnection(dbcs)
        Dim cmd As SqlCommand = con.CreateCommand()

        con.Open()

        ' A row with the user in UserName and the relative in followername means the relative
        ' follows the user.
        cmd.CommandText = "select * from table_userFollowers where UserName=@UserName and followername=@RelativeUserName"
        AddParameter(cmd, "@UserName", UserName)
        AddParameter(cmd, "@RelativeUserName", Relative_Username)
        Dim dr As SqlDataReader = cmd.ExecuteReader()

        If dr.HasRows Then
            SR.Relative_Following_User = True
        Else
            SR.Relative_Following_User = False
        End If
        dr.Close()

        cmd.Parameters.Clear()
        ' This is the reversed query: a row with the user in followername under the relative's
        ' UserName means the user follows the relative.
        cmd.CommandText = "select * from table_userFollowers where followername=@UserName and UserName=@RelativeUserName"
        AddParameter(cmd, "@UserName", UserName)
        AddParameter(cmd, "@RelativeUserName", Relative_Username)
        dr = cmd.ExecuteReader()

        If dr.HasRows Then
            SR.User_Following_relative = True
        Else
            SR.User_Following_relative = False
        End If
        dr.Close()
        con.Close()

        ' Both flags set gives Connected, only the relative following gives Follower, only the
        ' user following gives Following, and neither gives NotConnected.
        If SR.Relative_Following_User And SR.User_Following_relative Then
            SR.status = "Connected"
        ElseIf SR.Relative_Following_User And Not SR.User_Following_relative Then
            SR.status = "Follower"
        ElseIf Not SR.Relative_Following_User And SR.User_Following_relative Then
            SR.status = "Following"
        Else
            SR.status = "NotConnected"
        End If


        Return SR
    End Function

End Class
