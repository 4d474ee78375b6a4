' Reads and writes name/value rows in Table_Websetting. WebSetting_Update and WebSetting_Get each
' work on one named setting and return a StructureWebSetting. LoadAppSetting fetches four fixed
' settings over one connection into a StructureLoadWebSetting. Each call opens its own connection
' and closes it before returning.
Imports System.Data.SqlClient
Public Class WebSetting
  
    ''' <summary>
    ''' Any of the four fields stays Nothing when its row is missing; LoadAppSetting never assigns
    ''' Result, so it is always False.
    ''' </summary>
    Structure StructureLoadWebSetting
        Dim WebSiteName As String
        Dim CopyRight As String
        Dim DatabaseVersion As String
        Dim CurrentTheme As String
        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure

    Structure StructureWebSetting
        Dim SettingName As String
        Dim SettingValue As String
        Dim Result As Boolean
        Dim Sys_Error_Num As String
        Dim Sys_Error_message As String
        Dim My_Error_Num As String
        Dim My_Error_message As String
    End Structure

    ''' <summary>
    ''' Only changes an existing row: if no row has this name, zero rows change, no error arises and
    ''' Result is still True, and nothing is inserted.
    ''' </summary>
    Public Shared Function WebSetting_Update(ByVal SettingName As String, ByVal SettingValue As String, ByVal dbcs As String) As StructureWebSetting
        Dim TempReturn As New StructureWebSetting
        Dim DBConnection As New Data.SqlClient.SqlConnection(dbcs)
        Dim DBCommand As Data.SqlClient.SqlCommand = DBConnection.CreateCommand

        Try
            DBConnection.Open()
            DBCommand.CommandText = "update Table_Websetting set SettingValue=@SettingValue where settingName=@SettingName"
            DBCommand.Parameters.AddWithValue("@SettingValue", SettingValue)
            DBCommand.Parameters.AddWithValue("@SettingName", If(SettingName, ""))
            Dim DBReader As Data.SqlClient.SqlDataReader = DBCommand.ExecuteReader
            DBReader.Close()
            DBConnection.Close()


            TempReturn.Result = True
            ' These echo the arguments, not values read back from the table.
            TempReturn.SettingName = SettingName
            TempReturn.SettingValue = SettingValue
            TempReturn.My_Error_message = "Settings updated successfully."
            Return TempReturn

        Catch ex As Exception


            TempReturn.Result = False
            TempReturn.My_Error_message = "Failed to Update settings."
            TempReturn.Sys_Error_message = ex.Message
            DBConnection.Close()
            Return TempReturn

        End Try

    End Function

    ''' <summary>
    ''' Result is True only when a row with this name exists. Nothing is caught, so connection
    ''' errors reach the caller.
    ''' </summary>
    Public Shared Function WebSetting_Get(ByVal SettingName As String, ByVal DBCS As String) As StructureWebSetting
        Dim TempReturn As New StructureWebSetting
        TempReturn.Result = False
        Dim DBConnection As New Data.SqlClient.SqlConnection(DBCS)
        Dim DBCommand As Data.SqlClient.SqlCommand = DBConnection.CreateCommand
        DBConnection.Open()
        DBCommand.CommandText = "select * from Table_Websetting where SettingName=@SettingName"
        DBCommand.Parameters.AddWithValue("@SettingName", If(SettingName, ""))
        Dim DBReader As Data.SqlClient.SqlDataReader = DBCommand.ExecuteReader

        Try
            If DBReader.HasRows = True Then
                ' Only the first matching row is read, so any further row with the same name is
                ' ignored.
                DBReader.Read()
                ' Echoes the argument rather than the name stored in the row.
                TempReturn.SettingName = SettingName
                TempReturn.SettingValue = DBReader.Item("SettingValue")
                TempReturn.Result = True
            End If
        Finally
            DBReader.Close()
            DBConnection.Close()
        End Try

        Return TempReturn
    End Function

    ''' <summary>
    ''' Runs four queries in a fixed order on one command and one connection. Each reader is closed
    ''' before the next ExecuteReader, because a connection allows only one open reader unless
    ''' multiple active result sets are enabled. An error in any query skips the remaining ones and
    ''' reaches the caller, while Finally still closes the connection.
    ''' </summary>
    Public Shared Function LoadAppSetting(ByVal DBCS As String) As StructureLoadWebSetting
        Dim TempReturn As New StructureLoadWebSetting

        Dim DBConnection As New Data.SqlClient.SqlConnection(DBCS)
        Dim DBCommand As Data.SqlClient.SqlCommand = DBConnection.CreateCommand
        DBConnection.Open()


        Try
            ' The setting names are fixed literals, so no parameters are needed; the command text
            ' is replaced before each run.
            DBCommand.CommandText = "select * from Table_Websetting where SettingName='WebSiteName'"
            Dim DBReader As Data.SqlClient.SqlDataReader = DBCommand.ExecuteReader

            If DBReader.HasRows = True Then
                DBReader.Read()
                TempReturn.WebSiteName = DBReader.Item("SettingValue")
            End If
            DBReader.Close()

            DBCommand.CommandText = "select * from Table_Websetting where SettingName='CopyRight'"
            DBReader = DBCommand.ExecuteReader

            If DBReader.HasRows = True Then
                DBReader.Read()

                TempReturn.CopyRight = DBReader.Item("SettingValue")
            End If
            DBReader.Close()

            DBCommand.CommandText = "select * from Table_Websetting where SettingName='DatabaseVersion'"
            DBReader = DBCommand.ExecuteReader

            If DBReader.HasRows = True Then
                DBReader.Read()

                TempReturn.DatabaseVersion = DBReader.Item("SettingValue")
            End If
            DBReader.Close()

            DBCommand.CommandText = "select * from Table_Websetting where SettingName='CurrentTheme'"
            DBReader = DBCommand.ExecuteReader

            If DBReader.HasRows = True Then
                DBReader.Read()

                TempReturn.CurrentTheme = DBReader.Item("SettingValue")
            End If
            DBReader.Close()

        Finally
            DBConnection.Close()
        End Try
        Return TempReturn
    End Function
End Class
