' Records user activity as rows in table_Activity. Create_Activity fills each insert parameter:
' the Id comes from ActivityId, which draws random five-digit numbers until one is not already in
' the table, and the time comes from HasForum.GetServerGateTime, so the timestamp uses the
' database server's clock. Each of these helpers opens its own connection, so one insert opens at
' least three.
Imports System.Data.SqlClient

Public Class MyActivity

    Public Structure StructureActivity
        Dim Id As String
        Dim UserName As String
        Dim ActivityType As String
        Dim ActivityLocation As String
        Dim Activity As String
        Dim ActivityTime As DateTime
        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure

    Public Shared Function ActivityId(ByVal DBCS As String) As String

        Dim tmpId As String
        Dim lcSelectedRowCollections As SqlDataReader

        ' Draws from 10000 to 99999 inclusive, and the Integer is kept as its decimal string, so
        ' every Id is five characters long.
        tmpId = HasForum.GetRandomNumber(10000, 99999)

        Dim lcConnection As New SqlConnection(DBCS)
        Dim lcCommand As SqlCommand = lcConnection.CreateCommand()

        lcCommand.CommandText = "SELECT * FROM table_Activity where Id=@Id"
        lcCommand.Parameters.AddWithValue("@Id", Trim(tmpId))
        lcConnection.Open()

        lcSelectedRowCollections = lcCommand.ExecuteReader()

        ' A match means the number is already taken, so the method calls itself for a fresh number
        ' and returns that one instead. It keeps retrying until a free number appears, with no
        ' limit on attempts.
        If lcSelectedRowCollections.HasRows Then
            tmpId = ActivityId(DBCS)
        End If
        lcSelectedRowCollections.Close()
        lcConnection.Close()

        Return tmpId

    End Function

    Public Shared Function Create_Activity(ByRef UserName As String, ByRef ActivityType As String, ByRef ActivityLocation As String, ByRef Activity As String, ByVal dbcs As String, Optional ByVal ActivityImportance As String = "Information") As StructureActivity
        Dim oStructureActivity As New StructureActivity

        Dim lcConnection As New SqlConnection(dbcs)
        Dim lcCommand As SqlCommand = lcConnection.CreateCommand()

        Dim lcSelectedRowCollection As SqlDataReader

        lcCommand.CommandText = "insert into table_Activity (Id, UserName, ActivityType, ActivityLocation, Activity, ActivityTime) values(@Id, @UserName, @ActivityType, @ActivityLocation, @Activity, @ActivityTime)"
        lcCommand.Parameters.AddWithValue("@Id", ActivityId(dbcs))
        ' Arguments that are Nothing are stored as empty strings rather than NULL.
        lcCommand.Parameters.AddWithValue("@UserName", If(UserName, ""))
        lcCommand.Parameters.AddWithValue("@ActivityType", If(ActivityType, ""))
        lcCommand.Parameters.AddWithValue("@ActivityLocation", If(ActivityLocation, ""))
        lcCommand.Parameters.AddWithValue("@Activity", If(Activity, ""))
        ' The server time is sent as ISO-style text with a T between the date and the time.
        lcCommand.Parameters.AddWithValue("@ActivityTime", HasForum.GetServerGateTime(dbcs).ToString("yyyy-MM-ddTHH:mm:ss"))
        lcConnection.Open()
        ' Only the execution is guarded. A failure here is reported as Result False, with the
        ' error fields left empty. Failures while opening the connection or fetching the Id or
        ' time reach the caller instead.
        Try
            lcSelectedRowCollection = lcCommand.ExecuteReader()
            oStructureActivity.Result = True
            lcSelectedRowCollection.Close()
        Catch ex As Exception
            oStructureActivity.Result = False
        End Try
        lcConnection.Close()

        Return oStructureActivity
    End Function


End Class
