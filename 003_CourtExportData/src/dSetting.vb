Imports Database_Base_Class
Imports Court.Export.Core

Public Class dSetting
    Inherits Database.DataModuleCore

#Region " SQLs "
    ''' <summary>
    ''' Both conditions must match, so a key is only unique within its group and the same key under
    ''' another group is not returned.
    ''' </summary>
    Private Const _getSetting As String = "SELECT SettingGroup,SettingKey,SettingValue FROM tblSetting WHERE SettingGroup=@settingGroup AND SettingKey=@settingKey"
    ''' <summary>
    ''' With no WHERE or ORDER BY clause every row in the table comes back, in whatever order the
    ''' database returns them.
    ''' </summary>
    Private Const _getSettings As String = "SELECT SettingGroup,SettingKey,SettingValue FROM tblSetting"
#End Region

    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
    End Sub

    ''' <summary>
    ''' Reads every setting in every group.
    ''' </summary>
    Public Function GetSettings() As cSettings
        Try
            ' The Using blocks release the reader and command even though Return leaves from
            ' inside them.
            Using cmd As Database.DataCommand = NewSqlCommand(_getSettings)
                Using reader As Database.DataReader = cmd.ExecuteReader
                    Return DataReaderToSettings(reader)
                End Using
            End Using
        Catch ex As Exception
            ' Throw alone rethrows the original exception with its stack trace, so the catch
            ' changes nothing for callers.
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Binds both parameters and passes the reader to DataReaderToSetting, whose handling of
    ''' missing and repeated rows decides what this returns.
    ''' </summary>
    Public Function GetSetting(ByVal settingGroup As String, ByVal settingKey As String) As cSetting
        Try
            Using cmd As Database.DataCommand = NewSqlCommand(_getSetting)
                cmd.NewParameter.StringParameter("@settingGroup", settingGroup)
                cmd.NewParameter.StringParameter("@settingKey", settingKey)
                Using reader As Database.DataReader = cmd.ExecuteReader
                    Return DataReaderToSetting(reader)
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Each row overwrites the same object, so when several rows match, the last one read wins.
    ''' With no match the result is an empty cSetting rather than Nothing, so callers must check its
    ''' fields.
    ''' </summary>
    Private Function DataReaderToSetting(ByVal reader As Database.DataReader) As cSetting
        Dim setting As New cSetting
        Try
            While reader.Read
                setting.SettingGroup = reader.ReadString("SettingGroup")
                setting.SettingKey = reader.ReadString("SettingKey")
                setting.SettingValue = reader.ReadString("SettingValue")
            End While
            Return setting
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Unlike DataReaderToSetting, a new cSetting is made per row, so every row is kept as its own
    ''' entry; an empty table yields an empty cSettings rather than Nothing.
    ''' </summary>
    Private Function DataReaderToSettings(ByVal reader As Database.DataReader) As cSettings
        Dim Settings As New cSettings
        Try
            While reader.Read
                Dim Setting As New cSetting
                Setting.SettingGroup = reader.ReadString("SettingGroup")
                Setting.SettingKey = reader.ReadString("SettingKey")
                Setting.SettingValue = reader.ReadString("SettingValue")

                Settings.Add(Setting)
            End While
            Return Settings
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
