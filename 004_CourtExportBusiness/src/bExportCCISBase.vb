' Supplies the shared machinery for CCIS 3.0 export reports: recording each run in an
' export-report table, loading the stored query for a report type, walking a collection of export
' rows, and writing text records plus a summary log line. Calls follow a set order.
' SetExportReportProcessing inserts the run row and keeps its ID, which SetExportReportComplete
' later needs to update the same row. GetQuery loads the main query and a single-row detail query
' into shared fields. OpenFile resets the read and write counters that ReadData and WriteRecord
' then advance. WriteLogRecord reports the write total, so it belongs after the records are
' written and before the counters are reset by another OpenFile.
Imports Database_Base_Class.Database
Imports System.IO
Imports Court.Export.Data
Imports Court.Export.Data.dExportReportData
Imports System.Xml.XPath
Imports System.Configuration
Imports Court.Export.Core
Imports Court.Export.Core.cQuery
Imports Court.Export.Core.cQuerys
Imports Court.Export.Core.cQueryKeys
Imports Court.Export.Core.cExports
Imports Court.Export.Core.cExport
Imports Court.Export.Data.dExportReport
Imports Court.Export.Business.bQuery

Public MustInherit Class bExportCCISBase
    'protected data base class objects
    Protected tQuery As New cQuery
    ''' <summary>
    ''' Detail query built by GetQueryD; for most report types its text is rewritten into a TOP(1)
    ''' query that takes @-parameters instead of column references.
    ''' </summary>
    Protected tQueryD As New cQuery
    Protected cmQuery As DataCommand = Nothing
    Protected dtExportReport As DataTable = Nothing
    Protected tExport As cExport
    Protected tExports As cExports
    Protected row As DataRow = Nothing
    Protected col As DataColumn = Nothing
    Protected miRowIdx As Integer
    Protected miColIdx As Integer
	
	'mAudit internal variables
    Protected msLastAction As String
    ''' <summary>
    ''' Audit bookkeeping; miExportReportID receives the key returned when the run row is inserted,
    ''' and is the key used to update that row's status.
    ''' </summary>
    Protected miLastExportKeyID As Long
    Protected miExportReportID As Long
    Protected miExportReportDataID As Long

    'file objects and variables
    Protected fs As FileStream = Nothing
    ''' <summary>
    ''' Output stream pair (fs/sw) for the data file and a second pair (fsl/swl) for the log; each
    ''' writer wraps the FileStream opened just before it.
    ''' </summary>
    Protected sw As StreamWriter = Nothing
    Protected fsl As FileStream = Nothing
    Protected swl As StreamWriter = Nothing
    ''' <summary>
    ''' Counters shared by the read loop and the writer: miReadTotal doubles as the zero-based index
    ''' of the next export row, and miWriteTotal counts records written and is the number reported
    ''' in the log line.
    ''' </summary>
    Protected miWriteTotal As Integer
    Protected miReadTotal As Integer
    Protected mbAppendFile As Boolean
    ''' <summary>
    ''' Text of the current record; WriteRecord writes it exactly as is, so any line terminator must
    ''' already be part of it.
    ''' </summary>
    Protected msRecord As String = String.Empty

	'export report variables
    Protected mdExportRunDate As DateTime
    Protected msExportType As String = String.Empty
    ''' <summary>
    ''' Set to "PROCESSING" or "COMPLETE" just before the export-report row is inserted or updated.
    ''' </summary>
    Protected msExportStatus As String = String.Empty
    Protected mdExportFromDate As DateTime
    Protected mdExportThruDate As DateTime
    Protected msExportParams As String = String.Empty
	
	'output file name and path
    Protected msFilePath As String = String.Empty
    Protected msFileName As String = String.Empty
    ''' <summary>
    ''' Full path of the data file used by FileExists, DeleteFile and OpenFile; it starts empty and
    ''' has no public setter, so it must be assigned before any of those calls.
    ''' </summary>
    Protected msFileNameFullPath As String = String.Empty
    Protected msLogFileNameFullPath As String = String.Empty

	'file names
    Public Const CCISCaseNameFile As String = "CCIS3.0_11001"
    Public Const CCISCaseDataFile As String = "CCIS3.0_11002"
    Public Const CCISCaseDataFileDelete As String = "CCIS3.0_11002DEL"
    Public Const CCISCourtEventsDetailFile As String = "CCIS3.0_11003"
    Public Const CCISFinancialDetailFile As String = "CCIS3.0_11004"
    Public Const CCISProgressDocketDetailFile As String = "CCIS3.0_11005"
    Public Const CCISNameTypeFile As String = "CCIS3.0_11006"
    Public Const CCISReopenDateHistory As String = "CCIS3.0_11007"
    Public Const CCISAttorneyCrossReferenceFile As String = "CCIS3.0_11008"
    Public Const CCISParcelFile As String = "CCIS3.0_11009"
    Public Const CCISChargesDetailFile As String = "CCIS3.0_11010"
    Public Const CCISWarrantSummonsCapiasDetailFile As String = "CCIS3.0_11011"
    Public Const CCISSentenceDetailFile As String = "CCIS3.0_11012"
    Public Const CCISOBTSFile As String = "CCIS3.0_11014"
    Public Const CCISJudgeHistoryFile As String = "CCIS3.0_11016"
    ''' <summary>
    ''' Used only in GetQueryD, where the judge history report loads this query as its detail query
    ''' instead of its own.
    ''' </summary>
    Public Const CCISJudgeHistoryFileDelete As String = "CCIS3.0_11016_Delete"
    Public Const CCISActionCauseFile As String = "CCIS3.0_11017"
    Public Const CCISJudgeFile As String = "CCIS3.0_11020"
    Public Const CCISDocketMapFile As String = "CCIS3.0_11021"
    Public Const CCISCourtEventMapFile As String = "CCIS3.0_11024"
    Public Const CCISLoadAuditQuery As String = "LoadAuditCCIS3.0"

    ''' <summary>
    ''' Members take the values 0 through 10 in the declared order.
    ''' </summary>
    Public Enum enExportReportDataFields
        ExportReportDataID
        ExportReportID
        RecordType
        ExportKeyID
        ExportKeyData
        Action
        ActionSort
        ActionDate
        ReportData
        CreateByUserID
        CreateDate
    End Enum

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
        Public dCreateDate As DateTime
    End Structure

#Region "Public Properties"

    ''' <summary>
    ''' Setting this moves the read cursor, because ReadData uses the value as the index of the next
    ''' export row; for example, setting it to 5 makes the next ReadData return item 5.
    ''' </summary>
    Public Property iReadTotal() As Integer
        Get
            Return miReadTotal
        End Get
        Set(ByVal aValue As Integer)
            miReadTotal = aValue
            Exit Property
        End Set
    End Property

    ''' <summary>
    ''' Value reported by WriteLogRecord; WriteRecord raises it by one unless told not to, and
    ''' OpenFile resets it to zero.
    ''' </summary>
    Public Property iWriteTotal() As Integer
        Get
            Return miWriteTotal
        End Get
        Set(ByVal aValue As Integer)
            miWriteTotal = aValue
            Exit Property
        End Set
    End Property

	''' <summary>
	''' Read-only from outside, but GetExportReportTypes overwrites the underlying value with the
	''' bare prefix.
	''' </summary>
	Public ReadOnly Property sExportType() As String
		Get
			Return msExportType
		End Get
	End Property

    ''' <summary>
    ''' Used as the leading label of the log line written by WriteLogRecord.
    ''' </summary>
    Public Property sFileName() As String
        Get
            Return msFileName
        End Get
        Set(ByVal aValue As String)
            msFileName = aValue
            Exit Property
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

    Public ReadOnly Property dExportFromDate() As DateTime
        Get
            Return mdExportFromDate
        End Get
    End Property

    Public ReadOnly Property dExportThruDate() As DateTime
        Get
            Return mdExportThruDate
        End Get
    End Property

    ''' <summary>
    ''' Falls back to fixed text only when tQuery is Nothing; an empty but present query returns its
    ''' own Description.
    ''' </summary>
    Public ReadOnly Property sQueryDescription() As String
        Get
            If tQuery Is Nothing Then Return "Query Description Not Found"
            Return tQuery.Description
        End Get
    End Property

    'constructor
    Public Sub New(ByVal psExportType As String _
               , ByVal psExportParams As String _
               , ByVal psFilePath As String _
               , ByVal pdExportFromDate As DateTime _
               , ByVal pdExportThruDate As DateTime)
        ' Stored upper-cased, so later lookups and deletes by export type use the upper-case form;
        ' a Nothing type makes ToUpper throw before anything is stored.
        msExportType = psExportType.ToUpper
        msFilePath = psFilePath
        msExportParams = psExportParams
        mdExportFromDate = pdExportFromDate
        mdExportThruDate = pdExportThruDate
        ' Run date is today's date at midnight, while AddExportReport also passes the current time
        ' with Date.Now.
        mdExportRunDate = DateTime.Today
    End Sub

#End Region

#Region "Read Data from Export Query"
    ''' <summary>
    ''' Advances a cursor over tExports: it loads the item at index miReadTotal into tExport, then
    ''' increments the index. With three items, calls return True for indexes 0, 1 and 2, and the
    ''' fourth call sees 3 + 1 &gt; 3 and returns False without changing tExport. tExports must
    ''' already be loaded, or the Count access throws and the exception is rethrown.
    ''' </summary>
    Public Function ReadData() As Boolean
        Try
            ' Checks the bound before Item is called, so running past the end gives False instead
            ' of an index error.
            If (miReadTotal + 1) > tExports.Count Then Return False
            tExport = tExports.Item(miReadTotal)
            miReadTotal += 1
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "ExportReportData Database Procedures"

    ''' <summary>
    ''' Sets the status before inserting, so the new export-report row is created as PROCESSING;
    ''' this call has to come before SetExportReportComplete, which updates the row by the ID stored
    ''' here.
    ''' </summary>
    Public Function SetExportReportProcessing() As Boolean
        msExportStatus = "PROCESSING"
        Try
            Return AddExportReport()
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Updates the row identified by miExportReportID; if AddExportReport has not run, that ID is
    ''' still its default of zero.
    ''' </summary>
    Public Function SetExportReportComplete() As Boolean
        Try
            msExportStatus = "COMPLETE"
            Return UpdateExportReport()
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function AddExportReport() As Boolean
        Try
            ' Keeps the ID returned for the new row, which is the only link UpdateExportReport has
            ' to this run; the last two arguments are -1 and the current date and time.
            miExportReportID = bExportReport.AddExportReport( _
                                            mdExportRunDate _
                                          , msExportType _
                                          , msExportStatus _
                                          , mdExportFromDate _
                                          , mdExportThruDate _
                                          , -1, Date.Now)
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function UpdateExportReport() As Boolean
        Try
            ' Returns whatever the data layer reports for the status change, so False means the
            ' update call itself returned False and no exception was raised.
            Return bExportReport.UpdateExportReport(miExportReportID, msExportStatus)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fills the caller's list with every query key under the "Export" category that matches the
    ''' "CCIS3.0_" prefix. As a side effect it overwrites msExportType with that prefix, so any
    ''' later call in this instance that uses the export type (adding the report row, clearing
    ''' tables, counting reports) works with the prefix instead of the constructor's value. Keys are
    ''' appended, and the list is not cleared first.
    ''' </summary>
    Public Function GetExportReportTypes(ByRef psReports As ArrayList) As Boolean
        Dim tKeys As New cQueryKeys
        Try
            msExportType = "CCIS3.0_"
            tKeys = bQuery.GetQueryKeys("Export", msExportType)
            For Each tKey As String In tKeys
                psReports.Add(tKey)
            Next
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Splits the constructor's parameter string on "|" and appends each piece to the caller's
    ''' list, keeping empty pieces: "A|B|" adds "A", "B" and "", and an empty parameter string adds
    ''' one empty string. A Nothing parameter string makes Split throw.
    ''' </summary>
    Public Function GetExportReportCodes(ByRef psCodes As ArrayList) As Boolean
        Try
            Dim aCodes() As String = msExportParams.Split("|"c)
            For idx As Integer = 0 To aCodes.Length - 1
                psCodes.Add(aCodes(idx))
            Next
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    Private Function ClearExportReportTables() As Boolean
        Try
            ' Each call opens its own data object from the "ConnectionString" app setting, and the
            ' Using block disposes it even when Delete throws.
            Using tData As New dExportReportData(ConfigurationManager.AppSettings("ConnectionString"))
                ' Deletes by the current msExportType, which is the upper-cased constructor value
                ' or, after GetExportReportTypes, the bare prefix.
                tData.Delete(msExportType)
            End Using
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns the data layer's count of existing reports for the current export type; the Return
    ''' inside Using still disposes the data object.
    ''' </summary>
    Protected Function GetFileCreationCount() As Integer
        Try
            Using tData As New dExportReport(ConfigurationManager.AppSettings("ConnectionString"))
                Return tData.GetReportCount(msExportType)
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "Queries used to build data sets (dtExportReport)"
    ''' <summary>
    ''' Loads the main query for the report type and then builds the detail query from the same
    ''' lookup. It returns False when the lookup gives nothing or anything other than exactly one
    ''' query, leaving tQuery unchanged. The result of GetQueryD is ignored, so True can come back
    ''' even when the detail query was not found and tQueryD keeps its previous value.
    ''' </summary>
    Public Function GetQuery(ByVal sReportType As String) As Boolean
        Dim trQuerys As cQuerys = Nothing
        Try
            trQuerys = bQuery.GetQuery("Export", sReportType)
            If trQuerys Is Nothing OrElse trQuerys.Count <> 1 Then Return False
            tQuery = trQuerys.Item(0)
            trQuerys = Nothing

            Call GetQueryD(sReportType)
            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds tQueryD: it loads the stored query for the type (the judge history type uses its
    ''' delete query instead), and then for most types rewrites the SQL text into a single-row
    ''' lookup. String.Replace changes every occurrence, so a column reference becomes its
    ''' @-parameter everywhere it appears, including the select list and join conditions. Changing
    ''' "SELECT" to "SELECT TOP(1) " also affects every nested SELECT.
    ''' </summary>
    Private Function GetQueryD(ByVal sReportType As String) As Boolean
        Dim trQuerys As cQuerys = Nothing
        Try
            If sReportType <> CCISJudgeHistoryFile Then
                trQuerys = bQuery.GetQuery("Export", sReportType)
            Else
                trQuerys = bQuery.GetQuery("Export", CCISJudgeHistoryFileDelete)
            End If
            ' Stops before any rewriting when the lookup does not give exactly one query, so
            ' tQueryD keeps its previous value.
            If trQuerys Is Nothing OrElse trQuerys.Count <> 1 Then Return False
            tQueryD = trQuerys.Item(0)
            trQuerys = Nothing

            'parameterize queries (for performance reasons)
            Select Case sReportType
                Case CCISCaseNameFile
                    ' The same five-step pattern is used in most cases below: limit to one row,
                    ' replace the key columns with parameters, and cut the text at the last
                    ' "WHERE" so the stored filter is dropped. If the text has no "WHERE",
                    ' LastIndexOf returns -1 and Substring throws ArgumentOutOfRangeException.
                    tQueryD.QueryText = tQueryD.QueryText.Replace("SELECT", "SELECT TOP(1) ")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.CaseID", "@CaseID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.PartyID", "@PartyID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.CasePartyType", "@CasePartyType")
                    ' Substring keeps everything before the last "WHERE"; for "SELECT TOP(1) ...
                    ' FROM t WHERE x = 1", only "SELECT TOP(1) ... FROM t " is left, so any text
                    ' after that WHERE (such as ORDER BY) is removed too.
                    tQueryD.QueryText = tQueryD.QueryText.Substring(0, tQueryD.QueryText.LastIndexOf("WHERE"))

                ' The case data query is used exactly as stored.
                Case CCISCaseDataFile
                    'do nothing

                Case CCISCourtEventsDetailFile
                    tQueryD.QueryText = tQueryD.QueryText.Replace("SELECT", "SELECT TOP(1) ")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("ce.CaseID", "@CaseID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("ce.EventID", "@EventID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("ce.CaseEventTypeID", "@CaseEventTypeID")
                    tQueryD.QueryText = tQueryD.QueryText.Substring(0, tQueryD.QueryText.LastIndexOf("WHERE"))

                Case CCISFinancialDetailFile
                    tQueryD.QueryText = tQueryD.QueryText.Replace("SELECT", "SELECT TOP(1) ")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cf.CaseID", "@CaseID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cf.CaseChargeID", "@CaseChargeID")
                    tQueryD.QueryText = tQueryD.QueryText.Substring(0, tQueryD.QueryText.LastIndexOf("WHERE"))

                ' Unlike the other rewritten cases, this one does not cut the text at the last
                ' "WHERE", so the stored filter stays in the detail query.
                Case CCISProgressDocketDetailFile
                    tQueryD.QueryText = tQueryD.QueryText.Replace("SELECT", "SELECT TOP(1) ")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cd.CaseID", "@CaseID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cd.CCISSequenceNumber", "@CCISSequenceNumber")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cd.DocketDate", "@DocketDate")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cd.DocketCodeID", "@DocketCodeID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cd.CreateDate", "@CreateDate")

                Case CCISNameTypeFile
                    tQueryD.QueryText = tQueryD.QueryText.Replace("SELECT", "SELECT TOP(1) ")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.CaseID", "@CaseID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.PartyID", "@PartyID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.CasePartyType", "@CasePartyType")
                    tQueryD.QueryText = tQueryD.QueryText.Substring(0, tQueryD.QueryText.LastIndexOf("WHERE"))

                Case CCISReopenDateHistory
                    tQueryD.QueryText = tQueryD.QueryText.Replace("SELECT", "SELECT TOP(1) ")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cro.CaseID", "@CaseID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cro.ReopenDate", "@ReopenDate")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cro.ReopenReason", "@ReopenReason")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cro.ReopenCloseDate", "@ReopenCloseDate")
                    tQueryD.QueryText = tQueryD.QueryText.Substring(0, tQueryD.QueryText.LastIndexOf("WHERE"))

                Case CCISAttorneyCrossReferenceFile
                    tQueryD.QueryText = tQueryD.QueryText.Replace("SELECT", "SELECT TOP(1) ")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.CaseID", "@CaseID")
                    ' Runs before the "cp.PartyID" replacement; the two strings do not overlap, so
                    ' the client and attorney party references get separate parameters.
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cpCl.PartyID", "@ClientPartyID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.PartyID", "@AttPartyID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.CasePartySubType", "@CasePartySubType")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.CreateDate", "@CreateDate")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.DeactivateDate", "@DeactivateDate")
                    tQueryD.QueryText = tQueryD.QueryText.Substring(0, tQueryD.QueryText.LastIndexOf("WHERE"))

                Case CCISParcelFile
                    tQueryD.QueryText = tQueryD.QueryText.Replace("SELECT", "SELECT TOP(1) ")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.CaseID", "@CaseID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.PartyID", "@PartyID")
                    tQueryD.QueryText = tQueryD.QueryText.Substring(0, tQueryD.QueryText.LastIndexOf("WHERE"))

                Case CCISChargesDetailFile
                    tQueryD.QueryText = tQueryD.QueryText.Replace("SELECT", "SELECT TOP(1) ")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.ArrestDate", "@ArrestDate")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OffenseDate", "@OffenseDate")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.ProsecutorFinalAction", "@ProsecutorFinalAction")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.ProsecutorFinalDecisionDate", "@ProsecutorFinalDecisionDate")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.CourtDecisionDate", "@CourtDecisionDate")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.CourtActionTaken", "@CourtActionTaken")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.TrialType", "@TrialType")
                    ' Runs after the charge date and statute replacements; none of those strings
                    ' contains "cc.CaseID", so the order here does not change the result.
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.CaseID", "@CaseID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.InitialStatuteID", "@InitialStatuteID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.ProsecutorStatuteID", "@ProsecutorStatuteID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.CourtStatuteID", "@CourtStatuteID")
                    tQueryD.QueryText = tQueryD.QueryText.Substring(0, tQueryD.QueryText.LastIndexOf("WHERE"))

                Case CCISWarrantSummonsCapiasDetailFile
                    tQueryD.QueryText = tQueryD.QueryText.Replace("SELECT", "SELECT TOP(1) ")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.ProcessActionReasonCode", "@ProcessActionReasonCode")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.IssueDate", "@IssueDate")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.ExecuteDate", "@ExecuteDate")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.ExecuteStatusCode", "@ExecuteStatusCode")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.CaseID", "@CaseID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.PartyJudgeID", "@PartyJudgeID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cp.CCISSequenceNumber", "@CCISSequenceNumber")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("pat.ProcessActionTypeID", "@ProcessActionTypeID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.InitialSequenceNumber", "@InitialSequenceNumber")
                    tQueryD.QueryText = tQueryD.QueryText.Substring(0, tQueryD.QueryText.LastIndexOf("WHERE"))

                Case CCISSentenceDetailFile
                    ' Every sentence field reference is turned into a parameter of the same name,
                    ' so a caller running this query must supply all of them.
                    tQueryD.QueryText = tQueryD.QueryText.Replace("SELECT", "SELECT TOP(1) ")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.ChargePhase", "@ChargePhase")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.InitialSequenceNumber", "@InitialSequenceNumber")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.ProsecutorSequenceNumber", "@ProsecutorSequenceNumber")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.CourtSequenceNumber", "@CourtSequenceNumber")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.SentenceStatus", "@SentenceStatus")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.SentenceImposedDate", "@SentenceImposedDate")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.SentenceEffectiveDate", "@SentenceEffectiveDate")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.ConfinementTypeCode", "@ConfinementTypeCode")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.MinConfinementCode", "@MinConfinementCode")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSMinConfinementYears", "@OBTSMinConfinementYears")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSMinConfinementMonths", "@OBTSMinConfinementMonths")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSMinConfinementDays", "@OBTSMinConfinementDays")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.MaxConfinementCode", "@MaxConfinementCode")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSMaxConfinementYears", "@OBTSMaxConfinementYears")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSMaxConfinementMonths", "@OBTSMaxConfinementMonths")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSMaxConfinementDays", "@OBTSMaxConfinementDays")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSSuspendConfinementYears", "@OBTSSuspendConfinementYears")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSSuspendConfinementMonths", "@OBTSSuspendConfinementMonths")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSSuspendConfinementDays", "@OBTSSuspendConfinementDays")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.CreditTimeServedYears", "@CreditTimeServedYears")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.CreditTimeServedMonths", "@CreditTimeServedMonths")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.CreditTimeServedDays", "@CreditTimeServedDays")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.ProbationLengthCode", "@ProbationLengthCode")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSProbationLengthYears", "@OBTSProbationLengthYears")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSProbationLengthMonths", "@OBTSProbationLengthMonths")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSProbationLengthDays", "@OBTSProbationLengthDays")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSCommunityControlYears", "@OBTSCommunityControlYears")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSCommunityControlMonths", "@OBTSCommunityControlMonths")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSCommunityControlDays", "@OBTSCommunityControlDays")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.LicenseSuspendedCode", "@LicenseSuspendedCode")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSLicenseSuspendedYears", "@OBTSLicenseSuspendedYears")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSLicenseSuspendedMonths", "@OBTSLicenseSuspendedMonths")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSLicenseSuspendedDays", "@OBTSLicenseSuspendedDays")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSDrugTraffickingTermYears", "@OBTSDrugTraffickingTermYears")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSDrugTraffickingTermMonths", "@OBTSDrugTraffickingTermMonths")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSDrugTraffickingTermDays", "@OBTSDrugTraffickingTermDays")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.DLRestrictedCode", "@DLRestrictedCode")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.LicenseRestrictedCode", "@LicenseRestrictedCode")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSLicenseRestrictedYears", "@OBTSLicenseRestrictedYears")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSLicenseRestrictedMonths", "@OBTSLicenseRestrictedMonths")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSLicenseRestrictedDays", "@OBTSLicenseRestrictedDays")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.CaseID", "@CaseID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.SentencingJudgeID", "@SentencingJudgeID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.ProbationTypeCode", "@ProbationTypeCode")
                    tQueryD.QueryText = tQueryD.QueryText.Substring(0, tQueryD.QueryText.LastIndexOf("WHERE"))

                Case CCISOBTSFile
                    tQueryD.QueryText = tQueryD.QueryText.Replace("SELECT", "SELECT TOP(1) ")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.CaseID", "@CaseID")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.InitialSequenceNumber", "@InitialSequenceNumber")
                    tQueryD.QueryText = tQueryD.QueryText.Replace("cc.OBTSNumber", "@OBTSNumber")
                    tQueryD.QueryText = tQueryD.QueryText.Substring(0, tQueryD.QueryText.LastIndexOf("WHERE"))

                ' The judge history detail query is the stored delete query, used without changes;
                ' the remaining types below also use their stored query unchanged.
                Case CCISJudgeHistoryFile
                    'do nothing

                Case CCISActionCauseFile
                    'do nothing

                Case CCISJudgeFile
                    'do nothing

                Case CCISDocketMapFile
                    'do nothing

                Case CCISCourtEventMapFile
                    'do nothing

            End Select

        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "File and Report Methods used for all reports"
    ''' <summary>
    ''' Reports only whether msFileNameFullPath exists; an empty path gives False.
    ''' </summary>
    Public Function FileExists() As Boolean
        Try
            If File.Exists(msFileNameFullPath) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when a file was found and deleted; a missing file gives False rather than
    ''' an error.
    ''' </summary>
    Public Function DeleteFile() As Boolean
        Try
            If File.Exists(msFileNameFullPath) Then
                File.Delete(msFileNameFullPath)
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Opens the data file for writing and always starts it empty: a new file is created, and an
    ''' existing file is opened with FileMode.Create, which truncates it, so mbAppendFile plays no
    ''' part here. The directory created is msFilePath, so the full path has to sit inside that
    ''' folder for the create to succeed. Both counters are reset here, so ReadData starts again at
    ''' the first export row and the write total starts at zero.
    ''' </summary>
    Public Function OpenFile() As Boolean
        Try
            If File.Exists(msFileNameFullPath) = False Then
                If Directory.Exists(msFilePath) = False Then
                    Directory.CreateDirectory(msFilePath)
                End If
                fs = File.Create(msFileNameFullPath)
            Else
                fs = New FileStream(msFileNameFullPath, FileMode.Create, FileAccess.Write)
            End If
            sw = New StreamWriter(fs)
            miReadTotal = 0
            miWriteTotal = 0
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Flushing and closing the StreamWriter also closes the FileStream it wraps, so fs needs no
    ''' separate close; calling this before OpenFile throws a NullReferenceException on sw.
    ''' </summary>
    Public Function CloseFile() As Boolean
        Try
            sw.Flush()
            sw.Close()
            sw.Dispose()
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Pass False for lines that should not count toward the total shown in the log, so only
    ''' records counted here appear in the "Records Processed" figure.
    ''' </summary>
    Public Function WriteRecord(Optional ByVal bIncrementTotal As Boolean = True) As Boolean
        Try
            sw.Write(msRecord)
            If bIncrementTotal = True Then
                miWriteTotal += 1
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function

    Public Function OpenLogFile() As Boolean
        Try
            ' The name is appended with no separator, so msFilePath needs a trailing backslash:
            ' "C:\Out\" gives "C:\Out\CCISExport.log", while "C:\Out" gives
            ' "C:\OutCCISExport.log".
            msLogFileNameFullPath = msFilePath + "CCISExport.log"
            If File.Exists(msLogFileNameFullPath) = False Then
                If Directory.Exists(msFilePath) = False Then
                    Directory.CreateDirectory(msFilePath)
                End If
                fsl = File.Create(msLogFileNameFullPath)
            Else
                ' Unlike the data file, an existing log is opened in Append mode, so each run adds
                ' lines after the earlier ones.
                fsl = New FileStream(msLogFileNameFullPath, FileMode.Append, FileAccess.Write)
            End If
            swl = New StreamWriter(fsl)
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Closing the writer also closes fsl; this must follow OpenLogFile, or swl is Nothing and the
    ''' call throws.
    ''' </summary>
    Public Function CloseLogFile() As Boolean
        Try
            swl.Flush()
            swl.Close()
            swl.Dispose()
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Writes one line made of the file name, the write total and a fixed label. The format
    ''' "###,##0" groups thousands and always shows at least one digit, so 12345 prints as "12,345"
    ''' and 0 prints as "0", with the group separator taken from the current culture. It has to run
    ''' before the next OpenFile, which resets the total to zero.
    ''' </summary>
    Public Function WriteLogRecord() As Boolean
        Try
            swl.Write(msFileName _
            + " " _
            + miWriteTotal.ToString("###,##0") _
            + " Records Processed" + vbNewLine)
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region


End Class
