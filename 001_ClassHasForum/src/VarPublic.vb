''' <summary>
''' Reads and writes three SQL Server tables: the website settings table, the user wall table and
''' the follower table. Every shared function opens its own connection from the connection string it
''' is given, and closes it on its normal path before returning. Results come back in structures
''' whose Result flag reports success, and whose My_Error_message holds a short reason when one is
''' set. Setting updates and inserts also record an activity entry through MyActivity. Wall and
''' follow inserts first call their class's NewId to pick an Id that is not yet in its table.
''' </summary>
Public Class MyWebSettings
    ''' <summary>
    ''' Holds one settings row plus the outcome of the call. Result is True only when the row was
    ''' found or the write matched a row.
    ''' </summary>
    Structure StructureWebSettings
        Dim setting As String
        Dim value As String
        Dim dvalue As String
        Dim Enabled As Boolean
        Dim Drescption As String
        Dim Group As String
        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure
    ''' <summary>
    ''' Holds the seven settings that GetRequired_websettings reads, each as the raw text of its
    ''' value column. Result becomes True only after all seven are found.
    ''' </summary>
    Structure StructureRequiredWebSettings
        Dim SiteName As String
        Dim CaptchaEnabled As String
        Dim ForumCanCreate As String
        Dim TopicCanCreate As String
        Dim TopicReplyCanPost As String
        Dim HomeWelcomeNote As String
        Dim MenuTopVisible As String
        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure
    ''' <summary>
    ''' Looks up one setting by name, trimmed before binding, so " SiteName " matches SiteName.
    ''' Result is False with a message when the connection cannot open, and False without one when
    ''' no row matches. A NULL in value, dvalue or Drescption makes the String assignment throw, and
    ''' the Finally block still closes the reader and the connection.
    ''' </summary>
    Public Shared Function Get_websetting(ByVal setting As String, ByVal DBCS As String) As StructureWebSettings
        Dim result As New StructureWebSettings
        Dim cmd As SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection(DBCS)
        cmd = cnn.CreateCommand
        cmd.CommandText = "SELECT * FROM table_websettings where setting=@setting"
        cmd.Parameters.AddWithValue("@setting", Trim(setting))
        Try
            cnn.Open()
        Catch ex As Exception
            result.Result = False
            result.My_Error_message = "Unable to Open DataBase"
            Return result
        End Try
        ' This ExecuteReader sits outside the Try, so a query error is not caught here and reaches
        ' the caller.
        Dim reader = cmd.ExecuteReader()
        Try
            ' Only the first matching row is read; any other rows with the same name are ignored.
            If reader.HasRows Then
                'Read the row
                reader.Read()

                result.Result = True
                ' The name is echoed as it was passed in, untrimmed, not as it is stored.
                result.setting = setting
                result.value = reader("value")
                result.dvalue = reader("dvalue")
                ' Convert.ToBoolean takes the column's value as Boolean and also accepts text such
                ' as "True"; a NULL here throws.
                result.Enabled = Convert.ToBoolean(reader("Enabled"))
                result.Drescption = reader("Drescption")
            Else
                result.Result = False
            End If
        Finally
            reader.Close()
            cnn.Close()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Get all required webSettings
    ''' </summary>
    ''' <param name="DBCS"></param>
    Public Shared Function GetRequired_websettings(ByVal DBCS As String) As StructureRequiredWebSettings
        ' Reads SiteName, CaptchaEnabled, ForumCanCreate, TopicCanCreate, TopicReplyCanPost,
        ' HomeWelcomeNote and MenuTopVisible in that order, over one connection and one reused
        ' command. It stops at the first setting with no row. For example, a missing
        ' ForumCanCreate returns Result False with SiteName and CaptchaEnabled filled and the rest
        ' Nothing.
        Dim result As New StructureRequiredWebSettings
        Dim cmd As SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection(DBCS)
        cmd = cnn.CreateCommand

        ' The names are literals in the SQL and no parameters are bound, so the command is reused
        ' by changing only CommandText.
        cmd.CommandText = "SELECT * FROM table_websettings where setting='SiteName'"
        Try
            cnn.Open()
        Catch ex As Exception
            result.Result = False
            result.My_Error_message = "Unable to Open DataBase"
            Return result
        End Try
        Dim reader = cmd.ExecuteReader()
        If reader.HasRows Then
            'Read the row
            reader.Read()
            result.SiteName = reader("value")
            ' Each reader is closed before the next ExecuteReader, because without MARS a
            ' connection allows only one open reader. Skipping a Close makes the next query throw.
            reader.Close()
        Else
            ' Unlike an open failure, a missing setting leaves My_Error_message empty.
            result.Result = False
            cnn.Close()
            Return result
        End If
        '*********************************************
        cmd.CommandText = "SELECT * FROM table_websettings where setting='CaptchaEnabled'"
        reader = cmd.ExecuteReader()
        If reader.HasRows Then
            'Read the row
            reader.Read()
            result.CaptchaEnabled = reader("value")
            reader.Close()
        Else
            result.Result = False
            cnn.Close()
            Return result
        End If
        '*********************************************
        cmd.CommandText = "SELECT * FROM table_websettings where setting='ForumCanCreate'"
        reader = cmd.ExecuteReader()
        If reader.HasRows Then
            'Read the row
            reader.Read()
            result.ForumCanCreate = reader("value")
            reader.Close()
        Else
            result.Result = False
            cnn.Close()
            Return result
        End If
        '*********************************************
        cmd.CommandText = "SELECT * FROM table_websettings where setting='TopicCanCreate'"
        reader = cmd.ExecuteReader()
        If reader.HasRows Then
            'Read the row
            reader.Read()
            result.TopicCanCreate = reader("value")
            reader.Close()
        Else
            result.Result = False
            cnn.Close()
            Return result
        End If
        '*********************************************
        cmd.CommandText = "SELECT * FROM table_websettings where setting='TopicReplyCanPost'"
        reader = cmd.ExecuteReader()
        If reader.HasRows Then
            'Read the row
            reader.Read()
            result.TopicReplyCanPost = reader("value")
            reader.Close()
        Else
            result.Result = False
            cnn.Close()
            Return result
        End If
        '*********************************************
        cmd.CommandText = "SELECT * FROM table_websettings where setting='HomeWelcomeNote'"
        reader = cmd.ExecuteReader()
        If reader.HasRows Then
            'Read the row
            reader.Read()
            result.HomeWelcomeNote = reader("value")
            reader.Close()
        Else
            result.Result = False
            cnn.Close()
            Return result
        End If
        '*********************************************
        cmd.CommandText = "SELECT * FROM table_websettings where setting='MenuTopVisible'"
        reader = cmd.ExecuteReader()
        If reader.HasRows Then
            'Read the row
            reader.Read()
            result.MenuTopVisible = reader("value")
            reader.Close()
        Else
            result.Result = False
            cnn.Close()
            Return result
        End If
        '*********************************************
        result.Result = True
        cnn.Close()
        Return result
    End Function
    ''' <summary>
    ''' Returns the number of settings rows as text; for example, 12 rows give "12". An open failure
    ''' is not caught and reaches the caller.
    ''' </summary>
    Public Shared Function Count_Websettings(ByVal dbcs As String) As String
        Dim result As String = Nothing
        Dim cmd As SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection(dbcs)
        cmd = cnn.CreateCommand
        cmd.CommandText = "SELECT Count(*) as settingCount FROM table_websettings "
        cnn.Open()
        Dim reader = cmd.ExecuteReader()
        ' COUNT(*) returns one row even on an empty table, so an empty table gives "0" through
        ' this first branch.
        If reader.HasRows Then
            'Read the row
            reader.Read()
            result = reader("settingCount")
        Else
            result = "0"
        End If
        reader.Close()
        cnn.Close()
        Return result
    End Function
    ''' <summary>
    ''' Overwrites the value column of an existing setting and never inserts a row. Result is True
    ''' when at least one row matched the trimmed name. It is False with "Setting Not Found." when
    ''' none matched, and False with a query message when the update throws. An open failure before
    ''' the Try reaches the caller.
    ''' </summary>
    Public Shared Function Set_websetting(ByVal setting As String, ByVal value As String, ByVal DBCS As String) As StructureWebSettings
        Dim result As New StructureWebSettings
        Dim cmd As SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection(DBCS)
        Dim reader As SqlClient.SqlDataReader
        cmd = cnn.CreateCommand

        cnn.Open()
        cmd.CommandText = "update table_websettings set value=@value  where setting=@setting"
        cmd.Parameters.AddWithValue("@value", value)
        cmd.Parameters.AddWithValue("@setting", Trim(setting))
        Try
            ' The update runs through ExecuteReader. RecordsAffected is read after Close, when the
            ' count is final.
            reader = cmd.ExecuteReader()
            reader.Close()
            If reader.RecordsAffected > 0 Then
                result.Result = True
            Else
                result.Result = False
                result.My_Error_message = "Setting Not Found."
            End If
        Catch ex As Exception
            result.Result = False
            result.My_Error_message = "SqlQuery error, report Site developer."
        End Try
        ' The activity entry below is written after the connection closes, and on every path that
        ' reaches this point, whether or not a row was updated.
        cnn.Close()
        '**********************************************
        MyActivity.Create_Activity(" ", "WebSettingChanged", " ", setting & " Just changed.", DBCS, "Information")
        '**********************************************
        Return result
    End Function
    ''' <summary>
    ''' Follows the same flow as Set_websetting, but writes the Enabled column instead of value.
    ''' </summary>
    Public Shared Function Set_websetting_enabled(ByVal setting As String, ByVal Enabled As Boolean, ByVal DBCS As String) As StructureWebSettings
        Dim result As New StructureWebSettings
        Dim cmd As SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection(DBCS)
        Dim reader As SqlClient.SqlDataReader
        cmd = cnn.CreateCommand

        cnn.Open()
        cmd.CommandText = "update table_websettings set Enabled=@Enabled  where setting=@setting"
        ' Enabled is sent as the text "True" or "False", which SQL Server converts when the column
        ' is bit.
        cmd.Parameters.AddWithValue("@Enabled", Enabled.ToString)
        cmd.Parameters.AddWithValue("@setting", Trim(setting))
        Try
            reader = cmd.ExecuteReader()
            reader.Close()
            If reader.RecordsAffected > 0 Then
                result.Result = True
            Else
                result.Result = False
                result.My_Error_message = "Setting Not Found."
            End If
        Catch ex As Exception
            result.Result = False
            result.My_Error_message = "SqlQuery error, report Site developer."
        End Try
        cnn.Close()
        '************************************
        MyActivity.Create_Activity(" ", "WebSettingChanged", " ", setting & " Just changed.", DBCS, "Information")
        '************************************
        Return result
    End Function
    ''' <summary>
    ''' Insert a new website setting (creating a new parent row)
    ''' </summary>
    ''' <param name="setting"></param>
    ''' <param name="value"></param>
    ''' <param name="DBCS"></param>
    ''' <returns>StructurewebSettings</returns>
    Public Shared Function Insert_websetting(ByVal setting As String, ByVal value As String, ByVal DBCS As String) As StructureWebSettings
        ' Adds a new settings row. A failed insert is caught and gives Result False with a query
        ' message, while an open failure reaches the caller. Enabled and Drescption are not
        ' written, so a new row gets whatever the table assigns them.
        Dim result As New StructureWebSettings
        Dim cmd As SqlClient.SqlCommand
        Dim cnn As New SqlClient.SqlConnection(DBCS)
        Dim reader As SqlClient.SqlDataReader
        cmd = cnn.CreateCommand

        cnn.Open()
        cmd.CommandText = "insert into table_websettings (setting, value, Dvalue) values(@setting, @value, @Dvalue)"
        cmd.Parameters.AddWithValue("@setting", setting)
        cmd.Parameters.AddWithValue("@value", value)
        ' Dvalue is bound to the same argument as value, so a fresh row starts with value and
        ' dvalue equal.
        cmd.Parameters.AddWithValue("@Dvalue", value)
        Try
            reader = cmd.ExecuteReader()
            reader.Close()


            result.Result = True
        Catch ex As Exception
            result.Result = False
            result.My_Error_message = "SqlQuery error, report Site developer."
        End Try
        ' The activity entry after this line is logged even when the insert failed.
        cnn.Close()
        '**********************************************
        MyActivity.Create_Activity(" ", "WebSettingcreated", " ", setting & " Just Created by Installation.", DBCS, "Information")
        '**********************************************
        Return result
    End Function

End Class
Public Class MyUserWall
    ''' <summary>
    ''' Set_wallDetails stores the type by its number, from Text 0 to ImageWithText 3.
    ''' </summary>
    Enum UserWallTypeEnum
        [Text]
        TextWithHeading
        Image
        ImageWithText
    End Enum
    ''' <summary>
    ''' Set_wallDetails takes visibility as plain text, so a caller may store either a name or its
    ''' number, from EveryOne 0 to OnlyMe 4.
    ''' </summary>
    Enum UserWallVisibleToEnum
        EveryOne
        SiteMembers
        Connected
        Followers
        OnlyMe
    End Enum
    Structure StructureUserWall
        Dim Id As String
        ''' <summary>
        ''' Holds the numeric text written by Set_wallDetails, such as "1" for TextWithHeading, not
        ''' the enum name.
        ''' </summary>
        Dim walltype As String
        Dim heading As String
        Dim body As String
        Dim targetURL As String
        Dim ImageID As String
        Dim UserName As String
        Dim VisibleTo As UserWallVisibleToEnum
        Dim PostDate As DateTime
        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure

    ''' <summary>
    ''' Draws a number from HasForum.GetRandomNumber with the bounds 10000 and 99999. While that Id
    ''' already exists in the wall table, it calls itself for a fresh draw, then returns the first
    ''' unused Id as text. Each retry opens another connection before the current one closes.
    ''' </summary>
    Public Shared Function NewId(DBCS As String) As String
        Dim Random As String = HasForum.GetRandomNumber(10000, 99999)
        Dim cnn As New SqlClient.SqlConnection(DBCS)
        Dim cmd As SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader
        cmd = cnn.CreateCommand
        cmd.CommandText = "SELECT * FROM table_UserWall where Id=@Id"
        cmd.Parameters.AddWithValue("@Id", Trim(Random))
        cnn.Open()
        dr = cmd.ExecuteReader
        If dr.HasRows Then Random = NewId(DBCS)
        dr.Close()
        cnn.Close()
        Return Random
    End Function
    ''' <summary>
    ''' Loads one wall post by Id; a null id is bound as empty text. Only the first row is read, and
    ''' a NULL in any text column makes its String assignment throw, after which the Finally block
    ''' still closes the reader and the connection.
    ''' </summary>
    Public Shared Function Get_wallDetails(ByVal id As String, ByVal dbcs As String) As StructureUserWall
        Dim result As New StructureUserWall
        Dim cnn As New SqlClient.SqlConnection(dbcs)
        Dim cmd As SqlClient.SqlCommand
        cmd = cnn.CreateCommand
        cmd.CommandText = "select * from table_userWall where id=@id"
        cmd.Parameters.AddWithValue("@id", If(id, ""))
        cnn.Open()
        Dim reader = cmd.ExecuteReader()
        Try
            If reader.HasRows Then
                'Read the row
                reader.Read()
                result.Id = reader("Id")
                result.walltype = reader("walltype")
                result.heading = reader("heading")
                result.body = reader("body")
                result.targetURL = reader("targetURL")
                result.ImageID = reader("ImageID")
                result.UserName = reader("UserName")
                ' The parse ignores case and also accepts a number, so "followers" and "3" both
                ' give Followers; an empty or unknown value reads as EveryOne.
                [Enum].TryParse(reader("VisibleTo"), True, result.VisibleTo)
                result.Result = True
            Else
                result.Result = False
            End If
        Finally
            reader.Close()
            cnn.Close()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Inserts a new wall post under a fresh Id from NewId. result.Id carries that Id whether or
    ''' not the insert succeeds, so only Result tells which happened. Null text arguments are stored
    ''' as empty strings.
    ''' </summary>
    Public Shared Function Set_wallDetails(ByVal walltype As UserWallTypeEnum, ByVal heading As String, ByVal body As String, ByVal targeturl As String, ByVal imageid As String, ByVal username As String, ByVal visibleTo As String, ByVal dbcs As String) As StructureUserWall
        Dim result As New StructureUserWall
        Dim cnn As SqlClient.SqlConnection
        Dim cmd As SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader


        result.Id = NewId(dbcs)
        cnn = New SqlClient.SqlConnection(dbcs)
        cmd = cnn.CreateCommand
        cnn.Open()
        cmd.CommandText = "insert into table_userWall (id, WallType, Heading, Body, TargetURL, ImageId, UserName, VisibleTo, PostDate) values(@id, @WallType, @Heading, @Body, @TargetURL, @ImageId, @UserName, @VisibleTo, @PostDate)"
        cmd.Parameters.AddWithValue("@id", If(result.Id, ""))
        ' CInt followed by CStr stores the enum's number, so ImageWithText goes in as "3".
        cmd.Parameters.AddWithValue("@WallType", CStr(CInt(walltype)))
        cmd.Parameters.AddWithValue("@Heading", If(heading, ""))
        cmd.Parameters.AddWithValue("@Body", If(body, ""))
        cmd.Parameters.AddWithValue("@TargetURL", If(targeturl, ""))
        cmd.Parameters.AddWithValue("@ImageId", If(imageid, ""))
        cmd.Parameters.AddWithValue("@UserName", If(username, ""))
        cmd.Parameters.AddWithValue("@VisibleTo", If(visibleTo, ""))
        ' PostDate comes from HasForum.GetServerGateTime and is sent as yyyy-MM-ddTHH:mm:ss text.
        ' The unquoted T is not a format specifier, so it is copied literally between the date and
        ' the time.
        cmd.Parameters.AddWithValue("@PostDate", HasForum.GetServerGateTime(dbcs).ToString("yyyy-MM-ddTHH:mm:ss"))
        Try
            dr = cmd.ExecuteReader()
            dr.Close()
            result.Result = True
        Catch ex As Exception
            ' No error message is set; only Result reports the failure.
            result.Result = False
        End Try
        cnn.Close()
        Return result
    End Function
End Class
''' <summary>
''' Each follower row pairs a followed UserName with a FollowerName under its own Id.
''' </summary>
Public Class MyUserFollow
    Structure StructureUserFollow
        Dim Id As String
        Dim UserName As String
        Dim FollowerName As String
        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure
    ''' <summary>
    ''' Uses the same retry-until-unused Id scheme as MyUserWall.NewId, but checks against the
    ''' follower table.
    ''' </summary>
    Public Shared Function NewId(DBCS As String) As String
        Dim Random As String = HasForum.GetRandomNumber(10000, 99999)
        Dim cnn As New SqlClient.SqlConnection(DBCS)
        Dim cmd As SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader
        cmd = cnn.CreateCommand
        cmd.CommandText = "SELECT * FROM table_UserFollowers where Id=@Id"
        cmd.Parameters.AddWithValue("@Id", Trim(Random))
        cnn.Open()
        dr = cmd.ExecuteReader
        If dr.HasRows Then Random = NewId(DBCS)
        dr.Close()
        cnn.Close()
        Return Random
    End Function
    ''' <summary>
    ''' Inserts a follow row without first checking Follow_Status, so calling it twice for the same
    ''' pair stores two rows unless the table rejects the second. The names are echoed into the
    ''' result only when the insert succeeds.
    ''' </summary>
    Public Shared Function Follow_User(ByVal UserName As String, ByVal FollowerName As String, ByVal dbcs As String) As StructureUserFollow
        Dim result As New StructureUserFollow
        Dim cnn As SqlClient.SqlConnection
        Dim cmd As SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader


        result.Id = NewId(dbcs)
        cnn = New SqlClient.SqlConnection(dbcs)
        cmd = cnn.CreateCommand
        cmd.CommandText = "insert into table_userFollowers (id, UserName, FollowerName) values(@id, @UserName, @FollowerName)"
        cmd.Parameters.AddWithValue("@id", If(result.Id, ""))
        cmd.Parameters.AddWithValue("@UserName", If(UserName, ""))
        cmd.Parameters.AddWithValue("@FollowerName", If(FollowerName, ""))
        cnn.Open()
        Try
            dr = cmd.ExecuteReader()
            result.Result = True
            result.UserName = UserName
            result.FollowerName = FollowerName
            dr.Close()
        Catch ex As Exception
            result.Result = False
        End Try
        cnn.Close()
        Return result
    End Function
    ''' <summary>
    ''' Deletes every row for the pair, so any duplicates left by Follow_User are removed together.
    ''' Result is True whenever the delete runs, including when no row matched, and result.Id stays
    ''' Nothing.
    ''' </summary>
    Public Shared Function UNFollow_User(ByVal UserName As String, ByVal FollowerName As String, ByVal dbcs As String) As StructureUserFollow

        Dim cnn As SqlClient.SqlConnection
        Dim cmd As SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader
        Dim result As New StructureUserFollow

        cnn = New SqlClient.SqlConnection(dbcs)
        cmd = cnn.CreateCommand
        cmd.CommandText = "delete from table_userFollowers where UserName=@UserName and FollowerName=@FollowerName"
        cmd.Parameters.AddWithValue("@UserName", If(UserName, ""))
        cmd.Parameters.AddWithValue("@FollowerName", If(FollowerName, ""))
        cnn.Open()
        Try
            dr = cmd.ExecuteReader()
            result.Result = True
            result.UserName = UserName
            result.FollowerName = FollowerName
            dr.Close()
        Catch ex As Exception
            result.Result = False
        End Try
        cnn.Close()
        Return result
    End Function
    ''' <summary>
    ''' Reports whether FollowerName follows UserName. On a match, Result is True with the first
    ''' matching row's Id and names; otherwise Result is False. Open and query failures are not
    ''' caught here.
    ''' </summary>
    Public Shared Function Follow_Status(ByVal UserName As String, ByVal FollowerName As String, ByVal dbcs As String) As StructureUserFollow
        Dim result As New StructureUserFollow
        Dim cnn As SqlClient.SqlConnection
        Dim cmd As SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader

        cnn = New SqlClient.SqlConnection(dbcs)
        cmd = cnn.CreateCommand
        cmd.CommandText = "select * from table_userFollowers where UserName=@UserName and FollowerName=@FollowerName"
        cmd.Parameters.AddWithValue("@UserName", If(UserName, ""))
        cmd.Parameters.AddWithValue("@FollowerName", If(FollowerName, ""))
        cnn.Open()
        dr = cmd.ExecuteReader()
        If dr.HasRows Then
            'Exist as follower
            dr.Read()
            result.Id = dr("Id")
            result.UserName = dr("UserName")
            result.FollowerName = dr("FollowerName")
            result.Result = True
        Else
            'Not follower
            result.Result = False
        End If
        dr.Close()
        cnn.Close()
        Return result
    End Function

End Class
