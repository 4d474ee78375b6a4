Imports System.Data.SqlClient
Imports System.Net.Mail
''' <summary>
''' Every method here is Shared. Each database method builds a new SqlConnection from the dbcs
''' string it is given, opens it around its queries and closes it before returning, so no connection
''' or user state is kept between calls.
''' </summary>
Public Class User

    ''' <summary>
    ''' A single record carries both the user's data and the outcome of the call that filled it.
    ''' Members declared with Dim in a Structure are Public. A fresh instance has Result False and
    ''' every other field at its default, so callers should test Result before reading anything
    ''' else.
    ''' </summary>
    Public Structure StructureUser


        Dim UserID As Int64
        Dim UserName As String
        Dim RoutUserName As String
        Dim UserType As UserType
        Dim Password As String
        Dim Email As String
        ''' <summary>
        ''' This holds the column's text, such as "Yes", and not the EmailVerified enum.
        ''' SignIn_SocialUser compares it in lower case with "no".
        ''' </summary>
        Dim EmailVerified As String
        ''' <summary>
        ''' This is the code written once at account creation. User_EmailVerifY matches it as text,
        ''' and SendEmailVerificationMail mails it.
        ''' </summary>
        Dim EmailVCode As Int64
        Dim AccountStatus As AccountStatus
        Dim JoinDate As DateTime
        Dim LastLogInDate As DateTime
        ''' <summary>
        ''' Stored as text. SignIn_SocialUser compares it with 0 to decide whether to write an
        ''' incoming ID.
        ''' </summary>
        Dim Facebook_ID As String
        Dim Twitter_ID As String
        ''' <summary>
        ''' The detail lookups fill this and also UserImage.ImageId from the same column, so the two
        ''' hold the same number.
        ''' </summary>
        Dim Imageid As Int64
        Dim UserImage As Image.StructureImage
        Dim BannerImage As Image.StructureImage
        ''' <summary>
        ''' Result True means the operation succeeded. My_Error_message still carries user-facing
        ''' text on some successes, for example "Password changed.", while Sys_Error_message holds
        ''' the exception message when a database call throws.
        ''' </summary>
        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String

    End Structure

    ''' <summary>
    ''' These names are stored in the UserType column as text through ToString. They are read back
    ''' with a case-insensitive Enum.Parse, and AdminUserExist matches the literal 'Administrator',
    ''' so renaming a member would stop existing rows from parsing.
    ''' </summary>
    Public Enum UserType
        Guest
        Member
        Moderator
        Administrator
    End Enum

    ''' <summary>
    ''' This is stored by name in the same way as UserType. User_EmailVerifY writes Verified, and
    ''' the lookups parse the column back with Enum.Parse.
    ''' </summary>
    Public Enum AccountStatus
        Unverified
        Verified
        Suspended

    End Enum

    Public Enum EmailVerified
        No
        Yes
    End Enum

    ''' <summary>
    ''' The method draws a random number between 10000000 and 99999999 and checks whether Table_user
    ''' already holds it as a UserID. It returns the number as a string once it is unused.
    ''' </summary>
    Public Shared Function NewUserID(ByVal dbcs As String) As String
        Dim NewId As String
        NewId = BelveTec.GetRandomNumber(10000000, 99999999)
        Dim cn As New SqlClient.SqlConnection(dbcs)
        Dim cmd As SqlClient.SqlCommand
        cmd = cn.CreateCommand
        cmd.CommandText = "SELECT * FROM Table_user where UserID='" & Trim(NewId) & "'"
        Dim dr As SqlClient.SqlDataReader
        cn.Open()
        dr = cmd.ExecuteReader
        ' When the ID is taken, a recursive call draws again and its result replaces NewId. The
        ' recursion stops at the first number with no matching row.
        If dr.HasRows Then
            NewId = NewUserID(dbcs)

        End If
        ' The reader and connection here close only after any recursive call has returned, so each
        ' level of retry keeps its own connection open until the levels unwind.
        dr.Close()
        cn.Close()
        Return NewId
    End Function

    ''' <summary>
    ''' A route name passes only if it is 6 to 20 characters long, contains none of the listed
    ''' characters or a space, and no Table_user row already has it. For example, "john doe" fails
    ''' on the space, and "abc" fails on length before any query runs.
    ''' </summary>
    Public Shared Function ValidRoutUsername(ByVal RoutUsername As String, ByVal dbcs As String) As BelveTec.StructureResult
        Dim u As BelveTec.StructureResult
        u = New BelveTec.StructureResult
        u.Result = True
        ' Len of Nothing is 0, so a Nothing name fails here. Length is measured on the untrimmed
        ' text.
        If Len(RoutUsername) > 20 Or Len(RoutUsername) < 6 Then
            u.Result = False
            u.My_Error_message = "Name must be 6 to 20 character lenth."
        Else
            Dim letter As String
            ' Mid is 1-based, so pos runs from 1 to the length and reads one character at a time.
            For pos As Integer = 1 To Len(RoutUsername)
                letter = Mid(RoutUsername, pos, 1)
                If letter = "'" Or letter = "/" Or letter = "\" Or letter = ":" Or letter = "!" Or letter = "@" Or letter = "#" Or letter = "%" Or letter = "~" Or letter = "|" Or letter = "&" Or letter = "<" Or letter = ">" Or letter = "=" Or letter = " " Then
                    u.Result = False
                    u.My_Error_message = "Name must not contain special character or blank space."
                    ' The method returns at the first forbidden character, which skips the
                    ' database uniqueness query.
                    Return u
                End If
            Next
            Dim cn As New SqlClient.SqlConnection(dbcs)
            Dim cmd As SqlClient.SqlCommand
            cmd = cn.CreateCommand
            cmd.CommandText = "SELECT * FROM Table_user where RoutUsername=@RoutUsername"
            ' Spaces are already rejected above, so Trim leaves the value unchanged here.
            cmd.Parameters.AddWithValue("@RoutUsername", Trim(RoutUsername))
            Dim dr As SqlClient.SqlDataReader
            cn.Open()
            dr = cmd.ExecuteReader
            ' Any row with this name counts, including the caller's own row, so a name already
            ' held by anyone reports a duplicate.
            If dr.HasRows Then
                dr.Close()
                cn.Close()
                u.Result = False
                u.My_Error_message = "It must be unique. Duplicate exist."
            Else
                dr.Close()
                cn.Close()

            End If
        End If
        Return u
    End Function

    ''' <summary>
    ''' This applies the same length range and forbidden-character set as ValidRoutUsername, except
    ''' that spaces are allowed and there is no database check. Length is taken after trimming: "
    ''' Ann  " trims to 3 and fails. A Nothing name throws at UserName.Trim.
    ''' </summary>
    Public Shared Function ValidUsername(ByVal UserName As String) As BelveTec.StructureResult
        Dim u As BelveTec.StructureResult
        u = New BelveTec.StructureResult
        u.Result = True
        If Len(UserName.Trim) > 20 Or Len(UserName.Trim) < 6 Then
            u.Result = False
            u.My_Error_message = "Name must be 6 to 20 character lenth."
        Else
            Dim letter As String
            For pos As Integer = 1 To Len(UserName)
                letter = Mid(UserName, pos, 1)
                If letter = "'" Or letter = "/" Or letter = "\" Or letter = ":" Or letter = "!" Or letter = "@" Or letter = "#" Or letter = "%" Or letter = "~" Or letter = "|" Or letter = "&" Or letter = "<" Or letter = ">" Or letter = "=" Then
                    u.Result = False
                    u.My_Error_message = "Name must not contain special character."
                    ' Leaving the loop keeps the first error and Result False, and the method
                    ' returns without scanning further.
                    Exit For
                End If
            Next
        End If
        Return u

    End Function

    ''' <summary>
    ''' The checks run in order: username rules, a non-blank email, then no existing account with
    ''' that email. Only then is a route name derived and the row inserted. The UserID is drawn
    ''' before validation, so it is consumed even when a check fails. On success the returned record
    ''' has the ID, names, type and email filled.
    ''' </summary>
    Public Shared Function Create_User(ByVal UserName As String, ByVal Password As String, ByVal UserType As UserType, ByVal Email As String, ByVal dbcs As String) As StructureUser

        Dim u As StructureUser
        Dim NewId As String
        'Newuserid
        NewId = NewUserID(dbcs)

        'Valid username
        Dim s As BelveTec.StructureResult
        ' A failed username check ends creation here with its message, before any email lookup.
        s = ValidUsername(UserName)
        If s.Result = False Then
            u.Result = False
            u.My_Error_message = s.My_Error_message
        Else
            ' Trim of Nothing gives "", so a missing email is treated the same as a blank one.
            If Trim(Email) = "" Then
                u.Result = False
                u.My_Error_message = "Need a valid email to create account."
            Else
                ' An email already on any account blocks creation. The existing record is not
                ' returned to the caller.
                If UserEmailExist(Email, dbcs).Result = True Then
                    u.Result = False
                    u.My_Error_message = "Account exist with this email. If you forget password, you can recover it by Email."
                Else
                    ' The route name is the trimmed username with spaces turned into underscores:
                    ' "John Smith" becomes "John_Smith".
                    Dim RoutUserName As String = UserName.Trim.Replace(" ", "_")
                    ' ValidUsername has already applied the same length and character rules to the
                    ' trimmed name, and spaces are now underscores, so only an existing duplicate
                    ' can send this to the fallback. In that case the 8-digit UserID becomes the
                    ' route name.
                    If ValidRoutUsername(RoutUserName, dbcs).Result = False Then
                        RoutUserName = NewId

                    End If
                    Dim cn As New SqlClient.SqlConnection(dbcs)
                    Dim cmd As SqlClient.SqlCommand
                    cmd = cn.CreateCommand
                    ' The type is stored by its enum name, and a fresh random 8-digit verification
                    ' code is written. JoinDate and LastLogInDate get the same local time as
                    ' yyyy-MM-ddTHH:mm:ss. EmailVerified and AccountStatus are not given, so the
                    ' table supplies them.
                    cmd.CommandText = "insert into table_user (UserID, UserName, Routusername, Password, UserType, Email, EmailVcode, JoinDate, LastLogInDate) values('" & NewId & "', @UserName, @RoutUserName, @Password,'" & UserType.ToString & "', @Email, '" & BelveTec.GetRandomNumber(10000000, 99999999) & "', '" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "', '" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "')"
                    cmd.Parameters.AddWithValue("@UserName", UserName)
                    cmd.Parameters.AddWithValue("@RoutUserName", RoutUserName)
                    ' A Nothing password is hashed as the empty string. Only the hash is stored.
                    cmd.Parameters.AddWithValue("@Password", BelveTec.HashPassword(If(Password, "")))
                    cmd.Parameters.AddWithValue("@Email", Email)
                    Dim dr As SqlClient.SqlDataReader
                    Try
                        cn.Open()
                        ' The insert runs through ExecuteReader. The success fields below are set
                        ' only if it did not throw.
                        dr = cmd.ExecuteReader
                        u.Result = True
                        u.UserID = NewId
                        u.UserName = UserName
                        u.RoutUserName = RoutUserName
                        u.UserType = UserType
                        u.Email = Email
                        dr.Close()
                        cn.Close()
                    Catch ex As Exception
                        u.Result = False
                        u.My_Error_message = "Failed to create user account."
                        u.Sys_Error_message = ex.Message
                        cn.Close()
                    End Try
                End If
            End If
        End If
        Return u
    End Function

    ''' <summary>
    ''' When the email already has an account, the method returns that record, marks the email
    ''' verified and stores social IDs. Otherwise it creates a verified Member account with a
    ''' generated password. In both cases the caller gets back a StructureUser whose Result reflects
    ''' the lookup or the insert.
    ''' </summary>
    Public Shared Function SignIn_SocialUser(ByVal Email As String, ByVal UserName As String, ByVal Facebook_ID As String, ByVal Twitter_ID As String, ByVal dbcs As String) As StructureUser

        Dim u As New StructureUser
        Dim chk As StructureUser
        chk = UserEmailExist(Email, dbcs)
        If chk.Result = True Then
            u = chk
            ' The record's own code is passed, so the update's Email and code conditions match the
            ' row just read. The returned copy is set to "Yes" without checking the update's
            ' result.
            If chk.EmailVerified.ToLower = "no" Then
                User_EmailVerifY(chk.Email, chk.EmailVCode, dbcs)
                u.EmailVerified = "Yes"

            End If


            ' chk comes from UserEmailExist, which does not fill Facebook_ID or Twitter_ID, so the
            ' left-hand test reads the field's default. The row is matched by email, the same key
            ' used for the lookup. The returned u does not carry the new ID.
            If chk.Facebook_ID = 0 And Facebook_ID <> 0 Then
                Dim cn1 As New SqlClient.SqlConnection(dbcs)
                Dim cmd1 As SqlClient.SqlCommand
                cmd1 = cn1.CreateCommand
                cmd1.CommandText = "Update table_user set Facebook_ID=@Facebook_ID where email=@Email"
                cmd1.Parameters.AddWithValue("@Facebook_ID", Facebook_ID)
                cmd1.Parameters.AddWithValue("@Email", If(Email, ""))
                Dim dr1 As SqlClient.SqlDataReader
                cn1.Open()
                dr1 = cmd1.ExecuteReader()
                dr1.Close()
                cn1.Close()
            End If

            ' This follows the same rule and the same email key as the Facebook update above, but
            ' for the Twitter ID column.
            If chk.Twitter_ID = 0 And Twitter_ID <> 0 Then
                Dim cn1 As New SqlClient.SqlConnection(dbcs)
                Dim cmd1 As SqlClient.SqlCommand
                cmd1 = cn1.CreateCommand
                cmd1.CommandText = "Update table_user set Twitter_ID=@Twitter_ID where email=@Email"
                cmd1.Parameters.AddWithValue("@Twitter_ID", Twitter_ID)
                cmd1.Parameters.AddWithValue("@Email", If(Email, ""))
                Dim dr1 As SqlClient.SqlDataReader
                cn1.Open()
                dr1 = cmd1.ExecuteReader()
                dr1.Close()
                cn1.Close()
            End If
        Else
            'Create account with email

            Dim NewId As String = NewUserID(dbcs)
            ' No ValidUsername check runs here. A name that is too short or long, contains a
            ' listed character, or is a duplicate falls back to the numeric ID: "Jo" gets a route
            ' name such as the new 8-digit UserID. A Nothing UserName throws at Trim.
            Dim RoutUserName As String = UserName.Trim.Replace(" ", "_")
            Dim s As BelveTec.StructureResult
            s = ValidRoutUsername(RoutUserName, dbcs)

            If s.Result = False Then
                RoutUserName = NewId
            End If
            Dim cn As New SqlClient.SqlConnection(dbcs)
            Dim cmd As SqlClient.SqlCommand
            cmd = cn.CreateCommand
            ' Unlike Create_User, this insert marks the email 'Yes' immediately and always uses
            ' Member. It also writes both social IDs. AccountStatus is left to the table.
            cmd.CommandText = "insert into table_user (UserID, UserName, Routusername, Password, UserType, Email, EmailVerified, EmailVcode, JoinDate, LastLogInDate, Facebook_ID, Twitter_ID) values('" & NewId & "', @UserName, @RoutUserName, @Password,'" & UserType.Member.ToString & "', @Email, 'Yes', '" & BelveTec.GetRandomNumber(10000000, 99999999) & "', '" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "', '" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "', @Facebook_ID, @Twitter_ID)"
            cmd.Parameters.AddWithValue("@UserName", UserName)
            cmd.Parameters.AddWithValue("@RoutUserName", RoutUserName)
            ' The generated plain password is neither kept nor returned. SendPasswordRecoveryMail
            ' is the way shown here to give the user a known password.
            cmd.Parameters.AddWithValue("@Password", BelveTec.HashPassword(BelveTec.NewPassword()))
            cmd.Parameters.AddWithValue("@Email", If(Email, ""))
            ' Nothing social IDs are stored as empty strings.
            cmd.Parameters.AddWithValue("@Facebook_ID", If(Facebook_ID, ""))
            cmd.Parameters.AddWithValue("@Twitter_ID", If(Twitter_ID, ""))
            Dim dr As SqlClient.SqlDataReader
            Try
                cn.Open()
                dr = cmd.ExecuteReader
                u.Result = True
                u.UserID = NewId
                u.UserName = UserName
                u.RoutUserName = RoutUserName
                u.UserType = UserType.Member
                u.Email = Email
                ' This is set only on the returned structure. The insert above writes no Imageid,
                ' so the row's value is whatever the table supplies.
                u.Imageid = "11111111"
                dr.Close()

            Catch ex As Exception
                u.Result = False
                u.My_Error_message = "Failed to create user account."
                u.Sys_Error_message = ex.Message
            End Try
            ' The close sits after the Try, so it runs on both the success and the failure path.
            cn.Close()
        End If
        Return u

    End Function

    ''' <summary>
    ''' The method finds the row by email, checks the given password against the stored hash, and on
    ''' a match fills the user's core fields. AccountStatus is returned for the caller to act on;
    ''' this method does not test it.
    ''' </summary>
    Public Shared Function SignIn_User(ByVal Email As String, ByVal password As String, ByVal dbcs As String) As StructureUser
        Dim u As New StructureUser
        Dim cn As New SqlClient.SqlConnection(dbcs)
        Dim cmd As SqlClient.SqlCommand
        cmd = cn.CreateCommand
        cmd.CommandText = "select * from table_user where email=@Email"
        cmd.Parameters.AddWithValue("@Email", If(Email, ""))
        Dim dr As SqlClient.SqlDataReader
        cn.Open()
        dr = cmd.ExecuteReader
        Try
            ' AndAlso skips VerifyPassword when there is no row. TryCast turns a NULL password
            ' column into Nothing. Only the first row is read if several share the email.
            If dr.Read() AndAlso BelveTec.VerifyPassword(password, TryCast(dr("Password"), String)) Then
                u.Result = True
                u.UserID = dr("UserID")
                u.UserName = dr("UserName")
                u.RoutUserName = dr("RoutUserName")

                ' This is the caller's plain password as typed, not the stored hash.
                u.Password = password
                ' The parse ignores case. A stored name that is not an enum member throws
                ' ArgumentException, which propagates after the Finally has closed the reader and
                ' connection.
                u.UserType = [Enum].Parse(GetType(UserType), dr("UserType"), True)
                u.Email = dr("Email")
                u.EmailVerified = dr("EmailVerified")
                u.AccountStatus = [Enum].Parse(GetType(AccountStatus), dr("AccountStatus"), True)

            Else
                u.Result = False
                u.My_Error_message = "Failed to login, Given email and password not matched."

            End If
        Finally
            ' The Finally covers only the read and field mapping. Failures in cn.Open or
            ' ExecuteReader, above the Try, leave the connection to the caller's exception path.
            dr.Close()
            cn.Close()
        End Try
        Return u
    End Function

    ''' <summary>
    ''' A profile image is joined through ImageID and a banner image through BannerImageID, both as
    ''' left joins. A missing image gives a NULL file name, which ToString turns into "".
    ''' </summary>
    Public Shared Function UserDetail_UserID(ByVal UserID As String, ByVal dbcs As String) As StructureUser
        Dim u As New StructureUser

        Dim cn As New SqlClient.SqlConnection(dbcs)
        Dim cmd As SqlClient.SqlCommand
        cmd = cn.CreateCommand

        cmd.CommandText = "select TU.UserID, TU.UserName, TU.RoutUserName, TU.UserType, TU.Email, TU.EmailVerified, TU.EmailVCode, TU.AccountStatus, TU.Imageid, TUI.imagefilename as UserProfilepicFileName, TUBI.imagefilename as userBannerPicFileName"


        cmd.CommandText = cmd.CommandText & " from table_user TU"

        cmd.CommandText = cmd.CommandText & " left JOIN table_image TUI ON TU.ImageID=TUI.ImageID "
        cmd.CommandText = cmd.CommandText & " left JOIN table_image TUBI ON TU.BannerImageID=TUBI.ImageID"


        cmd.CommandText = cmd.CommandText & " where TU.UserID=@UserID"
        cmd.Parameters.AddWithValue("@UserID", If(UserID, ""))
        Dim dr As SqlClient.SqlDataReader
        cn.Open()
        dr = cmd.ExecuteReader
        If dr.HasRows Then
            dr.Read()
            u.Result = True
            ' The UserID is copied from the argument rather than from the row.
            u.UserID = UserID
            u.UserName = dr("UserName")
            u.RoutUserName = dr("RoutUserName")
            u.Password = ""
            u.UserType = [Enum].Parse(GetType(UserType), dr("UserType"), True)
            u.Email = dr("Email")
            u.EmailVerified = dr("EmailVerified")
            u.EmailVCode = dr("EmailVCode")
            u.AccountStatus = [Enum].Parse(GetType(AccountStatus), dr("AccountStatus"), True)
            ' A NULL Imageid cannot convert to Int64 and throws here.
            u.Imageid = dr("Imageid")
            u.UserImage.ImageId = dr("Imageid")
            u.UserImage.ImageFileName = dr("UserProfilepicFileName").ToString
            ' Only the banner file name is filled; BannerImage.ImageId keeps its default.
            u.BannerImage.ImageFileName = dr("userBannerPicFileName").ToString
        Else
            u.Result = False
        End If

        dr.Close()
        cn.Close()

        Return u
    End Function

    ''' <summary>
    ''' This runs the same joined query as UserDetail_UserID but keys it on RoutUserName, and it
    ''' takes UserID from the row. If several rows match, only the first is read.
    ''' </summary>
    Public Shared Function UserDetail_RoutUserName(ByVal RoutUserName As String, ByVal dbcs As String) As StructureUser
        Dim u As New StructureUser

        Dim cn As New SqlClient.SqlConnection(dbcs)
        Dim cmd As SqlClient.SqlCommand
        cmd = cn.CreateCommand

        cmd.CommandText = "select TU.UserID, TU.UserName, TU.RoutUserName, TU.UserType, TU.Email, TU.EmailVerified, TU.EmailVCode, TU.AccountStatus, TU.Imageid, TUI.imagefilename as UserProfilepicFileName, TUBI.imagefilename as userBannerPicFileName"

        cmd.CommandText = cmd.CommandText & " from table_user TU"

        cmd.CommandText = cmd.CommandText & " left JOIN table_image TUI ON TU.ImageID=TUI.ImageID "
        cmd.CommandText = cmd.CommandText & " left JOIN table_image TUBI ON TU.BannerImageID=TUBI.ImageID"


        cmd.CommandText = cmd.CommandText & " where TU.RoutUserName=@RoutUserName"
        cmd.Parameters.AddWithValue("@RoutUserName", If(RoutUserName, ""))
        Dim dr As SqlClient.SqlDataReader
        cn.Open()
        dr = cmd.ExecuteReader
        If dr.HasRows Then
            dr.Read()
            u.Result = True
            u.UserID = dr("UserID")
            u.UserName = dr("UserName")
            u.RoutUserName = dr("RoutUserName")
            u.Password = ""
            u.UserType = [Enum].Parse(GetType(UserType), dr("UserType"), True)
            u.Email = dr("Email")
            u.EmailVerified = dr("EmailVerified")
            u.EmailVCode = dr("EmailVCode")
            u.AccountStatus = [Enum].Parse(GetType(AccountStatus), dr("AccountStatus"), True)
            u.Imageid = dr("Imageid")
            u.UserImage.ImageId = dr("Imageid")
            u.UserImage.ImageFileName = dr("UserProfilepicFileName").ToString
            u.BannerImage.ImageFileName = dr("userBannerPicFileName").ToString
        Else
            u.Result = False

        End If
        dr.Close()
        cn.Close()

        Return u
    End Function

    ''' <summary>
    ''' The method stamps LastLogInDate with the current local time for the given UserID. It returns
    ''' an empty record, so Result is always False and callers cannot tell whether a row matched.
    ''' </summary>
    Public Shared Function UserlogedinEntry(ByVal UserId As String, ByVal dbcs As String) As StructureUser
        Dim u As New StructureUser
        Dim cn1 As New SqlClient.SqlConnection(dbcs)
        Dim cmd1 As SqlClient.SqlCommand
        cmd1 = cn1.CreateCommand
        cmd1.CommandText = "update table_user set lastLogInDate='" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "' where userid=@UserId"
        cmd1.Parameters.AddWithValue("@UserId", If(UserId, ""))
        Dim dr1 As SqlClient.SqlDataReader
        cn1.Open()
        dr1 = cmd1.ExecuteReader()
        dr1.Close()
        cn1.Close()
        Return u
    End Function

    ''' <summary>
    ''' On a match, the first row's core identity, type, verification and status fields are returned
    ''' with Result True, and Password is blanked. Create_User uses this as its duplicate-email
    ''' test, and SignIn_SocialUser uses it to load an existing account. Social IDs, dates and
    ''' images are not read.
    ''' </summary>
    Public Shared Function UserEmailExist(ByVal email As String, ByVal dbcs As String) As StructureUser
        Dim u As New StructureUser
        Dim cn As New SqlClient.SqlConnection(dbcs)
        Dim cmd As SqlClient.SqlCommand
        cmd = cn.CreateCommand
        cmd.CommandText = "select * from table_user where email=@Email"
        cmd.Parameters.AddWithValue("@Email", If(email, ""))
        Dim dr As SqlClient.SqlDataReader
        cn.Open()
        dr = cmd.ExecuteReader
        If dr.HasRows Then
            dr.Read()
            u.Result = True
            u.UserID = dr("UserID")
            u.UserName = dr("UserName")
            u.RoutUserName = dr("RoutUserName")

            u.Password = ""
            u.UserType = [Enum].Parse(GetType(UserType), dr("UserType"), True)
            u.Email = dr("Email")
            u.EmailVerified = dr("EmailVerified")
            u.EmailVCode = dr("EmailVcode")
            u.AccountStatus = [Enum].Parse(GetType(AccountStatus), dr("AccountStatus"), True)
            u.Imageid = dr("Imageid")
        Else
            u.Result = False

        End If
        dr.Close()
        cn.Close()

        Return u
    End Function

    Public Shared Function User_ChangePassword(ByVal UserID As String, ByVal Oldpassword As String, ByVal NewPassword As String, ByVal dbcs As String) As StructureUser
        Dim u As New StructureUser
        ' Trim of Nothing gives "", so a missing argument counts as blank and no query runs.
        If Trim(UserID) = "" Or Trim(Oldpassword) = "" Or Trim(NewPassword) = "" Then
            u.Result = False
            u.My_Error_message = "Please provide UserID, Old Password and new password. All three needed to change password."
        Else
            Dim cn As New SqlClient.SqlConnection(dbcs)
            Dim cmd As SqlClient.SqlCommand
            cmd = cn.CreateCommand
            cn.Open()
            cmd.CommandText = "select Password from table_user where UserID=@UserID"
            cmd.Parameters.AddWithValue("@UserID", UserID)
            ' TryCast yields Nothing when there is no row or the column is NULL. VerifyPassword
            ' then receives Nothing as the stored value.
            Dim stored As String = TryCast(cmd.ExecuteScalar(), String)
            ' The same command object is reused, so the earlier @UserID must be cleared before the
            ' update adds its own parameters.
            cmd.Parameters.Clear()
            cmd.CommandText = "update table_user set password=@NewPassword where (UserID=@UserID) and  (Password=@OldPassword)"
            cmd.Parameters.AddWithValue("@NewPassword", BelveTec.HashPassword(NewPassword))
            cmd.Parameters.AddWithValue("@UserID", UserID)
            ' The stored hash is matched only when the old password gives it; NULL matches no row.
            cmd.Parameters.AddWithValue("@OldPassword", If(BelveTec.VerifyPassword(Oldpassword, stored), CObj(stored), DBNull.Value))
            Dim dr As SqlClient.SqlDataReader
            dr = cmd.ExecuteReader
            ' Zero rows means an unknown UserID or a wrong old password. The password is also
            ' matched in the WHERE clause, so a stored password changed between the read and the
            ' update also gives zero.
            If dr.RecordsAffected = 1 Then
                u.Result = True
                u.My_Error_message = "Password changed."

            Else
                u.Result = False
                u.My_Error_message = "Password change failed. Because username or old password doesnot match."

            End If
            dr.Close()
            cn.Close()
        End If
        Return u
    End Function

    Public Shared Function User_EmailVerifY(ByVal Email As String, ByVal EmailVcode As Int64, ByVal dbcs As String) As StructureUser
        Dim u As New StructureUser
        ' Trim of an Int64 converts it to text, for example 0 becomes "0", which is never blank.
        ' Only a blank or Nothing email triggers this message.
        If Trim(Email) = "" Or Trim(EmailVcode) = "" Then
            u.Result = False
            u.My_Error_message = "Please provide both Email and Verification Code."
        Else
            Dim cn As New SqlClient.SqlConnection(dbcs)
            Dim cmd As SqlClient.SqlCommand
            cmd = cn.CreateCommand
            cmd.CommandText = "update table_user set EmailVerified='Yes', AccountStatus='" & AccountStatus.Verified.ToString & "' where (Email=@Email) and  (EmailVcode=@EmailVcode)"
            cmd.Parameters.AddWithValue("@Email", Email)
            ' The code is sent as text, for example 48213977 becomes "48213977", to match the
            ' EmailVcode column.
            cmd.Parameters.AddWithValue("@EmailVcode", CStr(EmailVcode))
            Dim dr As SqlClient.SqlDataReader
            cn.Open()
            dr = cmd.ExecuteReader
            ' Both the email and the code must match the same row. A row that is already verified
            ' still matches, so verifying again reports success.
            If dr.RecordsAffected = 1 Then
                u.Result = True
                u.My_Error_message = "Email verified."

            Else
                u.Result = False
                u.My_Error_message = "Email verification failed."

            End If
            dr.Close()
            cn.Close()
        End If
        Return u
    End Function

    ''' <summary>
    ''' The Double is formatted into the SQL text with the current culture's ToString. Only the
    ''' Imageid column changes, and exactly one affected row counts as success.
    ''' </summary>
    Public Shared Function User_AddImageId(ByVal userid As String, ByVal Imageid As Double, ByVal dbcs As String) As StructureUser
        Dim u As New StructureUser
        Dim cn As New SqlClient.SqlConnection(dbcs)
        Dim cmd As SqlClient.SqlCommand
        cmd = cn.CreateCommand
        cmd.CommandText = "update table_user set Imageid='" & Imageid & "' where (UserID=@UserID)"
        cmd.Parameters.AddWithValue("@UserID", If(userid, ""))
        Dim dr As SqlClient.SqlDataReader
        cn.Open()
        dr = cmd.ExecuteReader
        If dr.RecordsAffected = 1 Then
            u.Result = True
            u.My_Error_message = "Author Id is created for user.."
        Else
            u.Result = False
            u.My_Error_message = "Failed to create Author Id for user."
        End If
        dr.Close()
        cn.Close()
        Return u

    End Function

    ''' <summary>
    ''' BannerImageID is the column the detail lookups join to table_image to get the banner file
    ''' name. As with User_AddImageId, exactly one matched row counts as success.
    ''' </summary>
    Public Shared Function User_AddBannerImageId(ByVal userid As String, ByVal BannerImageID As Double, ByVal dbcs As String) As StructureUser
        Dim u As New StructureUser
        Dim cn As New SqlClient.SqlConnection(dbcs)
        Dim cmd As SqlClient.SqlCommand
        cmd = cn.CreateCommand
        cmd.CommandText = "update table_user set BannerImageID='" & BannerImageID & "' where (UserID=@UserID)"
        cmd.Parameters.AddWithValue("@UserID", If(userid, ""))
        Dim dr As SqlClient.SqlDataReader
        cn.Open()
        dr = cmd.ExecuteReader
        If dr.RecordsAffected = 1 Then
            u.Result = True
            u.My_Error_message = "Banner Image Added.."
        Else
            u.Result = False
            u.My_Error_message = "Failed Add Banner Image."
        End If
        dr.Close()
        cn.Close()
        Return u

    End Function

    ''' <summary>
    ''' The query matches the literal 'Administrator', which is what UserType.Administrator.ToString
    ''' writes in Create_User and User_ChangeUserType. The method returns True when at least one
    ''' such row exists.
    ''' </summary>
    Public Shared Function AdminUserExist(ByVal dbcs As String) As Boolean
        Dim AdminExist As Boolean = False
        Dim cn As New SqlClient.SqlConnection(dbcs)
        Dim cmd As SqlClient.SqlCommand
        cmd = cn.CreateCommand
        cmd.CommandText = "select * from table_user where UserType='Administrator'"
        Dim dr As SqlClient.SqlDataReader
        cn.Open()
        dr = cmd.ExecuteReader
        If dr.HasRows Then
            AdminExist = True
        Else
            AdminExist = False
        End If
        dr.Close()
        cn.Close()
        Return AdminExist
    End Function

    Public Shared Function User_ChangeUserType(ByVal userid As String, ByVal userType As UserType, ByVal dbcs As String) As StructureUser
        Dim u As New StructureUser
        Dim cn As New SqlClient.SqlConnection(dbcs)
        Dim cmd As SqlClient.SqlCommand
        cmd = cn.CreateCommand
        ' The enum name written here is the spelling the lookups later parse back
        ' case-insensitively.
        cmd.CommandText = "update table_user set userType='" & userType.ToString & "' where (UserID=@UserID)"
        cmd.Parameters.AddWithValue("@UserID", If(userid, ""))
        Dim dr As SqlClient.SqlDataReader
        cn.Open()
        dr = cmd.ExecuteReader
        If dr.RecordsAffected = 1 Then
            u.Result = True
            u.My_Error_message = "UserType changed to " & userType.ToString
        Else
            u.Result = False
            u.My_Error_message = "Failed to change UserType."
        End If
        dr.Close()
        cn.Close()
        Return u
    End Function

    ''' <summary>
    ''' The parameter named AccountStatus shadows the enum type inside this method, so
    ''' AccountStatus.ToString below gives the passed value's name.
    ''' </summary>
    Public Shared Function User_ChangeAccountStatus(ByVal userid As String, ByVal AccountStatus As AccountStatus, ByVal dbcs As String) As StructureUser
        Dim u As New StructureUser
        Dim cn As New SqlClient.SqlConnection(dbcs)
        Dim cmd As SqlClient.SqlCommand
        cmd = cn.CreateCommand
        cmd.CommandText = "update table_user set AccountStatus='" & AccountStatus.ToString & "' where (UserID=@UserID)"
        cmd.Parameters.AddWithValue("@UserID", If(userid, ""))
        Dim dr As SqlClient.SqlDataReader
        cn.Open()
        dr = cmd.ExecuteReader
        If dr.RecordsAffected = 1 Then
            u.Result = True
            u.My_Error_message = "AccountStatus Changed to " & AccountStatus.ToString
        Else
            u.Result = False
            u.My_Error_message = "Failed to change AccountStatus ."
        End If
        dr.Close()
        cn.Close()
        Return u
    End Function

    ''' <summary>
    ''' The method looks up the email, generates a new password, mails it over SMTP using the
    ''' service account in ServiceEmailDetails, and then stores its hash. f is never constructed
    ''' with New, so it starts at its defaults with Result False.
    ''' </summary>
    Public Shared Function SendPasswordRecoveryMail(ByVal Email As String, ByVal ServiceEmailDetails As Email.StructureEmail, ByVal DBCS As String) As BelveTec.StructureResult
        Dim f As BelveTec.StructureResult
        Dim password As String
        Dim cn As New SqlClient.SqlConnection(DBCS)
        Dim cmd As SqlClient.SqlCommand = cn.CreateCommand
        cn.Open()
        cmd.CommandText = "select * from table_user where (email=@Email)"
        cmd.Parameters.AddWithValue("@Email", If(Email, ""))
        Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
        If dr.HasRows Then
            dr.Read()
            password = BelveTec.NewPassword()
            ' The stored spelling of the address replaces the caller's. The mail recipient and the
            ' later update both use that exact value.
            Email = dr("Email").ToString()
        Else
            f.Result = False
            f.My_Error_message = "This Email is not associate with any account.  Make sure you have provided right information and try again..."
            dr.Close()
            cn.Close()
            Return f
        End If
        dr.Close()
        cn.Close()
        ' Host and port come from ServiceEmailDetails. Default credentials are turned off so that
        ' the given user name and password authenticate.
        Dim client As New System.Net.Mail.SmtpClient(ServiceEmailDetails.Host, ServiceEmailDetails.Port)
        client.UseDefaultCredentials = False
        client.Credentials = New System.Net.NetworkCredential(ServiceEmailDetails.UserName, ServiceEmailDetails.Password)
        client.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
        Dim mail As MailMessage = New MailMessage(ServiceEmailDetails.Email, Email)

        mail.Subject = "Dalvelin Account Recovery Details."
        mail.IsBodyHtml = True
        mail.Body = "Hi, <br/><br/> Your Dalvelin account details are as followed.. <br/><br/>"
        mail.Body = mail.Body & "EMail - " & Email & " <br/>"
        mail.Body = mail.Body & "New Password - " & password & " <br/><br/><br/>"
        mail.Body = mail.Body & "Regards, <Br>Dalvelin Support "
        Try
            client.Send(mail)
        Catch exception As Exception
            f.Result = False
            f.My_Error_message = "Unable to send details email for some system error, Please contact website Administrator."
            Return f
        End Try
        ' The mailed password replaces the stored one only once the mail has gone.
        cmd.Parameters.Clear()
        cmd.CommandText = "update table_user set password=@Password where (email=@Email)"
        cmd.Parameters.AddWithValue("@Password", BelveTec.HashPassword(password))
        cmd.Parameters.AddWithValue("@Email", Email)
        ' The connection closed after the lookup is reopened here for the update.
        cn.Open()
        ' The affected-row count is not checked, and Result is set to True whenever the update
        ' does not throw.
        cmd.ExecuteNonQuery()
        cn.Close()
        f.Result = True
        f.My_Error_message = "New password sent to registered email. <br />Please check your email inbox or spam folder."
        Return f
    End Function

    ''' <summary>
    ''' The method reads the stored verification code for the email and mails it, together with a
    ''' link that carries the email and the code. It writes nothing to the database. Like the
    ''' recovery mail, f starts at its defaults.
    ''' </summary>
    Public Shared Function SendEmailVerificationMail(ByVal Email As String, ByVal ServiceEmailDetails As Email.StructureEmail, ByVal DBCS As String) As BelveTec.StructureResult
        Dim f As BelveTec.StructureResult
        Dim EmailVCode As String
        Dim cn As New SqlClient.SqlConnection(DBCS)
        Dim cmd As SqlClient.SqlCommand = cn.CreateCommand
        cn.Open()
        cmd.CommandText = "select * from table_user where (email=@Email)"
        cmd.Parameters.AddWithValue("@Email", If(Email, ""))
        Dim dr As SqlClient.SqlDataReader = cmd.ExecuteReader()
        If dr.HasRows Then
            dr.Read()
            ' A NULL code becomes "" through ToString, and the mail then shows an empty code.
            EmailVCode = dr("emailVcode").ToString()
            Email = dr("Email").ToString()
        Else
            f.Result = False
            f.My_Error_message = "This Email does not have any account.  Make sure you have provided right information and try again..."
            dr.Close()
            cn.Close()
            Return f
        End If
        dr.Close()
        cn.Close()
        ' The Try covers building the client and message as well as sending, so bad mail settings
        ' also return this failure result instead of throwing.
        Try
            Dim client As New System.Net.Mail.SmtpClient(ServiceEmailDetails.Host, ServiceEmailDetails.Port)
            client.UseDefaultCredentials = False
            client.Credentials = New System.Net.NetworkCredential(ServiceEmailDetails.UserName, ServiceEmailDetails.Password)
            client.DeliveryMethod = System.Net.Mail.SmtpDeliveryMethod.Network
            Dim mail As MailMessage = New MailMessage(ServiceEmailDetails.Email, Email)
            mail.Subject = "Dalvelin.example Email verification code."
            mail.IsBodyHtml = True
            mail.Body = "Hi, <br/><br/> Your Dalvelin.example email verification code is as followed <br/><br/>"
            mail.Body = mail.Body & "EMail - " & Email & "<br/>"
            mail.Body = mail.Body & "Verification Code - " & EmailVCode & " <br/><br/>"
            mail.Body = mail.Body & "You can also verify your email just clicking following link. <br/>"
            ' The email is URL-encoded because addresses can contain characters such as + that
            ' break a query string. The code is digits and goes in unencoded. These two values are
            ' the inputs User_EmailVerifY needs.
            mail.Body = mail.Body & "<a href='http://dalvelin.example/user/verifyEmail.aspx?email=" & System.Web.HttpUtility.UrlEncode(Email) & "&Vcode=" & EmailVCode & "'>Verify My Email</a> <br/><br/><br/>"
            mail.Body = mail.Body & "Regards, <Br/> Dalvelin.example Support"
            client.Send(mail)
        Catch exception As Exception
            f.Result = False
            f.My_Error_message = "Unable to send details email for some system error, Please contact Administrator."
            Return f
        End Try
        f.Result = True
        f.My_Error_message = "Email verification code is sent to registered email. Please check your email inbox or spam folder."
        Return f
    End Function

End Class
