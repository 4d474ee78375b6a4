Imports System.Text.RegularExpressions
Imports System.Data.SqlClient

Public Class HasForum

    ''' <summary>
    ''' Reads the clock of the database server, not the local machine, so every caller shares one
    ''' time source.
    ''' </summary>
    Public Shared Function GetServerGateTime(ByVal DBCS As String) As DateTime

        Dim lcDateTime As DateTime
        Dim lcString As String

        Dim lcConnection As New SqlConnection(DBCS)
        Dim lcCommand As SqlCommand = lcConnection.CreateCommand()
        lcConnection.Open()

        ' Style 120 gives a 19-character, 24-hour "yyyy-MM-dd hh:mi:ss" string, which is the exact
        ' pattern ParseExact expects below.
        lcCommand.CommandText = _
            "SELECT CONVERT(VARCHAR(19), GETDATE(), 120)"

        lcString = lcCommand.ExecuteScalar.ToString()

        lcDateTime = DateTime.ParseExact(lcString, _
            "yyyy-MM-dd HH:mm:ss", Nothing)

        lcConnection.Close()

        Return lcDateTime

    End Function

    Public Shared Function GetRandomNumber(ByVal vnMinimumNumber As Integer, ByVal vnMaximumNumber As Integer) As Integer
        'to generate random number, exactly what the name says, random number
        Dim CityName As Integer
        ' Reseeds from the system timer on every call.
        Randomize()

        ' Rnd is in [0,1), so the result stays within min..max inclusive; for 10000..99999,
        ' 90000*Rnd+10000 gives 10000 to 99999.
        CityName = Int((vnMaximumNumber - vnMinimumNumber + 1) * Rnd() + vnMinimumNumber)
        Return CityName
    End Function

    Public Shared Function ValidEmail(ByVal emailAddress As String) As Boolean
        Dim objMatch As System.Text.RegularExpressions.Match
        Dim pattern As String

        pattern = "^[a-zA-Z][\w\.-]*[a-zA-Z0-9]@[a-zA-Z0-9][\w\.-]*[a-zA-Z0-9]\.[a-zA-Z][a-zA-Z\.]*[a-zA-Z]$"
        objMatch = System.Text.RegularExpressions.Regex.Match(emailAddress, _
            pattern)
        If objMatch.Success Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Structure StructureResult
        Dim Result As Boolean
        Dim OutPutString As String
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure

End Class
