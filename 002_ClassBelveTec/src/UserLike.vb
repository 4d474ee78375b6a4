' Records a user's like or dislike on a wall post or wall comment as one row in Table_Userlike.
' UserLike_Add rejects user ids of 2 or below before touching the database. It then draws a random
' id through NewUserLikeId, which retries until the id is absent from the table, and inserts the
' row stamped with the current time. The outcome comes back in the Result flag and message fields
' of StructureUserLike.
Imports System.Data.SqlClient

Public Class UserLike
    ''' <summary>
    ''' Written to the IsLike column as the member name, e.g. "IsDisLike".
    ''' </summary>
    Enum IsLikeEnum
        IsLike
        IsDisLike
    End Enum

    Public Structure StructureUserLike
        Dim LikeId As Int64
        Dim UserId As Int64
        Dim IsLike As IsLikeEnum
        Dim Vote As Int64
        Dim WallID As Int64
        Dim WallCommentID As Int64
        Dim PostDate As DateTime

        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure

    ''' <summary>
    ''' The dbcs parameter has no declared type, so it arrives as Object. Otherwise this is the same
    ''' check-and-retry against LikeId: an existing id triggers a recursive call for a new
    ''' candidate.
    ''' </summary>
    Public Shared Function NewUserLikeId(ByVal dbcs) As String
        Dim intRnd As String
        intRnd = GetRandomNumber(10000000, 99999999)    'userids

        Dim Sqlca As New SqlClient.SqlConnection(dbcs)
        Dim Cmd As SqlClient.SqlCommand = Sqlca.CreateCommand


        Cmd.CommandText = "SELECT * FROM Table_Userlike where LikeId='" & Trim(intRnd) & "'"
        Sqlca.Open()
        Dim Rs As SqlClient.SqlDataReader
        Rs = Cmd.ExecuteReader()

        If Rs.HasRows = True Then
            intRnd = NewUserLikeId(dbcs)   ' has already generated in DB
        End If

        Rs.Close()
        Sqlca.Close()
        Return intRnd
    End Function
    Public Shared Function UserLike_Add(ByVal userid As Int64, ByVal IsLike As IsLikeEnum, ByVal vote As Int64, ByVal wallid As Int64, ByVal WallCommentID As Int64, ByVal dbcs As String) As StructureUserLike
        Dim strReturn As New StructureUserLike

        ' Ids of 2 and below return before any database work, so no like id is drawn; e.g. userid
        ' 2 gets Result False with the sign-in message, while userid 3 goes on.
        If userid <= 2 Then
            strReturn.Result = False
            strReturn.My_Error_message = "Please signin to use this function."
            Return strReturn
        End If

        Dim LikeId As String
        LikeId = NewUserLikeId(dbcs)

        Dim Sqlca As New SqlClient.SqlConnection(dbcs)
        Dim Cmd As SqlClient.SqlCommand = Sqlca.CreateCommand

        Try
            Sqlca.Open()
            ' Every value, numbers included, is quoted in the SQL text, and IsLike is written as
            ' its enum name. Both wallid and WallCommentID are always stored, and the post date is
            ' local time in yyyy-MM-ddTHH:mm:ss form.
            Cmd.CommandText = "insert into Table_Userlike (likeId, userid, IsLike, vote, wallid, wallcommentid, postdate) values('" & LikeId & "', '" & userid & "', '" & IsLike.ToString & "', '" & vote & _
            "', '" & wallid & "', '" & WallCommentID & "', '" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "')"
            Dim Rs As SqlClient.SqlDataReader
            Rs = Cmd.ExecuteReader

            Rs.Close()
            Sqlca.Close()

            strReturn.Result = True
            strReturn.My_Error_message = "Successfully liked."
        Catch ex As Exception
            strReturn.Result = False
            strReturn.My_Error_message = "Failed to like."
            strReturn.Sys_Error_message = ex.Message
            Sqlca.Close()
        End Try
        Return strReturn
    End Function
End Class
