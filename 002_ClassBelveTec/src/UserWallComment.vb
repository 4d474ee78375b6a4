' Adds comments to wall posts in Table_UserWallComment. UserWallCommentPost_Add takes a fresh
' random id from NewUserWallCommentId, then inserts the comment with the wall id, the user id and
' the current local time, and reports the outcome in a StructureUserWallComment.
Imports System.Data.SqlClient
Public Class UserWallComment

    ''' <summary>
    ''' Same retry as UserWall.NewUserWallId, but it returns a Long and has no Try, so a failed
    ''' query reaches the caller. While a recursive retry runs, this call's reader and connection
    ''' stay open.
    ''' </summary>
    Public Shared Function NewUserWallCommentId(ByVal dbcs As String) As Long
        Dim value As Long
        value = BelveTec.GetRandomNumber(10000000, 99999999)
        'check value uniqnesss
        Dim DBConnection As New SqlConnection(dbcs)
        Dim DBCommand As SqlCommand = DBConnection.CreateCommand
        DBConnection.Open()
        DBCommand.CommandText = "SELECT * FROM Table_UserWallComment where WallCommentId=@WallCommentId"
        DBCommand.Parameters.AddWithValue("@WallCommentId", Trim(value))
        Dim DBReader As SqlDataReader = DBCommand.ExecuteReader
        If DBReader.HasRows = True Then
            value = NewUserWallCommentId(dbcs)
        End If
        DBReader.Close()
        DBConnection.Close()
        Return (value)
    End Function

    ''' <summary>
    ''' UserWallCommentPost_Add sets only Result and the two message fields; the comment fields keep
    ''' their defaults.
    ''' </summary>
    Structure StructureUserWallComment
        Dim WallCommentId As Long
        Dim WallId As Long
        Dim Comment As String
        Dim UserID As Long
        Dim PostDate As DateTime
        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure


    ''' <summary>
    ''' Id generation runs before the Try, so its errors throw rather than yield Result False. The
    ''' new comment id is not returned to the caller.
    ''' </summary>
    Public Shared Function UserWallCommentPost_Add(ByVal Comment As String, ByVal userid As Long, ByVal WallID As Long, ByVal dbcs As String) As StructureUserWallComment

        Dim MyReturnValue As New StructureUserWallComment

        Dim WallCommentId As Long = NewUserWallCommentId(dbcs)

        Dim DBConnection As New SqlConnection(dbcs)
        Dim DBCommand As SqlCommand = DBConnection.CreateCommand

        Try

            DBConnection.Open()
            DBCommand.CommandText = "insert into Table_UserWallComment (WallCommentId, WallId, Comment, userid, PostDate) values(@WallCommentId, @WallId, @Comment, @userid, @PostDate)"
            DBCommand.Parameters.AddWithValue("@WallCommentId", CStr(WallCommentId))
            DBCommand.Parameters.AddWithValue("@WallId", CStr(WallID))
            DBCommand.Parameters.AddWithValue("@Comment", Comment)
            DBCommand.Parameters.AddWithValue("@userid", CStr(userid))
            DBCommand.Parameters.AddWithValue("@PostDate", Now.ToString("yyyy-MM-ddTHH:mm:ss"))
            Dim DBReader As SqlDataReader = DBCommand.ExecuteReader
            DBReader.Close()
            DBConnection.Close()

            MyReturnValue.Result = True
            MyReturnValue.My_Error_message = "Comment added successfully."
            Return (MyReturnValue)

        Catch ex As Exception

            MyReturnValue.Result = False
            MyReturnValue.My_Error_message = "Failed to add comment."
            MyReturnValue.Sys_Error_message = ex.Message
            DBConnection.Close()

            Return MyReturnValue

        End Try

    End Function

End Class
