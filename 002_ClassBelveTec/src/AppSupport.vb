Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.WebControls
Imports ClassEnumeration
Imports ClassBelveTec.BelveTec
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Public Class AppSupport

    ''' <summary>
    ''' Pairs a domain with a numeric database version. ReportDomain.Reportdoamin takes the same two
    ''' values, with the version as a string.
    ''' </summary>
    Public Structure StructureBelveTecAppUser
        Public Domain As String
        Public DatabaseVersion As Long
    End Structure

    ''' <summary>
    ''' All three fields are text, so version_code carries no numeric ordering of its own.
    ''' </summary>
    Public Structure StructureCheckUpdate
        Public version_code As String
        Public content As String
        Public DownloadURL As String
    End Structure

End Class
