' Saves and deletes per-user notification rows in Table_UserNotification, and each call opens its
' own SQL Server connection from the connection string passed in. Notification_Add first gets an
' unused random id from NewNotificationId. It then inserts the row with the current time and
' reports the outcome in a StructureNotification rather than throwing. Notification_ClearAll
' deletes every row addressed to one recipient.
Option Explicit On
Option Strict On
Public Class UserNotification
    Enum NotificationStatus
        UnRead = 0
        ImageView = 1
    End Enum

    ''' <summary>
    ''' Describes a notification row and also carries call results; Notification_Add fills only
    ''' Result and the message fields.
    ''' </summary>
    Structure StructureNotification
        Dim NotificationID As Long
        Dim UserID As Long
        Dim Notify2UserId As Long
        Dim Notification As String
        Dim TargetURL As String
        Dim ImageId As Long
        Dim NotifyDate As Date
        Dim Status As NotificationStatus

        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure

    ''' <summary>
    ''' Checks a random candidate against existing rows; on a match it calls itself and returns that
    ''' result, repeating until a candidate matches no row.
    ''' </summary>
    Shared Function NewNotificationId(ByVal dbcs As String) As String
        Dim NewId As String = CStr(BelveTec.GetRandomNumber(10000000, 99999999))

        Dim cnNewId As New SqlClient.SqlConnection(dbcs)
        Dim cmNewId As SqlClient.SqlCommand = cnNewId.CreateCommand
        cmNewId.CommandText = "SELECT * FROM Table_UserNotification where NotificationID=@NotificationID"
        cmNewId.Parameters.AddWithValue("@NotificationID", Trim(NewId))
        cnNewId.Open()
        Dim drNewId As SqlClient.SqlDataReader = cmNewId.ExecuteReader
        Try
            If drNewId.HasRows Then
                NewId = UserNotification.NewNotificationId(dbcs)
            End If
        Finally
            drNewId.Close()
            cnNewId.Close()
        End Try
        Return NewId
    End Function

    Shared Function Notification_Add(ByVal UserID As Long, ByVal Notify2UserId As Long, ByVal Notification As String, ByVal TargetURL As String, ByVal ImageId As Long, ByVal dbcs As String) As UserNotification.StructureNotification

        ' Assigning Nothing resets every field to its default, so Result starts False and the
        ' strings start as Nothing.
        Dim S As New UserNotification.StructureNotification : S = Nothing

        ' This call sits outside the Try, so its exceptions reach the caller instead of being
        ' reported in S.
        Dim NewNotificationID As String = UserNotification.NewNotificationId(dbcs)

        Dim cnInsert As New SqlClient.SqlConnection(dbcs)
        Dim cmInsert As SqlClient.SqlCommand = cnInsert.CreateCommand
        Try
            cnInsert.Open()
            cmInsert.CommandText = "insert into Table_UserNotification (NotificationId, UserId, Notify2UserID, Notification, TargetURL, ImageID, NotifyDate) values(@NotificationId, @UserId, @Notify2UserID, @Notification, @TargetURL, @ImageID, @NotifyDate)"
            cmInsert.Parameters.AddWithValue("@NotificationId", NewNotificationID)
            cmInsert.Parameters.AddWithValue("@UserId", CStr(UserID))
            cmInsert.Parameters.AddWithValue("@Notify2UserID", CStr(Notify2UserId))
            cmInsert.Parameters.AddWithValue("@Notification", Notification)
            cmInsert.Parameters.AddWithValue("@TargetURL", TargetURL)
            cmInsert.Parameters.AddWithValue("@ImageID", CStr(ImageId))
            ' Sends local time as ISO 8601 text with a T separator, a form SQL Server parses the
            ' same way under any language setting.
            cmInsert.Parameters.AddWithValue("@NotifyDate", Now().ToString("yyyy-MM-ddTHH:mm:ss"))
            Dim drInsert As SqlClient.SqlDataReader = cmInsert.ExecuteReader
            drInsert.Close()

            cnInsert.Close()

            S.Result = True
            S.My_Error_message = "Successfully Posted."
        Catch ex As Exception
            S.Result = False
            S.My_Error_message = "Failed to Post."
            S.Sys_Error_message = ex.Message
            cnInsert.Close()
        End Try
        Return S
    End Function

    Shared Function Notification_ClearAll(ByVal Notify2UserID As Long, ByVal dbcs As String) As String

        Dim Status As String = Nothing

        Dim cnClear As New SqlClient.SqlConnection(dbcs)
        Dim cmClear As SqlClient.SqlCommand = cnClear.CreateCommand
        ' Removes every row for the recipient whatever its Status; when no row matches, nothing is
        ' deleted and no error is raised.
        cmClear.CommandText = "delete FROM Table_UserNotification where Notify2UserID=@Notify2UserID"
        cmClear.Parameters.AddWithValue("@Notify2UserID", CStr(Notify2UserID))
        cnClear.Open()
        Try
            Dim drClear As SqlClient.SqlDataReader = cmClear.ExecuteReader
            drClear.Close()
        Finally
            cnClear.Close()
        End Try

        Return Status
    End Function
End Class
