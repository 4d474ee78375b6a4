' Keeps wall posts in Table_UserWall, opening and closing one SqlConnection per call. UserWall_Add
' first gets an id from NewUserWallId, which draws values from BelveTec.GetRandomNumber(10000000,
' 99999999) until one is not already in the table, and then inserts the post. The featured and
' delete methods work on rows that already exist. The wall methods return a StructureUserWall, but
' only UserWall_Add and UserWall_DeleteAll catch database errors into its Result and message
' fields; the others let exceptions reach the caller.
Imports System.Data.SqlClient
Public Class UserWall

    ''' <summary>
    ''' Each retry is a recursive call made while this call's reader and connection are still open,
    ''' so a run of collisions holds several connections at once. The check and the caller's insert
    ''' are separate commands, so the id is not reserved between them.
    ''' </summary>
    Public Shared Function NewUserWallId(ByVal dbcs As String) As String
        Dim value As String
        value = BelveTec.GetRandomNumber(10000000, 99999999)
        'check value uniqnesss
        Dim DBConnection As New SqlConnection(dbcs)
        Dim DBCommand As SqlCommand = DBConnection.CreateCommand
        DBCommand.CommandText = "SELECT * FROM Table_UserWall where wallId=@wallId"
        ' Trim turns the candidate into text, the same form UserWall_Add later sends as @wallId.
        DBCommand.Parameters.AddWithValue("@wallId", Trim(value))
        DBConnection.Open()
        Dim DBReader As SqlDataReader = DBCommand.ExecuteReader
        Try
            If DBReader.HasRows = True Then
                value = NewUserWallId(dbcs)
            End If
        Finally
            DBReader.Close()
            DBConnection.Close()
        End Try
        Return (value)
    End Function

    ''' <summary>
    ''' Saved by name, not by number: MediaView goes into Preview_Type as the text "MediaView".
    ''' </summary>
    Enum PreviewTypeEnum
        None = 0
        MediaView = 1 ' on facebook put video and look into it
        ImageView = 2 ' once click on image pop up will come
    End Enum

    ''' <summary>
    ''' The methods in this class set nothing beyond Result and the message fields, so the post
    ''' fields keep their default values.
    ''' </summary>
    Structure StructureUserWall
        Dim WallId As Long
        Dim Heading As String
        Dim message As String
        Dim ImageId As Long
        Dim PostDate As DateTime
        Dim UserID As Long
        Dim Status As String

        Dim Wall_UserId As Long
        Dim Wall_BlogId As Long
        Dim Wall_ImageID As Long

        Dim Preview_Heading As String
        Dim Preview_TargetURL As String
        Dim Preview_BodyText As String
        Dim Preview_Type As PreviewTypeEnum

        ''' <summary>
        ''' Defaults to False, so a structure that no method filled reads as a failure.
        ''' </summary>
        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure

    ''' <summary>
    ''' NewUserWallId runs before the Try, so a failure while choosing the id throws instead of
    ''' returning Result False. The preview arguments default to a single space, and If(x, "")
    ''' replaces only Nothing. The new wall id is not handed back; the caller gets only the status.
    ''' </summary>
    Public Shared Function UserWall_Add(ByVal Heading As String, ByVal Message As String, ByVal ImageId As Long, ByVal UserId As Long, ByVal Wall_UserID As Long, ByVal Wall_blogID As Long, ByVal Wall_ImageID As Long, ByVal Status As String, ByVal dbcs As String, Optional ByVal PreviewType As PreviewTypeEnum = PreviewTypeEnum.None, Optional ByVal Preview_Heading As String = " ", Optional ByVal Preview_TargetURL As String = " ", Optional ByVal Preview_BodyText As String = " ") As StructureUserWall

        Dim TempReturn As New StructureUserWall

        Dim WallId As String = NewUserWallId(dbcs)

        Dim DBConnection As New SqlConnection(dbcs)
        Dim DBCommand As SqlCommand = DBConnection.CreateCommand

        Try

            DBConnection.Open()
            DBCommand.CommandText = "insert into Table_UserWall (wallId, heading, message, postdate, Imageid, userid, Wall_UserID, Wall_BlogID, wall_imageID,  status, Preview_Type, Preview_Heading, Preview_TargetURL, Preview_BodyText) values(@wallId, @heading, @message, @postdate, @Imageid, @userid, @Wall_UserID, @Wall_BlogID, @wall_imageID, 'Visible', @Preview_Type, @Preview_Heading, @Preview_TargetURL, @Preview_BodyText)"
            DBCommand.Parameters.AddWithValue("@wallId", WallId)
            DBCommand.Parameters.AddWithValue("@heading", Heading)
            DBCommand.Parameters.AddWithValue("@message", Message)
            ' Local server time as text, with the T copied literally between the date and the
            ' time.
            DBCommand.Parameters.AddWithValue("@postdate", Now.ToString("yyyy-MM-ddTHH:mm:ss"))
            ' Ids go in as text through CStr, e.g. 1234 as "1234".
            DBCommand.Parameters.AddWithValue("@Imageid", CStr(ImageId))
            DBCommand.Parameters.AddWithValue("@userid", CStr(UserId))
            DBCommand.Parameters.AddWithValue("@Wall_UserID", CStr(Wall_UserID))
            DBCommand.Parameters.AddWithValue("@Wall_BlogID", CStr(Wall_blogID))
            DBCommand.Parameters.AddWithValue("@wall_imageID", CStr(Wall_ImageID))
            DBCommand.Parameters.AddWithValue("@Preview_Type", PreviewType.ToString)
            DBCommand.Parameters.AddWithValue("@Preview_Heading", If(Preview_Heading, ""))
            DBCommand.Parameters.AddWithValue("@Preview_TargetURL", If(Preview_TargetURL, ""))
            DBCommand.Parameters.AddWithValue("@Preview_BodyText", If(Preview_BodyText, ""))

            ' An insert yields no rows, so the reader is closed straight away; reaching the next
            ' lines means the row was written.
            Dim DBReader As SqlDataReader = DBCommand.ExecuteReader

            DBReader.Close()
            DBConnection.Close()

            TempReturn.Result = True
            TempReturn.My_Error_message = "Successfully Posted."

            Return TempReturn

        Catch ex As Exception

            ' Any error after the id was chosen ends here, with Result False and the exception
            ' text; Close does no harm even if Open never succeeded.
            TempReturn.Result = False
            TempReturn.My_Error_message = "Failed to Post."
            TempReturn.Sys_Error_message = ex.Message
            DBConnection.Close()
            Return TempReturn

        End Try

    End Function

    ''' <summary>
    ''' Nothing is caught, so connection and SQL errors reach the caller. The returned structure
    ''' is always the default one, with Result False. Featured is stored as the text "True" or
    ''' "False".
    ''' </summary>
    Public Shared Function UserWall_Set_Fetured(ByVal WallID As Long, ByVal featured As Boolean, ByVal DBCS As String) As StructureUserWall

        Dim TempReturn As StructureUserWall
        Dim DBConnection As New Data.SqlClient.SqlConnection(DBCS)
        Dim DBCommand As Data.SqlClient.SqlCommand = DBConnection.CreateCommand
        DBConnection.Open()
        DBCommand.CommandText = "update table_UserWall set Featured=@Featured where (WallID=@WallID)"
        DBCommand.Parameters.AddWithValue("@Featured", featured.ToString)
        ' Trim converts the Long to its decimal text, e.g. 5012 to "5012".
        DBCommand.Parameters.AddWithValue("@WallID", Trim(WallID))
        Try
            Dim DBReader As Data.SqlClient.SqlDataReader = DBCommand.ExecuteReader
            DBReader.Close()
        Finally
            DBConnection.Close()
        End Try
        Return TempReturn

    End Function

    ''' <summary>
    ''' Removes only rows that match all five ids together, and a zero argument is matched as "0",
    ''' not as "any". Result is True even when nothing matched, because deleting zero rows raises no
    ''' error.
    ''' </summary>
    Public Shared Function UserWall_DeleteAll(ByVal Wall_WorkGroupID As Long, ByVal Wall_ForumBoardID As Long, ByVal Wall_ForumId As Long, ByVal Wall_BlogBoardID As Long, ByVal Wall_BlogId As Long, ByVal dbcs As String) As StructureUserWall

        Dim TempReturn As New StructureUserWall

        Dim DBConnection As New SqlConnection(dbcs)
        Dim DBCommand As SqlCommand = DBConnection.CreateCommand
        Try
            DBConnection.Open()
            DBCommand.CommandText = "delete from Table_UserWall where Wall_WorkGroupID=@Wall_WorkGroupID and Wall_ForumBoardID=@Wall_ForumBoardID and Wall_ForumId=@Wall_ForumId and Wall_BlogBoardID=@Wall_BlogBoardID and Wall_BlogId=@Wall_BlogId"
            DBCommand.Parameters.AddWithValue("@Wall_WorkGroupID", CStr(Wall_WorkGroupID))
            DBCommand.Parameters.AddWithValue("@Wall_ForumBoardID", CStr(Wall_ForumBoardID))
            DBCommand.Parameters.AddWithValue("@Wall_ForumId", CStr(Wall_ForumId))
            DBCommand.Parameters.AddWithValue("@Wall_BlogBoardID", CStr(Wall_BlogBoardID))
            DBCommand.Parameters.AddWithValue("@Wall_BlogId", CStr(Wall_BlogId))
            Dim DBReader As SqlDataReader = DBCommand.ExecuteReader
            ' Rows affected are not read, so the caller cannot tell how many rows were removed.
            DBReader.Close()
            DBConnection.Close()

            TempReturn.Result = True
            TempReturn.My_Error_message = "Successfully delete."

            Return (TempReturn)

        Catch ex As Exception

            TempReturn.Result = False
            TempReturn.My_Error_message = "Failed to delete."
            TempReturn.Sys_Error_message = ex.Message
            DBConnection.Close()
            Return TempReturn

        End Try

    End Function

    ''' <summary>
    ''' Nothing is caught, so errors reach the caller. Deleting an id that does not exist is not
    ''' an error. The default structure is returned either way.
    ''' </summary>
    Public Shared Function UserWall_Delete(ByVal WallID As Long, ByVal DBCS As String) As StructureUserWall
        Dim TempReturn As StructureUserWall

        Dim DBConnection As New Data.SqlClient.SqlConnection(DBCS)
        Dim DBCommand As Data.SqlClient.SqlCommand = DBConnection.CreateCommand
        DBConnection.Open()
        DBCommand.CommandText = "delete FROM table_UserWall where (WallID=@WallID)"
        DBCommand.Parameters.AddWithValue("@WallID", Trim(WallID))
        Try
            Dim DBReader As Data.SqlClient.SqlDataReader = DBCommand.ExecuteReader
            DBReader.Close()
        Finally
            DBConnection.Close()
        End Try
        Return TempReturn
    End Function

End Class
