' Reads settings through a dSetting built per call from the ConnectionString app setting, disposed
' as each call returns.
Imports System.Configuration

Imports Court.Export.Data
Imports Court.Export.Core

Public NotInheritable Class bSetting

#Region " Data Access Methods "

    Public Shared Function GetSetting(ByVal settingKey As String) As cSetting

        Try
            Using data As New dSetting(ConfigurationManager.AppSettings("ConnectionString"))
                ' The group comes from the SettingsGroup app setting rather than the caller, so
                ' every single-key read is confined to the configured group.
                Return data.GetSetting(ConfigurationManager.AppSettings("SettingsGroup"), settingKey)
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

    Public Shared Function GetSettings() As cSettings

        Try
            Using data As New dSetting(ConfigurationManager.AppSettings("ConnectionString"))
                Return data.GetSettings()
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

#End Region

End Class
