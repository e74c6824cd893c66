' Keeps the run log for exports in tblExportReport. AddExportReport inserts a run row and returns
' its new identity, which UpdateExportReport needs afterwards to change that run's status.
' GetReportCount tells how many runs of a type were logged on the server's current day. Each
' method opens its own command, so no state is shared between calls.
Imports Database_Base_Class
Imports Court.Export.Core

Public Class dExportReport
    Inherits Database.DataModuleCore

#Region " SQLs "
    ''' <summary>
    ''' The exportStatus parameter is written to the FormatType column, and the trailing SELECT
    ''' hands back the identity of the inserted row.
    ''' </summary>
    Private Const _addExportReport As String = "INSERT INTO tblExportReport (ExportRunDate,ExportType,FormatType,ExportStartDate,ExportEndDate,CreateByUserID,CreateDate) VALUES (@exportRunDate,@exportType,@exportStatus,@exportStartDate,@exportEndDate,@createByUserID,@createDate);SELECT CAST(SCOPE_IDENTITY() AS int);"
    Private Const _updateExportReport As String = "UPDATE tblExportReport SET  FormatType=@exportStatus WHERE ExportReportID=@exportReportID;"
    ''' <summary>
    ''' Style 112 renders a date as yyyymmdd, so comparing the two strings ignores time of day: a
    ''' run at 01:00 and one at 23:30 on the server's current date both count.
    ''' </summary>
    Private Const _getExportReportCount As String = "SELECT COUNT(*) FROM tblExportReport WHERE  ExportType = @ExportType and (Convert(VARCHAR(8), ExportRunDate, 112) = Convert(VARCHAR(8), GETDATE(), 112));"
#End Region

    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
    End Sub

    Public Function AddExportReport(ByVal exportRunDate As Date, ByVal exportType As String, _
                                    ByVal exportStatus As String, ByVal exportStartDate As Date, ByVal exportEndDate As Date, _
                                    ByVal createByUserID As Int64, ByVal createDate As Date) As Int64
        Try
            Using cmd As Database.DataCommand = NewSqlCommand(_addExportReport)
                cmd.NewParameter.DateTimeParameter("@exportRunDate", exportRunDate)
                cmd.NewParameter.StringParameter("@exportType", exportType)
                cmd.NewParameter.StringParameter("@exportStatus", exportStatus)
                ' Start and end are sent as dates with their time of day dropped.
                cmd.NewParameter.DateTimeParameter("@exportStartDate", exportStartDate.Date)
                cmd.NewParameter.DateTimeParameter("@exportEndDate", exportEndDate.Date)
                cmd.NewParameter.Int64Parameter("@createByUserID", createByUserID)
                cmd.NewParameter.DateTimeParameter("@createDate", createDate)

                Return cmd.ExecuteScalarInt64()
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function UpdateExportReport(ByVal exportReportID As Int64, ByVal exportStatus As String) As Boolean
        Try
            Using cmd As Database.DataCommand = NewSqlCommand(_updateExportReport)
                cmd.NewParameter.StringParameter("@exportStatus", exportStatus)
                cmd.NewParameter.Int64Parameter("@exportReportID", exportReportID)

                ' The value from ExecuteNonQuery is returned as a Boolean. If that value is the
                ' affected-row count, an id with no row gives False and a match gives True.
                Return cmd.ExecuteNonQuery
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function GetReportCount(ByVal ExportType As String) As Integer
        Try
            Using cmd As Database.DataCommand = NewSqlCommand(_getExportReportCount)
                cmd.NewParameter.StringParameter("@ExportType", ExportType)
                Return cmd.ExecuteScalarInt()

            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
