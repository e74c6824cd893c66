' Reads all settings of one group from tblSetting into a NameValueCollection whose keys are the
' category and key joined by a dot, then lowercased.
Imports Database_Base_Class
Imports System.Collections.Specialized

Public Class dApplicationSettings
    Inherits Database.DataModuleCore


#Region " SQLs "

    Private Const _settings_sql As String = "select (SettingCategory + '.' + SettingKey) as SettingKey, " & _
                                            "SettingValue from tblSetting with (nolock) WHERE SettingGroup = @SettingGroup"
#End Region

    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
    End Sub


    Public Function GetSettings(ByVal settingGroup As String) As NameValueCollection

        Dim results As New NameValueCollection
        Try
            Using cmd As Database.DataCommand = NewSqlCommand(_settings_sql)
                cmd.NewParameter.StringParameter("@settingGroup", settingGroup)
                Using reader As Database.DataReader = cmd.ExecuteReader
                    While reader.Read
                        ' Keys are lowercased, so lookups must use lowercase: category Export with
                        ' key Path is stored as "export.path". NameValueCollection.Add joins a
                        ' repeated key's values with commas rather than replacing them.
                        results.Add(reader.ReadString("SettingKey").ToLower, reader.ReadString("SettingValue"))
                    End While
                End Using
            End Using

            Return results
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
