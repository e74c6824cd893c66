' Stores and reads the per-record lines of an export run in tblExportReportData, each tied to a
' tblExportReport row by ExportReportID. AddExportReportData writes one line, and CheckIfExists
' and GetCount test what a run already holds for a record type. GetExportReportData returns a
' run's lines as a cExports collection through DataReaderToExportReportData, and Delete clears the
' lines of the newest run of an export type. Record types are uppercased on write and in
' CheckIfExists but passed as given to GetCount and GetExportReportData, so those two need
' uppercase input to match.
Imports Database_Base_Class
Imports Court.Export.Core

Public Class dExportReportData
    Inherits Database.DataModuleCore

#Region " SQLs "
    Private Const _addExportReportData As String = "INSERT INTO tblExportReportData (ExportReportID,RecordType,ExportKeyID,ExportKeyData,Action,ActionDate,ReportData,CreateByUserID,CreateDate) VALUES (@exportReportID,@recordType,@exportKeyID,@exportKeyData,@action,@actionDate,@reportData,@createByUserID,@createDate);SELECT CAST(SCOPE_IDENTITY() AS int);"
    ''' <summary>
    ''' Returns 1 when the run already has a line for that record type and key, else 0.
    ''' </summary>
    Private Const _checkExportReportDataExists As String = "IF EXISTS ( SELECT * FROM tblExportReportData  WHERE ExportReportID=@exportReportID AND RecordType=@recordType AND ExportKeyID=@exportKeyID) SELECT 1 ELSE SELECT 0;"
    Private Const _getExportReportDataCount As String = "SELECT COUNT(ExportReportDataID) FROM tblExportReportData WHERE ExportReportID=@exportReportID AND RecordType=@recordType"
    ''' <summary>
    ''' ActionSort maps INSERT, UPDATE and DELETE to 1, 2 and 3. Rows come back grouped by key and,
    ''' within a key, in ActionDate order.
    ''' </summary>
    Private Const _getExportReportDataByReportType As String = "SELECT ExportReportDataID,ExportReportID,RecordType,ExportKeyID,ExportKeyData,[Action],CASE [Action] WHEN 'INSERT' THEN 1 WHEN 'UPDATE' THEN 2 WHEN 'DELETE' THEN 3 END ActionSort,ActionDate,ReportData,CreateByUserID,CreateDate FROM tblExportReportData WHERE ExportReportID=@exportReportID AND RecordType=@recordType ORDER BY ExportKeyID, ActionDate"
    ''' <summary>
    ''' Only the report created most recently for the type is cleared, so with two runs of one type
    ''' only the later run loses its data lines. The tblExportReport row itself stays.
    ''' </summary>
    Private Const _deleteExportReportData As String = "DELETE FROM tblExportReportData WHERE ExportReportID = (SELECT TOP(1) ExportReportID FROM tblExportReport WHERE ExportType=@exportType ORDER BY CreateDate DESC);"
#End Region

    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
    End Sub

    Public Function AddExportReportData(ByVal exportReportID As Int64, ByVal recordType As String _
                                        , ByVal exportKeyID As Int64, ByVal exportKeyData As String _
                                        , ByVal action As String, ByVal actionDate As DateTime _
                                        , ByVal reportData As String) As Int64
        Try
            Using cmd As Database.DataCommand = NewSqlCommand(_addExportReportData)
                cmd.NewParameter.Int64Parameter("@exportReportID", exportReportID)
                cmd.NewParameter.StringParameter("@recordType", recordType.ToUpper())
                cmd.NewParameter.Int64Parameter("@exportKeyID", exportKeyID)
                cmd.NewParameter.StringParameter("@exportKeyData", exportKeyData)
                cmd.NewParameter.StringParameter("@action", action)
                cmd.NewParameter.DateTimeParameter("@actionDate", actionDate)
                cmd.NewParameter.StringParameter("@reportData", reportData)
                ' Lines written here always carry -1 as the creating user and the local clock time
                ' as creation date, and callers cannot set either.
                cmd.NewParameter.Int32Parameter("@createByUserID", -1)
                cmd.NewParameter.DateTimeParameter("@createDate", DateTime.Now)

                ' Returns the new line's identity from the SELECT appended to the insert.
                Return cmd.ExecuteScalarInt64()
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' The Int64 result is the 1 or 0 from the IF EXISTS query, not a row id.
    ''' </summary>
    Public Function CheckIfExists(ByVal exportReportID As Int64, ByVal recordType As String, ByVal exportKeyID As Int64) As Int64
        Try
            Using cmd As Database.DataCommand = NewSqlCommand(_checkExportReportDataExists)
                cmd.NewParameter.Int64Parameter("@exportReportID", exportReportID)
                cmd.NewParameter.StringParameter("@recordType", recordType.ToUpper)
                cmd.NewParameter.Int64Parameter("@exportKeyID", exportKeyID)

                Return cmd.ExecuteScalarInt64()
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function GetCount(ByVal exportReportID As Int64, ByVal reportType As String) As Int32
        Try
            Using cmd As Database.DataCommand = NewSqlCommand(_getExportReportDataCount)
                cmd.NewParameter.Int64Parameter("@exportReportID", exportReportID)
                cmd.NewParameter.StringParameter("@recordType", reportType)
                Return cmd.ExecuteScalarInt
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Sub Delete(ByVal exportType As String)
        Try
            Using cmd As Database.DataCommand = NewSqlCommand(_deleteExportReportData)
                ' The type is uppercased before it is matched against ExportType, so whether a
                ' stored mixed-case value matches depends on the column's collation.
                cmd.NewParameter.StringParameter("@exportType", exportType.ToUpper)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Public Function GetExportReportData(ByVal exportReportID As Int64, ByVal reportType As String) As cExports
        Try
            Using cmd As Database.DataCommand = NewSqlCommand(_getExportReportDataByReportType)
                cmd.NewParameter.Int64Parameter("@exportReportID", exportReportID)
                cmd.NewParameter.StringParameter("@recordType", reportType)

                Using reader As Database.DataReader = cmd.ExecuteReader
                    ' The reader is read to its end inside the Using blocks before they close, so
                    ' the caller gets a finished collection.
                    Return DataReaderToExportReportData(reader)
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function DataReaderToExportReportData(ByVal reader As Database.DataReader) As cExports
        Dim exportReportDatas As New cExports
        Try
            While reader.Read
                Dim exportReportData As New cExport

                exportReportData.ExportReportDataID = reader.ReadInt64("ExportReportDataID")
                exportReportData.ExportReportID = reader.ReadInt64("ExportReportID")
                exportReportData.RecordType = reader.ReadString("RecordType")
                exportReportData.ExportKeyID = reader.ReadInt64("ExportKeyID")
                exportReportData.ExportKeyData = reader.ReadString("ExportKeyData")
                exportReportData.Action = reader.ReadString("Action")
                ' ActionSort is the computed CASE column from the query, not a stored field.
                exportReportData.ActionSort = reader.ReadInt32("ActionSort")
                exportReportData.ActionDate = reader.ReadDateTime("ActionDate")
                exportReportData.ReportData = reader.ReadString("ReportData")
                exportReportData.CreateByUserID = reader.ReadInt64("CreateByUserID")
                exportReportData.CreateDate = reader.ReadDateTime("CreateDate")

                exportReportDatas.Add(exportReportData)
            End While
            Return exportReportDatas
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
