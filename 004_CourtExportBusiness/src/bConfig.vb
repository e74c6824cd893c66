' Reads and writes appSettings entries for the running executable. GetValue returns an empty
' string for a missing key, and SetValue writes to the exe config file on disk.
Imports System.Xml.XPath
Imports System.Data.SqlClient
Imports System.Data.Common
Imports Court.Export.Data

Public Class bConfig

    Public Shared Function GetValue(ByVal key As String) As String
        Dim value As String = String.Empty

        Try
            ' A missing key leaves value as String.Empty instead of returning Nothing.
            If (System.Configuration.ConfigurationManager.AppSettings(key) IsNot Nothing) Then
                value = System.Configuration.ConfigurationManager.AppSettings(key)
            End If
        Catch ex As Exception
            Throw
        End Try

        Return value
    End Function

    Public Shared Function SetValue(ByVal key As String, ByVal value As String) As Boolean
        Try
            Dim settings As System.Configuration.Configuration = System.Configuration.ConfigurationManager.OpenExeConfiguration _
            (System.Configuration.ConfigurationUserLevel.None)
            ' Removing first makes the new value replace any existing entry for the key.
            settings.AppSettings.Settings.Remove(key)
            settings.AppSettings.Settings.Add(key, value)
            settings.Save(System.Configuration.ConfigurationSaveMode.Modified)
            ' Refreshing drops the cached section, so later reads, including GetValue, see the
            ' saved value.
            System.Configuration.ConfigurationManager.RefreshSection("appSettings")
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function


End Class
