Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Web.HttpServerUtility

Public Class ForumTopic

    ''' <summary>
    ''' Audience of a topic, stored by name in table_ForumTopic.VisibleTo and parsed back without
    ''' regard to case.
    ''' </summary>
    Public Enum TopicVisibleToEnum
        EveryOne
        SiteMembers
        Connected
        Followers
        OnlyMe
    End Enum

    ''' <summary>
    ''' Topic state, stored by name in the Status column. The Admin variants are values separate
    ''' from Active and Closed.
    ''' </summary>
    Public Enum TopicStatusEnum
        Active
        Closed
        ActiveByAdmin
        ClosedByAdmin
        SuspendedByAdmin
    End Enum

    ''' <summary>
    ''' Topic record. Heading and Body share one Dim, and Result and the error fields follow the
    ''' same pattern as the board structures.
    ''' </summary>
    Public Structure StructureTopic
        Dim Topic_ID As Long
        Dim Heading, Body As String
        Dim UserID As String
        Dim PostDate As Date
        Dim Forum_ID As Long
        Dim VisibleTo As TopicVisibleToEnum
        Dim Status As TopicStatusEnum

        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure

    ''' <summary>
    ''' Draws a random candidate between 10000000 and 99999999, checks it against table_ForumTopic
    ''' and recursively redraws on a collision, as for board IDs.
    ''' </summary>
    Public Shared Function NEWTopicId(ByVal DBCS As String) As String
        Dim MyValue As String
        Dim Myreader As SqlDataReader
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand

        MyValue = BelveTec.GetRandomNumber(10000000, 99999999)
        'Validate not Exist
        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        MyCommand.CommandText = "SELECT * FROM table_Forumtopic where Topic_Id=@Topic_Id"
        MyCommand.Parameters.AddWithValue("@Topic_Id", Trim(MyValue))
        MyConnection.Open()
        Myreader = MyCommand.ExecuteReader()
        If Myreader.HasRows Then
            MyValue = NEWTopicId(DBCS)
        End If
        Myreader.Close()
        MyConnection.Close()

        Return MyValue
    End Function

    ''' <summary>
    ''' Requires a non-blank user ID and heading and returns early with Result False when either is
    ''' blank. The body is not checked, and Status is not part of the insert.
    ''' </summary>
    Public Shared Function Create_Topic(ByVal Heading As String, ByVal Body As String, ByVal UserID As String, ByVal Forum_ID As String, ByVal visibleTo As TopicVisibleToEnum, ByVal tag As String, ByVal DBCS As String) As StructureTopic
        Dim My_Structure As StructureTopic
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        Dim Myreader As SqlDataReader
        My_Structure = Nothing

        If Trim(UserID) = "" Then
            My_Structure.Result = False
            My_Structure.My_Error_message = "Please login to create Topic."
            Return My_Structure
        End If

        If Trim(Heading) = "" Then
            My_Structure.Result = False
            My_Structure.My_Error_message = "Topic heading Cannot be blank."
            Return My_Structure
        End If

        Dim Topic_ID As String = NEWTopicId(DBCS)
        MyConnection = New SqlConnection(DBCS)

        MyCommand = MyConnection.CreateCommand
        MyCommand.CommandText = "insert into table_ForumTopic (topic_ID, heading, body, userID, postdate, Forum_ID, VisibleTo, tag) values(@topic_ID, @heading, @body, @userID, @postdate, @Forum_ID, @VisibleTo, @tag)"
        MyCommand.Parameters.AddWithValue("@topic_ID", Topic_ID)
        ' The heading is trimmed for storage, but the returned structure keeps the untrimmed value
        ' passed in.
        MyCommand.Parameters.AddWithValue("@heading", Heading.Trim)
        MyCommand.Parameters.AddWithValue("@body", Body)
        MyCommand.Parameters.AddWithValue("@userID", UserID)
        MyCommand.Parameters.AddWithValue("@postdate", Now().ToString("yyyy-MM-ddTHH:mm:ss"))
        ' A Nothing forum ID or tag is sent as an empty string rather than Nothing.
        MyCommand.Parameters.AddWithValue("@Forum_ID", If(Forum_ID, ""))
        MyCommand.Parameters.AddWithValue("@VisibleTo", visibleTo.ToString())
        MyCommand.Parameters.AddWithValue("@tag", If(tag, ""))
        Try
            ' Opening inside the Try means a connection failure is also reported as Result False,
            ' with the exception text in Sys_Error_message.
            MyConnection.Open()
            Myreader = MyCommand.ExecuteReader()
            My_Structure.Result = True
            My_Structure.Topic_ID = Topic_ID
            My_Structure.Heading = Heading
            My_Structure.Forum_ID = Forum_ID
            Myreader.Close()
            MyConnection.Close()
        Catch ex As Exception
            My_Structure.Result = False
            My_Structure.My_Error_message = "Failed to submit topic."
            My_Structure.Sys_Error_message = ex.Message
            MyConnection.Close()
        End Try

        Return My_Structure
    End Function

    ''' <summary>
    ''' Loads one topic with its author row joined in. Result is False when the ID matches nothing.
    ''' </summary>
    Public Shared Function Get_TopicDetails(ByVal Topic_ID As String, ByVal DBCS As String) As StructureTopic
        Dim My_Structure As StructureTopic
        Dim Myreader As SqlDataReader
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        ' CONVERT style 120 renders PostDate as "yyyy-mm-dd hh:mi:ss", exactly 19 characters,
        ' which is the layout the ParseExact call below expects.
        MyCommand.CommandText = "select *, CONVERT(VARCHAR(19), table_Forumtopic.PostDate, 120) AS PostDateF from table_Forumtopic LEFT JOIN table_USER ON table_Forumtopic.UserID=table_USER.UserID where table_Forumtopic.Topic_ID=@Topic_ID"
        MyCommand.Parameters.AddWithValue("@Topic_ID", If(Topic_ID, ""))
        MyConnection.Open()
        Myreader = MyCommand.ExecuteReader()
        ' The Finally closes the reader and connection even when a parse or conversion throws. The
        ' exception still reaches the caller.
        Try
            If Myreader.HasRows Then
                Myreader.Read()
                My_Structure.Result = True
                My_Structure.Topic_ID = Myreader("Topic_ID")
                My_Structure.Forum_ID = Myreader("Forum_ID")
                My_Structure.Heading = Myreader("Heading")
                My_Structure.Body = Myreader("Body")
                My_Structure.UserID = Myreader("UserID")
                My_Structure.VisibleTo = [Enum].Parse(GetType(TopicVisibleToEnum), Myreader("VisibleTo"), True)
                My_Structure.Status = [Enum].Parse(GetType(TopicStatusEnum), Myreader("Status"), True)

                ' Passing Nothing as the provider makes ParseExact use the current culture.
                My_Structure.PostDate = DateTime.ParseExact(Myreader("PostDateF").ToString(), "yyyy-MM-dd HH:mm:ss", Nothing)
            Else
                My_Structure.Result = False
            End If
        Finally
            Myreader.Close()
            MyConnection.Close()
        End Try

        Return My_Structure
    End Function

    ''' <summary>
    ''' count(*) always returns exactly one row. Result is therefore True even for a forum with no
    ''' topics, and the count is then zero.
    ''' </summary>
    Public Shared Function TopicCountByForum(ByVal Forum_ID As String, ByVal DBCS As String) As BelveTec.StructureResult
        Dim My_Structure As BelveTec.StructureResult
        Dim Myreader As SqlDataReader
        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand
        MyCommand.CommandText = "SELECT count(*) as topiccount FROM table_Forumtopic where Forum_ID=@Forum_ID"
        MyCommand.Parameters.AddWithValue("@Forum_ID", Trim(Forum_ID))
        MyConnection.Open()
        Myreader = MyCommand.ExecuteReader()
        If Myreader.HasRows Then
            Myreader.Read()
            My_Structure.OutPutString = Myreader("topiccount")
            My_Structure.Result = True
        Else
            My_Structure.Result = False
        End If
        Myreader.Close()
        MyConnection.Close()

        Return My_Structure
    End Function

    ''' <summary>
    ''' Result is True whenever the update runs without an exception, even when no topic has that
    ''' ID.
    ''' </summary>
    Public Shared Function SetVisibleTo_Topic(ByVal Topic_ID As String, ByVal UserId As String, ByVal VisibleTo As TopicVisibleToEnum, ByVal DBCS As String) As StructureTopic
        Dim My_Structure As StructureTopic


        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        Dim Myreader As SqlDataReader
        My_Structure = Nothing

        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand()
        ' VisibleTo is stored by enum name, for example "SiteMembers", which is what
        ' Get_TopicDetails parses.
        MyCommand.CommandText = "Update table_Forumtopic set VisibleTo=@VisibleTo where Topic_ID=@Topic_ID"
        MyCommand.Parameters.AddWithValue("@VisibleTo", VisibleTo.ToString)
        MyCommand.Parameters.AddWithValue("@Topic_ID", If(Topic_ID, ""))
        MyConnection.Open()
        Try
            Myreader = MyCommand.ExecuteReader()
            Myreader.Close()
            MyConnection.Close()
            My_Structure.Result = True
        Catch ex As Exception
            My_Structure.Result = False
        End Try
        Return My_Structure
    End Function

    'Update Topic Status
    
    '      Topic_ID : Topic ID
    '      Status : new Status
    'return My_Structure : result if update successfully
    
    Public Shared Function SetStatus_Topic(ByVal Topic_ID As String, ByVal UserId As String, ByVal Status As TopicStatusEnum, ByVal DBCS As String) As StructureTopic
        Dim My_Structure As StructureTopic


        Dim MyConnection As SqlConnection
        Dim MyCommand As SqlCommand
        Dim Myreader As SqlDataReader
        My_Structure = Nothing

        MyConnection = New SqlConnection(DBCS)
        MyCommand = MyConnection.CreateCommand()
        ' Status is stored by enum name, for example "ClosedByAdmin". As in SetVisibleTo_Topic,
        ' Result is True whenever no exception occurs, even if no topic matches.
        MyCommand.CommandText = "Update table_Forumtopic set status=@status where Topic_ID=@Topic_ID"
        MyCommand.Parameters.AddWithValue("@status", Status.ToString)
        MyCommand.Parameters.AddWithValue("@Topic_ID", If(Topic_ID, ""))
        MyConnection.Open()
        Try
            Myreader = MyCommand.ExecuteReader()
            Myreader.Close()
            MyConnection.Close()
            My_Structure.Result = True
        Catch ex As Exception
            My_Structure.Result = False
        End Try
        Return My_Structure
    End Function

End Class
