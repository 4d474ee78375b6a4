' Creates, reads and edits custom content pages in table_CustomPage, each keyed by a route heading
' made from its heading. Create_Page checks the heading and the meta-field lengths, then inserts
' the row with a timestamp from the server. It records an activity only when the insert succeeds.
' Get_CustomPage reads a page back by route heading. Edit_Page overwrites every field except the
' key, refreshes the timestamp and always records an edit activity. Each call uses its own
' connection from DBCS.
Imports ClassHasForum.HasForum
Imports System.Data.SqlClient
Public Class MyPages

    ''' <summary>
    ''' Used both as page data and as a call result: Result says whether the call succeeded, and
    ''' My_Error_message holds the validation or database message from Create_Page.
    ''' </summary>
    Public Structure StructureCustomPage
        Dim RoutHeading As String
        Dim Heading As String
        Dim MetaTitle As String
        Dim MetaDrescption As String
        Dim MetaKeyword As String
        Dim PageBody As String
        Dim PostDate As Date
        Dim UserName As String
        Dim MasterLayout As String
        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure
    Public Shared Function Create_Page(Heading As String, PageBody As String, MetaTitle As String, metaDrescption As String, Metakeyword As String _
                                       , UserName As String, masterLayOut As String, DBCS As String) As StructureCustomPage
        Dim MYReturn As New StructureCustomPage
        ' VB's Trim turns Nothing into an empty string, so a missing user name also becomes
        ' "Guest".
        If Trim(UserName) = "" Then
            UserName = "Guest"
        End If
        ' The checks run in this order, and the first failure returns with its message, so each
        ' call reports at most one problem. Len counts the untrimmed text and treats Nothing as 0,
        ' so a missing MetaTitle, description or keyword passes. Example: a 101-character heading
        ' returns "...Current lenth is 101".
        If Trim(Heading) = "" Then
            MYReturn.Result = False
            MYReturn.My_Error_message = "You must enter and page heading"
            Return MYReturn
        End If
        If Len(Heading) > 100 Then
            MYReturn.Result = False
            MYReturn.My_Error_message = "Maximum page heading lenth is 100, Current lenth is " & Len(Heading)
            Return MYReturn
        End If
        If Len(MetaTitle) > 100 Then
            MYReturn.Result = False
            MYReturn.My_Error_message = "Maximum page MetaTitle lenth is 100, Current lenth is " & Len(MetaTitle)
            Return MYReturn
        End If
        If Len(metaDrescption) > 500 Then
            MYReturn.Result = False
            MYReturn.My_Error_message = "Maximum page metaDrescption lenth is 500, Current lenth is " & Len(metaDrescption)
            Return MYReturn
        End If
        If Len(Metakeyword) > 100 Then
            MYReturn.Result = False
            MYReturn.My_Error_message = "Maximum page Metakeyword lenth is 100, Current lenth is " & Len(Metakeyword)
            Return MYReturn
        End If

        Dim sqlcmd As SqlCommand
        Dim sqlcon As SqlConnection
        Dim MyReader As SqlDataReader
        Dim RoutHeading As String
        ' Only the outer spaces are removed before each inner space becomes a hyphen, so "About
        ' Us" gives "About-Us"; Get_CustomPage and Edit_Page look pages up by this value.
        RoutHeading = Heading.Trim().Replace(" ", "-")

        sqlcon = New SqlClient.SqlConnection(DBCS)
        sqlcmd = sqlcon.CreateCommand
        sqlcmd.CommandText = "insert into table_CustomPage (RoutHeading, Heading, MetaTitle, MetaDrescption, Metakeyword, pageBody, Username, masterLayOut, PostDate) values(@RoutHeading, @Heading, @MetaTitle, @MetaDrescption, @Metakeyword, @PageBody, @UserName, @masterLayOut, @PostDate)"
        sqlcmd.Parameters.AddWithValue("@RoutHeading", RoutHeading)
        sqlcmd.Parameters.AddWithValue("@Heading", Heading.Trim)
        sqlcmd.Parameters.AddWithValue("@MetaTitle", Trim(MetaTitle))
        sqlcmd.Parameters.AddWithValue("@MetaDrescption", If(metaDrescption, ""))
        sqlcmd.Parameters.AddWithValue("@Metakeyword", If(Metakeyword, ""))
        sqlcmd.Parameters.AddWithValue("@PageBody", PageBody)
        sqlcmd.Parameters.AddWithValue("@UserName", UserName)
        sqlcmd.Parameters.AddWithValue("@masterLayOut", If(masterLayOut, ""))
        sqlcmd.Parameters.AddWithValue("@PostDate", GetServerGateTime(DBCS).ToString("yyyy-MM-ddTHH:mm:ss"))
        ' A failure to open the connection or to insert is caught here and returned with Result
        ' False and the exception text in My_Error_message. The timestamp was fetched before this
        ' block, so a failure there still throws.
        Try
            sqlcon.Open()
            MyReader = sqlcmd.ExecuteReader
            MYReturn.Result = True
            MYReturn.RoutHeading = RoutHeading
            MyReader.Close()
            sqlcon.Close()
        Catch ex As Exception
            MYReturn.Result = False
            MYReturn.My_Error_message = ex.Message
            sqlcon.Close()
            Return MYReturn
        End Try
        ' Reached only when the insert succeeded, because the Catch returns early.
        MyActivity.Create_Activity(UserName, "CustomPage", RoutHeading, "New Page Created by " & UserName, DBCS, "Information")
        Return MYReturn
    End Function
    Public Shared Function Get_CustomPage(RoutHeading As String, DBCS As String) As StructureCustomPage
        Dim MYReturn As New StructureCustomPage
        Dim sqlcmd As SqlCommand
        Dim sqlcon As SqlConnection
        Dim MyReader As SqlDataReader
        sqlcon = New SqlClient.SqlConnection(DBCS)
        sqlcmd = sqlcon.CreateCommand
        sqlcmd.CommandText = "SELECT * from table_CustomPage where RoutHeading=@RoutHeading"
        ' Trim turns Nothing into "" and strips surrounding spaces, so a padded route heading
        ' still matches.
        sqlcmd.Parameters.AddWithValue("@RoutHeading", Trim(RoutHeading))
        sqlcon.Open()
        MyReader = sqlcmd.ExecuteReader
        ' Only the first matching row is read; with no match, Result is False and the other fields
        ' keep their defaults.
        If MyReader.HasRows Then
            MyReader.Read()
            MYReturn.RoutHeading = MyReader("RoutHeading")
            MYReturn.Heading = MyReader("Heading")
            MYReturn.PageBody = MyReader("PageBody")
            MYReturn.MetaTitle = MyReader("MetaTitle")
            MYReturn.MetaDrescption = MyReader("MetaDrescption")
            MYReturn.MetaKeyword = MyReader("MetaKeyword")
            MYReturn.MasterLayout = MyReader("MasterLayout")
            MYReturn.UserName = MyReader("UserName")
            MYReturn.Result = True
        Else
            MYReturn.Result = False
        End If

        MyReader.Close()
        sqlcon.Close()
        Return MYReturn
    End Function


    ''' <summary>
    ''' Unlike Create_Page, this makes no blank or length checks. The RoutHeading key is never
    ''' rewritten, so a page keeps its route even when its heading changes.
    ''' </summary>
    Public Shared Function Edit_Page(RoutHeading As String, Heading As String, PageBody As String, MetaTitle As String, metaDrescption As String, Metakeyword As String _
                                       , UserName As String, masterLayOut As String, DBCS As String) As StructureCustomPage
        Dim MYReturn As New StructureCustomPage
        If Trim(UserName) = "" Then
            UserName = "Guest"
        End If
        Dim sqlcmd As SqlCommand
        Dim sqlcon As SqlConnection
        Dim MyReader As SqlDataReader

        sqlcon = New SqlClient.SqlConnection(DBCS)
        sqlcmd = sqlcon.CreateCommand
        sqlcon.Open()
        sqlcmd.CommandText = "update table_CustomPage set Heading=@Heading, MetaTitle=@MetaTitle, MetaDrescption=@MetaDrescption, Metakeyword=@Metakeyword, pageBody=@PageBody, Username=@UserName, masterLayOut=@masterLayOut, PostDate=@PostDate where RoutHeading=@RoutHeading"
        sqlcmd.Parameters.AddWithValue("@Heading", Trim(Heading))
        sqlcmd.Parameters.AddWithValue("@MetaTitle", Trim(MetaTitle))
        sqlcmd.Parameters.AddWithValue("@MetaDrescption", If(metaDrescption, ""))
        sqlcmd.Parameters.AddWithValue("@Metakeyword", If(Metakeyword, ""))
        sqlcmd.Parameters.AddWithValue("@PageBody", If(PageBody, ""))
        sqlcmd.Parameters.AddWithValue("@UserName", UserName)
        sqlcmd.Parameters.AddWithValue("@masterLayOut", If(masterLayOut, ""))
        ' PostDate is replaced with the server time on every edit, so it holds the time of the
        ' last edit rather than creation.
        sqlcmd.Parameters.AddWithValue("@PostDate", GetServerGateTime(DBCS).ToString("yyyy-MM-ddTHH:mm:ss"))
        sqlcmd.Parameters.AddWithValue("@RoutHeading", If(RoutHeading, ""))
        MyReader = sqlcmd.ExecuteReader
        ' Result is True whenever the update ran, even if no page had that route heading, and the
        ' edit activity below is written in either case.
        MYReturn.Result = True
        MYReturn.RoutHeading = RoutHeading
        MyReader.Close()
        sqlcon.Close()
        MyActivity.Create_Activity(UserName, "CustomPage", RoutHeading, "Custom Page Edited by " & UserName, DBCS, "Information")
        Return MYReturn
    End Function
End Class
