Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls
Imports ClassEnumeration
Imports ClassBelveTec.BelveTec
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Public Class ReportError

    ''' <summary>
    ''' Writes one row with the current time, the exception's hash code as ErrorCode, a location of
    ''' the form Err_Application//Source (for example "Web//App"), and the full ex.ToString text.
    ''' The return value is set to False and left so; a failed insert shows up as an exception after
    ''' Finally closes the connection.
    ''' </summary>
    Public Shared Function reportError(ByVal ex As System.Exception, ByVal dbcs As String, Optional ByVal Err_Application As String = "") As Boolean
        reportError = False
        Dim dbc3 As SqlConnection = New SqlConnection(dbcs)
        Dim cmd3 As SqlCommand = dbc3.CreateCommand
        dbc3.Open()
        Try
            ' Exception does not override GetHashCode, so the code is the object's identity hash,
            ' and two occurrences of the same error usually get different codes.
            cmd3.CommandText = "insert into Table_ErrorPublic (ErrorTime, ErrorCode, ErrorLocation, message) values('" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "', '" & ex.GetHashCode & "', '" & Replace(Err_Application, "'", "''") & "//" & Replace(ex.Source, "'", "''") & "', '" & ex.ToString.Replace("'", "''") & "')"
            Dim datalisttoshow3 As SqlDataReader
            datalisttoshow3 = cmd3.ExecuteReader
            datalisttoshow3.Close()
        Finally
            dbc3.Close()
        End Try
    End Function

    ''' <summary>
    ''' Same insert as reportError, but the caller supplies the code, location and message directly.
    ''' The Double is turned into text with current-culture formatting before it goes into the
    ''' literal.
    ''' </summary>
    Public Shared Function reportErrorRaw(ByVal ErrorCode As Double, ByVal ErrorLocation As String, ByVal message As String, ByVal dbcs As String) As Boolean
        reportErrorRaw = False
        Dim dbc4 As SqlConnection = New SqlConnection(dbcs)
        Dim cmd4 As SqlCommand = dbc4.CreateCommand
        dbc4.Open()
        Try
            cmd4.CommandText = "insert into Table_ErrorPublic (ErrorTime, ErrorCode, ErrorLocation, message) values('" & Now.ToString("yyyy-MM-ddTHH:mm:ss") & "', '" & ErrorCode & "', '" & Replace(ErrorLocation, "'", "''") & "', '" & message.ToString.Replace("'", "''") & "')"
            Dim datalisttoshow4 As SqlDataReader
            datalisttoshow4 = cmd4.ExecuteReader
            datalisttoshow4.Close()
        Finally
            dbc4.Close()
        End Try
    End Function
    ''' <summary>
    ''' Deletes rows whose message contains Message and whose ErrorTime is earlier than now minus
    ''' KeepErrorForDays. When ErrorLocation is non-blank, the location must also contain it.
    ''' Fractional days work, so 0.5 keeps the last 12 hours. An empty Message gives LIKE '%%',
    ''' which matches every message older than the cutoff. Percent and underscore inside Message are
    ''' not escaped and so act as wildcards.
    ''' </summary>
    Public Shared Function ClearError(ByVal Message As String, ByVal dbcs As String, Optional ByVal ErrorLocation As String = "", Optional ByVal KeepErrorForDays As Double = 7) As StructureResult
        Dim output As New StructureResult
        Dim dbc5 As SqlConnection = New SqlConnection(dbcs)
        Dim cmd5 As SqlCommand = dbc5.CreateCommand
        dbc5.Open()
        Try
            If Trim(ErrorLocation) = "" Then
                cmd5.CommandText = "delete from Table_ErrorPublic where (message like '%" & Message.Replace("'", "''") & "%') and (ErrorTime < '" & Now.AddDays(-KeepErrorForDays).ToString("yyyy-MM-ddTHH:mm:ss") & "')"
            Else
                cmd5.CommandText = "delete from Table_ErrorPublic where (message like '%" & Message.Replace("'", "''") & "%') and (ErrorLocation like '%" & ErrorLocation.Replace("'", "''") & "%') and (ErrorTime < '" & Now.AddDays(-KeepErrorForDays).ToString("yyyy-MM-ddTHH:mm:ss") & "')"
            End If
            Dim datalisttoshow5 As SqlDataReader
            datalisttoshow5 = cmd5.ExecuteReader
            output.Result = True
            ' RecordsAffected is the number of deleted rows, so removing 3 errors yields "3".
            output.OutPutString = datalisttoshow5.RecordsAffected
            datalisttoshow5.Close()
        Finally
            dbc5.Close()
        End Try
        Return output
    End Function
End Class
