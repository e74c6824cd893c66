' Shared plumbing for TCATS export jobs: it holds the export type, date range and file locations,
' writes records and a run log to disk, and records each run in the export report table. The
' shared fields set an order: SetExportReportProcessing inserts a report row and keeps its ID,
' OpenFile resets the counters, ReadData walks tExports while WriteRecord writes msRecord, then
' CloseFile, WriteLogRecord and SetExportReportComplete, which updates that same row. Derived
' classes supply tExports, msRecord and the file names.
Imports System.IO
Imports System.Configuration
Imports Court.Export.Core
Imports Court.Export.Data
Imports Database_Base_Class.Database

Public MustInherit Class bExportTCATSBase

    Protected Structure mAuditDataStructure

        Public iAuditID As Long
        Public sSourceTableName As String
        Public sParentTableName As String
        Public iSourceTableID As Long
        Public iParentTableID As Long
        Public sAction As String
        Public sOldXml As String
        Public sNewXml As String
        Public bOBTS As Boolean
        Public dCreateDate As Date
    End Structure

    ''' <summary>
    ''' Members run 0 through 10 in declaration order, so each can serve as a positional index into
    ''' a row; inserting or reordering a member shifts every later value.
    ''' </summary>
    Public Enum enExportReportDataFields
        ExportReportDataID = 0
        ExportReportID = 1
        RecordType = 2
        ExportKeyID = 3
        ExportKeyData = 4
        Action = 5
        ActionSort = 6
        ActionDate = 7
        ReportData = 8
        CreateByUserID = 9
        CreateDate = 10
    End Enum

    ' Query Objects
    Protected tQuery As cQuery = Nothing
    Protected cmQuery As DataCommand = Nothing
    Protected dtExportReport As DataTable = Nothing
    Protected tExport As cExport
    Protected tExports As cExports

    ' Data Row and Column Objects
    Protected row As DataRow = Nothing
    Protected col As DataColumn = Nothing
    Protected miRowIdx As Integer
    Protected miColIdx As Integer


    ' Common Routine Fields
    Protected miWriteTotal As Integer
    Protected miReadTotal As Integer
    Protected mbAppendFile As Boolean
    Protected msRecord As String = String.Empty
    Protected mdExportRunDate As Date
    Protected msExportType As String = String.Empty
    Protected msExportStatus As String = String.Empty
    Protected mdExportFromDate As Date
    Protected mdExportThruDate As Date
    Protected msExportParams As String = String.Empty
    ''' <summary>
    ''' Set by AddExportReport from the inserted row and reused by UpdateExportReport, so the
    ''' completion update targets the same report row.
    ''' </summary>
    Protected miExportReportID As Long

    ' Import/Export Data Fields
    Protected miExportReportDataID As Long

    ' Control Flow Fields
    Protected mbAutoDocketTCATS As Boolean = False
    Protected mbSendD6Clearance As Boolean = False
    Protected mbSendFOSClearance As Boolean = False

    ' Export File Objects
    Protected fs As FileStream = Nothing
    Protected sw As StreamWriter = Nothing
    Protected fsl As FileStream = Nothing
    Protected swl As StreamWriter = Nothing

    ' File Objects
    Protected msFilePath As String = String.Empty
    Protected msFileName As String = String.Empty
    Protected msFileNameFullPath As String = String.Empty
    Protected msLogFileNameFullPath As String = String.Empty

    ' Audit Table Fields
    Protected miLastExportKeyID As Long
    Protected msLastAction As String


    ''' <summary>
    ''' Parameter-string constructor: the whole date range collapses to today and each pipe in
    ''' psExportParams becomes a space; psExportType is uppercased, so a Nothing value throws
    ''' NullReferenceException.
    ''' </summary>
    Public Sub New(ByVal psExportType As String, ByVal psFilePath As String, ByVal psExportParams As String, ByVal pbAutoDocketTCATS As Boolean, ByVal pbSendD6Clearance As Boolean, ByVal pbSendFOSClearance As Boolean)

        msExportType = psExportType.ToUpper
        msFilePath = psFilePath
        msExportParams = psExportParams.Replace("|"c, " "c)
        mdExportFromDate = Date.Today
        mdExportThruDate = Date.Today
        mdExportRunDate = Date.Today
        mbAutoDocketTCATS = pbAutoDocketTCATS
        mbSendD6Clearance = pbSendD6Clearance
        mbSendFOSClearance = pbSendFOSClearance

    End Sub


    ''' <summary>
    ''' Date-range constructor: the caller's from and thru dates are kept while the run date is
    ''' still today, and msExportParams stays empty.
    ''' </summary>
    Public Sub New(ByVal psExportType As String, ByVal psFilePath As String, ByVal pdExportFromDate As Date, ByVal pdExportThruDate As Date, ByVal pbAutoDocketTCATS As Boolean, ByVal pbSendD6Clearance As Boolean, ByVal pbSendFOSClearance As Boolean)

        msExportType = psExportType.ToUpper
        msFilePath = psFilePath
        mdExportFromDate = pdExportFromDate
        mdExportThruDate = pdExportThruDate
        mdExportRunDate = Date.Today
        mbAutoDocketTCATS = pbAutoDocketTCATS
        mbSendD6Clearance = pbSendD6Clearance
        mbSendFOSClearance = pbSendFOSClearance

    End Sub

    ''' <summary>
    ''' The public setter also moves the ReadData cursor, since the same field is the next index
    ''' into tExports.
    ''' </summary>
    Public Property iReadTotal() As Integer

        Get

            Return miReadTotal
        End Get
        Set(ByVal value As Integer)

            miReadTotal = value
        End Set
    End Property

    Public Property iWriteTotal() As Integer

        Get

            Return miWriteTotal
        End Get
        Set(ByVal value As Integer)

            miWriteTotal = value
        End Set
    End Property

    Public ReadOnly Property sExportType() As String

        Get

            Return msExportType
        End Get
    End Property

    Public Property sFileName() As String

        Get

            Return msFileName
        End Get
        Set(ByVal value As String)

            msFileName = value
        End Set
    End Property

    Public ReadOnly Property sFilePath() As String

        Get

            Return msFilePath
        End Get
    End Property

    Public ReadOnly Property sFileNameFullPath() As String

        Get

            Return msFileNameFullPath
        End Get
    End Property

    Public ReadOnly Property dExportFromDate() As Date

        Get

            Return mdExportFromDate
        End Get
    End Property

    Public ReadOnly Property dExportThruDate() As Date

        Get

            Return mdExportThruDate
        End Get
    End Property

    ''' <summary>
    ''' Falls back to fixed text until a GetQuery call has succeeded and stored tQuery.
    ''' </summary>
    Public ReadOnly Property sQueryDescription() As String

        Get

            If tQuery Is Nothing Then

                Return "Query Description Not Found"
            Else

                Return tQuery.Description
            End If
        End Get
    End Property

    Public ReadOnly Property bAutoDocketTCATS() As Boolean

        Get

            Return mbAutoDocketTCATS
        End Get
    End Property


    ''' <summary>
    ''' Hands out tExports one item per call into tExport; tExports must be loaded first. With Count
    ''' 3, calls read indexes 0, 1 and 2, and the fourth sees 3 + 1 &gt; 3 and returns False without
    ''' touching tExport.
    ''' </summary>
    Public Function ReadData() As Boolean

        Try

            If miReadTotal + 1 > tExports.Count Then

                Return False
            Else

                tExport = tExports(miReadTotal)

                miReadTotal += 1

                Return True
            End If
        Catch ex As Exception

            Throw
        End Try

    End Function


    ''' <summary>
    ''' The status is set before AddExportReport reads it for the insert, and the stored report ID
    ''' is what SetExportReportComplete later updates, so that call must follow this one on the same
    ''' instance.
    ''' </summary>
    Public Function SetExportReportProcessing() As Boolean

        msExportStatus = "PROCESSING"

        Try

            Return AddExportReport()
        Catch ex As Exception

            Throw
        End Try
    End Function

    Public Function SetExportReportComplete() As Boolean

        Try

            msExportStatus = "COMPLETE"

            Return UpdateExportReport()
        Catch ex As Exception

            Throw
        End Try
    End Function

    ' Create Export Report Record
    Public Function AddExportReport() As Boolean

        Try

            ' Passes -1 as the creating user ID and the current time as the create date; the
            ' returned ID replaces any earlier one this instance held, and True is returned
            ' whenever the insert does not throw.
            miExportReportID = bExportReport.AddExportReport(mdExportRunDate, msExportType, msExportStatus, _
                                                             mdExportFromDate, mdExportThruDate, -1, Date.Now)

            Return True
        Catch ex As Exception

            Throw
        End Try

    End Function

    ' Update Export Report Record
    Private Function UpdateExportReport() As Boolean

        Try

            Return bExportReport.UpdateExportReport(miExportReportID, msExportStatus)
        Catch ex As Exception

            Throw
        End Try
    End Function


    ' Get All TCATS Export Keys
    Public Function GetExportReports(ByRef psReports As ArrayList) As Boolean

        Dim lqQueryKeys As New cQueryKeys

        Try

            ' This replaces msExportType for the rest of the instance's life, so later
            ' AddExportReport, ClearExportReportTables and GetFileCreationCount calls use this
            ' prefix instead of the constructor's value.
            msExportType = "TCATS6.0_"

            ' Get Query Keys for all Export Queries
            lqQueryKeys = bQuery.GetQueryKeys("Export", msExportType)

            ' Load ArrayList with Export Keys Descriptions
            For Each lsExportKey As String In lqQueryKeys

                ' Appends to the caller's list without clearing it, so a reused list keeps its
                ' earlier entries.
                psReports.Add(lsExportKey)
            Next

            Return True
        Catch ex As Exception

            Throw
        End Try
    End Function

    ' Clear existing records in the export report data table for this export type
    Protected Function ClearExportReportTables() As Boolean

        Try

            Using dExportReportData As New dExportReportData(ConfigurationManager.AppSettings("ConnectionString"))

                ' Deletes by msExportType alone, so the run's report ID and dates play no part in
                ' what is cleared.
                dExportReportData.Delete(msExportType)
            End Using

            Return True
        Catch ex As Exception

            Throw
        End Try
    End Function


    Protected Function GetFileCreationCount() As Integer

        Try

            Using dExportReport As New dExportReport(ConfigurationManager.AppSettings("ConnectionString"))

                ' Counts today's runs of this export type, as the CCIS base does, so a later run
                ' the same day gets a new file name instead of overwriting the earlier file.
                Return dExportReport.GetReportCount(msExportType)
            End Using
        Catch ex As Exception

            Throw
        End Try
    End Function

    ' Get Query Information
    Public Function GetQuery(ByVal sReportType As String) As Boolean

        Dim ltQuerys As cQuerys = Nothing

        Try

            ltQuerys = bQuery.GetQuery("Export", sReportType)

            ' Exactly one matching query is required; a Nothing result, no match or several
            ' matches return False and leave any earlier tQuery in place.
            If ltQuerys Is Nothing OrElse ltQuerys.Count <> 1 Then

                Return False
            Else

                tQuery = ltQuerys.Item(0)

                Return True
            End If
        Catch ex As Exception

            Throw
        End Try
    End Function

    ' Determines if the Export File exists
    Public Function FileExists() As Boolean

        Try

            If File.Exists(msFileNameFullPath) Then

                Return True
            Else

                Return False
            End If
        Catch ex As Exception

            Throw
        End Try
    End Function

    ' Deletes the Export File
    Public Function DeleteFile() As Boolean

        Try

            ' Returns False rather than throwing when there is no file to delete.
            If File.Exists(msFileNameFullPath) Then

                File.Delete(msFileNameFullPath)

                Return True
            Else

                Return False
            End If
        Catch ex As Exception

            Throw
        End Try
    End Function


    ' Open Export File
    Public Function OpenFile() As Boolean

        ' msFileNameFullPath must already be set; opening resets both counters, so ReadData starts
        ' again at the first item of tExports.
        Try

            ' Open Existing File or Create File
            If File.Exists(msFileNameFullPath) = False Then

                ' The directory is only checked when the file is missing, since an existing file
                ' implies its folder exists.
                If Directory.Exists(msFilePath) = False Then

                    Directory.CreateDirectory(msFilePath)
                End If

                fs = File.Create(msFileNameFullPath)
            Else

                ' FileMode.Create truncates the existing file, so both branches start the export
                ' from an empty file, unlike OpenLogFile, which appends.
                fs = New FileStream(msFileNameFullPath, FileMode.Create, FileAccess.Write)
            End If

            ' Open StreamWriter
            sw = New StreamWriter(fs)

            ' Initialize Counters
            miReadTotal = 0
            miWriteTotal = 0

        Catch ex As Exception

            Throw
        End Try
    End Function

    ' Close File
    Public Function CloseFile() As Boolean

        ' Closing the StreamWriter also closes the FileStream fs beneath it; calling this before
        ' OpenFile throws because sw is still Nothing.
        Try

            ' Flush Stream Buffer
            sw.Flush()

            ' Close Stream
            sw.Close()

            ' Dispose Stream
            sw.Dispose()

        Catch ex As Exception

            Throw
        End Try
    End Function

    ' Write Export File Record
    Public Function WriteRecord(Optional ByVal bIncrementTotal As Boolean = True) As Boolean

        Try

            ' Writes msRecord exactly as built and adds no line break, so any record terminator
            ' must already be part of msRecord.
            sw.Write(msRecord)

            ' Passing False writes the text without counting it, keeping miWriteTotal, and so the
            ' logged total, to counted records only.
            If bIncrementTotal Then

                miWriteTotal += 1
            End If

        Catch ex As Exception

            Throw
        End Try
    End Function

    Public Function OpenLogFile() As Boolean

        Try

            ' Plain concatenation, so msFilePath needs a trailing separator: C:\Exports\ gives
            ' C:\Exports\TCATSExport.log, while C:\Exports would give C:\ExportsTCATSExport.log.
            msLogFileNameFullPath = msFilePath & "TCATSExport.log"

            ' Open Existing File or Create File
            If File.Exists(msLogFileNameFullPath) = False Then

                If Directory.Exists(msFilePath) = False Then

                    Directory.CreateDirectory(msFilePath)
                End If

                fsl = File.Create(msLogFileNameFullPath)
            Else

                ' An existing log is opened for append, so each run adds its lines after those of
                ' earlier runs.
                fsl = New FileStream(msLogFileNameFullPath, FileMode.Append, FileAccess.Write)
            End If

            ' Open StreamWriter
            swl = New StreamWriter(fsl)

        Catch ex As Exception

            Throw
        End Try
    End Function

    Public Function CloseLogFile() As Boolean

        ' As in CloseFile, closing swl also closes fsl.
        Try

            ' Flush Stream Buffer
            swl.Flush()

            ' Close Stream
            swl.Close()

            ' Dispose Stream
            swl.Dispose()

        Catch ex As Exception

            Throw
        End Try
    End Function

    Public Function WriteLogRecord() As Boolean

        Try
            ' Writes the file name and miWriteTotal with group separators, e.g. 1234 gives
            ' "EXP.txt 1,234 Records Processed" under a comma-grouping culture; it must run while
            ' the log is open and before OpenFile resets the total.
            swl.Write(msFileName & " " & miWriteTotal.ToString("###,##0") & " Records Processed" & vbCrLf)
        Catch ex As Exception

            Throw
        End Try
    End Function

End Class
