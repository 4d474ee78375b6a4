' Looks up the settings of an outgoing mail account by its name in table_EmailAddress. The
' settings come back in a StructureEmailAccount whose Result says whether a matching row was
' found.
Imports System.Data.SqlClient

Public Class MyEmailAccount

    Public Structure StructureEmailAccount
        Dim EmailAddress As String
        Dim EmailName As String
        Dim Host As String
        Dim Port As String
        Dim User As String
        Dim Password As String
        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure

    Public Shared Function GetDetail_EmailAccount(ByVal EmailName As String, ByVal dbcs As String) As StructureEmailAccount
        Dim oStructureEmailAccount As New StructureEmailAccount
        Dim lcConnection As New SqlConnection(dbcs)
        Dim lcCommand As SqlCommand = lcConnection.CreateCommand()

        lcCommand.CommandText = "select * from table_EmailAddress where emailname=@EmailName"
        lcCommand.Parameters.AddWithValue("@EmailName", If(EmailName, ""))
        lcConnection.Open()
        Dim lcSelectedRowCollection As SqlDataReader = lcCommand.ExecuteReader()

        Try
            ' Only the first matching row is read; if a name appears more than once, the other
            ' rows are ignored.
            If lcSelectedRowCollection.HasRows Then
                lcSelectedRowCollection.Read()
                oStructureEmailAccount.Result = True
                ' The name comes from the argument, not the row. A Nothing argument stays Nothing
                ' here even though the query searched for an empty name.
                oStructureEmailAccount.EmailName = EmailName
                oStructureEmailAccount.EmailAddress = lcSelectedRowCollection("EmailAddress")
                oStructureEmailAccount.Host = lcSelectedRowCollection("Host")
                oStructureEmailAccount.Port = lcSelectedRowCollection("Port")
                oStructureEmailAccount.User = lcSelectedRowCollection("User")
                oStructureEmailAccount.Password = lcSelectedRowCollection("Password")
            Else
                ' With no match, every field except Result stays Nothing.
                oStructureEmailAccount.Result = False
            End If
        Finally
            ' Runs on both paths, so the reader and connection are released even when reading a
            ' column throws; the exception still reaches the caller.
            lcSelectedRowCollection.Close()
            lcConnection.Close()
        End Try

        Return oStructureEmailAccount
    End Function

End Class
