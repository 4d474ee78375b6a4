' Keeps one Table_userRelation row per pair of users, holding both a follow status and a friend
' status from the view of whichever user is stored as First_UserId. UserRelation_GetInOrder reads
' that row for a pair given in either order. When the caller's first id is the stored second id,
' it mirrors the directional statuses so the result reads from the caller's side.
' UserRelation_FollowAction and UserRelation_FriendAction call it first. They then insert a new
' row under an id from NewUserRelationId, or update the existing row by RelationID, choosing the
' value to store from the caller's view and from whether the stored order is reversed.
Imports System.Data.SqlClient

Public Class UserRelation
    ''' <summary>
    ''' Directional values: Following and Follower swap when a row is read from the other user's
    ''' side, while Unknown and Connected read the same from both sides.
    ''' </summary>
    Enum FollowStatusEnum
        Unknown
        Following       'Saying i am following google celebrity
        Follower        'Saying other google celebrity is following me
        Connected       ' neckate friends based on google  ' dont call it friend as cant accept
    End Enum

    ''' <summary>
    ''' RequestSent and RequestReceived swap between the two sides of a row; Unknown and Friend are
    ''' the same from both sides.
    ''' </summary>
    Enum FriendStatusEnum
        Unknown         ' google searched stranger
        RequestSent
        RequestReceived
        [Friend]
    End Enum

    Enum FollowerActionEnum
        Follow
        Unfollow
    End Enum
    ''' <summary>
    ''' UserRelation_FriendAction accepts each action from just one state: Add_Friend from Unknown
    ''' or when no row exists, Accept and Reject from RequestReceived, Cancel from RequestSent, and
    ''' Remove_Friend from Friend.
    ''' </summary>
    Enum FriendActionEnum
        Add_Friend  ' Friend request Send..
        Accept_Friend_Request
        Reject_Friend_Request
        Cancel_Friend_Request   'Request send by me and canceling it
        Remove_Friend   'cannot cancel effect of friend,,, bcs both friend move, you unfriend  * hence remove friend
    End Enum

    ''' <summary>
    ''' FollowStatus and FriendStatus are from First_UserId's view as the caller passed it, while
    ''' the DB_ fields hold the row exactly as stored. Comparing First_UserId with DB_First_UserId
    ''' is how the action methods tell whether the stored order is reversed.
    ''' </summary>
    Public Structure StructureUserRelation
        Dim RelationID As Int64
        Dim First_UserId As Int64   'current userid
        Dim Second_UserId As Int64  'other friend userid

        Dim First_UserName As String
        Dim Second_UserName As String

        Dim FollowStatus As FollowStatusEnum        'current user view of Second_UserId
        Dim FriendStatus As FriendStatusEnum        'current user view of Second_UserId

        Dim date_Follow As DateTime
        Dim Date_Friend As DateTime

        Dim DB_First_UserId As Int64   '' Result mapped based on DB value
        Dim DB_Second_UserId As Int64

        Dim DB_FollowStatus As FollowStatusEnum
        Dim DB_FriendStatus As FriendStatusEnum

        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure

    ''' <summary>
    ''' Returns Int64, unlike the chat and like id helpers. A candidate already present as a
    ''' RelationID triggers a recursive retry while this connection stays open.
    ''' </summary>
    Public Shared Function NewUserRelationId(ByVal dbcs As String) As Int64
        Dim intRnd As Int64
        intRnd = GetRandomNumber(10000000, 99999999)    'userids

        Dim Sqlca As New SqlClient.SqlConnection(dbcs)
        Dim Cmd As SqlClient.SqlCommand = Sqlca.CreateCommand


        Cmd.CommandText = "SELECT * FROM Table_userRelation where RelationID='" & Trim(intRnd) & "'"
        Sqlca.Open()
        Dim Rs As SqlClient.SqlDataReader
        Rs = Cmd.ExecuteReader()

        If Rs.HasRows = True Then
            intRnd = NewUserRelationId(dbcs)   ' has already generated in DB
        End If

        Rs.Close()
        Sqlca.Close()
        Return intRnd
    End Function

    Public Shared Function UserRelation_GetInOrder(ByVal Primary_userId As Int64, ByVal Secondary_Userid As Int64, ByVal dbcs As String) As StructureUserRelation
        ' always the result data is mapped with FirstUserId and SeondaryUserId fields.
        ' No matter what combination you give to this function as first id or second id.
        ' based on this function of query and response ,, handle in host functions..
        Dim strDetails As StructureUserRelation
        ' These defaults describe a pair with no row: both statuses Unknown and Result False,
        ' which the action methods read as "insert needed".
        strDetails.First_UserId = Primary_userId
        strDetails.Second_UserId = Secondary_Userid
        strDetails.FollowStatus = FollowStatusEnum.Unknown
        strDetails.FriendStatus = FriendStatusEnum.Unknown
        strDetails.Result = False   ' record do not exists

        Dim Sqlca As New SqlClient.SqlConnection(dbcs)
        Dim Cmd As SqlClient.SqlCommand = Sqlca.CreateCommand
        Sqlca.Open()

        ' Both orderings are matched, so (A, B) and (B, A) share one row; only the first row
        ' returned is read.
        Cmd.CommandText = "SELECT * FROM Table_userRelation where ((First_UserId='" & Primary_userId & "') and (second_userid='" & Secondary_Userid & "')) or ((First_UserId='" & Secondary_Userid & "') and (second_userid='" & Primary_userId & "'))"
        Dim Rs As SqlClient.SqlDataReader = Cmd.ExecuteReader
        If Rs.HasRows = True Then
            Rs.Read()
            strDetails.Result = True    ' record exists
            strDetails.RelationID = Rs("RelationID")

            '' compare value with original value..
            strDetails.DB_First_UserId = Rs("First_UserId")
            strDetails.DB_Second_UserId = Rs("Second_UserId")
            ' The DB_ fields keep the stored view whichever order was asked for; a failed parse
            ' leaves Unknown, the zero member of each enum.
            [Enum].TryParse(Rs("FollowStatus"), strDetails.DB_FollowStatus)
            [Enum].TryParse(Rs("FriendStatus"), strDetails.DB_FriendStatus)

            ' Val compares the two ids as numbers. When the stored first id is the caller's first
            ' id, the statuses are copied unchanged; otherwise the row was written from the other
            ' side and the directional values are mirrored.
            If Val(Rs("First_UserId")) = Val(strDetails.First_UserId) Then
                [Enum].TryParse(Rs("FollowStatus"), strDetails.FollowStatus)
                [Enum].TryParse(Rs("FriendStatus"), strDetails.FriendStatus)
            Else ' change values, as first primary and second secondary user id has changed
                Dim FollStat As FollowStatusEnum
                Dim FrieStat As FriendStatusEnum

                '' assign follow status..
                [Enum].TryParse(Rs("FollowStatus"), FollStat)
                ' For example, a row (9, 5) stored as Following means 9 follows 5; looked up as
                ' (5, 9), the result is Follower, meaning 5 is followed by 9.
                Select Case FollStat
                    Case FollowStatusEnum.Unknown
                        strDetails.FollowStatus = FollStat
                    Case FollowStatusEnum.Follower
                        ' hes my follower and i am following him
                        strDetails.FollowStatus = FollowStatusEnum.Following
                    Case FollowStatusEnum.Following
                        'hes following me, i am his follower
                        strDetails.FollowStatus = FollowStatusEnum.Follower
                    Case FollowStatusEnum.Connected
                        strDetails.FollowStatus = FollStat
                End Select

                ' assign friend status
                [Enum].TryParse(Rs("FriendStatus"), FrieStat)
                ' For example, a row (9, 5) stored as RequestSent means 9 asked 5; looked up as
                ' (5, 9), it becomes RequestReceived.
                Select Case FrieStat
                    Case FriendStatusEnum.Unknown
                        strDetails.FriendStatus = FrieStat
                    Case FriendStatusEnum.RequestSent
                        ' hes sent to me, i recived it
                        strDetails.FriendStatus = FriendStatusEnum.RequestReceived
                    Case FriendStatusEnum.RequestReceived
                        '' i recived, he sent
                        strDetails.FriendStatus = FriendStatusEnum.RequestSent
                    Case FriendStatusEnum.Friend
                        strDetails.FriendStatus = FrieStat
                End Select

            End If
        End If
        Rs.Close()
        Sqlca.Close()

        Return strDetails
    End Function
    ''' <summary>
    ''' Applies a follow or unfollow by First_userId toward second_Userid. The new stored value is
    ''' chosen from the caller's mirrored view, then written in the stored first user's terms. Only
    ''' Result is filled in the returned structure.
    ''' </summary>
    Public Shared Function UserRelation_FollowAction(ByVal First_userId As Int64, ByVal second_Userid As Int64, ByVal First_userName As String, ByVal second_UserName As String, ByVal FollowAction As FollowerActionEnum, ByVal dbcs As String) As StructureUserRelation
        Dim strDetails As StructureUserRelation
        Dim GetUserRelation As StructureUserRelation
        '' is there any relation exists between these users
        GetUserRelation = UserRelation_GetInOrder(First_userId, second_Userid, dbcs)

        Dim Sqlca As New SqlClient.SqlConnection(dbcs)
        Dim Cmd As SqlClient.SqlCommand = Sqlca.CreateCommand
        ' The connection opens before branching, so the early return below closes it itself.
        Sqlca.Open()
        If GetUserRelation.Result = False Then ' not exists insert
            Dim RelationID As Int64
            ' The id is drawn before the action is checked, so an Unfollow with no row still runs
            ' this lookup.
            RelationID = NewUserRelationId(dbcs)

            ' Unfollow with no existing row has nothing to undo, so it returns Result False
            ' without writing.
            If FollowAction = FollowerActionEnum.Unfollow Then ' at first time creation , dot give friend request
                strDetails.Result = False
                Sqlca.Close()
                Return strDetails
            End If
            Cmd.CommandText = "insert into Table_UserRelation (RelationID, First_UserId, Second_userid, First_UserName, Second_userName, FollowStatus, FriendStatus, Date_Follow, Date_Friend) "
            ' A new row stores the caller as First_UserId with Following and friend status
            ' Unknown; both dates are set to now.
            Cmd.CommandText = Cmd.CommandText & "values('" & RelationID & "', '" & First_userId & "', '" & second_Userid & "', @First_UserName, @Second_UserName, '" & FollowStatusEnum.Following.ToString & "', '" & FriendStatusEnum.Unknown.ToString & "', '" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "', '" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "')"
            Cmd.Parameters.AddWithValue("@First_UserName", If(First_userName, ""))
            Cmd.Parameters.AddWithValue("@Second_UserName", If(second_UserName, ""))

            ' 2030-08-03T12:35:49  yyyy-MM-ddTHH:mm:ss
            '' mm in oracle returns min..for capital month return in MM 08 

        Else ' update only
            ' Same order as stored, so the caller's view is the stored value. Follow gives
            ' Connected if the other user already follows (Follower or Connected), otherwise
            ' Following.
            If GetUserRelation.First_UserId = GetUserRelation.DB_First_UserId Then ''' have not changet userid
                If FollowAction = FollowerActionEnum.Follow Then
                    ' follow action
                    If GetUserRelation.FollowStatus = FollowStatusEnum.Follower Or GetUserRelation.FollowStatus = FollowStatusEnum.Connected Then
                        Cmd.CommandText = "Update Table_userRelation set FollowStatus='" & FollowStatusEnum.Connected.ToString & "', Date_Follow='" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "' where (RelationID='" & GetUserRelation.RelationID & "')"
                    Else
                        Cmd.CommandText = "Update Table_userRelation set FollowStatus='" & FollowStatusEnum.Following.ToString & "', Date_Follow='" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "' where (RelationID='" & GetUserRelation.RelationID & "')"
                    End If
                Else
                    ' unfollow action
                    If GetUserRelation.FollowStatus = FollowStatusEnum.Follower Or GetUserRelation.FollowStatus = FollowStatusEnum.Connected Then
                        ' Unfollow removes only the caller's half: Connected or Follower becomes
                        ' Follower because the other user still follows, and anything else becomes
                        ' Unknown.
                        Cmd.CommandText = "Update Table_userRelation set FollowStatus='" & FollowStatusEnum.Follower.ToString & "', Date_Follow='" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "' where (RelationID='" & GetUserRelation.RelationID & "')"
                    Else
                        Cmd.CommandText = "Update Table_userRelation set FollowStatus='" & FollowStatusEnum.Unknown.ToString & "', Date_Follow='" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "' where (RelationID='" & GetUserRelation.RelationID & "')"
                    End If
                End If
            Else    ' First Id changed with json second id
                If FollowAction = FollowerActionEnum.Follow Then
                    ' json or current user chose follow action
                    ' The row is seen from the other member, so the caller's follow is stored as Follower.
                    If GetUserRelation.FollowStatus = FollowStatusEnum.Follower Or GetUserRelation.FollowStatus = FollowStatusEnum.Connected Then
                        ' For example, a row (9, 5) stored as Following and a call (5, 9) with
                        ' Follow: the mirrored view is Follower, so Connected is stored.
                        Cmd.CommandText = "Update Table_userRelation set FollowStatus='" & FollowStatusEnum.Connected.ToString & "', Date_Follow='" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "' where (RelationID='" & GetUserRelation.RelationID & "')"
                    Else
                        Cmd.CommandText = "Update Table_userRelation set FollowStatus='" & FollowStatusEnum.Follower.ToString & "', Date_Follow='" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "' where (RelationID='" & GetUserRelation.RelationID & "')"
                    End If
                Else
                    ' json with current user chose unfollow action
                    ' The other member still following is stored as that member's Following.
                    If GetUserRelation.FollowStatus = FollowStatusEnum.Follower Or GetUserRelation.FollowStatus = FollowStatusEnum.Connected Then
                        ' For example, a row (9, 5) stored as Connected and a call (5, 9) with
                        ' Unfollow: the mirrored view is Connected, so Following is stored,
                        ' meaning 9 still follows 5.
                        Cmd.CommandText = "Update Table_userRelation set FollowStatus='" & FollowStatusEnum.Following.ToString & "', Date_Follow='" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "' where (RelationID='" & GetUserRelation.RelationID & "')"
                    Else
                        Cmd.CommandText = "Update Table_userRelation set FollowStatus='" & FollowStatusEnum.Unknown.ToString & "', Date_Follow='" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "' where (RelationID='" & GetUserRelation.RelationID & "')"
                    End If
                End If
            End If

        End If
        ' The insert or update runs through ExecuteReader. RecordsAffected gives the changed row
        ' count, so an update whose RelationID matches nothing leaves Result at its default,
        ' False.
        Dim Rs As SqlClient.SqlDataReader = Cmd.ExecuteReader

        If Rs.RecordsAffected >= 1 Then
            strDetails.Result = True
        End If

        Rs.Close()
        Sqlca.Close()

        Return strDetails
    End Function
    ''' <summary>
    ''' Moves the friend status through request, accept, reject, cancel and remove. An action not
    ''' allowed in the caller's current state returns Result False with a numbered My_Error_message.
    ''' The connection is opened only after a statement is chosen, so those early returns have
    ''' nothing to close.
    ''' </summary>
    Public Shared Function UserRelation_FriendAction(ByVal First_userId As Int64, ByVal second_Userid As Int64, ByVal First_userName As String, ByVal second_UserName As String, ByVal FriendAction As FriendActionEnum, ByVal dbcs As String) As StructureUserRelation
        Dim strDetails As StructureUserRelation
        Dim GetUserRelation As StructureUserRelation
        '' is there any relation exists between these users
        GetUserRelation = UserRelation_GetInOrder(First_userId, second_Userid, dbcs)

        Dim Sqlca As New SqlClient.SqlConnection(dbcs)
        Dim Cmd As SqlClient.SqlCommand = Sqlca.CreateCommand

        If GetUserRelation.Result = False Then ' not exists insert
            Dim RelationID As Int64
            RelationID = NewUserRelationId(dbcs)

            '' Friend request
            If FriendAction = FriendActionEnum.Add_Friend Then
                Cmd.CommandText = "insert into Table_UserRelation (RelationID, First_UserId, Second_userid, First_UserName, Second_userName, FollowStatus, FriendStatus, Date_Follow, Date_Friend) "
                Cmd.CommandText = Cmd.CommandText & "values('" & RelationID & "', '" & First_userId & "', '" & second_Userid & "', @First_UserName, @Second_UserName, '" & FollowStatusEnum.Unknown.ToString & "', '" & FriendStatusEnum.RequestSent.ToString & "', '" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "', '" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "')"
                Cmd.Parameters.AddWithValue("@First_UserName", If(First_userName, ""))
                Cmd.Parameters.AddWithValue("@Second_UserName", If(second_UserName, ""))
            Else
                strDetails.Result = False
                strDetails.My_Error_message = "Wrong Action Sent 1"
                Return strDetails
            End If

        Else ' update only
            ' Switches on the caller's mirrored view, so RequestReceived always means the other
            ' user asked the caller, whatever the stored order.
            Select Case GetUserRelation.FriendStatus
                '' Unknown, RequestSent, RequestReceived, Friend
                Case FriendStatusEnum.Friend
                    '' Friends already callable, ,,,
                    If FriendAction = FriendActionEnum.Remove_Friend Then
                        ' Unknown reads the same from both sides, so removal needs no order check;
                        ' My_Error_message is set here even when the update succeeds.
                        Cmd.CommandText = "Update Table_userRelation set FriendStatus='" & FriendStatusEnum.Unknown.ToString & "', Date_Friend='" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "' where (RelationID='" & GetUserRelation.RelationID & "')"
                        strDetails.My_Error_message = "Action Sent 2s"
                    Else
                        strDetails.Result = False
                        strDetails.My_Error_message = "Wrong Action Sent 2e"
                        Return strDetails
                    End If
                Case FriendStatusEnum.Unknown
                    '' Unknown status till a friend request is sent
                    If FriendAction = FriendActionEnum.Add_Friend Then
                        '''' handle second Id == Primary Id case......
                        If GetUserRelation.First_UserId = GetUserRelation.DB_First_UserId Then
                            ' In the reversed case the stored first user is the receiver. E.g. for
                            ' a row (9, 5) and a call (5, 9) with Add_Friend, RequestReceived is
                            ' stored, which 9 reads as a received request.
                            Cmd.CommandText = "Update Table_userRelation set FriendStatus='" & FriendStatusEnum.RequestSent.ToString & "', Date_Friend='" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "' where (RelationID='" & GetUserRelation.RelationID & "')"
                        Else
                            ' Update primary to secondid
                            Cmd.CommandText = "Update Table_userRelation set FriendStatus='" & FriendStatusEnum.RequestReceived.ToString & "', Date_Friend='" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "' where (RelationID='" & GetUserRelation.RelationID & "')"
                        End If
                    Else
                        strDetails.Result = False
                        strDetails.My_Error_message = "Wrong Action Sent 7"
                        Return strDetails
                    End If
                Case FriendStatusEnum.RequestReceived
                    '' Request received by current user
                    If FriendAction = FriendActionEnum.Accept_Friend_Request Then
                        ' Accept and reject write the symmetric values Friend and Unknown, so the
                        ' stored order does not matter here.
                        Cmd.CommandText = "Update Table_userRelation set FriendStatus='" & FriendStatusEnum.Friend.ToString & "', Date_Friend='" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "' where (RelationID='" & GetUserRelation.RelationID & "')"
                    ElseIf FriendAction = FriendActionEnum.Reject_Friend_Request Then
                        Cmd.CommandText = "Update Table_userRelation set FriendStatus='" & FriendStatusEnum.Unknown.ToString & "', Date_Friend='" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "' where (RelationID='" & GetUserRelation.RelationID & "')"
                    Else
                        strDetails.Result = False
                        strDetails.My_Error_message = "Wrong Action Sent 3"
                        Return strDetails
                    End If
                Case FriendStatusEnum.RequestSent
                    '' Request sent by current user
                    If FriendAction = FriendActionEnum.Cancel_Friend_Request Then
                        ' Cancelling also writes Unknown, which both sides read the same way.
                        Cmd.CommandText = "Update Table_userRelation set FriendStatus='" & FriendStatusEnum.Unknown.ToString & "', Date_Friend='" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "' where (RelationID='" & GetUserRelation.RelationID & "')"
                    Else
                        strDetails.Result = False
                        strDetails.My_Error_message = "Wrong Action Sent 5"
                        Return strDetails
                    End If

            End Select
        End If
        Sqlca.Open()
        Dim Rs As SqlClient.SqlDataReader = Cmd.ExecuteReader
        ' Zero affected rows, e.g. a RelationID that no longer matches, is reported as Result
        ' False with the SQL error message.
        If Rs.RecordsAffected >= 1 Then
            strDetails.Result = True
        Else
            strDetails.Result = False
            strDetails.My_Error_message = "Fail due to sql error.."
        End If
        Rs.Close()
        Sqlca.Close()

        Return strDetails
    End Function
End Class
