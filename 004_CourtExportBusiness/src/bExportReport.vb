' Business-layer pass-through for export report rows. Each call opens a dExportReport on the
' ConnectionString app setting, forwards its arguments, returns the result and disposes the
' object, rethrowing any failure unchanged.
Imports System.Configuration
Imports Court.Export.Data

Public Class bExportReport

    ' Adds ExportReport Row
    Public Shared Function AddExportReport(ByVal exportRunDate As Date, ByVal exportType As String, _
                                                   ByVal exportStatus As String, ByVal exportFromDate As Date, _
                                                   ByVal exportThruDate As Date, ByVal createByUserID As Long, _
                                                   ByVal createDate As Date) As Long

        Try

            Using dExportReport As New dExportReport(ConfigurationManager.AppSettings("ConnectionString"))

                Return dExportReport.AddExportReport(exportRunDate, exportType, exportStatus, exportFromDate, exportThruDate, createByUserID, createDate)
            End Using
        Catch ex As Exception

            Throw
        End Try
    End Function

    ' Update ExportReport Row
    Public Shared Function UpdateExportReport(ByVal exportReportID As Long, ByVal exportStatus As String) As Boolean

        ' exportReportID is the value AddExportReport returned when the row was inserted, so the
        ' status change lands on that run's row.
        Try

            Using dExportReport As New dExportReport(ConfigurationManager.AppSettings("ConnectionString"))

                Return dExportReport.UpdateExportReport(exportReportID, exportStatus)
            End Using
        Catch ex As Exception

            Throw
        End Try
    End Function

End Class
