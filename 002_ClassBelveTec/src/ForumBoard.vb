Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Web.HttpServerUtility

Public Class ForumBoard

    ''' <summary>
    ''' Membership roles are stored in table_ForumBoardUser.Status as the member name text.
    ''' ForumBoardUserDetails and ForumBoardUserList parse that text back without regard to case, so
    ''' the stored value must match one of these names.
    ''' </summary>
    Public Enum ForumBoardUserStatusEnum
        Blocked
        Editor
    End Enum

    ''' <summary>
    ''' Lock flags are written by ForumBoardStatus_Update as the text "No" or "Yes" and parsed back
    ''' by ForumBoardDetails.
    ''' </summary>
    Public Enum StatusLockedEnum
        No
        Yes
    End Enum

    ''' <summary>
    ''' Board state is kept in table_ForumBoard.Status as the enum name. ReadOnly is bracketed
    ''' because it is a Visual Basic keyword.
    ''' </summary>
    Public Enum BoardStatusEnum
        Active
        [ReadOnly]
        Suspended
    End Enum

    ''' <summary>
    ''' Board record returned by the board-level functions. Each function fills only the fields it
    ''' reads or sets, and the rest keep their default values.
    ''' </summary>
    Public Structure StructureForumBoard
        Dim Board_Id As String
        Dim BoardName As String
        Dim Description As String
        Dim UserID As Long
        Dim WorkGroupID As Long
        Dim CreateDate As Date
        Dim Status As BoardStatusEnum
        Dim StatusLockedByWebAdmin As StatusLockedEnum
        Dim StatusLockedByOwner As StatusLockedEnum

        ''' <summary>
        ''' Callers should test Result first. A user-facing reason goes in My_Error_message and an
        ''' exception text in Sys_Error_message, and which of them is set depends on the function.
        ''' </summary>
        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure

    ''' <summary>
    ''' Membership row tying a user to a board. UserDetails is filled only by ForumBoardUserList,
    ''' from the joined user table.
    ''' </summary>
    Public Structure StructureForumBoardUser
        Dim ID As String
        Dim Board_Id As Long
        Dim UserID As Long
        Dim Status As ForumBoardUserStatusEnum
        Dim UserDetails As User.StructureUser

        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure

    ''' <summary>
    ''' Draws a random candidate between 10000000 and 99999999 and looks for it in table_ForumBoard.
    ''' On a hit it calls itself for a fresh candidate, so the returned value matched no board at
    ''' the moment of the check, but nothing reserves it before the caller inserts.
    ''' </summary>
    Public Shared Function NEWForumBoardId(ByVal DBCS As String) As String
        Dim MyValue As String
        Dim Myreader As SqlDataReader
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand

        MyValue = BelveTec.GetRandomNumber(10000000, 99999999)
        'Validate not Exist
        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        MyCommand.CommandText = "SELECT * FROM table_ForumBoard where Board_Id=@Board_Id"
        MyCommand.Parameters.AddWithValue("@Board_Id", Trim(MyValue))
        MyConnection.Open()
        Myreader = MyCommand.ExecuteReader()
        ' Any matching row means a collision. The retry runs while this reader and connection are
        ' still open, so each collision holds one more open connection until the recursion
        ' returns.
        If Myreader.HasRows Then
            MyValue = NEWForumBoardId(DBCS)
        End If
        Myreader.Close()
        MyConnection.Close()

        Return MyValue
    End Function

    ''' <summary>
    ''' Checks the user, name and description in that order and returns at the first failure with
    ''' Result False and a message. Only when all checks pass does it generate an ID and insert the
    ''' row.
    ''' </summary>
    Public Shared Function Create_Board(ByVal BoardName As String, ByVal Description As String, ByVal UserID As String, ByVal WorkGroupID As Long, ByVal DBCS As String) As StructureForumBoard
        Dim My_Structure As StructureForumBoard
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        Dim Myreader As SqlDataReader
        My_Structure = Nothing

        ' This is a text comparison, not a numeric one. A blank ID and "1" are both refused, as is
        ' any ID that sorts at or before "1".
        If Trim(UserID) <= "1" Then
            My_Structure.Result = False
            My_Structure.My_Error_message = "Please login to create Board."
            Return My_Structure
        End If


        If Trim(BoardName) = "" Then
            My_Structure.Result = False
            My_Structure.My_Error_message = " BoardName Cannot be blank. "
            Return My_Structure
        End If
        ' Limits count characters: a 50-character name passes and 51 is refused. The description
        ' check below works the same way with 500.
        If Len(BoardName) > 50 Then
            My_Structure.Result = False
            My_Structure.My_Error_message = " BoardName lenth must not be more then 50 character. "
            Return My_Structure
        End If

        If Trim(Description) = "" Then
            My_Structure.Result = False
            My_Structure.My_Error_message = " Description Cannot be blank. "
            Return My_Structure
        End If
        If Len(Description) > 500 Then
            My_Structure.Result = False
            My_Structure.My_Error_message = " Description lenth must not be more then 500 character. "
            Return My_Structure
        End If

        ' Create a new Board
        Dim Board_Id As String = NEWForumBoardId(DBCS)

        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        MyConnection.Open()
        MyCommand.CommandText = "insert into table_ForumBoard (Board_ID,  Boardname, Description, userID, WorkGroupID, CreateDate) values(@Board_ID, @BoardName, @Description, @UserID, @WorkGroupID, @CreateDate)"
        MyCommand.Parameters.AddWithValue("@Board_ID", Board_Id)
        MyCommand.Parameters.AddWithValue("@BoardName", BoardName)
        MyCommand.Parameters.AddWithValue("@Description", Description)
        MyCommand.Parameters.AddWithValue("@UserID", UserID)
        MyCommand.Parameters.AddWithValue("@WorkGroupID", CStr(WorkGroupID))
        ' The creation time is taken from the web server's clock and sent as ISO-style text with a
        ' literal T between date and time, not as a Date parameter.
        MyCommand.Parameters.AddWithValue("@CreateDate", Now().ToString("yyyy-MM-ddTHH:mm:ss"))
        Try
            ' ExecuteReader runs the insert. Any database error lands in the Catch, which appends
            ' the exception text to the user message after a line break.
            Myreader = MyCommand.ExecuteReader()
            My_Structure.Result = True
            ' On success only Board_Id and BoardName are set in the returned structure.
            My_Structure.Board_Id = Board_Id
            My_Structure.BoardName = BoardName
            Myreader.Close()
            MyConnection.Close()
        Catch ex As Exception
            My_Structure.Result = False
            My_Structure.My_Error_message = "Failed to Create Board.. " & vbNewLine & ex.Message
            MyConnection.Close()
        End Try

        Return My_Structure
    End Function

    ''' <summary>
    ''' Fetches one board by ID. Result is False when no row matches, and the other fields then keep
    ''' their defaults. CreateDate is never read here.
    ''' </summary>
    Public Shared Function ForumBoardDetails(ByVal Board_id As Long, ByVal DBCS As String) As StructureForumBoard
        Dim My_Structure As StructureForumBoard
        Dim Myreader As SqlDataReader
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        MyCommand.CommandText = "SELECT * FROM table_ForumBoard where Board_Id=@Board_Id"
        ' Trim turns the Long ID into text, so the parameter is sent as a string.
        MyCommand.Parameters.AddWithValue("@Board_Id", Trim(Board_id))
        MyConnection.Open()
        Myreader = MyCommand.ExecuteReader()
        If Myreader.HasRows Then
            Myreader.Read()
            My_Structure.Result = True
            My_Structure.Board_Id = Myreader("Board_Id")
            My_Structure.BoardName = Myreader("BoardName")
            My_Structure.Description = Myreader("Description")
            My_Structure.UserID = Myreader("UserID")
            My_Structure.WorkGroupID = Myreader("WorkGroupID")
            ' Enum.Parse with ignoreCase True accepts any casing of the stored name, such as
            ' "readonly". Text that matches no member makes the call throw, and the reader and
            ' connection are then left open.
            My_Structure.Status = [Enum].Parse(GetType(BoardStatusEnum), Myreader("Status"), True)
            My_Structure.StatusLockedByWebAdmin = [Enum].Parse(GetType(StatusLockedEnum), Myreader("StatusLockedByWebAdmin"), True)
            My_Structure.StatusLockedByOwner = [Enum].Parse(GetType(StatusLockedEnum), Myreader("StatusLockedByOwner"), True)

        Else
            My_Structure.Result = False
        End If
        Myreader.Close()
        MyConnection.Close()

        Return My_Structure
    End Function

    ''' <summary>
    ''' Returns the boards a user owns plus those where the user has a membership row, sorted by
    ''' name. An empty list means there are none.
    ''' </summary>
    Public Shared Function ForumBoardList(ByVal Userid As Long, ByVal DBCS As String) As List(Of StructureForumBoard)
        Dim My_Structure As StructureForumBoard
        Dim My_List As New List(Of StructureForumBoard)
        Dim Myreader As SqlDataReader
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        MyCommand.CommandText = "SELECT TBB.Board_id, TBB.[BoardName], TBB.[Description] "
        MyCommand.CommandText &= "FROM [Table_ForumBoard] TBB "
        ' The left join yields one row per membership, so a board with three members comes back
        ' three times. The Group By then collapses those rows into one.
        MyCommand.CommandText &= "left join Table_ForumBoardUser TBBU on TBBU.Board_id= TBB.Board_id "
        MyCommand.CommandText &= "WHERE (TBB.[UserID] =@UserID) or (TBBU.[UserID] =@UserID)"
        MyCommand.CommandText &= "Group By TBB.Board_id, TBB.[BoardName], TBB.[Description] "
        MyCommand.CommandText &= " ORDER BY TBB.[BoardName]"
        MyCommand.Parameters.AddWithValue("@UserID", CStr(Userid))
        MyConnection.Open()
        Myreader = MyCommand.ExecuteReader()
        If Myreader.HasRows Then
            Do While Myreader.Read()
                ' Resetting to Nothing gives each list entry fresh defaults. Only the ID, name and
                ' description are filled.
                My_Structure = Nothing
                My_Structure.Result = True
                My_Structure.Board_Id = Myreader("Board_Id")
                My_Structure.BoardName = Myreader("BoardName")
                My_Structure.Description = Myreader("Description")
                My_List.Add(My_Structure)
            Loop
        End If
        Myreader.Close()
        MyConnection.Close()

        Return My_List
    End Function

    ''' <summary>
    ''' Moves a board to another work group. Result is True whenever the update runs without an
    ''' exception, even if no board has that ID, and the success text is placed in My_Error_message.
    ''' </summary>
    Public Shared Function ForumBoard_UpdateWorkGroup(ByVal Board_Id As Long, ByVal WorkGroupID As Long, ByVal dbcs As String) As StructureForumBoard
        Dim My_Structure As New StructureForumBoard
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        Dim Myreader As SqlDataReader

        MyConnection = New SqlConnection(dbcs)
        MyCommand = MyConnection.CreateCommand
        MyConnection.Open()

        MyCommand.CommandText = "Update Table_ForumBoard set WorkGroupID=@WorkGroupID where Board_Id=@Board_Id"
        MyCommand.Parameters.AddWithValue("@WorkGroupID", CStr(WorkGroupID))
        MyCommand.Parameters.AddWithValue("@Board_Id", CStr(Board_Id))
        Try
            Myreader = MyCommand.ExecuteReader()
            Myreader.Close()
            MyConnection.Close()
            My_Structure.Result = True
            My_Structure.My_Error_message = "Successfully Updated."
        Catch ex As Exception
            My_Structure.Result = False
            My_Structure.My_Error_message = "Failed to Updated."
            My_Structure.Sys_Error_message = ex.Message
            MyConnection.Close()
            Return My_Structure
        End Try
        Return My_Structure
    End Function

    ''' <summary>
    ''' Uses the same random-candidate and recursive-retry scheme as NEWForumBoardId, checked
    ''' against table_ForumBoardUser.Id.
    ''' </summary>
    Public Shared Function NEWForumBoardUserId(ByVal DBCS As String) As String
        Dim MyValue As String
        Dim Myreader As SqlDataReader
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand

        MyValue = BelveTec.GetRandomNumber(10000000, 99999999)
        'Validate not Exist
        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        MyCommand.CommandText = "SELECT * FROM table_ForumBoardUser where Id=@Id"
        MyCommand.Parameters.AddWithValue("@Id", Trim(MyValue))
        MyConnection.Open()
        Myreader = MyCommand.ExecuteReader()
        If Myreader.HasRows Then
            MyValue = NEWForumBoardUserId(DBCS)
        End If
        Myreader.Close()
        MyConnection.Close()

        Return MyValue
    End Function

    ''' <summary>
    ''' Looks up one user's membership on one board. Result False means no membership row exists,
    ''' and ForumBoardUser_ADD relies on this to choose between insert and update.
    ''' </summary>
    Public Shared Function ForumBoardUserDetails(ByVal Board_id As Long, ByVal userId As Long, ByVal DBCS As String) As StructureForumBoardUser
        Dim My_Structure As StructureForumBoardUser
        Dim Myreader As SqlDataReader
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        MyCommand.CommandText = "SELECT * FROM table_ForumBoardUser where (Board_Id=@Board_Id) and (userID=@userID)"
        MyCommand.Parameters.AddWithValue("@Board_Id", Trim(Board_id))
        MyCommand.Parameters.AddWithValue("@userID", Trim(userId))
        MyConnection.Open()
        Myreader = MyCommand.ExecuteReader()
        If Myreader.HasRows Then
            Myreader.Read()
            My_Structure.Result = True
            My_Structure.ID = Myreader("ID")
            My_Structure.Board_Id = Myreader("Board_Id")
            My_Structure.UserID = Myreader("UserID")
            My_Structure.Status = [Enum].Parse(GetType(ForumBoardUserStatusEnum), Myreader("Status"), True)
        Else
            My_Structure.Result = False
        End If
        Myreader.Close()
        MyConnection.Close()

        Return My_Structure
    End Function

    ''' <summary>
    ''' Lists every membership row of a board together with the member's name fields from
    ''' table_user. With no members it returns an empty list.
    ''' </summary>
    Public Shared Function ForumBoardUserList(ByVal Board_id As Long, ByVal DBCS As String) As List(Of StructureForumBoardUser)
        Dim My_List As New List(Of StructureForumBoardUser)
        Dim My_Structure As StructureForumBoardUser
        Dim Myreader As SqlDataReader
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand()
        MyCommand.CommandText = "SELECT * FROM table_ForumBoardUser left join table_user on table_ForumBoardUser.userid= table_user.userID where (Board_Id=@Board_Id)"
        MyCommand.Parameters.AddWithValue("@Board_Id", Trim(Board_id))
        MyConnection.Open()
        Myreader = MyCommand.ExecuteReader()
        If Myreader.HasRows Then
            Do While Myreader.Read()
                My_Structure = Nothing
                My_Structure.Result = True
                My_Structure.ID = Myreader("ID")
                My_Structure.Board_Id = Myreader("Board_Id")
                My_Structure.UserID = Myreader("UserID")
                My_Structure.Status = [Enum].Parse(GetType(ForumBoardUserStatusEnum), Myreader("Status"), True)
                ' The join is a left join, so a member with no matching user row yields DBNull in
                ' these columns. Assigning that to a String raises an InvalidCastException.
                My_Structure.UserDetails.UserName = Myreader("UserName")
                My_Structure.UserDetails.UserID = Myreader("UserID")
                My_Structure.UserDetails.RoutUserName = Myreader("RoutUserName")
                My_List.Add(My_Structure)
            Loop
        End If
        Myreader.Close()
        MyConnection.Close()
        Return My_List
    End Function

    ''' <summary>
    ''' Adds a user to a board or, when a membership already exists, changes only its Status.
    ''' Repeated calls for the same user therefore update one row instead of adding more.
    ''' </summary>
    Public Shared Function ForumBoardUser_ADD(ByVal Board_id As Long, ByVal userId As Long, ByVal status As ForumBoardUserStatusEnum, ByVal DBCS As String) As StructureForumBoardUser
        Dim My_Structure As StructureForumBoardUser

        Dim CurrentBoardUser As StructureForumBoardUser
        CurrentBoardUser = ForumBoardUserDetails(Board_id, userId, DBCS)
        ' A new ID is generated on both paths but is used only by the insert. The String result is
        ' converted to Long here.
        Dim newid As Long = NEWForumBoardUserId(DBCS)

        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        Dim Myreader As SqlDataReader

        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        ' This branch comes from the lookup made before the connection opened, so the choice
        ' reflects the table at that moment.
        If CurrentBoardUser.Result = False Then
            MyCommand.CommandText = "insert into table_ForumBoardUser (id, Board_Id, UserId, Status) values(@id, @Board_Id, @UserId, @Status)"
            MyCommand.Parameters.AddWithValue("@id", CStr(newid))
            MyCommand.Parameters.AddWithValue("@Board_Id", Trim(Board_id))
            MyCommand.Parameters.AddWithValue("@UserId", Trim(userId))
            MyCommand.Parameters.AddWithValue("@Status", status.ToString())
        Else
            MyCommand.CommandText = "update table_ForumBoardUser set Status=@Status where id=@id"
            MyCommand.Parameters.AddWithValue("@Status", status.ToString())
            MyCommand.Parameters.AddWithValue("@id", If(CurrentBoardUser.ID, ""))
        End If
        MyConnection.Open()
        Myreader = MyCommand.ExecuteReader()
        ' Success is judged by rows affected. If the existing row was deleted between the lookup
        ' and the update, nothing changes and Result is False.
        If Myreader.RecordsAffected > 0 Then
            My_Structure.Result = True
            ' Returns the existing membership ID when one was found, otherwise the newly generated
            ' one.
            My_Structure.ID = If(CurrentBoardUser.Result, CurrentBoardUser.ID, CStr(newid))
            My_Structure.Board_Id = Board_id
            My_Structure.UserID = userId
            My_Structure.Status = status
        Else
            My_Structure.Result = False
        End If
        Myreader.Close()
        MyConnection.Close()

        Return My_Structure
    End Function

    ''' <summary>
    ''' Deletes the user's membership on the board. Result is set True once the delete runs, whether
    ''' or not a row existed.
    ''' </summary>
    Public Shared Function ForumBoardUser_Remove(ByVal Board_id As Long, ByVal userId As Long, ByVal DBCS As String) As StructureForumBoardUser
        Dim My_Structure As StructureForumBoardUser

        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        Dim Myreader As SqlDataReader

        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        MyCommand.CommandText = "delete from table_ForumBoardUser where (Board_Id=@Board_Id) and (userID=@userID)"
        MyCommand.Parameters.AddWithValue("@Board_Id", Trim(Board_id))
        MyCommand.Parameters.AddWithValue("@userID", Trim(userId))
        MyConnection.Open()
        Myreader = MyCommand.ExecuteReader()
        My_Structure.Result = True
        Myreader.Close()
        MyConnection.Close()

        Return My_Structure
    End Function

    ''' <summary>
    ''' Writes the three status fields from the given structure to the board named by its Board_Id.
    ''' It returns that same structure with only Result changed.
    ''' </summary>
    Public Shared Function ForumBoardStatus_Update(ByVal NewForumBoardStatusDetails As StructureForumBoard, ByVal DBCS As String) As StructureForumBoard
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        Dim Myreader As SqlDataReader

        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        MyConnection.Open()

        MyCommand.CommandText = "Update [Table_ForumBoard] set Status=@Status, StatusLockedByWebAdmin=@StatusLockedByWebAdmin, StatusLockedByOwner=@StatusLockedByOwner where Board_Id=@Board_Id"
        ' Enum values are stored by name, for example BoardStatusEnum.ReadOnly as "ReadOnly",
        ' which is the form ForumBoardDetails parses.
        MyCommand.Parameters.AddWithValue("@Status", NewForumBoardStatusDetails.Status.ToString())
        MyCommand.Parameters.AddWithValue("@StatusLockedByWebAdmin", NewForumBoardStatusDetails.StatusLockedByWebAdmin.ToString())
        MyCommand.Parameters.AddWithValue("@StatusLockedByOwner", NewForumBoardStatusDetails.StatusLockedByOwner.ToString())
        MyCommand.Parameters.AddWithValue("@Board_Id", If(NewForumBoardStatusDetails.Board_Id, ""))
        Myreader = MyCommand.ExecuteReader()
        ' Result is True only when exactly one row changed. A Board_Id that matches nothing gives
        ' False.
        If Myreader.RecordsAffected = 1 Then
            NewForumBoardStatusDetails.Result = True
        Else
            NewForumBoardStatusDetails.Result = False
        End If
        Myreader.Close()
        MyConnection.Close()

        Return NewForumBoardStatusDetails
    End Function

    ''' <summary>
    ''' Removes a board in three steps on one connection: its memberships first, then the board row,
    ''' then any forums that pointed at it are reset to ForumBoard_ID '0'.
    ''' </summary>
    Public Shared Function ForumBoard_Delete(ByVal Board_id As Long, ByVal DBCS As String) As StructureForumBoardUser
        Dim My_Structure As StructureForumBoardUser

        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        Dim Myreader As SqlDataReader

        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        MyConnection.Open()
        ' The parameter is added once and reused by all three statements, since only CommandText
        ' changes between them.
        MyCommand.Parameters.AddWithValue("@Board_Id", Trim(Board_id))

        MyCommand.CommandText = "delete FROM table_ForumBoardUser where (Board_Id=@Board_Id)"
        Myreader = MyCommand.ExecuteReader()
        Myreader.Close()

        MyCommand.CommandText = "delete FROM table_ForumBoard where (Board_Id=@Board_Id)"
        Myreader = MyCommand.ExecuteReader()
        Myreader.Close()
        ' RecordsAffected stays readable after Close and here counts the board rows just deleted.
        ' Result is True only when exactly one board row was removed, and Result is the only field
        ' set.
        My_Structure.Result = Myreader.RecordsAffected = 1

        ' This runs even when no board row was found, so forums with this ForumBoard_ID are reset
        ' in either case.
        MyCommand.CommandText = "update Table_Forum set ForumBoard_ID='0' where (ForumBoard_ID=@Board_Id)"
        Myreader = MyCommand.ExecuteReader()
        Myreader.Close()

        MyConnection.Close()

        Return My_Structure
    End Function

End Class
