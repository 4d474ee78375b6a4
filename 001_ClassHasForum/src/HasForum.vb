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
        Dim RandomNumber As Integer
        ' Reseeds from the system timer on every call.
        Randomize()

        ' Rnd is in [0,1), so the result stays within min..max inclusive; for 10000..99999,
        ' 90000*Rnd+10000 gives 10000 to 99999.
        RandomNumber = Int((vnMaximumNumber - vnMinimumNumber + 1) * Rnd() + vnMinimumNumber)
        Return RandomNumber
    End Function

    Public Shared Function ValidEmail(ByVal emailAddress As String) As Boolean
        Dim objMatch As System.Text.RegularExpressions.Match
        Dim pattern As String

        pattern = "^[a-zA-Z0-9]([\w\.-]*[a-zA-Z0-9])?@[a-zA-Z0-9][\w\.-]*[a-zA-Z0-9]\.[a-zA-Z][a-zA-Z\.]*[a-zA-Z]$"
        objMatch = System.Text.RegularExpressions.Regex.Match(emailAddress, _
            pattern)
        If objMatch.Success Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The form a password is stored in: "PBKDF2$iterations$salt$hash", PBKDF2 with HMAC-SHA256
    ''' over a random 16-byte salt, so the password itself is never kept.
    ''' </summary>
    Public Shared Function HashPassword(ByVal password As String) As String
        Dim salt() As Byte = RandomBytes(16)
        Return "PBKDF2$10000$" & Convert.ToBase64String(salt) & "$" & Convert.ToBase64String(DeriveKey(password, salt, 10000, 32))
    End Function

    ''' <summary>
    ''' True when the password gives the stored hash. A value stored before passwords were hashed
    ''' is compared as it is; a missing one never matches.
    ''' </summary>
    Public Shared Function VerifyPassword(ByVal password As String, ByVal stored As String) As Boolean
        If stored Is Nothing Then Return False
        Dim parts() As String = stored.Split("$"c)
        If parts.Length <> 4 OrElse parts(0) <> "PBKDF2" Then Return If(password, "") = stored
        Dim expected() As Byte = Convert.FromBase64String(parts(3))
        Dim actual() As Byte = DeriveKey(password, Convert.FromBase64String(parts(2)), CInt(parts(1)), expected.Length)
        Dim difference As Integer = 0
        For i = 0 To expected.Length - 1
            difference = difference Or (expected(i) Xor actual(i))
        Next
        Return difference = 0
    End Function

    ''' <summary>
    ''' A random 12-character password from the cryptographic generator, for account recovery.
    ''' </summary>
    Public Shared Function NewPassword() As String
        Return Convert.ToBase64String(RandomBytes(9)).Replace("+", "x").Replace("/", "y")
    End Function

    ''' <summary>PBKDF2 with HMAC-SHA256, the one algorithm HashPassword and VerifyPassword share.</summary>
    Private Shared Function DeriveKey(ByVal password As String, ByVal salt() As Byte, ByVal iterations As Integer, ByVal length As Integer) As Byte()
        Using kdf As New Security.Cryptography.Rfc2898DeriveBytes(If(password, ""), salt, iterations, Security.Cryptography.HashAlgorithmName.SHA256)
            Return kdf.GetBytes(length)
        End Using
    End Function

    Private Shared Function RandomBytes(ByVal count As Integer) As Byte()
        Dim bytes(count - 1) As Byte
        Using rng As New Security.Cryptography.RNGCryptoServiceProvider()
            rng.GetBytes(bytes)
        End Using
        Return bytes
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
