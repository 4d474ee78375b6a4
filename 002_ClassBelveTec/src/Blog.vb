Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls
Imports ClassEnumeration
Imports ClassBelveTec.BelveTec
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Public Class Blog
    ''' <summary>
    ''' Used both as the returned record and as the outcome report. Result, My_Error_message and
    ''' Sys_Error_message describe the operation. blogImage is filled only by Blog_Get.
    ''' </summary>
    Public Structure StructureBlog
        Public BlogId As Long
        Public Heading As String
        Public Highlight As String
        Public Containt As String
        Public Imageid As Long
        Public BlogBoard_ID As Long
        Public userid As Long
        Public PostDate As Date
        Public Status As String
        Public ShowInHome As ShowInHomeEnum
        Public blogImage As Image.StructureImage
        Public Result As Boolean
        Public Sys_Error_Num As String
        Public Sys_Error_message As String
        Public My_Error_Num As String
        Public My_Error_message As String
    End Structure

    ''' <summary>
    ''' No is 0 and Yes is 1. Blog_ShowinHome stores the name text ('No' or 'Yes') through ToString,
    ''' not the number.
    ''' </summary>
    Public Enum ShowInHomeEnum
        No
        Yes
    End Enum

    ''' <summary>
    ''' Same scheme as the activity ids: a random 8-digit draw that recurses while Table_Blog
    ''' already holds that BlogId.
    ''' </summary>
    Public Shared Function NewBlogId(ByVal dbcs As String) As String
        NewBlogId = GetRandomNumber(10000000, 99999999)
        Dim dbc As SqlConnection = New SqlConnection(dbcs)
        Dim cmd As SqlCommand = dbc.CreateCommand
        cmd.CommandText = "SELECT * FROM Table_Blog where BlogId='" & Trim(NewBlogId) & "'"
        dbc.Open()
        Dim readerget As SqlDataReader
        readerget = cmd.ExecuteReader
        If readerget.HasRows = True Then
            NewBlogId = NewBlogId(dbcs)
        End If
        readerget.Close()
        dbc.Close()
    End Function

    ''' <summary>
    ''' The new id is reserved first, then the three text fields are quote-doubled and the row is
    ''' inserted with Status fixed to 'Visible' and the local time as Postdate. On success the
    ''' structure returns the id, heading, highlight and image id. On failure Result is False and
    ''' Sys_Error_message holds the exception text.
    ''' </summary>
    Public Shared Function Blog_Add(ByVal Heading As String, ByVal Highlight As String, ByVal Containt As String, ByVal blogBoard_id As Long, ByVal ImageId As Long, ByVal userid As Long, ByVal dbcs As String) As StructureBlog
        Dim output As New StructureBlog
        Dim newid As String = NewBlogId(dbcs)
        Heading = Heading.Replace("'", "''")
        Highlight = Highlight.Replace("'", "''")
        Containt = Containt.Replace("'", "''")
        Dim dbc1 As SqlConnection = New SqlConnection(dbcs)
        Dim cmd1 As SqlCommand = dbc1.CreateCommand
        dbc1.Open()
        cmd1.CommandText = "insert into Table_Blog (blogId, heading, Highlight, Containt, blogBoard_id, ImageId, userid, Postdate, Status) values('" & newid & "', N'" & Heading & "', N'" & Highlight & "', N'" & Containt & "', '" & blogBoard_id & "', '" & ImageId & "', '" & userid & "', '" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "', '" & "Visible" & "')"
        Dim datalisttoshow1 As SqlDataReader
        Try
            ' The connection is closed inside both the Try path and the Catch path, so it is
            ' released either way.
            datalisttoshow1 = cmd1.ExecuteReader
            datalisttoshow1.Close()
            dbc1.Close()
            output.Result = True
            ' newid is a string; assigning it to the Long field converts it implicitly, so
            ' "12345678" becomes 12345678.
            output.BlogId = newid
            ' Reversing the doubling returns the caller's text: it's was sent as it''s and comes
            ' back as it's.
            output.Heading = Heading.Replace("''", "'")
            output.Highlight = Highlight.Replace("''", "'")
            ' VB names are case-insensitive, so Imageid here is the ImageId parameter.
            output.Imageid = Imageid
            output.My_Error_message = "Successfully new Blog added."
        Catch ex As Exception
            output.Result = False
            output.My_Error_message = "Failed to add new Blog."
            output.Sys_Error_message = ex.Message
            dbc1.Close()
        End Try
        Return output
    End Function

    ''' <summary>
    ''' A LEFT JOIN is used so that a blog with no matching image row is still returned. Only the
    ''' first row is read, and Result is False when nothing matches. The reader and connection are
    ''' closed in Finally, but that protection covers only the reading after ExecuteReader.
    ''' </summary>
    Public Shared Function Blog_Get(ByVal BlogId As String, ByVal dbcs As String) As StructureBlog
        Dim output As New StructureBlog
        Dim dbc As SqlConnection = New SqlConnection(dbcs)
        Dim cmd As SqlCommand = dbc.CreateCommand
        dbc.Open()
        cmd.CommandText = "select Table_Blog.BlogId, Table_Blog.Heading, Table_Blog.BlogBoard_ID, Table_Blog.Highlight, Table_Blog.Containt, CONVERT(VARCHAR(19), Table_Blog.postdate, 120) AS postdate, Table_Blog.Imageid, table_image.ImageFileName, Table_Blog.userid from Table_Blog left JOIN table_image ON Table_Blog.ImageID=table_image.ImageID where blogId='" & Replace(BlogId, "'", "''") & "'"
        Dim datalisttoshow As SqlDataReader
        datalisttoshow = cmd.ExecuteReader
        Try
            If datalisttoshow.HasRows = True Then
                datalisttoshow.Read()
                output.BlogId = (datalisttoshow("BlogId"))
                output.Heading = datalisttoshow("Heading")
                output.Highlight = (datalisttoshow("Highlight"))
                output.Containt = (datalisttoshow("Containt"))
                output.BlogBoard_ID = (datalisttoshow("BlogBoard_ID"))
                ' CONVERT style 120 yields yyyy-mm-dd hh:mi:ss text, which is exactly the pattern
                ' ParseExact expects. A Nothing provider means the current culture is used.
                output.PostDate = Date.ParseExact(datalisttoshow("PostDate").ToString, "yyyy-MM-dd HH:mm:ss", Nothing)
                output.Imageid = (datalisttoshow("Imageid"))
                ' Only Table_Blog.Imageid is selected, so the name lookup falls back
                ' case-insensitively to that column. When the join finds no image, ImageFileName
                ' is DBNull, and DBNull.ToString gives an empty string.
                output.blogImage.ImageId = datalisttoshow("ImageID").ToString
                output.blogImage.ImageFileName = datalisttoshow("ImageFileName").ToString
                output.userid = (datalisttoshow("userid"))
                output.Result = True
            Else
                output.Result = False
            End If
        Finally
            datalisttoshow.Close()
            dbc.Close()
        End Try
        Return output
    End Function

    ''' <summary>
    ''' Overwrites heading, highlight, content, board, image and status for the given BlogID,
    ''' leaving Postdate and userid as they were. Result is True whenever the statement runs without
    ''' an exception, because RecordsAffected is not consulted, so an id with no row still reports
    ''' success.
    ''' </summary>
    Public Shared Function Blog_Edit(ByVal BlogID As Long, ByVal Heading As String, ByVal Highlight As String, ByVal Containt As String, ByVal blogBoard_id As Long, ByVal ImageId As Long, ByVal Status As String, ByVal dbcs As String) As StructureBlog
        Dim output As New StructureBlog
        Heading = Heading.Replace("'", "''")
        Highlight = Highlight.Replace("'", "''")
        Containt = Containt.Replace("'", "''")
        Dim dbc1 As SqlConnection = New SqlConnection(dbcs)
        Dim cmd1 As SqlCommand = dbc1.CreateCommand
        dbc1.Open()
        cmd1.CommandText = "Update Table_Blog set heading=N'" & Heading & "', Highlight=N'" & Highlight & "', Containt=N'" & Containt & "', blogBoard_id='" & blogBoard_id & "', ImageId='" & ImageId & "', Status='" & Replace(Status, "'", "''") & "' where BlogID='" & BlogID & "'"
        Dim datalisttoshow1 As SqlDataReader
        Try
            datalisttoshow1 = cmd1.ExecuteReader
            datalisttoshow1.Close()
            dbc1.Close()
            output.Result = True
            output.My_Error_message = "Successfully Blog Edited."
        Catch ex As Exception
            output.Result = False
            output.My_Error_message = "Failed to Edit Blog."
            output.Sys_Error_message = ex.Message
            dbc1.Close()
        End Try
        Return output
    End Function

    ''' <summary>
    ''' Result is True only when exactly one row was removed. For an unknown id, 0 rows are affected
    ''' and the result is False. Exceptions are not caught here.
    ''' </summary>
    Public Shared Function Blog_Delete(ByVal BlogID As Long, ByVal dbcs As String) As StructureBlog
        Dim output As New StructureBlog
        Dim dbc1 As SqlConnection = New SqlConnection(dbcs)
        Dim cmd1 As SqlCommand = dbc1.CreateCommand
        dbc1.Open()
        cmd1.CommandText = "delete from Table_Blog where BlogID='" & BlogID & "'"
        Dim datalisttoshow1 As SqlDataReader
        datalisttoshow1 = cmd1.ExecuteReader
        If datalisttoshow1.RecordsAffected = 1 Then
            output.Result = True
            output.My_Error_message = "Successfully Blog Deleted."
        Else
            output.Result = False
            output.My_Error_message = "Failed to Delete Blog."
        End If
        datalisttoshow1.Close()
        dbc1.Close()
        Return output
    End Function

    ''' <summary>
    ''' The enum is written by name, so Yes is stored as 'Yes'. As with the delete, success requires
    ''' exactly one affected row.
    ''' </summary>
    Public Shared Function Blog_ShowinHome(ByVal BlogID As Long, ByVal ShowInHome As ShowInHomeEnum, ByVal dbcs As String) As StructureBlog
        Dim output As New StructureBlog
        Dim dbc1 As SqlConnection = New SqlConnection(dbcs)
        Dim cmd1 As SqlCommand = dbc1.CreateCommand
        dbc1.Open()
        cmd1.CommandText = "update Table_Blog set ShowInHome='" & ShowInHome.ToString & "' where BlogID='" & BlogID & "'"
        Dim datalisttoshow1 As SqlDataReader
        datalisttoshow1 = cmd1.ExecuteReader
        If datalisttoshow1.RecordsAffected = 1 Then
            output.Result = True
            output.My_Error_message = "Successfully changed blog setting."
        Else
            output.Result = False
            output.My_Error_message = "Failed to changed blog setting."
        End If
        datalisttoshow1.Close()
        dbc1.Close()
        Return output
    End Function

    ''' <summary>
    ''' COUNT(*) always returns one row, so the HasRows branch is the one taken. The count is
    ''' converted to text, so a user with 3 blogs yields "3", and a user with none yields "0".
    ''' </summary>
    Public Shared Function BlogCount_ByUserId(ByVal UserID As Long, ByVal dbcs As String) As StructureResult
        Dim output As New StructureResult
        Dim dbc As SqlConnection = New SqlConnection(dbcs)
        Dim cmd As SqlCommand = dbc.CreateCommand
        dbc.Open()
        cmd.CommandText = "select count (*) as blogcount from Table_Blog where UserId='" & UserID & "'"
        Dim datalisttoshow As SqlDataReader
        datalisttoshow = cmd.ExecuteReader
        If datalisttoshow.HasRows = True Then
            datalisttoshow.Read()
            output.Result = True
            output.OutPutString = (datalisttoshow("blogcount"))
        Else
            output.Result = False
            output.OutPutString = 0
        End If
        datalisttoshow.Close()
        dbc.Close()
        Return output
    End Function
End Class
