' Stores one-to-one chats and their messages in the tables Table_UserChat and
' Table_UserChatMessage. UserChat_Get looks up the chat row for two users in either order. When no
' row exists it hands off to UserChat_Create, so callers get a chat back either way. Creating a
' chat or adding a message first draws a random candidate id from GetRandomNumber, bounded by
' 10000000 and 99999999, through NewChatId or NewChatMessageId, which retry until the table has no
' row with that id. Each method opens and closes its own connection from the dbcs connection
' string and reports the outcome in the Result field of the structure it returns.
Imports System.Data.SqlClient

Public Class UserChat
    ''' <summary>
    ''' Returned by UserChat_Get and UserChat_Create. Result is True when a chat row was read or
    ''' inserted; after a failed insert only the two user ids are filled in.
    ''' </summary>
    Public Structure StructureUserChat
        Dim ChatId As Int64
        Dim First_UserID As Int64
        Dim Second_UserID As Int64

        Dim Status As ChatStatus

        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure
    ''' <summary>
    ''' Only ChatMessage_Add fills this, and it sets just Result and the two message fields; the id,
    ''' text, date and IsRead fields stay at their defaults.
    ''' </summary>
    Public Structure StructureUserChatMessage
        Dim messageId As Int64
        Dim UserID As Int64
        Dim message As String
        Dim PostDate As DateTime
        Dim ChatId As Int64

        Dim IsRead As String    '"Y", "N"

        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure
    ''' <summary>
    ''' Stored in the Status column as the member name, so ChatStatus.Active.ToString gives
    ''' "Active", and read back with Enum.TryParse; renaming a member stops existing rows from
    ''' parsing to it.
    ''' </summary>
    Enum ChatStatus
        Active
        BlockedByFirstUser
        BlockedBySecondUser
    End Enum

    ''' <summary>
    ''' Returns the candidate only if no Table_UserChat row has that ChatId; on a hit it calls
    ''' itself for a fresh candidate, and this connection stays open until the inner call returns.
    ''' </summary>
    Public Shared Function NewChatId(ByVal dbcs As String) As String
        Dim intRnd As String
        intRnd = GetRandomNumber(10000000, 99999999)    'userids

        Dim Sqlca As New SqlClient.SqlConnection(dbcs)
        Dim Cmd As SqlClient.SqlCommand = Sqlca.CreateCommand

        Cmd.CommandText = "SELECT * FROM Table_UserChat where ChatId='" & Trim(intRnd) & "'"
        Sqlca.Open()
        Dim Rs As SqlClient.SqlDataReader
        Rs = Cmd.ExecuteReader()

        If Rs.HasRows = True Then
            intRnd = NewChatId(dbcs)   ' has already generated in DB
        End If

        Rs.Close()
        Sqlca.Close()
        Return intRnd
    End Function
    ''' <summary>
    ''' Same check-and-retry as NewChatId but against MessageId in Table_UserChatMessage, so chat
    ''' ids and message ids are drawn independently of each other.
    ''' </summary>
    Public Shared Function NewChatMessageId(ByVal dbcs As String) As String
        Dim intRnd As String
        intRnd = GetRandomNumber(10000000, 99999999)    'userids

        Dim Sqlca As New SqlClient.SqlConnection(dbcs)
        Dim Cmd As SqlClient.SqlCommand = Sqlca.CreateCommand

        Cmd.CommandText = "SELECT * FROM Table_UserChatMessage where MessageId='" & Trim(intRnd) & "'"
        Sqlca.Open()
        Dim Rs As SqlClient.SqlDataReader
        Rs = Cmd.ExecuteReader()

        If Rs.HasRows = True Then
            intRnd = NewChatMessageId(dbcs)   ' has already generated in DB
        End If

        Rs.Close()
        Sqlca.Close()
        Return intRnd
    End Function

    ''' <summary>
    ''' Copies ChatId and Status from the stored row, but the returned First_UserID and
    ''' Second_UserID are the caller's arguments, not the stored order; e.g. a row stored as (5, 9)
    ''' and looked up with (9, 5) comes back as First 9, Second 5.
    ''' </summary>
    Public Shared Function UserChat_Get(ByVal First_userId As String, ByVal second_Userid As String, ByVal dbcs As String) As StructureUserChat
        Dim Sqlca As New SqlClient.SqlConnection(dbcs)
        Dim Cmd As SqlClient.SqlCommand = Sqlca.CreateCommand

        ' which user started first doesnt matter...core matters
        Sqlca.Open()
        ' Matching both orderings makes (A, B) and (B, A) find the same row; if several rows
        ' match, only the first one read is used.
        Cmd.CommandText = "SELECT * FROM Table_userChat where ((First_UserId=@First_UserId) and (second_userid=@Second_UserId)) or ((First_UserId=@Second_UserId) and (second_userid=@First_UserId))"
        ' A Nothing id is sent as an empty string, so the parameter always carries a value.
        Cmd.Parameters.AddWithValue("@First_UserId", If(First_userId, ""))
        Cmd.Parameters.AddWithValue("@Second_UserId", If(second_Userid, ""))
        Dim Rs As SqlClient.SqlDataReader = Cmd.ExecuteReader

        Dim strDetails As StructureUserChat
        Try
            If Rs.HasRows = True Then
                strDetails.Result = True
                Rs.Read()
                strDetails.ChatId = Rs("ChatId")
                strDetails.First_UserID = First_userId
                strDetails.Second_UserID = second_Userid

                ' On a parse failure Enum.TryParse leaves Status at its default, which is Active,
                ' the zero member.
                [Enum].TryParse(Rs("Status"), strDetails.Status)

            Else
                ' The chat is created while this reader and connection are still open;
                ' UserChat_Create opens a second connection of its own.
                strDetails = UserChat_Create(First_userId, second_Userid, dbcs)
            End If
        Finally
            Rs.Close()
            Sqlca.Close()
        End Try

        Return strDetails
    End Function

    ''' <summary>
    ''' Inserts a new Active chat under a fresh id and echoes both user ids back. An exception from
    ''' executing the insert is caught and reported only as Result False, with ChatId and Status
    ''' left at their defaults.
    ''' </summary>
    Public Shared Function UserChat_Create(ByVal First_userId As String, ByVal second_Userid As String, ByVal dbcs As String) As StructureUserChat
        Dim strDetails As StructureUserChat
        Dim ChatId As String
        ChatId = NewChatId(dbcs)

        Dim Sqlca As New SqlClient.SqlConnection(dbcs)
        Dim Cmd As SqlClient.SqlCommand = Sqlca.CreateCommand
        Sqlca.Open()
        ' ChatId from NewChatId is placed directly into the SQL text, while the user ids are
        ' passed as parameters; Status is written as the enum name.
        Cmd.CommandText = "Insert Into Table_userChat (chatId, First_UserId, second_userid, status) values('" & ChatId & "', @First_UserId, @Second_UserId, '" & ChatStatus.Active.ToString & "')"
        Cmd.Parameters.AddWithValue("@First_UserId", If(First_userId, ""))
        Cmd.Parameters.AddWithValue("@Second_UserId", If(second_Userid, ""))
        Dim Rs As SqlClient.SqlDataReader
        Try
            ' The insert runs through ExecuteReader; the reader is only closed and no rows are
            ' read from it.
            Rs = Cmd.ExecuteReader

            Rs.Close()
            Sqlca.Close()

            strDetails.Result = True
            strDetails.ChatId = ChatId
            strDetails.First_UserID = First_userId
            strDetails.Second_UserID = second_Userid
            strDetails.Status = ChatStatus.Active
        Catch ex As Exception
            strDetails.Result = False
            strDetails.First_UserID = First_userId
            strDetails.Second_UserID = second_Userid
            Sqlca.Close()
        End Try

        Return strDetails
    End Function
    Public Shared Function ChatMessage_Add(ByVal UserID As String, ByVal Message As String, ByVal ChatId As String, ByVal dbcs As String) As StructureUserChatMessage
        Dim strReturn As New StructureUserChatMessage
        Dim MessageId As String
        MessageId = NewChatMessageId(dbcs)

        Dim Sqlca As New SqlClient.SqlConnection(dbcs)
        Dim Cmd As SqlClient.SqlCommand = Sqlca.CreateCommand


        Try
            Sqlca.Open()
            ' The post date is local time written as yyyy-MM-ddTHH:mm:ss text. The user id,
            ' message and chat id are passed as parameters, with Nothing replaced by an empty
            ' string.
            Cmd.CommandText = "insert into Table_UserChatMessage (MessageId, UserID, message, Postdate, chatid) values('" & MessageId & "', @UserID, @Message, '" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "', @ChatId)"
            Cmd.Parameters.AddWithValue("@UserID", If(UserID, ""))
            Cmd.Parameters.AddWithValue("@Message", If(Message, ""))
            Cmd.Parameters.AddWithValue("@ChatId", If(ChatId, ""))
            Dim Rs As SqlClient.SqlDataReader
            Rs = Cmd.ExecuteReader

            Rs.Close()
            Sqlca.Close()

            strReturn.Result = True
            strReturn.My_Error_message = "Successfully new poet added."
        Catch ex As Exception
            strReturn.Result = False
            strReturn.My_Error_message = "Failed to add new poet."
            strReturn.Sys_Error_message = ex.Message
            Sqlca.Close()
        End Try
        Return strReturn
    End Function
End Class
