''' <summary>
''' One tblSetting value of a settings group.
''' </summary>
Public Class cSetting
    Public Property SettingGroup As String
    Public Property SettingKey As String
    Public Property SettingValue As String
End Class

Public Class cSettings
    Inherits List(Of cSetting)
End Class
