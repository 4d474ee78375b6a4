Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Web
Imports System.Net.Mail

''' <summary>
''' Callers declare the result structure without initialising it, so any field a method leaves unset
''' is Nothing and Result stays False.
''' </summary>
Public Class MyTopic
    ''' <summary>
    ''' Carries both the topic fields and the outcome of a call. Result is True on success.
    ''' My_Error_message holds text meant for display, and Sys_Error_message holds the exception
    ''' message where one was caught.
    ''' </summary>
    Public Structure StructureTopic

        Public TopicRoutHeading, Heading, Body, UserName, ForumRoutHeading As String
        Public postdate As DateTime
        ''' <summary>
        ''' VisibleTo and Status hold enum member names as text, matching what SetVisibleTo_Topic
        ''' and SetStatus_Topic write.
        ''' </summary>
        Public VisibleTo, Status As String

        Public Result As Boolean
        Public Sys_Error_Num, Sys_Error_message, My_Error_Num, My_Error_message As String
    End Structure

    ''' <summary>
    ''' Stored in table_topic by name through ToString. The declared order gives the values 0 to 4,
    ''' which Enum.Parse also accepts, so a stored "4" reads back as SuspendedByAdmin.
    ''' </summary>
    Enum TopicStatusEnum
        Active
        Closed
        ActiveByAdmin
        ClosedByAdmin
        SuspendedByAdmin
    End Enum

    ''' <summary>
    ''' Written by name in SetVisibleTo_Topic and read back by name, ignoring case, in
    ''' Get_TopicDetails.
    ''' </summary>
    Enum TopicVisibleToEnum
        EveryOne
        SiteMembers
        Connected
        Followers
        OnlyMe
    End Enum

    ''' <summary>
    ''' Every parameter goes to SQL Server as a string. Nothing becomes an empty string, so
    ''' AddWithValue never gets a null value, which SqlClient would treat as a parameter that was
    ''' not supplied.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal cmd As SqlCommand, ByVal name As String, ByVal value As String)
        cmd.Parameters.AddWithValue(name, If(value, ""))
    End Sub


    ''' <summary>
    ''' Draws a random id and keeps drawing, by calling itself, until table_topicreply has no row
    ''' with that id. The outer connection and reader stay open during each nested attempt. Nothing
    ''' is inserted here.
    ''' </summary>
    Public Shared Function TopicReplyId(ByVal DBCS As String) As String

        Dim Myid As String = HasForum.GetRandomNumber(10000, 99999)
        Dim con As New SqlConnection(DBCS)
        Dim cmd As SqlCommand = con.CreateCommand()
        cmd.CommandText = "SELECT * FROM table_topicreply where Id=@Id"
        AddParameter(cmd, "@Id", Trim(Myid))
        con.Open()
        Dim dr As SqlDataReader = cmd.ExecuteReader()
        ' Any row means the id is taken, so the id from a fresh attempt replaces it.
        If dr.HasRows Then
            Myid = TopicReplyId(DBCS)
        End If
        dr.Close()
        con.Close()

        Return Myid

    End Function


    ''' <summary>
    ''' Checks the heading, inserts the topic, then inserts one row per comma-separated tag on the
    ''' same connection, and finally logs an activity and posts a wall entry linking to "~/topic/"
    ''' plus the route key. A failed topic insert returns early with Result False. A failed tag
    ''' insert throws after the connection is closed, so neither the activity nor the wall entry is
    ''' written in that case.
    ''' </summary>
    Public Shared Function Create_Topic(ByVal heading As String, ByVal body As String, ByVal username As String, ByVal ForumRoutHeading As String, ByVal visibleTo As String, ByVal tag As String, ByVal DBCS As String) As StructureTopic
        Dim ST As StructureTopic

        ' Trim turns Nothing into an empty string, so a missing user name also becomes Guest.
        If Trim(username) = "" Then
            username = "Guest"
        End If


        'heading should not be blank
        If Trim(heading) = "" Then
            ST.Result = False
            ST.My_Error_message = "Topic heading Cannot be blank."

        Else
            'creating  topic Rout Heading from Heading
            Dim TopicRoutHeading As String = heading.Trim().Replace(" ", "-")

            Dim con As New SqlConnection(DBCS)
            Dim cmd As SqlCommand = con.CreateCommand()
            cmd.CommandText = "insert into table_topic (topicroutheading, heading, body, username, postdate, ForumRoutHeading, VisibleTo) values(@TopicRoutHeading, @Heading, @Body, @UserName, @PostDate, @ForumRoutHeading, @VisibleTo)"
            ' The route key is the trimmed heading with each space replaced by a hyphen, so "  My
            ' First Topic " becomes "My-First-Topic". Other characters, including tabs, are kept
            ' as they are.
            AddParameter(cmd, "@TopicRoutHeading", TopicRoutHeading)
            AddParameter(cmd, "@Heading", heading.Trim())
            AddParameter(cmd, "@Body", body)
            AddParameter(cmd, "@UserName", username)
            ' The server time is sent as ISO 8601 text, which SQL Server converts regardless of
            ' its language settings. The T is not a format specifier, so it is copied literally.
            AddParameter(cmd, "@PostDate", HasForum.GetServerGateTime(DBCS).ToString("yyyy-MM-ddTHH:mm:ss"))
            AddParameter(cmd, "@ForumRoutHeading", ForumRoutHeading)
            AddParameter(cmd, "@VisibleTo", visibleTo)

            Try
                con.Open()
                ' An INSERT returns no rows, so the reader is opened only to run the statement.
                ' Reaching the next line means the row was written.
                Dim dr As SqlDataReader = cmd.ExecuteReader()
                ST.Result = True

                ST.TopicRoutHeading = TopicRoutHeading

                dr.Close()

            Catch ex As Exception
                ' On failure the error is logged as an Error activity against the route key, and
                ' the method returns before tags, the success activity or the wall entry are
                ' touched.
                ST.Result = False
                ST.My_Error_message = "Failed to submit topic."
                ST.Sys_Error_message = ex.Message

                con.Close()
                MyActivity.Create_Activity(username, "Topic", TopicRoutHeading, ex.Message, DBCS, "Error")
                Return ST

            End Try

            'writing tag
            Dim s As String() = Trim(tag).Split(",")
            ' Trim strips only the ends of the whole list, so "a, b" yields the tags "a" and " b".
            ' Empty pieces from ",," or from a blank or Nothing list are skipped by the length
            ' check.
            Try
                For i = 0 To s.Length - 1
                    If Len(s(i)) > 0 Then
                        ' Clearing drops the topic-insert parameters before the command is reused,
                        ' so @TopicRoutHeading is not added to the same command a second time.
                        cmd.Parameters.Clear()
                        cmd.CommandText = "insert into table_topictag (tag, topicRoutHeading) values(@Tag, @TopicRoutHeading)"
                        AddParameter(cmd, "@Tag", s(i))
                        AddParameter(cmd, "@TopicRoutHeading", TopicRoutHeading)
                        Dim dr As SqlDataReader = cmd.ExecuteReader()
                        dr.Close()
                    End If
                Next
            Finally
                ' The connection opened for the topic insert is still open here, and it is closed
                ' whether or not a tag insert throws.
                con.Close()
            End Try

            'doing activity
            MyActivity.Create_Activity(username, "Topic", TopicRoutHeading, "New Topic Created by " & username, DBCS, "Information")



            'updating wall after new topic created.
            MyUserWall.Set_wallDetails(MyUserWall.UserWallTypeEnum.TextWithHeading, heading, body, "~/topic/" & TopicRoutHeading, "", username, MyUserWall.UserWallVisibleToEnum.EveryOne, DBCS)


        End If

        Return ST

    End Function

    ''' <summary>
    ''' Reads the first row for the route key, and Result False means no topic has that key.
    ''' VisibleTo and Status go through Enum.Parse with case ignored, so "everyone" comes back as
    ''' "EveryOne" and a stored "1" as "Closed". A NULL, or a name outside the enum, throws.
    ''' </summary>
    Public Shared Function Get_TopicDetails(ByVal TopicRoutHeading As String, ByVal DBCS As String) As StructureTopic
        Dim ST As StructureTopic

        Dim con As New SqlConnection(DBCS)
        Dim cmd As SqlCommand = con.CreateCommand()
        cmd.CommandText = "select * from table_Topic where TopicRoutHeading=@TopicRoutHeading"
        AddParameter(cmd, "@TopicRoutHeading", TopicRoutHeading)
        con.Open()

        Dim dr As SqlDataReader = cmd.ExecuteReader()

        If dr.HasRows Then
            dr.Read()

            ST.Result = True

            ST.TopicRoutHeading = dr("TopicRoutHeading")
            ST.ForumRoutHeading = dr("ForumRoutHeading")
            ST.Heading = dr("Heading")
            ST.Body = dr("Body")
            ST.UserName = dr("UserName")

            ST.VisibleTo = System.Enum.Parse(GetType(TopicVisibleToEnum), dr("VisibleTo"), True).ToString
            ST.Status = System.Enum.Parse(GetType(TopicStatusEnum), dr("Status"), True).ToString
        Else
            ST.Result = False
        End If
        dr.Close()
        con.Close()

        Return ST
    End Function

    ''' <summary>
    ''' COUNT(*) without GROUP BY returns exactly one row, so OutPutString gets the count as text,
    ''' which is "0" when the forum has no topics.
    ''' </summary>
    Public Shared Function TopicCountByForum(ByVal ForumRoutHeading As String, ByVal DBCS As String) As HasForum.StructureResult
        Dim SR As HasForum.StructureResult
        Dim con As New SqlConnection(DBCS)
        Dim cmd As SqlCommand = con.CreateCommand()
        cmd.CommandText = "SELECT count(*) as topiccount FROM table_topic where ForumRoutHeading=@ForumRoutHeading"
        AddParameter(cmd, "@ForumRoutHeading", Trim(ForumRoutHeading))
        con.Open()
        Dim dr As SqlDataReader = cmd.ExecuteReader()
        If dr.HasRows Then
            dr.Read()
            SR.OutPutString = dr("topiccount")
            SR.Result = True
        Else
            SR.Result = False
        End If
        dr.Close()
        con.Close()
        Return SR

    End Function


    ''' <summary>
    ''' Follows the same pattern over table_topicReply. The alias is reused, so the column is read
    ''' as topiccount here as well.
    ''' </summary>
    Public Shared Function TopicReplyCountByTopic(ByVal TopicRoutHeading As String, ByVal DBCS As String) As HasForum.StructureResult
        Dim SR As HasForum.StructureResult
        Dim con As New SqlConnection(DBCS)
        Dim cmd As SqlCommand = con.CreateCommand()
        cmd.CommandText = "SELECT count(*) as topiccount FROM table_topicReply where TopicRoutHeading=@TopicRoutHeading"
        AddParameter(cmd, "@TopicRoutHeading", Trim(TopicRoutHeading))
        con.Open()
        Dim dr As SqlDataReader = cmd.ExecuteReader()
        If dr.HasRows Then
            dr.Read()
            SR.OutPutString = dr("topiccount")
            SR.Result = True
        Else
            SR.Result = False
        End If
        dr.Close()
        con.Close()
        Return SR
    End Function


    ''' <summary>
    ''' Stores the enum name, so TopicVisibleToEnum.Followers is written as "Followers". Result is
    ''' True whenever the statement runs, including when no topic has the route key, because the
    ''' number of affected rows is not checked. A failure to open the connection throws before the
    ''' Try.
    ''' </summary>
    Public Shared Function SetVisibleTo_Topic(ByVal TopicRoutHeading As String, ByVal VisibleTo As TopicVisibleToEnum, ByVal DBCS As String) As StructureTopic
        Dim Result As StructureTopic
        Dim con As New SqlConnection(DBCS)
        Dim cmd As SqlCommand = con.CreateCommand()
        cmd.CommandText = "Update table_Topic set VisibleTo=@VisibleTo where TopicRoutHeading=@TopicRoutHeading"
        AddParameter(cmd, "@VisibleTo", VisibleTo.ToString)
        AddParameter(cmd, "@TopicRoutHeading", TopicRoutHeading)
        con.Open()
        Try
            Dim dr As SqlDataReader = cmd.ExecuteReader()
            dr.Close()
            con.Close()
            Result.Result = True
        Catch ex As Exception
            Result.Result = False
            con.Close()
        End Try
        Return Result

    End Function

    ''' <summary>
    ''' Works like SetVisibleTo_Topic, writing the TopicStatusEnum name into the status column that
    ''' Get_TopicDetails parses.
    ''' </summary>
    Public Shared Function SetStatus_Topic(ByVal TopicRoutHeading As String, ByVal Status As TopicStatusEnum, ByVal DBCS As String) As StructureTopic
        Dim Result As StructureTopic
        Dim con As New SqlConnection(DBCS)
        Dim cmd As SqlCommand = con.CreateCommand()
        cmd.CommandText = "Update table_Topic set status=@Status where TopicRoutHeading=@TopicRoutHeading"
        AddParameter(cmd, "@Status", Status.ToString)
        AddParameter(cmd, "@TopicRoutHeading", TopicRoutHeading)
        con.Open()
        Try
            Dim dr As SqlDataReader = cmd.ExecuteReader()
            dr.Close()
            con.Close()
            Result.Result = True
        Catch ex As Exception
            Result.Result = False
            con.Close()
        End Try
        Return Result

    End Function


End Class
