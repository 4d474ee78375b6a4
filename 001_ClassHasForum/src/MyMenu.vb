' Keeps a tree of menu entries in table_Menu, each identified by a random five-digit ID.
' Create_Menu looks up the parent through Get_Menu and derives the new entry's depth and
' slash-separated ancestor path from it. It then takes a free ID from NewMenuID and inserts the
' row. Delete_Menu removes an entry with all its descendants by recursing through ParentId, and
' the two setters update single columns in place. Every method opens and closes its own connection
' from DBCS.
Imports ClassHasForum.HasForum
Public Class MyMenu
    ''' <summary>
    ''' menuDept is 0 for top-level entries and one more than the parent's otherwise; menuvaluepath
    ''' lists the ancestor IDs from the top down, joined by "/".
    ''' </summary>
    Public Structure StructureMenu
        Dim MenuID As String
        Dim MenuText As String
        Dim MenuTarget As String
        Dim MenuPosition As Integer
        Dim ParentId As String
        Dim menuDept As Integer
        Dim menuvaluepath As String
        Dim MenuGroup As String
        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure
    ''' <summary>
    ''' The candidate comes from GetRandomNumber(10000, 99999). If a row already holds it, the
    ''' method calls itself for a fresh candidate, so the returned ID was unused when it was
    ''' checked. Each retry costs another query and another connection.
    ''' </summary>
    Public Shared Function NewMenuID(DBCS As String) As String
        Dim Menuid As String = GetRandomNumber(10000, 99999)
        Dim sqlcmd As SqlClient.SqlCommand
        Dim sqlcon As SqlClient.SqlConnection
        Dim MyReader As SqlClient.SqlDataReader

        sqlcon = New SqlClient.SqlConnection(DBCS)
        sqlcmd = sqlcon.CreateCommand
        sqlcmd.CommandText = "SELECT * FROM table_Menu where menuId=@MenuId"
        sqlcmd.Parameters.AddWithValue("@MenuId", Trim(Menuid))
        sqlcon.Open()
        MyReader = sqlcmd.ExecuteReader
        If MyReader.HasRows Then
            Menuid = NewMenuID(DBCS)
        End If
        MyReader.Close()
        sqlcon.Close()
        Return Menuid

    End Function

    Public Shared Function Create_Menu(MenuText As String, MenuTarget As String, MenuPosition As Integer, ParentId As String, MenuGroup As String, DBCS As String) As StructureMenu
        Dim MYReturn As New StructureMenu
        Dim mypath As String = ""
        Dim MyParent As StructureMenu = Get_Menu(ParentId, DBCS)

        ' An unknown or missing ParentId makes the entry top-level: its ParentId is stored as "0",
        ' its depth becomes -1 + 1 = 0, and mypath stays empty.
        If Not MyParent.Result Then
            MyParent.MenuID = "0"
            MyParent.menuDept = -1
            MyParent.menuvaluepath = " "
        Else

            ' The string ParentId is compared as a number here, so "0" marks a top-level parent.
            ' Example: a child of top-level 12345 gets path "12345", and a child of 23456, whose
            ' path is "12345", gets "12345/23456".
            If MyParent.ParentId = 0 Then
                mypath = MyParent.MenuID
            Else
                mypath = Trim(MyParent.menuvaluepath) & "/" & MyParent.MenuID
            End If

        End If
        Dim sqlcmd As SqlClient.SqlCommand
        Dim sqlcon As SqlClient.SqlConnection
        Dim MyReader As SqlClient.SqlDataReader

        ' The ID is drawn before this connection opens, so the free-ID check and the insert are
        ' separate queries.
        Dim MenuID As String = NewMenuID(DBCS)
        sqlcon = New SqlClient.SqlConnection(DBCS)
        sqlcmd = sqlcon.CreateCommand
        sqlcon.Open()
        sqlcmd.CommandText = "insert into table_Menu (Menuid, MenuText, MenuTarget, MenuPosition, ParentId, menuDept,menuvaluepath, MenuGroup) values(@MenuId, @MenuText, @MenuTarget, @MenuPosition, @ParentId, @menuDept, @menuvaluepath, @MenuGroup)"
        sqlcmd.Parameters.AddWithValue("@MenuId", MenuID)
        sqlcmd.Parameters.AddWithValue("@MenuText", If(MenuText, ""))
        sqlcmd.Parameters.AddWithValue("@MenuTarget", If(MenuTarget, ""))
        sqlcmd.Parameters.AddWithValue("@MenuPosition", MenuPosition)
        sqlcmd.Parameters.AddWithValue("@ParentId", If(MyParent.MenuID, ""))
        sqlcmd.Parameters.AddWithValue("@menuDept", MyParent.menuDept + 1)
        sqlcmd.Parameters.AddWithValue("@menuvaluepath", If(mypath, ""))
        sqlcmd.Parameters.AddWithValue("@MenuGroup", If(MenuGroup, ""))
        MyReader = sqlcmd.ExecuteReader
        MYReturn.Result = True
        MYReturn.MenuID = MenuID
        MyReader.Close()
        sqlcon.Close()
        ' The activity is written with blank user and key fields under the "Topic" type, whatever
        ' the menu group.
        MyActivity.Create_Activity(" ", "Topic", " ", "New menu Created", DBCS, "Information")
        Return MYReturn
    End Function
    Public Shared Function Get_Menu(MenuId As String, DBCS As String) As StructureMenu
        Dim MYReturn As New StructureMenu
        Dim sqlcmd As SqlClient.SqlCommand
        Dim sqlcon As SqlClient.SqlConnection
        Dim MyReader As SqlClient.SqlDataReader
        sqlcon = New SqlClient.SqlConnection(DBCS)
        sqlcmd = sqlcon.CreateCommand
        sqlcon.Open()
        sqlcmd.CommandText = "select * from table_Menu where menuid=@MenuId"
        sqlcmd.Parameters.AddWithValue("@MenuId", If(MenuId, ""))
        MyReader = sqlcmd.ExecuteReader

        ' Only the first matching row is read; with no match, Result is False and the other fields
        ' keep their defaults, which Create_Menu relies on to fall back to a top-level entry.
        If MyReader.HasRows Then
            MyReader.Read()
            MYReturn.MenuID = MyReader("MenuID")
            MYReturn.MenuText = MyReader("MenuText")
            MYReturn.MenuPosition = MyReader("MenuPosition")
            MYReturn.MenuTarget = MyReader("MenuTarget")
            MYReturn.ParentId = MyReader("ParentId")
            MYReturn.menuDept = MyReader("menuDept")
            MYReturn.menuvaluepath = MyReader("menuvaluepath")
            MYReturn.MenuGroup = MyReader("MenuGroup")
            MYReturn.Result = True
        Else
            MYReturn.Result = False
        End If
        MyReader.Close()
        sqlcon.Close()
        Return MYReturn
    End Function

    ''' <summary>
    ''' Descendants are removed depth-first before the entry itself: each child found under this ID
    ''' is deleted by a recursive call on its own connection while this reader is still open.
    ''' </summary>
    Public Shared Function Delete_Menu(MenuId As String, DBCS As String) As StructureMenu
        Dim MYReturn As New StructureMenu
        Dim sqlcmd As SqlClient.SqlCommand
        Dim sqlcon As SqlClient.SqlConnection
        Dim MyReader As SqlClient.SqlDataReader
        sqlcon = New SqlClient.SqlConnection(DBCS)
        sqlcmd = sqlcon.CreateCommand
        sqlcon.Open()
        sqlcmd.CommandText = "select * from table_Menu where ParentId=@MenuId"
        sqlcmd.Parameters.AddWithValue("@MenuId", If(MenuId, ""))
        MyReader = sqlcmd.ExecuteReader
        If MyReader.HasRows Then

            While MyReader.Read
                Delete_Menu(MyReader("MenuID"), DBCS)
            End While
        End If
        MyReader.Close()
        ' The same command is reused, so the @MenuId parameter added above still holds this
        ' entry's ID for the delete.
        sqlcmd.CommandText = "delete from table_Menu where MenuID=@MenuId"
        MyReader = sqlcmd.ExecuteReader
        MyReader.Close()
        sqlcon.Close()
        ' The structure comes back with its defaults, so Result is False even after a delete.
        Return MYReturn
    End Function
    ''' <summary>
    ''' The position arrives as text and is passed through unchanged, so converting it to the
    ''' column's type happens on the database side; the returned structure keeps its defaults.
    ''' </summary>
    Public Shared Function Set_MenuPosition(MenuId As String, position As String, DBCS As String) As StructureMenu
        Dim sqlcmd As SqlClient.SqlCommand
        Dim sqlcon As SqlClient.SqlConnection
        Dim MyReader As SqlClient.SqlDataReader
        Dim MYReturn As New StructureMenu
        sqlcon = New SqlClient.SqlConnection(DBCS)
        sqlcmd = sqlcon.CreateCommand
        sqlcon.Open()
        sqlcmd.CommandText = "update table_Menu set MenuPosition=@Position where menuid=@MenuId"
        sqlcmd.Parameters.AddWithValue("@Position", If(position, ""))
        sqlcmd.Parameters.AddWithValue("@MenuId", If(MenuId, ""))
        MyReader = sqlcmd.ExecuteReader
        MyReader.Close()
        sqlcon.Close()
        Return MYReturn
    End Function
    ''' <summary>
    ''' Only the target column changes; the returned structure keeps its defaults, so Result stays
    ''' False.
    ''' </summary>
    Public Shared Function Set_MenuTarget(MenuId As String, MenuTarget As String, DBCS As String) As StructureMenu
        Dim sqlcmd As SqlClient.SqlCommand
        Dim sqlcon As SqlClient.SqlConnection
        Dim MyReader As SqlClient.SqlDataReader
        Dim MYReturn As New StructureMenu
        sqlcon = New SqlClient.SqlConnection(DBCS)
        sqlcmd = sqlcon.CreateCommand
        sqlcon.Open()
        sqlcmd.CommandText = "update table_Menu set MenuTarget=@MenuTarget where menuid=@MenuId"
        sqlcmd.Parameters.AddWithValue("@MenuTarget", If(MenuTarget, ""))
        sqlcmd.Parameters.AddWithValue("@MenuId", If(MenuId, ""))
        MyReader = sqlcmd.ExecuteReader
        MyReader.Close()
        sqlcon.Close()
        Return MYReturn
    End Function
End Class
