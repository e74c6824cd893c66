''' <summary>
''' One tblExportReportData row: a record staged for the export file of a run.
''' </summary>
Public Class cExport
    Public Property ExportReportDataID As Int64
    Public Property ExportReportID As Int64
    Public Property RecordType As String
    Public Property ExportKeyID As Int64
    Public Property ExportKeyData As String
    Public Property Action As String
    Public Property ActionSort As Integer
    Public Property ActionDate As DateTime
    Public Property ReportData As String
    Public Property CreateByUserID As Int64
    Public Property CreateDate As DateTime
End Class

Public Class cExports
    Inherits List(Of cExport)
End Class
