' Stores and reads blog boards and their per-user memberships in SQL Server, and routes board URLs
' to a page. Create_Board validates its input, gets an unused random id from NEWBlogBoardId and
' inserts a row. BlogBoardDetails and BlogBoardList read boards back; the list covers boards the
' user owns or is a member of. The membership methods look up, list, add-or-update and delete rows
' keyed by board and user, and BlogBoardUser_ADD calls BlogBoardUserDetails first to choose
' between insert and update. Each method opens and closes its own connection from the DBCS string,
' and results come back in structures whose Result flag marks success.
Imports System.Web
Imports System.Web.UI
Imports System.Web.Routing
Imports System.Web.Compilation
Imports System.Data.SqlClient
Public Class BlogBoard
    ''' <summary>
    ''' Draws a number from BelveTec.GetRandomNumber(10000000, 99999999) and, if table_BlogBoard
    ''' already has that Board_Id, recurses for a fresh draw, so the id returned was unused when
    ''' checked. The recursive call runs while this reader and connection are still open, so each
    ''' collision holds one more open connection until the chain unwinds.
    ''' </summary>
    Public Shared Function NEWBlogBoardId(ByVal DBCS As String) As String
        Dim My_ID As String
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        Dim MyReader As SqlDataReader
        My_ID = BelveTec.GetRandomNumber(10000000, 99999999)
        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        MyCommand.CommandText = "SELECT * FROM table_BlogBoard where Board_Id='" & Trim(My_ID) & "'"
        MyConnection.Open()
        MyReader = MyCommand.ExecuteReader()
        If MyReader.HasRows Then
            My_ID = NEWBlogBoardId(DBCS)
        End If
        MyReader.Close()
        MyConnection.Close()
        Return My_ID
    End Function

    ''' <summary>
    ''' Same draw-and-retry scheme as NEWBlogBoardId, checked against the Id column of
    ''' table_BlogBoardUser.
    ''' </summary>
    Public Shared Function NEWBlogBoardUserId(ByVal DBCS As String) As String
        Dim My_ID As String
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        Dim MyReader As SqlDataReader
        My_ID = BelveTec.GetRandomNumber(10000000, 99999999)
        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        MyCommand.CommandText = "SELECT * FROM table_BlogBoardUser where Id='" & Trim(My_ID) & "'"
        MyConnection.Open()
        MyReader = MyCommand.ExecuteReader()
        If MyReader.HasRows Then
            My_ID = NEWBlogBoardUserId(DBCS)
        End If
        MyReader.Close()
        MyConnection.Close()
        Return My_ID
    End Function


    ''' <summary>
    ''' Validation returns on the first failed check with its message in My_Error_message. On
    ''' success only Result, Board_Id and BoardName are filled; Description, UserID and Status keep
    ''' their defaults.
    ''' </summary>
    Public Shared Function Create_Board(ByVal BoardName As String, ByVal Description As String, ByVal UserID As String, ByVal status As String, ByVal DBCS As String) As StructureBlogBoard
        Dim Result As New StructureBlogBoard
        Dim Board_Id As String
        ' This is a string comparison, so empty, "0" and "1" are rejected while "2" or "10" pass.
        ' A value such as "05" also sorts below "1" and is treated as not logged in.
        If Trim(UserID) <= "1" Then
            Result.Result = False : Result.My_Error_message = "Please login to create Board." : Return Result
        End If
        If Trim(BoardName) = "" Then
            Result.Result = False : Result.My_Error_message = " BoardName Cannot be blank. " : Return Result
        End If
        ' Len counts the untrimmed name, so surrounding spaces count toward the 50. A name of only
        ' spaces has already been caught by the blank check.
        If Len(BoardName) > 50 Then
            Result.Result = False : Result.My_Error_message = " BoardName lenth must not be more then 50 character. " : Return Result
        End If
        If Trim(Description) = "" Then
            Result.Result = False : Result.My_Error_message = " Description Cannot be blank. " : Return Result
        End If
        If Len(Description) > 500 Then
            Result.Result = False : Result.My_Error_message = " Description lenth must not be more then 500 character. " : Return Result
        End If
        ' The id is chosen on NEWBlogBoardId's own connections before this connection opens.
        Board_Id = NEWBlogBoardId(DBCS)
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        Dim MyReader As SqlDataReader
        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        MyConnection.Open()
        MyCommand.CommandText = "insert into table_blogBoard (Board_ID,  Boardname, Description, userID, status) values(@Board_Id, @BoardName, @Description, @UserID, @Status)"
        MyCommand.Parameters.AddWithValue("@Board_Id", Board_Id)
        MyCommand.Parameters.AddWithValue("@BoardName", BoardName)
        MyCommand.Parameters.AddWithValue("@Description", Description)
        MyCommand.Parameters.AddWithValue("@UserID", UserID)
        ' A Nothing status is stored as an empty string rather than NULL.
        MyCommand.Parameters.AddWithValue("@Status", If(status, ""))
        ' Only the execution is guarded, and a database error is reported through My_Error_message
        ' with the exception text appended. The connection is closed on both paths.
        Try
            MyReader = MyCommand.ExecuteReader()
            Result.Result = True
            Result.Board_Id = Board_Id
            Result.BoardName = BoardName
            MyReader.Close()
            MyConnection.Close()
        Catch ex As Exception
            Result.Result = False
            Result.My_Error_message = "Failed to Create Board.. " & vbNewLine & ex.Message
            MyConnection.Close()
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Shared result carrier for board reads and creation; the shown code sets My_Error_message but
    ''' never the Sys_ or Num fields.
    ''' </summary>
    Public Structure StructureBlogBoard
        Public Board_Id, BoardName, Description As String
        Public UserID As Long
        Public Status As String
        Public Result As Boolean
        Public Sys_Error_Num, Sys_Error_message, My_Error_Num, My_Error_message As String
    End Structure

    ''' <summary>
    ''' Reads the first matching row, or returns Result False when there is none. The columns are
    ''' assigned by implicit conversion, so a NULL in any of them throws instead of returning.
    ''' </summary>
    Public Shared Function BlogBoardDetails(ByVal Board_id As Long, ByVal DBCS As String) As StructureBlogBoard
        Dim Result As New StructureBlogBoard
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        Dim MyReader As SqlDataReader
        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        ' Trim turns the Long into text, so board 12345678 is queried as '12345678'.
        MyCommand.CommandText = "SELECT * FROM table_BlogBoard where Board_Id='" & Trim(Board_id) & "'"
        MyConnection.Open()
        MyReader = MyCommand.ExecuteReader()
        If MyReader.HasRows Then
            MyReader.Read()
            Result.Result = True
            Result.Board_Id = MyReader("Board_Id")
            Result.BoardName = MyReader("BoardName")
            Result.Description = MyReader("Description")
            Result.UserID = MyReader("UserID")
            Result.Status = MyReader("Status")
        Else
            Result.Result = False
        End If
        MyReader.Close()
        MyConnection.Close()
        Return Result
    End Function

    ''' <summary>
    ''' Returns each board the user owns or holds a membership row for, whatever that row's Status,
    ''' so Blocked members still get the board.
    ''' </summary>
    Public Shared Function BlogBoardList(ByVal Userid As Long, ByVal DBCS As String) As List(Of StructureBlogBoard)
        Dim Result As New List(Of StructureBlogBoard)
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        Dim MyReader As SqlDataReader
        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        MyCommand.CommandText = "SELECT TBB.Board_id, TBB.[BoardName], TBB.[Status], TBB.[Description] "
        MyCommand.CommandText = MyCommand.CommandText & "FROM [Table_BlogBoard] TBB "
        ' With the left join, a board appears once per member row, and a board with no members
        ' still appears once with null member columns. That lets owners see boards nobody has
        ' joined.
        MyCommand.CommandText = MyCommand.CommandText & "left join Table_BlogBoardUser TBBU on TBBU.Board_id= TBB.Board_id "
        MyCommand.CommandText = MyCommand.CommandText & "WHERE (TBB.[UserID] ='" & Userid & "') or (TBBU.[UserID] ='" & Userid & "')"
        ' Grouping on all selected columns collapses the duplicates. For example, a board owned by
        ' user 5 that also has two member rows is returned once. Results are ordered by name.
        MyCommand.CommandText = MyCommand.CommandText & "Group By TBB.Board_id, TBB.[BoardName], TBB.[Status], TBB.[Description] "
        MyCommand.CommandText = MyCommand.CommandText & " ORDER BY TBB.[BoardName]"

        MyConnection.Open()
        MyReader = MyCommand.ExecuteReader()
        If MyReader.HasRows Then
            While MyReader.Read()
                Dim Board As New StructureBlogBoard
                Board.Result = True
                Board.Board_Id = MyReader("Board_Id")
                Board.BoardName = MyReader("BoardName")
                Board.Description = MyReader("Description")
                Board.Status = MyReader("Status")
                Result.Add(Board)
            End While
        End If
        MyReader.Close()
        MyConnection.Close()
        Return Result
    End Function


    ''' <summary>
    ''' Stored in the Status column as the member name text, written with ToString and read back
    ''' with Enum.Parse.
    ''' </summary>
    Public Enum BlogBoardUserStatusEnum
        Blocked = 0
        Editor = 1
    End Enum
    ''' <summary>
    ''' ID is text although it is generated as a number. UserDetails is filled only by
    ''' BlogBoardUserList.
    ''' </summary>
    Public Structure StructureBlogBoardUser
        Public ID As String
        Public Board_Id, UserID As Long
        Public Status As BlogBoardUserStatusEnum
        Public UserDetails As User.StructureUser
        Public Result As Boolean
        Public Sys_Error_Num, Sys_Error_message, My_Error_Num, My_Error_message As String
    End Structure

    ''' <summary>
    ''' Returns Result False when the pair has no row. BlogBoardUser_ADD relies on this flag to
    ''' choose between insert and update.
    ''' </summary>
    Public Shared Function BlogBoardUserDetails(ByVal Board_id As Long, ByVal userId As Long, ByVal DBCS As String) As StructureBlogBoardUser
        Dim Result As New StructureBlogBoardUser
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        Dim MyReader As SqlDataReader
        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        MyCommand.CommandText = "SELECT * FROM table_BlogBoardUser where (Board_Id='" & Trim(Board_id) & "') and (userID='" & Trim(userId) & "')"
        MyConnection.Open()
        MyReader = MyCommand.ExecuteReader()
        If MyReader.HasRows Then
            MyReader.Read()
            Result.Result = True
            Result.ID = MyReader("ID")
            Result.Board_Id = MyReader("Board_Id")
            Result.UserID = MyReader("UserID")
            ' Parsing ignores case, so "editor" gives Editor, and numeric text such as "1" also
            ' maps to Editor. Any other name throws.
            Result.Status = [Enum].Parse(GetType(BlogBoardUserStatusEnum), MyReader("Status"), True)
        Else
            Result.Result = False
        End If
        MyReader.Close()
        MyConnection.Close()
        Return Result
    End Function

    Public Shared Function BlogBoardUserList(ByVal Board_id As Long, ByVal DBCS As String) As List(Of StructureBlogBoardUser)
        Dim Result As New List(Of StructureBlogBoardUser)
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        Dim MyReader As SqlDataReader
        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        ' Every member row of the board is returned, joined to its user row when one exists.
        MyCommand.CommandText = "SELECT * FROM table_BlogBoardUser left join table_user on table_BlogBoardUser.userid= table_user.userID where (Board_Id='" & Trim(Board_id) & "')"
        MyConnection.Open()
        MyReader = MyCommand.ExecuteReader()
        If MyReader.HasRows Then
            While MyReader.Read()
                Dim Item As New StructureBlogBoardUser
                Item.Result = True
                Item.ID = MyReader("ID")
                Item.Board_Id = MyReader("Board_Id")
                Item.UserID = MyReader("UserID")
                Item.Status = [Enum].Parse(GetType(BlogBoardUserStatusEnum), MyReader("Status"), True)
                ' Because of the left join, a board user with no matching table_user row has null
                ' user columns, which are read as empty names.
                Item.UserDetails.UserName = MyReader("UserName").ToString
                Item.UserDetails.UserID = MyReader("UserID")
                Item.UserDetails.RoutUserName = MyReader("RoutUserName").ToString
                Result.Add(Item)
            End While
        End If
        MyReader.Close()
        MyConnection.Close()
        Return Result
    End Function

    ''' <summary>
    ''' Adds a membership or, if the pair already exists, overwrites its Status. Either way, each
    ''' board-user pair keeps a single row through this method.
    ''' </summary>
    Public Shared Function BlogBoardUser_ADD(ByVal Board_id As Long, ByVal userId As Long, ByVal status As BlogBoardUserStatusEnum, ByVal DBCS As String) As StructureBlogBoardUser
        Dim Result As New StructureBlogBoardUser
        Dim CurrentBoardUser As StructureBlogBoardUser = BlogBoardUserDetails(Board_id, userId, DBCS)
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        Dim MyReader As SqlDataReader
        Dim newid As Long
        ' A new id is drawn even when the row will be updated; in that case it goes unused.
        newid = NEWBlogBoardUserId(DBCS)
        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        If CurrentBoardUser.Result = False Then
            MyCommand.CommandText = "insert into table_BlogBoardUser (id, Board_Id, UserId, Status) values('" & newid & "', '" & Trim(Board_id) & "', '" & Trim(userId) & "', '" & status.ToString & "')"
        Else
            MyCommand.CommandText = "update table_BlogBoardUser set Status='" & status.ToString & "' where id='" & CurrentBoardUser.ID & "'"
        End If
        MyConnection.Open()
        MyReader = MyCommand.ExecuteReader()
        ' For an insert or update, RecordsAffected gives the number of changed rows. An update
        ' whose id no longer exists changes 0 rows, so Result stays False.
        If MyReader.RecordsAffected > 0 Then
            Result.Result = True
            ' Reports the existing row's id on update, or the freshly drawn one on insert.
            Result.ID = If(CurrentBoardUser.Result, CurrentBoardUser.ID, CStr(newid))
            Result.Board_Id = Board_id
            Result.UserID = userId
            Result.Status = status
        Else
            Result.Result = False
        End If
        MyReader.Close()
        MyConnection.Close()
        Return Result
    End Function
    ''' <summary>
    ''' Deletes every row for the board-user pair and always reports Result True, even when no row
    ''' matched.
    ''' </summary>
    Public Shared Function BlogBoardUser_Remove(ByVal Board_id As Long, ByVal userId As Long, ByVal DBCS As String) As StructureBlogBoardUser
        Dim Result As New StructureBlogBoardUser
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        Dim MyReader As SqlDataReader
        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        MyCommand.CommandText = "delete from table_BlogBoardUser where (Board_Id='" & Trim(Board_id) & "') and (userID='" & Trim(userId) & "')"
        MyConnection.Open()
        MyReader = MyCommand.ExecuteReader()
        Result.Result = True
        MyReader.Close()
        MyConnection.Close()
        Return Result
    End Function
End Class

''' <summary>
''' Pages built by RoutBlogBoard must implement this so the handler can hand them the board id and
''' name from the route.
''' </summary>
Public Interface RoutBlogBoardInterface
    Inherits System.Web.IHttpHandler
    Property RoutIFace_BoardID As String
    Property RoutIFace_BoardName As String
End Interface
Public Class RoutBlogBoard
    Implements IRouteHandler
    ''' <summary>
    ''' Set only by the second constructor; the parameterless one leaves it unset.
    ''' </summary>
    Private _virtualPath As String
    Public Sub New()

    End Sub
    Public Sub New(ByVal virtualPath As String)
        Me._virtualPath = virtualPath
    End Sub
    ''' <summary>
    ''' Returns Nothing when the route has no BoardID value, or when the page at the virtual path
    ''' does not implement RoutBlogBoardInterface.
    ''' </summary>
    Public Function GetHttpHandler(ByVal requestContext As System.Web.Routing.RequestContext) As System.Web.IHttpHandler Implements System.Web.Routing.IRouteHandler.GetHttpHandler
        If requestContext.RouteData.Values("BoardID") IsNot Nothing Then
            Dim page As RoutBlogBoardInterface = TryCast(BuildManager.CreateInstanceFromVirtualPath(_virtualPath, GetType(Page)), RoutBlogBoardInterface)
            If page IsNot Nothing Then
                page.RoutIFace_BoardID = requestContext.RouteData.Values("BoardID")
                ' The BoardName route value passes through BelveTec.ConvertDass2Space before the
                ' page receives it.
                page.RoutIFace_BoardName = BelveTec.ConvertDass2Space(requestContext.RouteData.Values("BoardName"))
                Return page
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If
    End Function
End Class
