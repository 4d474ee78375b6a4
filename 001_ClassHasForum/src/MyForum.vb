' Creates, reads and updates forum rows in table_forum, each keyed by a route heading built from
' the forum name. Create_Forum checks its input and inserts the row with a timestamp from the
' server. When the insert succeeds, it records an activity and a user-wall post that links to
' "~/forum/" plus that heading. Get_Forum reads one row back and parses the stored visibility and
' status names into the two enums. SetVisibleTo_Forum and SetStatus_Forum write those enums by
' name, so the stored text matches what Get_Forum parses. Each call opens and closes its own
' connection from the DBCS string.
Imports ClassHasForum.HasForum
Public Class MyForum

    ''' <summary>
    ''' Both enums are stored in the database by member name, not by number, so renaming a member
    ''' stops existing rows from parsing, while reordering members is harmless.
    ''' </summary>
    Public Enum ForumVisibleToEnum
        EveryOne
        SiteMembers
        Connected
        Followers
        OnlyMe
    End Enum
    Public Enum ForumStatusEnum
        Active
        Closed
        ActiveByAdmin
        ClosedByAdmin
        SuspendedByAdmin
    End Enum

    ''' <summary>
    ''' One structure serves as both the row data and the call result: Result says whether the
    ''' operation succeeded, My_Error_message carries Create_Forum's validation text, and any field
    ''' a method doesn't fill keeps its default.
    ''' </summary>
    Public Structure StructureForum
        Dim ForumRoutHeading As String
        Dim ForumName As String
        Dim Drescption As String
        Dim Board As String
        Dim UserName As String
        Dim VisibleTo As ForumVisibleToEnum
        Dim Status As ForumStatusEnum
        Dim CreateDate As Date
        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure
    Public Shared Function Create_Forum(forumName As String, Drescption As String, Board As String, UserName As String, VisibleTo As String, DBCS As String) As StructureForum
        Dim MYReturn As New StructureForum
        ' VB's Trim turns Nothing into an empty string, so a missing user name also becomes
        ' "Guest", and a missing forum name fails the check below instead of throwing.
        If Trim(UserName) = "" Then
            UserName = "Guest"
        End If
        If Trim(forumName) = "" Then
            MYReturn.Result = False
            MYReturn.My_Error_message = " ForumName Cannot be blank. "
            Return MYReturn
        End If

        Dim sqlcmd As SqlClient.SqlCommand
        Dim sqlcon As SqlClient.SqlConnection
        Dim MyReader As SqlClient.SqlDataReader

        ' Only the outer spaces are removed before each inner space becomes a hyphen, so " My
        ' First Forum " gives "My-First-Forum" and "a  b" gives "a--b"; this heading is the key
        ' the other methods look up.
        Dim ForumRoutHeading As String = forumName.Trim().Replace(" ", "-")
        sqlcon = New SqlClient.SqlConnection(DBCS)
        sqlcmd = sqlcon.CreateCommand
        sqlcmd.CommandText = "insert into table_forum (ForumRoutHeading, ForumName, Drescption, board, VisibleTo, CreateDate, username ) values(@ForumRoutHeading, @ForumName, @Drescption, @Board, @VisibleTo, @CreateDate, @UserName)"
        sqlcmd.Parameters.AddWithValue("@ForumRoutHeading", ForumRoutHeading)
        sqlcmd.Parameters.AddWithValue("@ForumName", forumName.Trim)
        sqlcmd.Parameters.AddWithValue("@Drescption", Drescption.Trim)
        sqlcmd.Parameters.AddWithValue("@Board", If(Board, ""))
        sqlcmd.Parameters.AddWithValue("@VisibleTo", If(VisibleTo, ""))
        ' The time comes from GetServerGateTime, not the local clock, and is sent as text in
        ' year-month-day, "T", hour:minute:second form.
        sqlcmd.Parameters.AddWithValue("@CreateDate", GetServerGateTime(DBCS).ToString("yyyy-MM-ddTHH:mm:ss"))
        sqlcmd.Parameters.AddWithValue("@UserName", UserName)
        ' Database errors reach the caller, after the connection is closed, before any activity or
        ' wall post is written.
        sqlcon.Open()
        Try
            MyReader = sqlcmd.ExecuteReader
        Catch
            sqlcon.Close()
            Throw
        End Try
        MYReturn.Result = True
        MYReturn.ForumRoutHeading = ForumRoutHeading
        MyReader.Close()
        sqlcon.Close()
        ' These run only after the insert has succeeded and the connection is closed; they use the
        ' possibly defaulted "Guest" name, and the wall post gets the untrimmed forum name and
        ' description.
        MyActivity.Create_Activity(UserName, "Forum", ForumRoutHeading, "New Forum Created by " & UserName, DBCS, "Information")
        MyUserWall.Set_wallDetails(MyUserWall.UserWallTypeEnum.TextWithHeading, forumName, Drescption, "~/forum/" & ForumRoutHeading, "", UserName, MyUserWall.UserWallVisibleToEnum.EveryOne, DBCS)
        Return MYReturn
    End Function

   
    Public Shared Function Get_Forum(ForumRoutHeading As String, DBCS As String) As StructureForum
        Dim MYReturn As New StructureForum
        Dim sqlcmd As SqlClient.SqlCommand
        Dim sqlcon As SqlClient.SqlConnection
        Dim MyReader As SqlClient.SqlDataReader
        sqlcon = New SqlClient.SqlConnection(DBCS)
        sqlcmd = sqlcon.CreateCommand
        sqlcmd.CommandText = "select * from table_forum where ForumRoutHeading=@ForumRoutHeading"
        sqlcmd.Parameters.AddWithValue("@ForumRoutHeading", If(ForumRoutHeading, ""))
        sqlcon.Open()
        MyReader = sqlcmd.ExecuteReader
        ' Only the first matching row is read; with no match, Result is False and every other
        ' field stays at its default.
        If MyReader.HasRows Then
            MyReader.Read()
            MYReturn.Result = True
            MYReturn.ForumRoutHeading = MyReader("ForumRoutHeading")
            MYReturn.ForumName = MyReader("ForumName")
            MYReturn.Drescption = MyReader("Drescption")
            MYReturn.Board = MyReader("Board")
            MYReturn.UserName = MyReader("UserName")
            ' Parsing ignores case, so a stored "followers" still yields Followers; text that
            ' names no member throws.
            MYReturn.VisibleTo = [Enum].Parse(GetType(ForumVisibleToEnum), MyReader("VisibleTo"), True)
            MYReturn.Status = [Enum].Parse(GetType(ForumStatusEnum), MyReader("Status"), True)
        Else
            MYReturn.Result = False
        End If
        MyReader.Close()
        sqlcon.Close()
        Return MYReturn
    End Function
    Public Shared Function SetVisibleTo_Forum(ForumRoutHeading As String, VisibleTo As ForumVisibleToEnum, DBCS As String) As StructureForum
        Dim sqlcmd As SqlClient.SqlCommand
        Dim sqlcon As SqlClient.SqlConnection
        Dim MyReader As SqlClient.SqlDataReader
        Dim MYReturn As New StructureForum
        sqlcon = New SqlClient.SqlConnection(DBCS)
        sqlcmd = sqlcon.CreateCommand
        sqlcmd.CommandText = "Update table_forum set VisibleTo=@VisibleTo where ForumRoutHeading=@ForumRoutHeading"
        ' Writing the enum name keeps the column in step with the case-insensitive parse in
        ' Get_Forum.
        sqlcmd.Parameters.AddWithValue("@VisibleTo", VisibleTo.ToString)
        sqlcmd.Parameters.AddWithValue("@ForumRoutHeading", If(ForumRoutHeading, ""))
        sqlcon.Open()
        ' Result is True whenever the update ran, even if no row had that heading; an error while
        ' opening the connection is outside this Try and reaches the caller.
        Try
            MyReader = sqlcmd.ExecuteReader
            MyReader.Close()
            sqlcon.Close()
            MYReturn.Result = True
        Catch ex As Exception
            MYReturn.Result = False
        End Try
        Return MYReturn
    End Function
    Public Shared Function SetStatus_Forum(ForumRoutHeading As String, Status As ForumStatusEnum, DBCS As String) As StructureForum
        Dim sqlcmd As SqlClient.SqlCommand
        Dim sqlcon As SqlClient.SqlConnection
        Dim MyReader As SqlClient.SqlDataReader
        Dim MYReturn As New StructureForum
        sqlcon = New SqlClient.SqlConnection(DBCS)
        sqlcmd = sqlcon.CreateCommand
        sqlcmd.CommandText = "Update table_forum set status=@Status where ForumRoutHeading=@ForumRoutHeading"
        ' Stored by name for the same reason as VisibleTo, so Get_Forum can parse it back; Result
        ' follows the same rule as in SetVisibleTo_Forum.
        sqlcmd.Parameters.AddWithValue("@Status", Status.ToString)
        sqlcmd.Parameters.AddWithValue("@ForumRoutHeading", If(ForumRoutHeading, ""))
        sqlcon.Open()
        Try
            MyReader = sqlcmd.ExecuteReader
            MyReader.Close()
            sqlcon.Close()
            MYReturn.Result = True
        Catch ex As Exception
            MYReturn.Result = False
        End Try
        Return MYReturn
    End Function

End Class
