Imports System.Data.OleDb
Imports GalvoNix

Namespace Global.KHCommonControls
    ''' <summary>
    ''' The settings store (dbo.ConfigurationSettings: a name and a value of up to 100 characters),
    ''' read and written through a KHData of its own, so it also serves callers outside the
    ''' uploader. A failure to connect or run throws.
    ''' </summary>
    Public Class SharedProc

        ''' <summary>
        ''' The stored value, or "" when the setting is missing.
        ''' </summary>
        Public Shared Function GetConfigurationSetting(ByVal sName As String) As String
            Using oKHData As New KHData
                Using oCommand As New OleDbCommand("SELECT SettingValue FROM dbo.ConfigurationSettings WHERE SettingName = ?", Connection(oKHData))
                    oCommand.Parameters.Add(New OleDbParameter("SettingName", OleDbType.VarChar, 100) With {.Value = sName})
                    Dim oValue As Object = oCommand.ExecuteScalar()
                    If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
                    Return CStr(oValue)
                End Using
            End Using
        End Function

        Public Shared Sub SetConfigurationSetting(ByVal sName As String, ByVal sValue As String)
            Using oKHData As New KHData
                Using oCommand As New OleDbCommand("INSERT INTO dbo.ConfigurationSettings (SettingName, SettingValue) VALUES (?, ?) ON CONFLICT (SettingName) DO UPDATE SET SettingValue = EXCLUDED.SettingValue", Connection(oKHData))
                    oCommand.Parameters.Add(New OleDbParameter("SettingName", OleDbType.VarChar, 100) With {.Value = sName})
                    oCommand.Parameters.Add(New OleDbParameter("SettingValue", OleDbType.VarChar, 100) With {.Value = sValue})
                    oCommand.ExecuteNonQuery()
                End Using
            End Using
        End Sub

        Private Shared Function Connection(ByVal oKHData As KHData) As OleDbConnection
            Dim oConn As OleDbConnection = Nothing
            If oKHData.KHErrorCode() = 0 Then oConn = oKHData.EvlavelConnection()
            If oConn Is Nothing Then Throw New InvalidOperationException(oKHData.KHErrorCode().ToString() & " - " & oKHData.KHError())
            Return oConn
        End Function

    End Class
End Namespace
