Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls
Imports ClassEnumeration
Imports ClassBelveTec.BelveTec
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Public Class PictureAlbum
    ''' <summary>
    ''' Album_Id and UserID are strings here, while PictureAlbumList filters by a Long user id.
    ''' </summary>
    Public Structure StructurePictureAlbum
        Public Album_Id As String
        Public AlbumName As String
        Public Description As String
        Public UserID As String
        Public PictureBoard_id As Long
        Public CoverImageID As Long
        Public VisibleTo As AlbumVisibleToEnum
        Public CreateDate As Date
        Public Status As AlbumStatusEnum
        Public Result As Boolean
        Public Sys_Error_Num As String
        Public Sys_Error_message As String
        Public My_Error_Num As String
        Public My_Error_message As String
    End Structure

    ''' <summary>
    ''' Same random-draw-and-retry scheme as the other ids, checked against
    ''' table_PictureAlbum.Album_Id.
    ''' </summary>
    Public Shared Function NEWAlbumId(ByVal DBCS As String) As String
        NEWAlbumId = GetRandomNumber(10000000, 99999999)
        Dim dbc As SqlConnection = New SqlConnection(DBCS)
        Dim cmd As SqlCommand = dbc.CreateCommand
        cmd.CommandText = "SELECT * FROM table_PictureAlbum where Album_Id='" & Trim(NEWAlbumId) & "'"
        dbc.Open()
        Dim readerget As SqlDataReader
        readerget = cmd.ExecuteReader
        If readerget.HasRows = True Then
            NEWAlbumId = NEWAlbumId(DBCS)
        End If
        readerget.Close()
        dbc.Close()
    End Function
    ''' <summary>
    ''' Stored by name through ToString and read back with a case-insensitive Enum.Parse, so
    ''' renaming a member breaks rows already written.
    ''' </summary>
    Public Enum AlbumVisibleToEnum
        EveryOne
        SiteMembers
        Connected
        Followers
        OnlyMe
    End Enum
    ''' <summary>
    ''' Create_Album never writes Status; Get_Album_ByID parses whatever text the Status column
    ''' holds.
    ''' </summary>
    Public Enum AlbumStatusEnum
        Active
        Closed
    End Enum
    ''' <summary>
    ''' The checks run in order: login, blank name, name length, blank description, description
    ''' length. Each failure returns immediately without touching the database. Lengths are measured
    ''' before quotes are doubled, so a 100-character name containing an apostrophe still passes
    ''' even though its literal is longer.
    ''' </summary>
    Public Shared Function Create_Album(ByVal AlbumName As String, ByVal Description As String, ByVal PictureBoard_id As Long, ByVal CoverImageID As Long, ByVal UserID As String, ByVal VisibleTo As AlbumVisibleToEnum, ByVal DBCS As String) As StructurePictureAlbum
        Dim output As New StructurePictureAlbum
        ' Both sides are strings, so this is a text comparison, not a numeric one. "", "0", "1"
        ' and "05" are rejected ("05" sorts before "1"), while "2" and "10" pass.
        If Trim(UserID) <= "1" Then
            output.Result = False
            output.My_Error_message = "Please login to create Album."
            Return output
        End If
        ' Trim turns Nothing into an empty string, so a missing name is reported as blank here.
        If Trim(AlbumName) = "" Then
            output.Result = False
            output.My_Error_message = " AlbumName Cannot be blank. "
            Return output
        End If
        If Len(AlbumName) > 100 Then
            output.Result = False
            output.My_Error_message = " AlbumName lenth must not be more then 100 character. "
            Return output
        End If
        AlbumName = AlbumName.Replace("'", "''")
        If Trim(Description) = "" Then
            output.Result = False
            output.My_Error_message = " Drescption Cannot be blank. "
            Return output
        End If
        If Len(Description) > 500 Then
            output.Result = False
            output.My_Error_message = " Drescption lenth must not be more then 500 character. "
            Return output
        End If
        Description = Description.Replace("'", "''")
        ' The id is drawn only after all validation has passed, so rejected calls cost no database
        ' round trip.
        Dim newid As String = NEWAlbumId(DBCS)
        Dim dbc1 As SqlConnection = New SqlConnection(DBCS)
        Dim cmd1 As SqlCommand = dbc1.CreateCommand
        dbc1.Open()
        ' The name is trimmed only in the stored copy. VisibleTo goes in as its name, and
        ' CreateDate is local time.
        cmd1.CommandText = "insert into table_PictureAlbum (Album_ID,  AlbumName, Description, PictureBoard_id, CoverImageID, VisibleTo, CreateDate, userID) values('" & newid & "', N'" & AlbumName.Trim & "', N'" & Description & "', '" & PictureBoard_id & "', '" & CoverImageID & "', '" & VisibleTo.ToString & "', '" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "', '" & Replace(UserID, "'", "''") & "')"
        Dim datalisttoshow1 As SqlDataReader
        Try
            datalisttoshow1 = cmd1.ExecuteReader
            output.Result = True
            output.Album_Id = newid
            ' The returned name is un-doubled but not trimmed, so it keeps any leading or trailing
            ' spaces that the stored name lacks.
            output.AlbumName = AlbumName.Replace("''", "'")
            datalisttoshow1.Close()
            dbc1.Close()
        Catch ex As Exception
            output.Result = False
            ' The exception text is appended to My_Error_message; Sys_Error_message is left empty
            ' on this path.
            output.My_Error_message = "Failed to create album.. " & vbCrLf & ex.Message
            dbc1.Close()
        End Try
        Return output
    End Function

    ''' <summary>
    ''' SELECT * over the join returns UserID twice. A name lookup takes the first match, which is
    ''' the album's column because the album table comes first. CoverImageID and CreateDate are not
    ''' copied into the result. A VisibleTo or Status value that is not a member name makes
    ''' Enum.Parse throw.
    ''' </summary>
    Public Shared Function Get_Album_ByID(ByVal Album_ID As String, ByVal DBCS As String) As StructurePictureAlbum
        Dim OutPut As New StructurePictureAlbum
        Dim dbc As SqlConnection = New SqlConnection(DBCS)
        Dim cmd As SqlCommand = dbc.CreateCommand
        cmd.CommandText = "select * from table_PictureAlbum LEFT JOIN table_USER ON table_PictureAlbum.UserID=table_USER.UserID where table_PictureAlbum.Album_ID='" & Replace(Album_ID, "'", "''") & "'"
        dbc.Open()
        Dim datareader1 As SqlDataReader
        datareader1 = cmd.ExecuteReader
        If datareader1.HasRows = True Then
            datareader1.Read()
            OutPut.Result = True
            OutPut.Album_Id = datareader1("Album_ID")
            OutPut.AlbumName = datareader1("AlbumName")
            OutPut.Description = datareader1("Description")
            OutPut.PictureBoard_id = datareader1("PictureBoard_id")
            OutPut.UserID = datareader1("UserID")
            OutPut.VisibleTo = [Enum].Parse(GetType(AlbumVisibleToEnum), datareader1("VisibleTo"), True)
            OutPut.Status = [Enum].Parse(GetType(AlbumStatusEnum), datareader1("Status"), True)
        Else
            OutPut.Result = False
        End If
        datareader1.Close()
        dbc.Close()
        Return OutPut
    End Function
    ''' <summary>
    ''' Returns the user's albums sorted by name with only Album_Id, AlbumName and Result filled.
    ''' With no albums the list is empty, not Nothing.
    ''' </summary>
    Public Shared Function PictureAlbumList(ByVal Userid As Long, ByVal DBCS As String) As List(Of StructurePictureAlbum)
        Dim OutPut As New List(Of StructurePictureAlbum)
        Dim dbc As SqlConnection = New SqlConnection(DBCS)
        Dim cmd As SqlCommand = dbc.CreateCommand
        cmd.CommandText = "SELECT TPA.Album_id, TPA.[AlbumName] "
        cmd.CommandText = cmd.CommandText & "FROM [Table_PictureAlbum] TPA "
        cmd.CommandText = cmd.CommandText & "WHERE (TPA.[UserID] ='" & Userid & "') "
        cmd.CommandText = cmd.CommandText & " ORDER BY TPA.[AlbumName]"
        dbc.Open()
        Dim datareader As SqlDataReader
        datareader = cmd.ExecuteReader
        If datareader.HasRows = True Then
            Do While datareader.Read
                ' A fresh structure is created on each pass, so each list entry is independent.
                Dim sOutPut As New StructurePictureAlbum
                sOutPut.Result = True
                sOutPut.Album_Id = datareader("Album_Id")
                sOutPut.AlbumName = datareader("AlbumName")
                OutPut.Add(sOutPut)
            Loop
        End If
        datareader.Close()
        dbc.Close()
        Return OutPut
    End Function
End Class
