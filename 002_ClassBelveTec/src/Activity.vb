Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls
Imports ClassEnumeration
Imports ClassBelveTec.BelveTec
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Public Class Activity
    ''' <summary>
    ''' Carries one activity row together with the outcome of an operation on it. AddNewActivity
    ''' fills only Result and My_Error_message; the row fields stay at their defaults.
    ''' </summary>
    Public Structure StructureActivity
        Public ActivityId As Long
        Public Activity As String
        Public UserId As Long
        Public ActivityPoint As Long
        Public ActivityDate As Date
        Public ActivityImportance As ActivityImportanceEnum
        Public Activity_UserID As Long
        Public Activity_WorkGroupID As Long
        Public Activity_BlogBoardID As Long
        Public Activity_BlogID As Long
        Public Activity_ForumBoardID As Long
        Public Activity_ForumID As Long
        Public Activity_ErrorNum As Long
        Public Activity_ErrorMessage As String
        Public Result As Boolean
        Public OutPutString As String
        Public Sys_Error_Num As String
        Public Sys_Error_message As String
        Public My_Error_Num As String
        Public My_Error_message As String
    End Structure

    ''' <summary>
    ''' GetRandomNumber is called with the bounds 10000000 and 99999999 and the result is checked
    ''' against Table_Activity. If a row with that id already exists, the function calls itself for
    ''' a fresh draw, so each level of recursion does one lookup. The value returned is an id that
    ''' was not found at the moment of its own check.
    ''' </summary>
    Public Shared Function NewActivityId(ByVal dbcs As String) As String
        NewActivityId = GetRandomNumber(10000000, 99999999)
        Dim dbc As SqlConnection = New SqlConnection(dbcs)
        Dim cmd As SqlCommand = dbc.CreateCommand
        ' The id is compared as a quoted literal, so it matches the text form of the stored value.
        cmd.CommandText = "SELECT * FROM Table_Activity where ActivityId='" & Trim(NewActivityId) & "'"
        dbc.Open()
        Dim readerget As SqlDataReader
        readerget = cmd.ExecuteReader
        If readerget.HasRows = True Then
            NewActivityId = NewActivityId(dbcs)
        End If
        readerget.Close()
        dbc.Close()
    End Function

    ''' <summary>
    ''' Info is 0, Warning is 1 and Errors is 2. AddNewActivity concatenates the enum into its SQL,
    ''' and VB's &amp; operator uses the underlying number, so a Warning is stored as '1' and not as
    ''' its name.
    ''' </summary>
    Public Enum ActivityImportanceEnum
        Info
        Warning
        Errors
    End Enum

    ''' <summary>
    ''' The id is drawn before the insert is built, so a collision check has already run when the
    ''' row is written. Activity, userid and the error message have their single quotes doubled; the
    ''' numeric arguments are written as quoted literals. The date is local time in ISO form with a
    ''' T separator.
    ''' </summary>
    Public Shared Function AddNewActivity(ByVal Activity As String, ByVal userid As String, ByVal ActivityPoint As Long, ByVal ActivityImportance As ActivityImportanceEnum, ByVal Activity_UserID As Long, ByVal Activity_WorkGroupID As Long, ByVal Activity_BlogboardId As Long, ByVal Activity_blogId As Long, ByVal Activity_ForumBoardId As Long, ByVal Activity_ForumId As Long, ByVal Activity_ErrorNum As Long, ByVal Activity_ErrorMessage As String, ByVal dbcs As String) As StructureActivity
        Dim output As New StructureActivity
        Dim newid As String = NewActivityId(dbcs)
        ' Doubling keeps an apostrophe inside the literal: O'Neil becomes O''Neil and is stored as
        ' O'Neil.
        Activity = Activity.Replace("'", "''")
        Dim dbc1 As SqlConnection = New SqlConnection(dbcs)
        Dim cmd1 As SqlCommand = dbc1.CreateCommand
        dbc1.Open()
        cmd1.CommandText = "insert into Table_Activity (ActivityId, Activity, Activitydate, userid, ActivityPoint, ActivityImportance, Activity_UserID, Activity_WorkGroupID, Activity_BlogboardId, Activity_blogId, Activity_ForumBoardId, Activity_ForumId, Activity_ErrorNum, Activity_ErrorMessage) values('" & newid & "', N'" & Activity & "', N'" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "', '" & Replace(userid, "'", "''") & "', '" & ActivityPoint & "', '" & ActivityImportance & "', '" & Activity_UserID & "', '" & Activity_WorkGroupID & "', '" & Activity_BlogboardId & "', '" & Activity_blogId & "', '" & Activity_ForumBoardId & "', '" & Activity_ForumId & "', '" & Activity_ErrorNum & "', '" & Replace(Activity_ErrorMessage, "'", "''") & "')"
        Dim datalisttoshow1 As SqlDataReader
        ' There is no Catch, so an insert failure propagates to the caller once Finally has closed
        ' the connection. Result is never set to False here.
        Try
            datalisttoshow1 = cmd1.ExecuteReader
            datalisttoshow1.Close()
        Finally
            dbc1.Close()
        End Try
        ' This point is reached only when the insert did not throw, so Result True means the
        ' statement ran.
        output.Result = True
        output.My_Error_message = "Successfully new poet added."
        Return output
    End Function

End Class
