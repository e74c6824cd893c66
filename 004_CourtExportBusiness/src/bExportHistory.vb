' Opens a dExportHistory on the ConnectionString app setting, forwards one history entry to it and
' returns its result, disposing the data object even when the call throws.
Imports System.Configuration
Imports Court.Export.Data

Public NotInheritable Class bExportHistory

    Public Sub New()

    End Sub

    ' Adds ExportHistory Row
    Public Shared Function AddExportHistory(ByVal exportType As String, ByVal logText As String) As Boolean

        Try

            Using dExportHistory As New dExportHistory(ConfigurationManager.AppSettings("ConnectionString"))

                Return dExportHistory.AddExportHistory(exportType, logText)
            End Using
        Catch ex As Exception

            Throw
        End Try
    End Function

End Class
