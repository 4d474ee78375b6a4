' Data-access and routing helpers for a web site. The Tag, TagOfBlog, Email and Forum methods each
' open their own SqlConnection per call and query one table. They return a result structure whose
' Result flag and My_Error_message report the outcome. New tag and forum ids come from a
' draw-and-check loop that repeats until the number is absent from its table, and the add methods
' call that loop before inserting. A tag id from Tag feeds AddTagOfBlog to link the tag to a blog.
' The two route handlers copy URL route values into properties of a page built from a virtual
' path.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.Routing
Imports System.Web.Compilation
Imports System.Web.UI
Imports System.Net.Mail


Public Class Tag
    ''' <summary>
    ''' Draws a candidate from BelveTec.GetRandomNumber with bounds 10000000 and 99999999 and looks
    ''' it up in Table_Tag. If a row already has that TagId, the method calls itself to draw again,
    ''' so the value returned is the first candidate with no match. The outer connection and reader
    ''' stay open while the nested call runs, so each retry holds one more open connection until the
    ''' chain unwinds.
    ''' </summary>
    Public Shared Function NewTagId(ByVal dbcs As String) As String
        Dim NewId As String
        NewId = BelveTec.GetRandomNumber(10000000, 99999999)

        Dim cn As New SqlConnection(dbcs)
        Dim cmd As SqlCommand = cn.CreateCommand()

        cmd.CommandText = "SELECT * FROM Table_Tag where TagId='" & Trim(NewId) & "'"
        cn.Open()
        Dim reader As SqlDataReader = cmd.ExecuteReader()
        If reader.HasRows Then
            NewId = NewTagId(dbcs)
        End If
        reader.Close()
        cn.Close()

        Return NewId
    End Function

    ''' <summary>
    ''' Looks up a tag by its trimmed name and copies tagid and TagName from the first matching row.
    ''' With no match, Result is False and TagId stays 0 because the structure starts at its
    ''' defaults.
    ''' </summary>
    Public Shared Function GetDetails_BYTagName(ByVal TagName As String, ByVal dbcs As String) As StructureTag
        Dim Result As StructureTag
        Dim cn As New SqlConnection(dbcs)
        Dim cmd As SqlCommand = cn.CreateCommand()
        cn.Open()
        cmd.CommandText = "SELECT * FROM Table_Tag where TagName=@TagName"
        cmd.Parameters.AddWithValue("@TagName", Trim(TagName))
        Dim reader As SqlDataReader = cmd.ExecuteReader()

        If reader.HasRows Then

            reader.Read()

            Result.Result = True
            Result.TagId = reader("tagid")
            Result.TagName = reader("TagName")


        Else

            Result.Result = False
            Result.My_Error_message = "Tag not found."


        End If
        reader.Close()
        cn.Close()
        Return Result
    End Function
    ''' <summary>
    ''' Same lookup as GetDetails_BYTagName, but keyed on TagID. The Long is turned into text for
    ''' the query, so TagID 12345678 becomes the literal '12345678' compared against the column.
    ''' </summary>
    Public Shared Function GetDetails_BYTagID(ByVal TagID As Long, ByVal dbcs As String) As StructureTag
        Dim Result As StructureTag
        Dim cn As New SqlConnection(dbcs)
        Dim cmd As SqlCommand = cn.CreateCommand()
        cmd.CommandText = "SELECT * FROM Table_Tag where TagID='" & Trim(TagID) & "'"
        cn.Open()
        Dim reader As SqlDataReader = cmd.ExecuteReader()
        If reader.HasRows Then
            reader.Read()

            Result.Result = True
            Result.TagId = reader("tagid")
            Result.TagName = reader("TagName")


        Else

            Result.Result = False
            Result.My_Error_message = "Tag not found."


        End If
        reader.Close()
        cn.Close()
        Return Result
    End Function
    ''' <summary>
    ''' Returns the existing tag for a name or creates it. The id is drawn before the lookup, so a
    ''' NewTagId round trip happens even when the name already exists. NewTagId's String result is
    ''' converted into the Long TagID here.
    ''' </summary>
    Public Shared Function CheckandAddTag(ByVal TagName As String, ByVal dbcs As String) As StructureTag
        Dim Result As StructureTag
        Dim TagID As Long = NewTagId(dbcs)
        TagName = TagName.Trim
        Dim cn As New SqlConnection(dbcs)
        Dim cmd As SqlCommand = cn.CreateCommand()
        cn.Open()
        cmd.CommandText = "SELECT * FROM Table_Tag where TagName=@TagName"
        cmd.Parameters.AddWithValue("@TagName", Trim(TagName))
        Dim reader As SqlDataReader = cmd.ExecuteReader()
        ' An existing row wins, and the name is trimmed before the lookup, so calls with "news"
        ' and " news " return the same TagId.
        If reader.HasRows Then
            reader.Read()
            Result.Result = True
            Result.TagId = reader("tagid")
            Result.TagName = reader("TagName")
            reader.Close()
            cn.Close()

        Else

            ' These are defaults for the insert path; they are overwritten below when the insert
            ' reports one row.
            Result.Result = False
            Result.My_Error_message = "Tag not found."
            reader.Close()
            ' The command is reused, so the @TagName parameter added for the SELECT is still
            ' attached and supplies the name for the INSERT. The reader was closed first because a
            ' connection allows only one open reader by default.
            cmd.CommandText = "Insert into Table_Tag (TagId, TagName) values('" & Trim(TagID) & "', @TagName)"
            reader = cmd.ExecuteReader
            ' ExecuteReader runs the INSERT only to obtain RecordsAffected; exactly one row counts
            ' as success.
            If reader.RecordsAffected = 1 Then
                Result.Result = True
                Result.TagId = TagID
                Result.TagName = TagName
            Else
                Result.Result = False
                Result.My_Error_message = "Failed to add new tag"

            End If
            reader.Close()
            cn.Close()
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Inserts with a fresh id and no prior lookup, unlike CheckandAddTag. If the database rejects
    ''' the row, the exception is caught, the connection is closed and the may-already-exist message
    ''' is returned.
    ''' </summary>
    Public Shared Function AddTag(ByVal TagName As String, ByVal dbcs As String) As StructureTag
        Dim Result As StructureTag
        Dim TagID As Long = NewTagId(dbcs)
        TagName = TagName.Trim
        Dim cn As New SqlConnection(dbcs)
        Dim cmd As SqlCommand = cn.CreateCommand()
        cn.Open()

        cmd.CommandText = "Insert into Table_Tag (TagId, TagName) values('" & Trim(TagID) & "', @TagName)"
        cmd.Parameters.AddWithValue("@TagName", TagName)
        Dim reader As Data.SqlClient.SqlDataReader
        Try
            reader = cmd.ExecuteReader
        Catch ex As Exception
            Result.Result = False
            Result.My_Error_message = "Failed to add new tag, tag may allready exist."
            cn.Close()
            Return Result
        End Try
        ' This point is reached only when ExecuteReader succeeded, so reader is set.
        If reader.RecordsAffected = 1 Then
            Result.Result = True
            Result.TagId = TagID
            Result.TagName = TagName
        Else
            Result.Result = False
            Result.My_Error_message = "Failed to add new tag"

        End If
        reader.Close()
        cn.Close()

        Return Result
    End Function
    ''' <summary>
    ''' Result record for the Tag methods. As a value type it starts with Result False, TagId 0 and
    ''' Nothing strings, which is what callers see for any field a method does not set. The Sys_
    ''' fields and My_Error_Num are not filled by any Tag method.
    ''' </summary>
    Public Structure StructureTag
        Dim TagId As Long
        Dim TagName As String
        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure
End Class

Public Class TagOfBlog
    ''' <summary>
    ''' Links a tag to a blog once. If the TagID/BlogId pair is already in Table_TagOfBlog, it
    ''' returns success without inserting, so repeated calls add no second row.
    ''' </summary>
    Public Shared Function AddTagOfBlog(ByVal TagID As Long, ByVal BlogId As Long, ByVal dbcs As String) As StructureTagOfBlog
        Dim Result As StructureTagOfBlog

        Dim cn As New SqlConnection(dbcs)
        Dim cmd As SqlCommand = cn.CreateCommand()
        cn.Open()
        cmd.CommandText = "SELECT * FROM Table_TagOfBlog where TagID='" & Trim(TagID) & "' and BlogId='" & Trim(BlogId) & "'"
        Dim reader As SqlDataReader = cmd.ExecuteReader()
        ' The existing row is not read; TagId and BlogID are echoed from the arguments.
        If reader.HasRows Then

            Result.Result = True
            Result.TagId = TagID
            Result.BlogID = BlogId
            reader.Close()
            cn.Close()
        Else

            Result.Result = False
            Result.My_Error_message = "Tag not found."
            reader.Close()

            ' The connection is still open from the lookup, and the reader was closed so the same
            ' command can run the INSERT. Success means RecordsAffected is exactly 1.
            cmd.CommandText = "Insert into Table_TagOfBlog (TagId, BlogId) values('" & Trim(TagID) & "', '" & BlogId & "')"
            reader = cmd.ExecuteReader
            If reader.RecordsAffected = 1 Then
                Result.Result = True
                Result.TagId = TagID
                Result.BlogID = BlogId
            Else
                Result.Result = False
                Result.My_Error_message = "Failed to add Blog tag"

            End If
            reader.Close()
            cn.Close()
        End If

        Return Result
    End Function

    ''' <summary>
    ''' Checks whether a tag-to-blog link exists. The returned ids are the arguments, not values
    ''' read from the row, so Result is the only information the query adds.
    ''' </summary>
    Public Shared Function GetDetails(ByVal TagID As Long, ByVal BlogId As Long, ByVal dbcs As String) As StructureTagOfBlog
        Dim Result As StructureTagOfBlog
        Dim cn As New SqlConnection(dbcs)
        Dim cmd As SqlCommand = cn.CreateCommand()
        cn.Open()
        cmd.CommandText = "SELECT * FROM Table_TagOfBlog where TagID='" & Trim(TagID) & "' and BlogId='" & Trim(BlogId) & "'"
        Dim reader As SqlDataReader = cmd.ExecuteReader()
        If reader.HasRows Then
            Result.Result = True
            Result.TagId = TagID
            Result.BlogID = BlogId


        Else

            Result.Result = False
            Result.My_Error_message = "Tag not found."


        End If
        reader.Close()
        cn.Close()
        Return Result
    End Function
    ''' <summary>
    ''' BlogID is a String while both methods take BlogId as a Long; the assignment converts, so
    ''' BlogId 42 is stored here as "42".
    ''' </summary>
    Public Structure StructureTagOfBlog
        Dim TagId As Long
        Dim BlogID As String
        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure
End Class

''' <summary>
''' Route handler for album pages; the page at _virtualPath is built only when the route carries an
''' AlbumID.
''' </summary>
Public Class RoutPictureAlbum
    Implements IRouteHandler
    ''' <summary>
    ''' Virtual path of the page to instantiate. It is set by the one-argument constructor and left
    ''' Nothing by the parameterless one.
    ''' </summary>
    Private _virtualPath As String

    Sub New()
    End Sub

    Sub New(ByVal virtualPath As String)
        _virtualPath = virtualPath
    End Sub

    ''' <summary>
    ''' Builds a new page instance per request and hands it the AlbumID and AlbumName route values
    ''' as strings. Nothing is returned in two cases: the route has no AlbumID, or the built page
    ''' does not implement RoutPictureAlbumInterface, since TryCast yields Nothing rather than
    ''' throwing.
    ''' </summary>
    Function GetHttpHandler(ByVal requestContext As RequestContext) As IHttpHandler Implements IRouteHandler.GetHttpHandler
        'We need to make sure the page should exist so 
        '  requestContext.RouteData.Values("AlbumID") should not be null

        If requestContext.RouteData.Values("AlbumID") IsNot Nothing Then
            Dim myPage = TryCast(BuildManager.CreateInstanceFromVirtualPath(_virtualPath, GetType(Page)), RoutPictureAlbumInterface)

            'set querystring 
            If myPage IsNot Nothing Then
                myPage.RoutFace_AlbumID = CType(requestContext.RouteData.Values("AlbumID"), String)
                ' AlbumName is optional; when the route has no such value, the property receives
                ' Nothing.
                myPage.RoutFace_AlbumName = CType(requestContext.RouteData.Values("AlbumName"), String)
                Return myPage
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If

    End Function
End Class

''' <summary>
''' Same pattern as RoutPictureAlbum, keyed on ImageID, passing ImageID and ImageName to a page that
''' implements RoutPictureInterface.
''' </summary>
Public Class RoutPicture
    Implements IRouteHandler
    Private _virtualPath As String

    Sub New()
    End Sub

    Sub New(ByVal virtualPath As String)
        _virtualPath = virtualPath
    End Sub

    Function GetHttpHandler(ByVal requestContext As RequestContext) As IHttpHandler Implements IRouteHandler.GetHttpHandler
        'We need to make sure the page should exist so 
        '  requestContext.RouteData.Values("ImageID") should not be null

        If requestContext.RouteData.Values("ImageID") IsNot Nothing Then
            Dim myPage = TryCast(BuildManager.CreateInstanceFromVirtualPath(_virtualPath, GetType(Page)), RoutPictureInterface)

            'set querystring 
            If myPage IsNot Nothing Then
                myPage.RoutFace_ImageID = CType(requestContext.RouteData.Values("ImageID"), String)
                ' ImageName may be absent from the route, in which case the page gets Nothing.
                myPage.RoutFace_ImageName = CType(requestContext.RouteData.Values("ImageName"), String)
                Return myPage
            Else
                Return Nothing
            End If
        Else
            Return Nothing
        End If

    End Function
End Class

Public Class Email
    ''' <summary>
    ''' Collects the outgoing-mail settings from Table_Websetting, one SettingName per query, over a
    ''' single connection opened once and closed at the end. Each reader is closed before
    ''' CommandText changes because the connection serves one open reader at a time by default.
    ''' </summary>
    Public Shared Function ServiceEmail_Get(ByVal DBCS As String) As StructureEmail
        Dim Result As StructureEmail

        Dim cn As New SqlConnection(DBCS)
        Dim cmd As SqlCommand = cn.CreateCommand()
        cn.Open()
        cmd.CommandText = "select * from Table_Websetting where SettingName='ServiceEmail_Host'"
        Dim reader As SqlDataReader = cmd.ExecuteReader

        ' A missing setting row is not an error. The matching field keeps its default (Nothing, or
        ' False for Result), so callers must cope with a partly filled result.
        If reader.HasRows Then
            reader.Read()
            Result.Host = reader("SettingValue")
        End If
        reader.Close()
        cmd.CommandText = "select * from Table_Websetting where SettingName='ServiceEmail_port'"
        reader = cmd.ExecuteReader
        If reader.HasRows Then
            reader.Read()
            Result.Port = reader("SettingValue")
        End If
        reader.Close()

        cmd.CommandText = "select * from Table_Websetting where SettingName='ServiceEmail_email'"
        reader = cmd.ExecuteReader
        If reader.HasRows Then
            reader.Read()
            Result.Email = reader("SettingValue")
        End If
        reader.Close()


        cmd.CommandText = "select * from Table_Websetting where SettingName='ServiceEmail_Username'"
        reader = cmd.ExecuteReader
        If reader.HasRows Then
            reader.Read()
            Result.UserName = reader("SettingValue")
        End If
        reader.Close()

        cmd.CommandText = "select * from Table_Websetting where SettingName='ServiceEmail_password'"
        reader = cmd.ExecuteReader
        If reader.HasRows Then
            reader.Read()
            Result.Password = reader("SettingValue")
        End If
        reader.Close()

        cmd.CommandText = "select * from Table_Websetting where SettingName='ServiceEmail_Enabled'"
        reader = cmd.ExecuteReader
        If reader.HasRows Then
            reader.Read()
            ' The ServiceEmail_Enabled value is converted to Boolean and doubles as the Result
            ' flag. Result False therefore means either disabled or not configured.
            Result.Result = reader("SettingValue")
        End If
        reader.Close()

        cn.Close()

        Return Result
    End Function

    ''' <summary>
    ''' Holds the mail connection settings plus the common result fields. Port keeps the stored
    ''' text, so a caller that needs a number has to convert it.
    ''' </summary>
    Public Structure StructureEmail
        'Smtp Connection
        Dim Host As String
        Dim Port As String
        Dim Email As String 'Sender Email Address
        Dim UserName As String
        Dim Password As String

        Dim Result As Boolean
        Dim OutPutString As String
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure
End Class


Public Class Forum
#Region "Enumration"
    ''' <summary>
    ''' The enums are written to table_forum by name through ToString, for example Followers rather
    ''' than 3. They are read back with case-insensitive Enum.Parse, so renaming a member breaks
    ''' rows stored under the old name.
    ''' </summary>
    Enum ForumVisibleToEnum
        EveryOne = 0
        SiteMembers = 1
        Connected = 2
        Followers = 3
        OnlyMe = 4
    End Enum
    Enum ForumStatusEnum
        Active = 0
        Closed = 1
        ActiveByAdmin = 2
        ClosedByAdmin = 3
        SuspendedByAdmin = 4
    End Enum
    Enum ShowInHomeEnum
        No = 0
        Yes = 1
    End Enum

#End Region
    ''' <summary>
    ''' Same draw-and-check loop as Tag.NewTagId, run against table_Forum.Forum_Id; it recurses
    ''' until an unused number is found.
    ''' </summary>
    Public Shared Function NEWForumId(ByVal DBCS As String) As String
        Dim Result As String
        Result = BelveTec.GetRandomNumber(10000000, 99999999)

        Dim cn As New SqlConnection(DBCS)
        Dim cmd As SqlCommand = cn.CreateCommand()
        cmd.CommandText = "SELECT * FROM table_Forum where Forum_Id='" & Trim(Result) & "'"
        cn.Open()
        Dim reader As SqlDataReader = cmd.ExecuteReader()
        If reader.HasRows Then
            Result = NEWForumId(DBCS)
        End If
        reader.Close()
        cn.Close()

        Return Result
    End Function


    ''' <summary>
    ''' Result of the Forum methods. Only Get_Forum_ByID fills the board, visibility, status, date
    ''' and user fields. The write methods set at most Result, Forum_Id, Heading and
    ''' My_Error_message.
    ''' </summary>
    Public Structure StructureForum
        Dim Forum_Id As String
        Dim Heading As String
        Dim Drescption As String
        Dim ForumBoard_id As Long
        Dim VisibleTo As ForumVisibleToEnum
        Dim Status As ForumStatusEnum
        Dim ShowInHome As ShowInHomeEnum
        Dim CreateDate As Date
        Dim UserID As String
        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure
    ''' <summary>
    ''' Validates in this order: login, heading blank, heading length, description blank,
    ''' description length. It returns on the first failure, so one message is reported. A new id is
    ''' drawn and the row inserted only after all checks pass.
    ''' </summary>
    Public Shared Function Create_Forum(ByVal Heading As String, ByVal Drescption As String, ByVal ForumBoard_id As Long, ByVal UserID As String, ByVal VisibleTo As ForumVisibleToEnum, ByVal DBCS As String) As StructureForum
        Dim Result As StructureForum

        ' UserID is compared as text, so an empty value, "0" or "1" is treated as not logged in.
        ' "2" and "10" pass, because both sort after "1".
        If Trim(UserID) <= "1" Then
            Result.Result = False
            Result.My_Error_message = "Please login to create forum."
            Return Result
        End If

        If Trim(Heading) = "" Then
            Result.Result = False
            Result.My_Error_message = " ForumName Cannot be blank. "
            Return Result
        End If

        ' Length is measured before trimming, so surrounding spaces count: "  abc  " is 7
        ' characters here but is stored as "abc".
        If Len(Heading) > 100 Then
            Result.Result = False
            Result.My_Error_message = " Heading lenth must not be more then 100 character. "
            Return Result
        End If


        If Trim(Drescption) = "" Then
            Result.Result = False
            Result.My_Error_message = " ForumName Cannot be blank. "
            Return Result
        End If

        If Len(Drescption) > 500 Then
            Result.Result = False
            Result.My_Error_message = " Drescption lenth must not be more then 500 character. "
            Return Result
        End If


        ' The id is drawn only after validation, so rejected input costs no database round trip.
        Dim NewForum_Id As String = NEWForumId(DBCS)
        Dim cn As New SqlConnection(DBCS)
        Dim comm As SqlCommand = cn.CreateCommand()

        cn.Open()
        ' CreateDate is the machine's local time in a sortable form with a T separator. Status and
        ' ShowInHome are not written here, so their values come from whatever the table supplies.
        ' Heading is stored trimmed and Drescption as given.
        comm.CommandText = "insert into table_forum (Forum_ID,  heading, Drescption, ForumBoard_id, VisibleTo, CreateDate, userID) values('" & NewForum_Id & "', @Heading, @Drescption, '" & ForumBoard_id & "', '" & VisibleTo.ToString & "', '" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "', @UserID)"
        comm.Parameters.AddWithValue("@Heading", Heading.Trim)
        comm.Parameters.AddWithValue("@Drescption", Drescption)
        comm.Parameters.AddWithValue("@UserID", UserID)
        Dim reader As SqlDataReader
        Try
            reader = comm.ExecuteReader
            ' Success is declared as soon as the INSERT runs without an exception; the row count
            ' is not checked. Result.Heading keeps the untrimmed input.
            Result.Result = True
            Result.Forum_Id = NewForum_Id
            Result.Heading = Heading
            reader.Close()
            cn.Close()
        Catch ex As Exception
            Result.Result = False
            ' The database's own message is appended after a line break.
            Result.My_Error_message = "Failed to submit forum.. " & vbCrLf & ex.Message
            cn.Close()
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Loads one forum joined to its user row in table_USER; the LEFT JOIN keeps forums with no
    ''' matching user. CreateDate is also selected as text in style 120 (yyyy-mm-dd hh:mi:ss), the
    ''' layout ParseExact expects below.
    ''' </summary>
    Public Shared Function Get_Forum_ByID(ByVal Forum_ID As String, ByVal DBCS As String) As StructureForum
        Dim Result As StructureForum
        Dim cn As New SqlConnection(DBCS)
        Dim cmd As SqlCommand = cn.CreateCommand()
        cmd.CommandText = "select * , CONVERT(VARCHAR(19), table_forum.CreateDate, 120) AS CreateDateF from table_forum LEFT JOIN table_USER ON table_forum.UserID=table_USER.UserID where table_forum.Forum_ID=@Forum_ID"
        cmd.Parameters.AddWithValue("@Forum_ID", Forum_ID)
        cn.Open()
        Dim reader As SqlDataReader = cmd.ExecuteReader()
        If reader.HasRows Then
            reader.Read()
            Result.Result = True
            Result.Forum_Id = reader("Forum_ID")
            Result.Heading = reader("Heading")
            Result.Drescption = reader("Drescption")
            Result.ForumBoard_id = reader("ForumBoard_id")
            Result.UserID = reader("UserID")
            ' Enum.Parse with ignoreCase accepts the stored member name in any case, and also a
            ' numeric string. So "followers", "Followers" and "3" all give Followers.
            Result.VisibleTo = System.Enum.Parse(GetType(ForumVisibleToEnum), reader("VisibleTo"), True)
            Result.Status = System.Enum.Parse(GetType(ForumStatusEnum), reader("Status"), True)
            Result.ShowInHome = System.Enum.Parse(GetType(ShowInHomeEnum), reader("ShowInHome"), True)
            ' The 19-character style 120 text uses a space between date and time, matching this
            ' pattern rather than the T used when Create_Forum writes the value.
            Result.CreateDate = Date.ParseExact(reader("CreateDateF").ToString, "yyyy-MM-dd HH:mm:ss", Nothing)
        Else
            ' A missing forum leaves Result False and every other field at its default.
            Result.Result = False
        End If
        reader.Close()
        cn.Close()
        Return Result
    End Function
    ''' <summary>
    ''' Writes the visibility by enum name for one forum. Result is True whenever the UPDATE runs
    ''' without throwing, including when no row has that ForumID.
    ''' </summary>
    Public Shared Function Set_ForumVisibleTo(ByVal ForumID As String, ByVal UserId As String, ByVal VisibleTo As ForumVisibleToEnum, ByVal DBCS As String) As StructureForum
        Dim Result As StructureForum

        Dim cn As New SqlConnection(DBCS)
        Dim cmd As SqlCommand = cn.CreateCommand()
        cmd.CommandText = "Update table_forum set VisibleTo='" & VisibleTo.ToString & "' where Forum_ID=@ForumID"
        cmd.Parameters.AddWithValue("@ForumID", ForumID)
        cn.Open()
        Try
            Dim reader As SqlDataReader = cmd.ExecuteReader()
            reader.Close()
            cn.Close()
            Result.Result = True

        Catch ex As Exception
            Result.Result = False
            cn.Close()
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Same shape as Set_ForumVisibleTo, for the Status column. The name written, such as
    ''' ClosedByAdmin, is what Get_Forum_ByID parses back.
    ''' </summary>
    Public Shared Function Set_ForumStatus(ByVal ForumID As String, ByVal UserId As String, ByVal Status As ForumStatusEnum, ByVal DBCS As String) As StructureForum
        Dim Result As StructureForum

        Dim cn As New SqlConnection(DBCS)
        Dim cmd As SqlCommand = cn.CreateCommand()
        cmd.CommandText = "Update table_forum set status='" & Status.ToString & "' where Forum_ID=@ForumID"
        cmd.Parameters.AddWithValue("@ForumID", ForumID)
        cn.Open()
        Try
            Dim reader As SqlDataReader = cmd.ExecuteReader()
            reader.Close()
            cn.Close()
            Result.Result = True

        Catch ex As Exception
            Result.Result = False
            cn.Close()
        End Try

        Return Result
    End Function
    ''' <summary>
    ''' Repeats Create_Forum's field checks except the login check, then updates heading,
    ''' description, board and visibility. Status, ShowInHome, CreateDate and UserID are left as
    ''' they are.
    ''' </summary>
    Public Shared Function Edit_Forum(ByVal Forum_Id As Long, ByVal Heading As String, ByVal Drescption As String, ByVal ForumBoard_id As Long, ByVal VisibleTo As ForumVisibleToEnum, ByVal DBCS As String) As StructureForum
        Dim Result As StructureForum

        If Trim(Heading) = "" Then
            Result.Result = False
            Result.My_Error_message = " ForumName Cannot be blank. "
            Return Result
        End If


        If Len(Heading) > 100 Then
            Result.Result = False
            Result.My_Error_message = " Heading lenth must not be more then 100 character. "
            Return Result
        End If


        If Trim(Drescption) = "" Then
            Result.Result = False
            Result.My_Error_message = " ForumName Cannot be blank. "
            Return Result
        End If


        If Len(Drescption) > 500 Then
            Result.Result = False
            Result.My_Error_message = " Drescption lenth must not be more then 500 character. "
            Return Result
        End If


        Dim cn As New SqlConnection(DBCS)
        Dim comm As SqlCommand = cn.CreateCommand()
        cn.Open()
        comm.CommandText = "Update table_forum set heading=@Heading, Drescption=@Drescption, ForumBoard_id='" & ForumBoard_id & "', VisibleTo='" & VisibleTo.ToString & "' where Forum_Id='" & Forum_Id & "'"
        comm.Parameters.AddWithValue("@Heading", Heading.Trim)
        comm.Parameters.AddWithValue("@Drescption", Drescption)
        Dim reader As SqlDataReader
        Try
            ' As in Create_Forum, success means no exception, so a Forum_Id that matches no row
            ' still returns True.
            reader = comm.ExecuteReader
            Result.Result = True
            Result.Forum_Id = Forum_Id
            Result.Heading = Heading
            reader.Close()
            cn.Close()
        Catch ex As Exception
            Result.Result = False
            Result.My_Error_message = "Failed to Update forum.. " & vbCrLf & ex.Message
            cn.Close()
        End Try
        Return Result
    End Function

    ''' <summary>
    ''' Deletes one forum by id. Result is True only when exactly one row was removed, so an unknown
    ''' id returns False.
    ''' </summary>
    Public Shared Function Forum_Delete(ByVal Forum_ID As Long, ByVal dbcs As String) As StructureForum
        Dim Result As StructureForum

        Dim cn As New SqlConnection(dbcs)
        Dim cmd As SqlCommand = cn.CreateCommand()
        cn.Open()
        cmd.CommandText = "delete from Table_Forum where Forum_ID='" & Forum_ID & "'"
        Dim reader As SqlDataReader = cmd.ExecuteReader
        If reader.RecordsAffected = 1 Then
            Result.Result = True
            Result.My_Error_message = "Successfully Blog Deleted."
        Else
            Result.Result = False
            Result.My_Error_message = "Failed to Delete Blog."
        End If
        reader.Close()
        cn.Close()
        Return Result
    End Function

    ''' <summary>
    ''' Sets the ShowInHome flag by enum name, Yes or No. Exactly one updated row counts as success,
    ''' so an unknown id returns False.
    ''' </summary>
    Public Shared Function Forum_ShowinHome(ByVal Forum_ID As Long, ByVal ShowInHome As ShowInHomeEnum, ByVal dbcs As String) As StructureForum
        Dim Result As StructureForum

        Dim cn As New SqlConnection(dbcs)
        Dim cmd As SqlCommand = cn.CreateCommand()
        cn.Open()
        cmd.CommandText = "update Table_Forum set ShowInHome='" & ShowInHome.ToString & "' where Forum_ID='" & Forum_ID & "'"
        Dim reader As SqlDataReader = cmd.ExecuteReader
        If reader.RecordsAffected = 1 Then
            Result.Result = True
            Result.My_Error_message = "Successfully changed Forum setting."
        Else
            Result.Result = False
            Result.My_Error_message = "Failed to changed Forum setting."
        End If
        reader.Close()
        cn.Close()
        Return Result
    End Function

End Class
