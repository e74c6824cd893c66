' Exports change records to pipe-delimited CCIS 3.0 text files, one file for each enabled report
' code and report type pair. ExportData drives the run. It loads the enabled types and codes and,
' unless SkipAuditLoad is set, clears and reloads the CCIS change table from the audit query.
' Then, for each pair, it loads the work list into tCCISs, looks up the report query and sends
' each work item through ExportReportData. ExportReportData fetches the item's source row with a
' per-report data class and hands it to the matching writer, which builds the line with
' FormatField and emits it through msRecord and WriteRecord. Each file ends with an EOF trailer,
' and progress and failures reach the caller only through the four events.
Option Strict On
Option Explicit On
Option Compare Binary

Imports System.Text
Imports Court.Export.Data
Imports Court.Export.Core
Imports System.Text.RegularExpressions

''' <summary>
''' Relies on inherited members rather than its own. tQuery and tQueryD hold query text, msRecord
''' with WriteRecord handles output, dtExportReport and row hold the fetched data, and iReadTotal
''' and miWriteTotal are counters. Every writer below hands a finished line to the base class only
''' by setting msRecord and then calling WriteRecord, so those two steps must stay in that order.
''' </summary>
Public Class bExportCCIS
  Inherits bExportCCISBase

#Region "Declare Variables"
  ''' <summary>
  ''' Holds the work list of the report being exported. LoadExportReportList swaps in a new list for
  ''' every code and type pair, and ExportData reads its Count and walks it, so it reflects only the
  ''' most recent pair. Before the first load it is Nothing.
  ''' </summary>
  Private tCCISs As cCCISs = Nothing
  ''' <summary>
  ''' Initialised when the instance is created, before the constructor body runs, so a change to the
  ''' setting reaches only instances built later. The value becomes the county field of deleted-case
  ''' lines and the extension of every export file name.
  ''' </summary>
  Private CCISCountyCode As String = bSetting.GetSetting("CountyCode").SettingValue
#End Region

#Region "Public Delegates"
  ''' <summary>
  ''' Carries a start value and a range. ExportData raises it once per selected report as (0, 0,
  ''' record count), just before that report's records are written.
  ''' </summary>
  Public Delegate Sub ProgressInitEventHandler(ByVal value As Integer, ByVal minValue As Integer, ByVal maxValue As Integer)
  ''' <summary>
  ''' Only the first argument carries text from this class; every raise passes an empty string as
  ''' the second.
  ''' </summary>
  Public Delegate Sub ProgressMessageEventHandler(ByVal processing As String, ByVal processed As String)
  ''' <summary>
  ''' Raised with a running record total and sQueryDescription, every thousandth record and once
  ''' more at the end of each report.
  ''' </summary>
  Public Delegate Sub ProgressTotalMessageEventHandler(ByVal value As Integer, ByVal processing As String)
  ''' <summary>
  ''' The first argument is normally a short failure description and the second the consequence. The
  ''' catch in ExportData instead passes the exception source first and the message joined to the
  ''' stack trace second.
  ''' </summary>
  Public Delegate Sub ErrorMessageEventHandler(ByVal errorMessage As String, ByVal textMessage As String)
#End Region

#Region "Constructors"
  ''' <summary>
  ''' Passes every argument to the base class unchanged. The range comes back as mdExportFromDate
  ''' and mdExportThruDate, which ExportData later hands to the audit load.
  ''' </summary>
  Public Sub New(ByVal psExportType As String, ByVal psExportParams As String, ByVal psFilePath As String, ByVal pdExportFromDate As Date, ByVal pdExportThruDate As Date)
    MyBase.New(psExportType, psExportParams, psFilePath, pdExportFromDate, pdExportThruDate)
  End Sub
#End Region

#Region "Public Properties"

#Region "SkipAuditLoad"
    ''' <summary>
    ''' False unless the caller sets it, which makes every run clear and reload the CCIS change
    ''' table before anything is exported.
    ''' </summary>
    Private bSkipAuditLoad As Boolean
    ''' <summary>
    ''' When True, ExportData neither clears nor reloads the change table, so the export works from
    ''' whatever rows the table already holds. The audit query is still looked up and must exist.
    ''' </summary>
    Public Property SkipAuditLoad() As Boolean
      Get
        Return bSkipAuditLoad
      End Get
      Set(ByVal value As Boolean)
        bSkipAuditLoad = value
      End Set
    End Property
#End Region

#End Region

#Region "Public Events"

#Region "ErrorMessage"
  ''' <summary>
  ''' Raised for every reported failure, including single records that fail inside the export loop.
  ''' The run carries on after a record-level error but stops after a list, setup or completion
  ''' error.
  ''' </summary>
  Public Event ErrorMessage As ErrorMessageEventHandler
#End Region

#Region "ProgressInit"
  ''' <summary>
  ''' Lets a handler reset a progress bar before each report, including reports whose work list is
  ''' empty.
  ''' </summary>
  Public Event ProgressInit As ProgressInitEventHandler
#End Region

#Region "ProgressMessage"
  ''' <summary>
  ''' Signals the start of loading each report and the successful end of the whole run.
  ''' </summary>
  Public Event ProgressMessage As ProgressMessageEventHandler
#End Region

#Region "ProgressTotalMessage"
  ''' <summary>
  ''' The periodic value is iReadTotal, which this class increments but does not reset. The closing
  ''' value for each report is that report's own record count, so the two figures can differ once
  ''' more than one report has run.
  ''' </summary>
  Public Event ProgressTotalMessage As ProgressTotalMessageEventHandler
#End Region

#End Region

#Region "Public Methods"

#Region "ExportData"
#Region "CCIS 3.0 Export"
    Private Const _getDeletedCaseStatusDeleted As String = "Select '' AS RecordType, '' AS UpdateType, '' AS CountyCode, " + _
    "dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID, " + _
    "c.UniformCaseNumber,  c.CaseNumber, '' as CaseOpenDate, " + _
    " ct.CourtType, UPPER(ct.CourtTypeDescription) AS CourtTypeDescription, '' AS JudgeName, " + _
    "'N' AS OutstandingWarrantCapiasSummons, " + _
    "'' AS ReOpenDate, '' AS ReOpenReason, '' AS ReOpenCloseDate, " + _
    "'CLOSED' AS CaseStatusDescription, " + _
    "'' AS AppealDate, '' AS LastDocketDate, '' DispositionDate, " + _
    "'' Contested, '' AS JuryTrial, '' AS JudgeAtDisposition, '' AS SecurityFlag, " + _
    "'Y' AS ClosedCase, '' CaseWebUrl from tblCase c WITH(NOLOCK) " + _
    "LEFT OUTER JOIN tblCourtType ct WITH (NOLOCK) ON c.CourtTypeID = ct.CourtTypeID " + _
    " where c.CaseID = @CaseID "

    Private Const _getDeletedCaseAuditActionDelete As String = "Select '' AS RecordType, '' AS UpdateType, '' AS CountyCode, " + _
    "dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID, " + _
    "OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)') AS UniformCaseNumber,  OldXML.value('(/CaseNumber)[1]', 'varchar(50)') AS CaseNumber, " + _
    "dbo.fnCCISReformatDate(OldXML.value('(/CreateDate)[1]', 'datetime')) AS CaseOpenDate, " + _
    " ct.CourtType, UPPER(ct.CourtTypeDescription) AS CourtTypeDescription, '' AS JudgeName, " + _
    "'N' AS OutstandingWarrantCapiasSummons, " + _
    "'' AS ReOpenDate, '' AS ReOpenReason, '' AS ReOpenCloseDate, " + _
    "'CLOSED' AS CaseStatusDescription, " + _
    "'' AS AppealDate, '' AS LastDocketDate, '' DispositionDate, " + _
    "'' Contested, '' AS JuryTrial, '' AS JudgeAtDisposition, '' AS SecurityFlag, " + _
    "'Y' AS ClosedCase, '' CaseWebUrl from tblAudit a WITH(NOLOCK) " + _
    "LEFT OUTER JOIN tblCourtType ct WITH (NOLOCK) ON ct.CourtTypeID = OldXml.value('(/CourtTypeID)[1]', 'int') " + _
    "where a.AuditID = @AuditID "

    ''' <summary>
    ''' Used for a case number change, so the exported deleted line carries the old
    ''' UniformCaseNumber and CaseNumber from the audit snapshot. The open date comes from the
    ''' current tblCase row, joined through SourceTableID. ApplicationSystemID and CourtType fall
    ''' back to the case's current CourtTypeID when the snapshot's court type yields nothing. The
    ''' description prefers the snapshot's case type description, then the court type description,
    ''' then an empty string.
    ''' </summary>
    Private Const _getDeletedCaseAuditActionChangeCaseNbr As String = "Select '' AS RecordType, '' AS UpdateType, '' AS CountyCode, " + _
    "Case When IsNull(dbo.fnCCISGetApplicationSystemID(ct.CourtType),'') <> '' Then IsNull(dbo.fnCCISGetApplicationSystemID(ct.CourtType),'') Else (select top 1 dbo.fnCCISGetApplicationSystemID(ct.CourtType) from tblCourtType ct WITH(NOLOCK) WHERE ct.CourtTypeID = c.CourtTypeID) End AS ApplicationSystemID, " + _
    "OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)') AS UniformCaseNumber,  OldXML.value('(/CaseNumber)[1]', 'varchar(50)') AS CaseNumber, " + _
    "dbo.fnCCISReformatDate(c.CaseOpenDate ) AS CaseOpenDate, " + _
    " Case When IsNull(ct.CourtType,'') <> '' Then IsNull(ct.CourtType,'') Else (select top 1 ct.CourtType from tblCourtType ct WITH(NOLOCK) WHERE ct.CourtTypeID = c.CourtTypeID) End as CourtType," + _
    " Case When IsNull(cst.CaseTypeDescription,'') <> '' Then IsNull(cst.CaseTypeDescription,'') When IsNull(ct.CourtTypeDescription,'') <> '' Then IsNull(ct.CourtTypeDescription,'') Else ''End AS CourtTypeDescription, '' AS JudgeName, " + _
    "'N' AS OutstandingWarrantCapiasSummons, " + _
    "'' AS ReOpenDate, '' AS ReOpenReason, '' AS ReOpenCloseDate, " + _
    "'CLOSED' AS CaseStatusDescription, " + _
    "'' AS AppealDate, '' AS LastDocketDate, '' DispositionDate, " + _
    "'' Contested, '' AS JuryTrial, '' AS JudgeAtDisposition, '' AS SecurityFlag, " + _
    "'Y' AS ClosedCase, '' CaseWebUrl from tblAudit a WITH(NOLOCK) " + _
    " LEFT OUTER JOIN tblCase c WITH(NOLOCK) ON c.CaseID = a.SourceTableID " + _
    "LEFT OUTER JOIN tblCourtType ct WITH (NOLOCK) ON ct.CourtTypeID = OldXml.value('(/CourtTypeID)[1]', 'int') " + _
    "LEFT OUTER JOIN tblCaseType cst WITH(NOLOCK) on cst.CaseTypeID = OldXml.value('(/CaseTypeID)[1]', 'int') " + _
    "where a.AuditID = @AuditID "
#End Region

  ''' <summary>
  ''' Runs a complete export and returns True only when setup, every selected report and
  ''' SetExportReportComplete all succeed. A record that throws is reported and skipped without
  ''' changing the result, whereas a work list that fails to load ends the run at once. Every exit,
  ''' including an exception, finishes in the Finally block with either the final error or the
  ''' finished message.
  ''' </summary>
  Public Function ExportData() As Boolean
    Dim sReportType As String = String.Empty
    Dim sReportCode As String = String.Empty
    Dim iReportRecordCount As Integer = 0
    ' Filled by GetExportReportTypes and GetExportReportCodes. The loops below read each element
    ' as a String, so both lists must hold only strings.
    Dim aReportTypes As New ArrayList
    Dim aReportCodes As New ArrayList
    Dim bOverallSucceeded As Boolean = False
    Try
      'Get available and enabled Export Report types...
      If Not GetExportReportTypes(aReportTypes) Then
        RaiseEvent ErrorMessage("Unable to load the export reports!", "Exporting CCIS report data terminated!")
        Return False
      End If

      'Get available and enabled Export Report codes
      If Not GetExportReportCodes(aReportCodes) Then
        RaiseEvent ErrorMessage("Unable to load the export reports!", "Exporting CCIS report data terminated!")
        Return False
      End If

      ' Marks the export as running before any data is touched. Every Return False between here
      ' and the end skips the matching SetExportReportComplete call.
      If Not SetExportReportProcessing() Then
        RaiseEvent ErrorMessage("Unable to set export report processing!", "Exporting CCIS report data terminated!")
        Return False
      End If
            'If the Audit Skip wasn't requested... then load the Audit data...
            If Not GetQuery(CCISLoadAuditQuery) Then
                ' Reached when the audit load query cannot be found. The lookup runs even when
                ' SkipAuditLoad is True, so a missing audit query ends the run either way.
                RaiseEvent ErrorMessage("Unable to locate LoadAuditCCIS3.0", "Exporting CCIS report data terminated!")
                Return False
            End If

            ' With SkipAuditLoad set, the change table keeps its current contents. Otherwise
            ' LoadExportReportData clears it and reloads it from the audit query for the export
            ' date range.
            If Not bSkipAuditLoad Then
                ' tQuery still holds the audit query at this point because GetQuery has just
                ' loaded it. The per-report GetQuery calls below replace it.
                If Not LoadExportReportData(mdExportFromDate, mdExportThruDate, tQuery.QueryText) Then
                    RaiseEvent ErrorMessage("Unable to load CCIS data!", "Exporting CCIS report data terminated!")
                    Return False
                End If
            End If

            'Open the log file
            OpenLogFile()

            ' Codes form the outer loop, so all files for one code are produced before the next
            ' code starts, and every enabled type is tested against every code.
            For Each sReportCode In aReportCodes
                'For each export report...
                For Each sReportType In aReportTypes

                    'Flag used to determine when to process this report...
                    Dim bRunReport As Boolean = False

                    ' Only report types with 3.0 at character positions 4 to 6 are exported.
                    ' Substring(4, 3) here throws for type names shorter than 7 characters, and
                    ' Substring(11) below throws for names shorter than 11; the outer Catch turns
                    ' either into a failed run.
                    If sReportType.Substring(4, 3) <> "3.0" Then
                        bRunReport = False

                    Else
                        'Is this record a Case Name Export File...
                        Select Case sReportCode.ToLower()
                            ' Codes are compared in lower case, so CV and cv behave alike. A code
                            ' other than cv, ob or tr leaves bRunReport False and produces no
                            ' files.
                            Case "cv"
                                ' The type name from position 11 on is searched for in a
                                ' space-padded list of allowed numbers. For example, a suffix of
                                ' 05 runs for cv, while 10 does not. The test is a plain substring
                                ' search, so a suffix that is only a fragment of the list,
                                ' including an empty one, also passes.
                                If " 01 02 03 04 05 06 07 08 09 16 17 20 21 24 ".Contains(sReportType.Substring(11)) Then
                                    bRunReport = True
                                Else
                                    bRunReport = False
                                End If

                            Case "ob"
                                ' The ob list differs from cv: it adds 10, 11, 12 and 14 and drops
                                ' 09 and 17.
                                If " 01 02 03 04 05 06 07 08 10 11 12 14 16 20 21 24 ".Contains(sReportType.Substring(11)) Then
                                    bRunReport = True
                                Else
                                    bRunReport = False
                                End If

                            Case "tr"
                                ' tr allows 01 to 08, 10, 16, 20, 21 and 24. For example, a suffix
                                ' of 12 runs for ob but not for tr.
                                If " 01 02 03 04 05 06 07 08 10 16 20 21 24 ".Contains(sReportType.Substring(11)) Then
                                    bRunReport = True
                                Else
                                    bRunReport = False
                                End If
                        End Select
                    End If

                    ' Everything below runs once per selected pair: load the work list, announce
                    ' the count, find the query, then write a file. The file is created even when
                    ' the list is empty.
                    If bRunReport Then
                        'Process it as a legit CCIS Export File
                        RaiseEvent ProgressMessage("Loading " & sReportCode.ToUpper & " " & sReportType & " Report Data...", "")

                        ' LoadExportReportList returns False for any type it does not recognise.
                        ' That ends the whole run after closing the log, and later pairs are not
                        ' exported.
                        If Not LoadExportReportList(sReportType, sReportCode) Then
                            RaiseEvent ErrorMessage("Unable to load export report data!", "Exporting CCIS report data terminated!")
                            CloseLogFile()
                            Return False
                        End If

                        ' Taken before the query lookup, so the progress range is announced even
                        ' if the report then fails to find its query.
                        iReportRecordCount = tCCISs.Count
                        RaiseEvent ProgressInit(0, 0, iReportRecordCount)

                        ' GetQuery loads the report's SQL into tQuery, which ExportReportData
                        ' runs. If no query is found, the error is reported and the pair is
                        ' skipped with no file and no log record, but the run continues with the
                        ' next type.
                        If Not GetQuery(sReportType) Then
                            RaiseEvent ErrorMessage("Unable to locate report " + sReportType, " Unable to Export!")
                        Else
                            If tCCISs.Count > 0 Then
                                ' FormatFileName sets msFileName and msFileNameFullPath, and it
                                ' runs before OpenFile is called.
                                FormatFileName(sReportType, sReportCode)
                                OpenFile()
                                For Each tCCIS As cCCIS In tCCISs
                                    ' A record whose export throws is reported and skipped but
                                    ' still counts in iReadTotal, and the file is closed
                                    ' normally with the other records.
                                    Try
                                        ExportReportData(sReportCode, sReportType, tCCIS)
                                    Catch ex As Exception
                                        RaiseEvent ErrorMessage("Unable to export " & sReportType & " record " & tCCIS.RecordKey.Trim, ex.Message)
                                    End Try
                                    ' iReadTotal counts work items read, not lines written. One
                                    ' item may write no line, such as a blank name type or no row
                                    ' found, or several lines, as sentence details do.
                                    iReadTotal += 1
                                    ' The Mod test sends a progress total at 1000, 2000 and so on.
                                    ' After 2500 items, two such messages have gone out.
                                    If iReadTotal Mod 1000 = 0 Then
                                      RaiseEvent ProgressTotalMessage(iReadTotal, sQueryDescription)
                                    End If
                                Next
                                ' A last total is sent with the report's own count, so the final
                                ' figure matches the work list size even when fewer than 1000
                                ' items were read.
                                RaiseEvent ProgressTotalMessage(iReportRecordCount, sQueryDescription)
                                ' Written after the last record and before CloseFile, so the
                                ' trailer is always the final line of the file.
                                WriteTrailerRecord(sReportType)
                                CloseFile()
                                ' One log record is written per file produced, empty files
                                ' included. Reports skipped for a missing query leave no log
                                ' entry.
                                WriteLogRecord()
                            Else
                                    'Write the blank files...
                                    FormatFileName(sReportType, sReportCode)
                                    ' An empty work list still yields a file holding only the EOF
                                    ' trailer, so every selected pair whose query exists produces
                                    ' a file.
                                    OpenFile()
                                    WriteTrailerRecord(sReportType)
                                    CloseFile()
                                    WriteLogRecord()
                            End If
                        End If
                    End If

                Next
            Next

            ' Closed once all pairs are done and before the run is marked complete.
            CloseLogFile()

            ' Reached only when every pair was either written or skipped for a missing query.
            ' Failing here still makes the run return False.
            If Not SetExportReportComplete() Then
        RaiseEvent ErrorMessage("Unable to set export report complete!", "Exporting CCIS report data terminated!")
        Return False
      End If
      bOverallSucceeded = True

    Catch ex As Exception
      ' Any exception that escapes the per-record handler lands here and makes the function return
      ' its default False. That includes failures in setup, list loading, file handling or the
      ' trailer.
      bOverallSucceeded = False
      ' The exception source goes in the description slot. The message and stack trace, joined by
      ' a pipe, go in the detail slot.
      RaiseEvent ErrorMessage(ex.Source, ex.Message & "|" & ex.StackTrace)
    Finally
      ' bOverallSucceeded is set only once the run is complete, so an exception or any Return
      ' False above ends with "Errors Exporting CCIS.".
      If Not bOverallSucceeded Then
              RaiseEvent ErrorMessage("Errors Exporting CCIS.", "")
          Else
              RaiseEvent ProgressMessage("Finished Export of CCIS.", "")
      End If
    End Try
  End Function

#End Region

#End Region

#Region "Protected Methods"

    ''' <summary>
    ''' Turns a column value into text no longer than piLen. The value is formatted by its runtime
    ''' type, padded with psPaddingChar to piLen and then cut to its first piLen characters. Callers
    ''' Trim the result, so blank padding disappears and the width acts only as a maximum; zero
    ''' padding survives. For example, FormatField(7, 2, "L", "0") gives "07", and
    ''' FormatField("ABCDE", 3) gives "ABC".
    ''' </summary>
    Protected Function FormatField(ByVal pItem As Object, _
                                   ByVal piLen As Integer, _
                                   Optional ByVal psPaddingDir As String = "", _
                                   Optional ByVal psPaddingChar As String = " ", _
                                   Optional ByVal psFormat As String = "") As String
    Dim [cChar] As Char
    Dim sFormatedField As String = String.Empty
    Dim sFormatString As String = String.Empty
    Dim sAlign As String = String.Empty

    Try

      ' A non-empty psFormat is wrapped as a composite format item, so "$###,##0.00" becomes
      ' "{0:$###,##0.00}". String.Format then applies it with the current culture.
      If psFormat.Length <> 0 Then
        sFormatString &= "{0:" & psFormat & "}"
      End If
      sAlign = psPaddingDir
      ' psPaddingChar must hold at least one character. Only the first is used, so "00" pads the
      ' same as "0".
      [cChar] = psPaddingChar(0)

      ' Dispatch is on the exact runtime type name. Any other type, including DBNull from a NULL
      ' column, leaves the text empty, so NULLs and types such as Int64 or Double export as blank
      ' fields rather than failing. A Nothing value would throw on GetType.
      Select Case pItem.GetType.ToString
        ' A string given a format string still goes through String.Format. Custom numeric patterns
        ' have no effect on strings, so the text comes through unchanged.
        Case "System.String"
          If sFormatString.Length = 0 Then
            sFormatedField = CType(pItem, String)
          Else
            sFormatedField = String.Format(sFormatString, CType(pItem, String))
          End If
          If sAlign.Length = 0 Then
            sAlign = "R"
          End If

        ' Without a format string, a date uses the culture's default date-and-time text. In the
        ' 10-character date fields, that text is cut after its first ten characters.
        Case "System.DateTime"
          If sFormatString.Length = 0 Then
            sFormatedField = (CType(pItem, DateTime)).ToString
          Else
            sFormatedField = String.Format(sFormatString, CType(pItem, DateTime))
          End If
          If sAlign.Length = 0 Then
            sAlign = "R"
          End If

        ' Int16, Int32 and Decimal take the same path. For example, a Decimal 1234.5 with
        ' "$###,###,##0.00" becomes "$1,234.50" under a culture that groups with commas.
        Case "System.Int16"
          If sFormatString.Length = 0 Then
            sFormatedField = (CType(pItem, Int16)).ToString
          Else
            sFormatedField = String.Format(sFormatString, CType(pItem, Int16))
          End If
          If sAlign.Length = 0 Then
            sAlign = "L"
          End If

        Case "System.Int32"
          If sFormatString.Length = 0 Then
            sFormatedField = (CType(pItem, Integer)).ToString
          Else
            sFormatedField = String.Format(sFormatString, CType(pItem, Integer))
          End If
          If sAlign.Length = 0 Then
            sAlign = "L"
          End If

        Case "System.Decimal"
          If sFormatString.Length = 0 Then
            sFormatedField = (CType(pItem, Decimal)).ToString
          Else
            sFormatedField = String.Format(sFormatString, CType(pItem, Decimal))
          End If
          If sAlign.Length = 0 Then
            sAlign = "L"
          End If

        ' Without a format, a Boolean becomes True or False, which a one-character field cuts to T
        ' or F.
        Case "System.Boolean"
          If sFormatString.Length = 0 Then
            sFormatedField = (CType(pItem, Boolean)).ToString
          Else
            sFormatedField = String.Format(sFormatString, CType(pItem, Boolean))
          End If
          If sAlign.Length = 0 Then
            sAlign = "L"
          End If
      End Select

    Catch ex As Exception
      ' Rethrows after the Finally block has padded and cut whatever partial text exists; the
      ' caller still receives the original exception.
      Throw
    Finally

      ' The caller's psPaddingDir decides the side: "R" pads on the right, and every other value,
      ' including the default empty string and "L", pads on the left.
      Select Case psPaddingDir
        Case "R"
          sFormatedField = sFormatedField.PadRight(piLen, [cChar])
        Case "L"
          sFormatedField = sFormatedField.PadLeft(piLen, [cChar])
        Case Else
          sFormatedField = sFormatedField.PadLeft(piLen, [cChar])
      End Select

      ' Padding only lengthens text, so this cut handles values already longer than piLen. It
      ' keeps the leading characters; for example, a 35-character name in a 30-character field
      ' keeps its first 30.
      If sFormatedField.Length > piLen Then
        sFormatedField = sFormatedField.Substring(0, piLen)
      End If
    End Try

    Return sFormatedField
  End Function

#Region "ExportCCISCaseNameFileRecord"
  ''' <summary>
  ''' Writes one case name line, or nothing when the row's name type is blank. Fields follow the
  ''' CaseNameFile ordinals, each cut to its maximum width, trimmed and followed by a pipe, so the
  ''' line ends in a pipe and a line feed. The update letter comes from the work item, not from the
  ''' row.
  ''' </summary>
  Protected Function ExportCCISCaseNameFileRecord(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As New StringBuilder
    Try
      If pRow.Item(CaseNameFile.NameType).ToString.Trim <> String.Empty Then 'name type
        oStr.Append(FormatField(pRow.Item(CaseNameFile.RecordType), 2).Trim & "|")
        ' GetUpdateType maps the work item's update type to U or D. None of the writers in this
        ' class reads a row's UpdateType column.
        oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
        oStr.Append(FormatField(pRow.Item(CaseNameFile.CountyCode), 2).Trim & "|") 'County No.
        oStr.Append(FormatField(pRow.Item(CaseNameFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
        oStr.Append(FormatField(pRow.Item(CaseNameFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
        oStr.Append(FormatField(pRow.Item(CaseNameFile.PIN), 15).Trim & "|") 'Person Id No
        oStr.Append(FormatField(pRow.Item(CaseNameFile.SSN), 9).Trim & "|") 'Social Security No.
        oStr.Append(FormatField(pRow.Item(CaseNameFile.Name), 30).Trim & "|") 'Party Name
        oStr.Append(FormatField(pRow.Item(CaseNameFile.NameType), 4).Trim & "|") 'Name Type
        oStr.Append(FormatField(pRow.Item(CaseNameFile.DOB), 10).Trim & "|") 'Party DOB
        oStr.Append(FormatField(pRow.Item(CaseNameFile.Gender), 1).Trim & "|") 'Party Gender
        oStr.Append(FormatField(pRow.Item(CaseNameFile.Race), 1).Trim & "|") 'Party Race
        oStr.Append(FormatField(pRow.Item(CaseNameFile.PartyAddress1), 25).Trim & "|") 'Party Street Address 1
        oStr.Append(FormatField(pRow.Item(CaseNameFile.PartyAddress2), 25).Trim & "|") 'Party Street Address 2
        oStr.Append(FormatField(pRow.Item(CaseNameFile.PartyCityStateZip), 35).Trim & "|") 'City State Zip
        oStr.Append(FormatField(pRow.Item(CaseNameFile.PrivacyCode), 2).Trim & "|") 'Party Privacy Indicator
        oStr.Append(FormatField(pRow.Item(CaseNameFile.DLNumber), 25).Trim & "|") 'Florida Drivers Lic No
        oStr.Append(FormatField(pRow.Item(CaseNameFile.LastName), 30).Trim & "|") 'Last Name
        oStr.Append(FormatField(pRow.Item(CaseNameFile.FirstName), 20).Trim & "|") 'First Name
        oStr.Append(FormatField(pRow.Item(CaseNameFile.MiddleName), 20).Trim & "|") 'Middle name
        oStr.Append(FormatField(pRow.Item(CaseNameFile.Suffix), 1).Trim & "|") 'Suffix
        oStr.Append(FormatField(pRow.Item(CaseNameFile.PlaceOfBirth), 60).Trim & "|") 'Place of Birth
        oStr.Append(FormatField(pRow.Item(CaseNameFile.DateOfDeath), 10).Trim & "|") 'Date of Death
        oStr.Append(FormatField(pRow.Item(CaseNameFile.OBTSNumber), 10).Trim & "|") 'OBTS Number
        oStr.Append(FormatField(pRow.Item(CaseNameFile.SID), 8).Trim & "|") 'SID
        oStr.Append(FormatField(pRow.Item(CaseNameFile.DomesticViolenceIndicator), 1).Trim & "|") 'Domestic Violence indicator
        oStr.Append(FormatField(pRow.Item(CaseNameFile.AddressCountry), 2).Trim & "|") 'Address Country
        oStr.Append(FormatField(pRow.Item(CaseNameFile.PrimaryPartyPIN), 15).Trim & "|") 'Primary Party PIN
        oStr.Append(FormatField(pRow.Item(CaseNameFile.JuvenileIndicator), 1).Trim & "|") 'Juvenile Indicator
        ' A bare line feed ends every line, with no carriage return, whatever the platform's usual
        ' newline.
        oStr.Append(Chr(10)) 'Line Feed

        ' msRecord must be set before WriteRecord, which takes the line from it. Data lines pass
        ' True, while the trailer passes False.
        msRecord = oStr.ToString
        WriteRecord(True)
      End If

    Catch ex As Exception
      Throw
    End Try

  End Function

#End Region

#Region "ExportCCISCaseDataFileRecord"
  ''' <summary>
  ''' Writes the full case data line for non-delete items: 35 fields from RecordType through
  ''' CaseStatusCode in CaseDataFile order. ExportReportData sends delete items to
  ''' ExportCCISDeletedCaseDataFileRecord instead.
  ''' </summary>
  Protected Function ExportCCISCaseDataFileRecord(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As StringBuilder = New StringBuilder
    Try
      oStr.Append(FormatField(pRow.Item(CaseDataFile.RecordType), 2).Trim & "|")
      oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
      oStr.Append(FormatField(pRow.Item(CaseDataFile.CountyCode), 2).Trim & "|") 'County No.
      oStr.Append(FormatField(pRow.Item(CaseDataFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
      oStr.Append(FormatField(pRow.Item(CaseDataFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
      oStr.Append(FormatField(pRow.Item(CaseDataFile.CaseNumber), 20).Trim & "|") 'Case No.
      oStr.Append(FormatField(pRow.Item(CaseDataFile.CaseOpenDate), 10).Trim & "|") 'Case open date
      oStr.Append(FormatField(pRow.Item(CaseDataFile.CourtType), 2).Trim & "|") 'Court Type
      oStr.Append(FormatField(pRow.Item(CaseDataFile.CourtTypeDescription), 40).Trim & "|") 'Court Type Desc.
      oStr.Append(FormatField(pRow.Item(CaseDataFile.JudgeName), 30).Trim & "|") 'Judge Name
      oStr.Append(FormatField(pRow.Item(CaseDataFile.OutstandingWarrantSummonCapias), 1).Trim & "|") 'Warr./Cap./Summons Outst.
      oStr.Append(FormatField(pRow.Item(CaseDataFile.ReOpenDate), 10).Trim & "|") 'Reopen Date
      oStr.Append(FormatField(pRow.Item(CaseDataFile.ReOpenReason), 1).Trim & "|") 'Reopen Reason
      oStr.Append(FormatField(pRow.Item(CaseDataFile.ReOpenCloseDate), 10).Trim & "|") 'Reopen Close Date
      oStr.Append(FormatField(pRow.Item(CaseDataFile.CaseStatusDescription), 40).Trim & "|") 'Case Status
      oStr.Append(FormatField(pRow.Item(CaseDataFile.AppealDate), 10).Trim & "|") 'Appeal date
      oStr.Append(FormatField(pRow.Item(CaseDataFile.LastDocketDate), 10).Trim & "|") 'Last docket date
      oStr.Append(FormatField(pRow.Item(CaseDataFile.DispositionDate), 10).Trim & "|") 'Last Disp date
      oStr.Append(FormatField(pRow.Item(CaseDataFile.Contested), 1).Trim & "|") 'Contested
      oStr.Append(FormatField(pRow.Item(CaseDataFile.JuryTrial), 1).Trim & "|") 'Jury Trial
      oStr.Append(FormatField(pRow.Item(CaseDataFile.JudgeAtDisposition), 30).Trim & "|") 'Judge at Dispo
      oStr.Append(FormatField(pRow.Item(CaseDataFile.SecurityFlag), 1).Trim & "|") 'Security Flag
      oStr.Append(FormatField(pRow.Item(CaseDataFile.ClosedCase), 1).Trim & "|") 'Closed Case
      oStr.Append(FormatField(pRow.Item(CaseDataFile.CourtCaseWebUrl), 255).Trim & "|") 'Case Web Url
      oStr.Append(FormatField(pRow.Item(CaseDataFile.CaseSystemEntryDate), 10).Trim & "|") 'Case System Entry Date
      oStr.Append(FormatField(pRow.Item(CaseDataFile.SRSCategory), 3).Trim & "|") 'SRS Category
      oStr.Append(FormatField(pRow.Item(CaseDataFile.SpecialReportCategory), 2).Trim & "|") 'Special Report Category
      oStr.Append(FormatField(pRow.Item(CaseDataFile.SRSDispositionType), 2).Trim & "|") 'SRS Disposition Type
      ' Money fields are left-padded to 19 with the currency pattern before the Trim; for example,
      ' a Decimal 250000 becomes "$250,000.00". A value stored as a string passes through
      ' unformatted, and a Double comes out blank, because FormatField formats only the types it
      ' lists.
      oStr.Append(FormatField(pRow.Item(CaseDataFile.EstimatedEstatevalue), 19, "L", " ", "$###,###,###,##0.00").Trim & "|") 'Estimated Estate Value
      oStr.Append(FormatField(pRow.Item(CaseDataFile.ProbateBondAmount), 19, "L", " ", "$###,###,###,##0.00").Trim & "|") 'Probate Bond Amount
      oStr.Append(FormatField(pRow.Item(CaseDataFile.EstateTax), 1).Trim & "|") 'Estate Tax
      oStr.Append(FormatField(pRow.Item(CaseDataFile.Heirs), 1).Trim & "|") 'Heirs
      oStr.Append(FormatField(pRow.Item(CaseDataFile.Division), 30).Trim & "|") 'Division
      oStr.Append(FormatField(pRow.Item(CaseDataFile.CaseViewingMatrix), 2).Trim & "|") 'Case Viewing Matrix
      oStr.Append(FormatField(pRow.Item(CaseDataFile.CaseStatusCode), 1).Trim & "|") 'Case Status Code
      oStr.Append(Chr(10))
      msRecord = oStr.ToString
      WriteRecord(True)
    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "ExportCCISDeletedCaseDataFileRecord"
  ''' <summary>
  ''' Writes the deleted-case line from one of the three built-in deleted-case queries. Record type
  ''' 02, update letter D and the county setting are fixed, and only the case identity and court
  ''' columns come from the row; every other field is a constant. The line stops at Division, so it
  ''' has 33 fields where the full case data line has 35.
  ''' </summary>
  Protected Function ExportCCISDeletedCaseDataFileRecord(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As StringBuilder = New StringBuilder
    Try
      ' The record type and update letter are constants here; iUpdateType is not consulted.
      oStr.Append(FormatField("02", 2).Trim & "|")
      oStr.Append(FormatField("D", 1).Trim & "|")
      ' Uses the county setting read at construction rather than the row's CountyCode column,
      ' which all three deleted-case queries return empty.
      oStr.Append(FormatField(CCISCountyCode, 2).Trim & "|") 'County No.
      oStr.Append(FormatField(pRow.Item(CaseDataFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
      oStr.Append(FormatField(pRow.Item(CaseDataFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
      oStr.Append(FormatField(pRow.Item(CaseDataFile.CaseNumber), 20).Trim & "|") 'Case No.
      ' This field comes out differently for each query. It is empty for the status-deleted query,
      ' the snapshot's creation date for an audit delete, and the current case open date for a
      ' case number change.
      oStr.Append(FormatField(pRow.Item(CaseDataFile.CaseOpenDate), 10).Trim & "|") 'Case open date
      oStr.Append(FormatField(pRow.Item(CaseDataFile.CourtType), 2).Trim & "|") 'Court Type
      oStr.Append(FormatField(pRow.Item(CaseDataFile.CourtTypeDescription), 40).Trim & "|") 'Court Type Desc.
      oStr.Append(FormatField(String.Empty, 30).Trim & "|") 'Judge Name
      oStr.Append(FormatField("N", 1).Trim & "|") 'Warr./Cap./Summons Outst.
      oStr.Append(FormatField(String.Empty, 10).Trim & "|") 'Reopen Date
      oStr.Append(FormatField(String.Empty, 1).Trim & "|") 'Reopen Reason
      oStr.Append(FormatField(String.Empty, 10).Trim & "|") 'Reopen Close Date
      ' The status written is always DELETED, whatever CaseStatusDescription the query returned.
      oStr.Append(FormatField("DELETED", 40).Trim & "|") 'Case Status
      oStr.Append(FormatField(String.Empty, 10).Trim & "|") 'Appeal date
      oStr.Append(FormatField(String.Empty, 10).Trim & "|") 'Last docket date
      oStr.Append(FormatField(String.Empty, 10).Trim & "|") 'Last Disp date
      oStr.Append(FormatField(String.Empty, 1).Trim & "|") 'Contested
      oStr.Append(FormatField(String.Empty, 1).Trim & "|") 'Jury Trial
      oStr.Append(FormatField(String.Empty, 30).Trim & "|") 'Judge at Dispo
      oStr.Append(FormatField(String.Empty, 1).Trim & "|") 'Security Flag
      ' This field is given width 2 rather than the 1 used in the full case data line, which makes
      ' no difference for a one-letter value.
      oStr.Append(FormatField("Y", 2).Trim & "|") 'Closed Case
      oStr.Append(FormatField(String.Empty, 255).Trim & "|") 'Case Web Url
      oStr.Append(FormatField(String.Empty, 10).Trim & "|") 'Case System Entry Date
      oStr.Append(FormatField(String.Empty, 2).Trim & "|") 'SRS Category
      oStr.Append(FormatField(String.Empty, 2).Trim & "|") 'Special Report Category
      oStr.Append(FormatField(String.Empty, 2).Trim & "|") 'SRS Disposition Type
      oStr.Append(FormatField(String.Empty, 19).Trim & "|") 'Estimated Estate Value
      oStr.Append(FormatField(String.Empty, 19).Trim & "|") 'Probate Bond Amount
      oStr.Append(FormatField(String.Empty, 1).Trim & "|") 'Estate Tax
      oStr.Append(FormatField(String.Empty, 1).Trim & "|") 'Heirs
      oStr.Append(FormatField(String.Empty, 30).Trim & "|") 'Division
      oStr.Append(Chr(10))
      msRecord = oStr.ToString
      WriteRecord(True)
    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "ExportCCISCourtEventsDetailFile"
  ''' <summary>
  ''' Writes one court event line. The update letter is D when the event's result code reads CANCEL,
  ''' and otherwise the work item's own letter, so a cancelled event goes out as a deletion even for
  ''' an insert or update item. CourtResultCCISCode only drives that choice and is not written.
  ''' </summary>
  Protected Function ExportCCISCourtEventsDetailFile(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As StringBuilder = New StringBuilder
    Try
      oStr.Append(FormatField(pRow.Item(CourtEventsDetailFile.RecordType), 2).Trim & "|")
      ' Compares the untrimmed six-character cut, and ToUpper makes the test case-insensitive.
      ' "Cancelled" is cut to "Cancel" and matches once upper-cased. "CANC" is left-padded to six
      ' characters and never matches.
      If FormatField(pRow.Item(CourtEventsDetailFile.CourtResultCCISCode), 6).ToUpper = "CANCEL" Then
        oStr.Append(FormatField("D", 1).Trim & "|")
      Else
        oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
      End If
      oStr.Append(FormatField(pRow.Item(CourtEventsDetailFile.CountyCode), 2).Trim & "|") 'County No.
      oStr.Append(FormatField(pRow.Item(CourtEventsDetailFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
      oStr.Append(FormatField(pRow.Item(CourtEventsDetailFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
      oStr.Append(FormatField(pRow.Item(CourtEventsDetailFile.CourtAppearanceDate), 19).Trim & "|") 'Court Appearance date
      oStr.Append(FormatField(pRow.Item(CourtEventsDetailFile.JudgeName), 30).Trim & "|") 'Judge Name
      oStr.Append(FormatField(pRow.Item(CourtEventsDetailFile.DocketType), 40).Trim & "|") 'Docket Type
      oStr.Append(FormatField(pRow.Item(CourtEventsDetailFile.CourtAppearanceTime), 5).Trim & "|") 'Court Appearance Time
      oStr.Append(FormatField(pRow.Item(CourtEventsDetailFile.CourtLocation), 30).Trim & "|") 'Court Location
      oStr.Append(FormatField(pRow.Item(CourtEventsDetailFile.CourtRoom), 6).Trim & "|") 'Court Room
      oStr.Append(FormatField(pRow.Item(CourtEventsDetailFile.PlaintiffAttorneyName), 30).Trim & "|") 'Plaintiff Attorney Name
      oStr.Append(FormatField(pRow.Item(CourtEventsDetailFile.DefendantAttorneyName), 30).Trim & "|") 'Defendant Attorney Name
      oStr.Append(FormatField(pRow.Item(CourtEventsDetailFile.Division), 30).Trim & "|") 'Division
      oStr.Append(Chr(10))

      msRecord = oStr.ToString
      WriteRecord(True)

    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "ExportCCISFinancialDetailFile"
  ''' <summary>
  ''' Writes one financial line keyed by case and charge sequence. The four totals and the lien
  ''' amount use the currency pattern at width 15.
  ''' </summary>
  Protected Function ExportCCISFinancialDetailFile(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As StringBuilder = New StringBuilder
    Try
      oStr.Append(FormatField(pRow.Item(FinancialDetailFile.RecordType), 2).Trim & "|")
      oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
      oStr.Append(FormatField(pRow.Item(FinancialDetailFile.CountyCode), 2).Trim & "|") 'County No.
      oStr.Append(FormatField(pRow.Item(FinancialDetailFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
      oStr.Append(FormatField(pRow.Item(FinancialDetailFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
      oStr.Append(FormatField(pRow.Item(FinancialDetailFile.ChargeSequenceNumber), 15).Trim & "|") 'Charge Seq No.
      ' A Decimal 1234567.891 is rounded by the pattern to "$1,234,567.89", 13 characters, and
      ' fits. One billion gives "$1,000,000,000.00", which the 15-character cut shortens to
      ' "$1,000,000,000.".
      oStr.Append(FormatField(pRow.Item(FinancialDetailFile.TotalAmountDue), 15, "L", " ", "$###,###,##0.00").Trim & "|") 'total amount due
      oStr.Append(FormatField(pRow.Item(FinancialDetailFile.TotalAmountPaid), 15, "L", " ", "$###,###,##0.00").Trim & "|") 'total amount paid
      oStr.Append(FormatField(pRow.Item(FinancialDetailFile.TotalRestitutionDue), 15, "L", " ", "$###,###,##0.00").Trim & "|") 'total restitution due
      oStr.Append(FormatField(pRow.Item(FinancialDetailFile.TotalTestitutionPaid), 15, "L", " ", "$###,###,##0.00").Trim & "|") 'total restitution paid
      oStr.Append(FormatField(pRow.Item(FinancialDetailFile.LastPaymentDate), 10).Trim & "|") 'last payment date
      oStr.Append(FormatField(pRow.Item(FinancialDetailFile.AttorneyLienAssessmentAmount), 15, "L", " ", "$###,###,##0.00").Trim & "|") 'attorney lien assessment amount
      oStr.Append(Chr(10))

      msRecord = oStr.ToString
      WriteRecord(True)

    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "ExportCCISProgressDocketDetailFile"
  ''' <summary>
  ''' Writes one progress docket line. Docket text and county info are the widest fields at 255
  ''' characters each; anything longer is cut after 255.
  ''' </summary>
  Protected Function ExportCCISProgressDocketDetailFile(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As StringBuilder = New StringBuilder
    Try
      oStr.Append(FormatField(pRow.Item(CaseProgressDocket.RecordType), 2).Trim & "|")
      oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
      oStr.Append(FormatField(pRow.Item(CaseProgressDocket.CountyCode), 2).Trim & "|") 'County No.
      oStr.Append(FormatField(pRow.Item(CaseProgressDocket.ApplicationSystemID), 2).Trim & "|") 'Application System ID
      oStr.Append(FormatField(pRow.Item(CaseProgressDocket.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
      oStr.Append(FormatField(pRow.Item(CaseProgressDocket.DocketIdentifier), 14).Trim & "|") 'Docket Identifier
      oStr.Append(FormatField(pRow.Item(CaseProgressDocket.DocketActionDate), 10).Trim & "|") 'Docket Action Date
      oStr.Append(FormatField(pRow.Item(CaseProgressDocket.DocketCode), 10).Trim & "|") 'Docket Code
      oStr.Append(FormatField(pRow.Item(CaseProgressDocket.DocketText), 255).Trim & "|") 'Docket Text
      oStr.Append(FormatField(pRow.Item(CaseProgressDocket.CountyInfo), 255).Trim & "|") 'County Info
      oStr.Append(FormatField(pRow.Item(CaseProgressDocket.SystemEntryDate), 10).Trim & "|") 'System Entry Date
      oStr.Append(FormatField(pRow.Item(CaseProgressDocket.NonActivityFlag), 2).Trim & "|") 'Non Activity Flag
      oStr.Append(FormatField(pRow.Item(CaseProgressDocket.DocketSecurity), 1).Trim & "|") 'Docket Security
      oStr.Append(FormatField(pRow.Item(CaseProgressDocket.PageCount), 5).Trim & "|") 'Page Count
      oStr.Append(FormatField(pRow.Item(CaseProgressDocket.LocalSequenceNumber), 5).Trim & "|") 'Local Sequence Number
      oStr.Append(Chr(10))

      msRecord = oStr.ToString
      WriteRecord(True)

    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "ExportCCISCaseNameTypeFile"
  ''' <summary>
  ''' Writes the short name-type line: the case identity, the person identification number and the
  ''' name type. Unlike ExportCCISCaseNameFileRecord, it writes even when the name type is blank.
  ''' </summary>
  Protected Function ExportCCISCaseNameTypeFile(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As StringBuilder = New StringBuilder
    Try
      oStr.Append(FormatField(pRow.Item(NameTypeFile.RecordType), 2).Trim & "|")
      oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
      oStr.Append(FormatField(pRow.Item(NameTypeFile.CountyCode), 2).Trim & "|") 'County No.
      oStr.Append(FormatField(pRow.Item(NameTypeFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
      oStr.Append(FormatField(pRow.Item(NameTypeFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
      oStr.Append(FormatField(pRow.Item(NameTypeFile.PersonalIdentificationNumber), 15).Trim & "|") 'Person Id No
      oStr.Append(FormatField(pRow.Item(NameTypeFile.NameType), 4).Trim & "|") 'Name Type
      oStr.Append(Chr(10)) 'Line Feed

      msRecord = oStr.ToString
      WriteRecord(True)

    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "ExportCCISCaseReopenHistoryFile"
  ''' <summary>
  ''' Writes one reopen history line with the reopen date, reason and reopen close date for the
  ''' case.
  ''' </summary>
  Protected Function ExportCCISCaseReopenHistoryFile(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As StringBuilder = New StringBuilder
    Try
      oStr.Append(FormatField(pRow.Item(ReopenDateHistory.RecordType), 2).Trim & "|")
      oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
      oStr.Append(FormatField(pRow.Item(ReopenDateHistory.CountyCode), 2).Trim & "|") 'County No.
      oStr.Append(FormatField(pRow.Item(ReopenDateHistory.ApplicationSystemID), 2).Trim & "|") 'Application System ID
      oStr.Append(FormatField(pRow.Item(ReopenDateHistory.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
      oStr.Append(FormatField(pRow.Item(ReopenDateHistory.ReopenDate), 10).Trim & "|") 'Reopen date
      oStr.Append(FormatField(pRow.Item(ReopenDateHistory.ReopenReason), 1).Trim & "|") 'Reopen Reason
      oStr.Append(FormatField(pRow.Item(ReopenDateHistory.ReopenCloseDate), 10).Trim & "|") 'Reopen close date
      oStr.Append(Chr(10))

      msRecord = oStr.ToString
      WriteRecord(True)

    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "ExportCCISAttorneyCrossReferenceFile"
  ''' <summary>
  ''' Writes one attorney cross-reference line linking a client PIN on the case to an attorney's bar
  ''' number and type, with appointment and withdrawal dates.
  ''' </summary>
  Protected Function ExportCCISAttorneyCrossReferenceFile(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As StringBuilder = New StringBuilder
    Try
      oStr.Append(FormatField(pRow.Item(AttorneyCrossReference.RecordType), 2).Trim & "|")
      oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
      oStr.Append(FormatField(pRow.Item(AttorneyCrossReference.CountyCode), 2).Trim & "|") 'County No.
      oStr.Append(FormatField(pRow.Item(AttorneyCrossReference.ApplicationSystemID), 2).Trim & "|") 'Application System ID
      oStr.Append(FormatField(pRow.Item(AttorneyCrossReference.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
      oStr.Append(FormatField(pRow.Item(AttorneyCrossReference.ClientPin), 15).Trim & "|") 'Client Pin
      oStr.Append(FormatField(pRow.Item(AttorneyCrossReference.FloridaBarNumber), 8).Trim & "|") 'FL Bar Number
      oStr.Append(FormatField(pRow.Item(AttorneyCrossReference.AttorneyType), 2).Trim & "|") 'Attorney Type
      oStr.Append(FormatField(pRow.Item(AttorneyCrossReference.AppointmentDate), 10).Trim & "|") 'Appointment Date
      oStr.Append(FormatField(pRow.Item(AttorneyCrossReference.AppointingJudge), 30).Trim & "|") 'Appointing Judge
      oStr.Append(FormatField(pRow.Item(AttorneyCrossReference.WithdrawalDate), 10).Trim & "|") 'Withdrawal Date
      oStr.Append(Chr(10))

      msRecord = oStr.ToString
      WriteRecord(True)

    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "ExportCCISParcelFile"
  ''' <summary>
  ''' Writes one parcel line tying a parcel ID to the case, with its clerk file date, disposition
  ''' date and disposition type.
  ''' </summary>
  Protected Function ExportCCISParcelFile(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As StringBuilder = New StringBuilder
    Try
      oStr.Append(FormatField(pRow.Item(ParcelFile.RecordType), 2).Trim & "|")
      oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
      oStr.Append(FormatField(pRow.Item(ParcelFile.CountyCode), 2).Trim & "|") 'County No.
      oStr.Append(FormatField(pRow.Item(ParcelFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
      oStr.Append(FormatField(pRow.Item(ParcelFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
      oStr.Append(FormatField(pRow.Item(ParcelFile.ParcelID), 20).Trim & "|") 'Parcel Id
      oStr.Append(FormatField(pRow.Item(ParcelFile.ClerkFileDate), 10).Trim & "|") 'Clerk file date
      oStr.Append(FormatField(pRow.Item(ParcelFile.DispositionDate), 10).Trim & "|") 'Disposition Date
      oStr.Append(FormatField(pRow.Item(ParcelFile.SRSDispositionType), 2).Trim & "|") 'SRS Disposition Type
      oStr.Append(Chr(10))

      msRecord = oStr.ToString
      WriteRecord(True)

    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "ExportCCISChargesDetailFile"
  ''' <summary>
  ''' Writes one charge line of 31 fields in ChargesDetailFile order, from RecordType to
  ''' CourtChargeDegree, with the update letter in place of the UpdateType column. The statute
  ''' descriptions allow 60 characters each.
  ''' </summary>
  Protected Function ExportCCISChargesDetailFile(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As StringBuilder = New StringBuilder
    Try
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.RecordType), 2).Trim & "|")
      oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.CountyCode), 2).Trim & "|") 'County No.
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.ChargeSequenceNumber), 15).Trim & "|") 'Seq No.
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.InitialStatusDate), 10).Trim & "|") 'Initial Status Date.
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.OffenseDate), 10).Trim & "|") 'Offense Date
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.FLInitialStatuteNumber), 14).Trim & "|") 'Fl Initial statute Number.
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.FLInitialStatuteDescription), 60).Trim & "|") 'FL Initial status desc.
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.ProsecutorAction), 1).Trim & "|") 'Prosecutor action
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.FLProsecutorStatuteNumber), 14).Trim & "|") 'FL Prossecutor statute Number
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.FLProsecutorStatuteDescription), 60).Trim & "|") 'FL Prossecutor status desc.
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.ProsecutorDecisionDate), 10).Trim & "|") 'Prossecutor Decision Date
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.FLCourtStatuteNumber), 14).Trim & "|") 'FL Court Statute Number.
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.FLCourtStatuteDescription), 60).Trim & "|") 'FL Court Status desc.
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.CourtDecisionDate), 10).Trim & "|") 'Court decision date
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.CourtAction), 2).Trim & "|") 'Court action.
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.D6Date), 10).Trim & "|") 'D6 date.
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.TrialType), 1).Trim & "|") 'Trial, jury/nonjury
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.TrafficDispositionCode), 6).Trim & "|") 'Traffic Status code
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.CitationIssued), 10).Trim & "|") 'Citation date
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.CitationNumber), 10).Trim & "|") 'Citation number
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.FinalPlea), 1).Trim & "|") 'Final plea.
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.InitialChargeLevel), 1).Trim & "|") 'Initial charge level
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.InitialChargeDegree), 1).Trim & "|") 'Initial charge degree
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.ProsecutorChargeLevel), 1).Trim & "|") 'Prossecutor charge level
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.ProsecutorChargeDegree), 1).Trim & "|") 'Prossecutor charge degree
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.ProsecutorChargeCount), 4).Trim & "|") 'Prosecutor charge count
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.CourtChargeLevel), 1).Trim & "|") 'Court charge level.
      oStr.Append(FormatField(pRow.Item(ChargesDetailFile.CourtChargeDegree), 1).Trim & "|") 'Court charge degree.
      oStr.Append(Chr(10))

      msRecord = oStr.ToString
      WriteRecord(True)

    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "ExportCCISWarrantsCapiasSummonsFile"
  ''' <summary>
  ''' Writes one warrant, capias or summons line identified by case, charge sequence and warrant
  ''' sequence. ExportReportData queries with a zero source ID when the work item's parent is the
  ''' case itself.
  ''' </summary>
  Protected Function ExportCCISWarrantsCapiasSummonsFile(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As StringBuilder = New StringBuilder
    Try
      oStr.Append(FormatField(pRow.Item(WarrantsCapiasSummonsFile.RecordType), 2).Trim & "|")
      oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
      oStr.Append(FormatField(pRow.Item(WarrantsCapiasSummonsFile.CountyCode), 2).Trim & "|") 'County No.
      oStr.Append(FormatField(pRow.Item(WarrantsCapiasSummonsFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
      oStr.Append(FormatField(pRow.Item(WarrantsCapiasSummonsFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
      oStr.Append(FormatField(pRow.Item(WarrantsCapiasSummonsFile.ChargeSequenceNumber), 15).Trim & "|") 'Seq No
      oStr.Append(FormatField(pRow.Item(WarrantsCapiasSummonsFile.WarrantSequenceNumber), 15).Trim & "|") 'warrant no
      oStr.Append(FormatField(pRow.Item(WarrantsCapiasSummonsFile.ActionOrdered), 20).Trim & "|") 'action ordered
      oStr.Append(FormatField(pRow.Item(WarrantsCapiasSummonsFile.IssuingJudge), 30).Trim & "|") 'issuing judge
      oStr.Append(FormatField(pRow.Item(WarrantsCapiasSummonsFile.IssueDate), 10).Trim & "|") 'issue date
      oStr.Append(FormatField(pRow.Item(WarrantsCapiasSummonsFile.ExecutionDate), 10).Trim & "|") 'execution date
      oStr.Append(FormatField(pRow.Item(WarrantsCapiasSummonsFile.ExecutionStatus), 1).Trim & "|") 'execution status
      oStr.Append(FormatField(pRow.Item(WarrantsCapiasSummonsFile.Division), 30).Trim & "|") 'Division
      oStr.Append(Chr(10))

      msRecord = oStr.ToString
      WriteRecord(True)

    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "ExportCCISSentenceDetailFile"
  ''' <summary>
  ''' Expands one sentence row into one line per sentence component, always in the same order:
  ''' minimum-only confinement, maximum confinement, life or death without a maximum, probation,
  ''' community control, suspended confinement, license restricted, license suspended, credit time
  ''' served, money imposed, then drug trafficking term. Each line takes the next iSentenceCount
  ''' value, starting at 1, and a six-character term of two digits each for years, months and days,
  ''' or LIFE or DEATH. A row with no non-zero term, no money and no life or death code writes
  ''' nothing.
  ''' </summary>
  Protected Function ExportCCISSentenceDetailFile(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As StringBuilder = Nothing
    Dim ConfinementType As String = String.Empty
    Dim CCISLifeDeathTest As String = String.Empty
    Dim FLPDCode As String = String.Empty
    Dim CCISSentenceCCISCode As String = String.Empty
    Dim iSentenceCount As Integer = 0

    ' Every duration column is read with Convert.ToInt16, so a NULL duration throws
    ' InvalidCastException, and ExportData then reports the item.
    Try

      'DOT CODE
      ' The three-character cut leaves only "LIF" or "DEA" from a longer code. A value of two
      ' characters or fewer never matches.
      CCISLifeDeathTest = FormatField(pRow.Item(SentenceDetailFile.MinConfinementCode), 3).Trim
      'SENTENCING CODE
      FLPDCode = FormatField(pRow.Item(SentenceDetailFile.MaxConfinementCode), 3).Trim
      'IF LIFE OR DEATH SENTENCE
      If CCISLifeDeathTest = "LIF" OrElse FLPDCode = "LIF" Then
        ' LIF in either column wins over DEA in the other, because the LIFE test comes first.
        CCISSentenceCCISCode = "LIFE"
      ElseIf CCISLifeDeathTest = "DEA" OrElse FLPDCode = "DEA" Then
        CCISSentenceCCISCode = "DEATH"
      End If

      'See the CCIS 3.0 User's Guide for the CCIS Code Table.
      '3. Court
      '3.1 Sentence Code - The valid values that go here are listed in the CCIS Code Table page 84 in the CCIS User Guide. This field is required and must contain one of the valid values listed in the CCIS Code Table.

      'Min Confinement
      If (Convert.ToInt16(pRow.Item(SentenceDetailFile.MinConfinementYears)) <> 0 Or Convert.ToInt16(pRow.Item(SentenceDetailFile.MinConfinementMonths)) <> 0 Or Convert.ToInt16(pRow.Item(SentenceDetailFile.MinConfinementDays)) <> 0) And _
         Convert.ToInt16(pRow.Item(SentenceDetailFile.MaxConfinementYears)) = 0 And Convert.ToInt16(pRow.Item(SentenceDetailFile.MaxConfinementMonths)) = 0 And Convert.ToInt16(pRow.Item(SentenceDetailFile.MaxConfinementDays)) = 0 Then


        ' Reached only when at least one minimum duration is set and every maximum duration is
        ' zero. Because of that, this block and the maximum block below never both write for one
        ' row. Confinement lines leave the confinement type blank.
        ConfinementType = ""
        iSentenceCount += 1
        ' A LIFE or DEATH code is kept; otherwise the minimum term replaces it. For example, 0
        ' years, 18 months and 0 days gives "001800".
        If CCISSentenceCCISCode <> "LIFE" And CCISSentenceCCISCode <> "DEATH" Then
          'Sentence Term
          CCISSentenceCCISCode = FormatField(pRow.Item(SentenceDetailFile.MinConfinementYears), 2, "L", "0") & FormatField(pRow.Item(SentenceDetailFile.MinConfinementMonths), 2, "L", "0") & FormatField(pRow.Item(SentenceDetailFile.MinConfinementDays), 2, "L", "0")
        End If

        oStr = New StringBuilder
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.RecordType), 2).Trim & "|")
        oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CountyCode), 2).Trim & "|") 'County No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CourtSequenceNumber), 15).Trim & "|") 'Defendent Sent.such.
        ' The sequence field carries the running line count for this row rather than any sequence
        ' column from the row.
        oStr.Append(FormatField(iSentenceCount.ToString, 15).Trim & "|") 'initial seq. number.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceStatus), 1).Trim & "|") 'Sentence Status.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceImposedDate), 10).Trim & "|") 'Sent. imposed date.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceEffectiveDate), 10).Trim & "|") 'Sent. effective date.
        oStr.Append(FormatField(ConfinementType, 2).Trim & "|") 'Confinement type.
        oStr.Append(FormatField(CCISSentenceCCISCode, 6).Trim & "|") 'Minimum confinement
        ' Confinement lines put the row's ConfinementTypeCode in this one-character field. The
        ' probation, community control, suspended, license, credit and money lines put a fixed N
        ' here instead.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.ConfinementTypeCode), 1).Trim & "|") 'Max confinement
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.JudgeName), 30).Trim & "|") 'Judge Name
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.Division), 30).Trim & "|") 'Division
        oStr.Append(Chr(10))

        msRecord = oStr.ToString
        WriteRecord(True)
        ' Each block builds a fresh StringBuilder and drops it afterwards, so no line text carries
        ' over to the next. CCISSentenceCCISCode, however, does carry over between blocks.
        oStr = Nothing
      End If

      'Max Confinement
      If Convert.ToInt16(pRow.Item(SentenceDetailFile.MaxConfinementYears)) <> 0 Or Convert.ToInt16(pRow.Item(SentenceDetailFile.MaxConfinementMonths)) <> 0 Or Convert.ToInt16(pRow.Item(SentenceDetailFile.MaxConfinementDays)) <> 0 Then


        ' Any non-zero maximum duration writes this line, whatever the minimum columns hold. For
        ' example, 5 years, 0 months and 0 days gives the term "050000".
        ConfinementType = ""
        iSentenceCount += 1
        If CCISSentenceCCISCode <> "LIFE" And CCISSentenceCCISCode <> "DEATH" Then
          'Sentence Term
          CCISSentenceCCISCode = FormatField(pRow.Item(SentenceDetailFile.MaxConfinementYears), 2, "L", "0") & FormatField(pRow.Item(SentenceDetailFile.MaxConfinementMonths), 2, "L", "0") & FormatField(pRow.Item(SentenceDetailFile.MaxConfinementDays), 2, "L", "0")
        End If

        oStr = New StringBuilder
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.RecordType), 2).Trim & "|")
        oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CountyCode), 2).Trim & "|") 'County No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CourtSequenceNumber), 15).Trim & "|") 'Defendent Sent.such.
        oStr.Append(FormatField(iSentenceCount.ToString, 15).Trim & "|") 'initial seq. number.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceStatus), 1).Trim & "|") 'Sentence Status.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceImposedDate), 10).Trim & "|") 'Sent. imposed date.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceEffectiveDate), 10).Trim & "|") 'Sent. effective date.
        oStr.Append(FormatField(ConfinementType, 2).Trim & "|") 'Confinement type.
        oStr.Append(FormatField(CCISSentenceCCISCode, 6).Trim & "|") 'Minimum confinement
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.ConfinementTypeCode), 1).Trim & "|") 'Max confinement
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.JudgeName), 30).Trim & "|") 'Judge Name
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.Division), 30).Trim & "|") 'Division
        oStr.Append(Chr(10))

        msRecord = oStr.ToString
        WriteRecord(True)
        oStr = Nothing
      End If

      'Life or Death sentence without max confinement time

            If Convert.ToInt16(pRow.Item(SentenceDetailFile.MaxConfinementYears)) = 0 AndAlso Convert.ToInt16(pRow.Item(SentenceDetailFile.MaxConfinementMonths)) = 0 AndAlso Convert.ToInt16(pRow.Item(SentenceDetailFile.MaxConfinementDays)) = 0 Then
                ' Writes a line for a life or death sentence that has no maximum term, which the
                ' maximum block would not cover. If a minimum term was also set, the code is still
                ' LIFE or DEATH here, because the minimum block keeps that code.
                If CCISSentenceCCISCode = "LIFE" OrElse CCISSentenceCCISCode = "DEATH" Then


                    ConfinementType = ""
                    iSentenceCount += 1

                    oStr = New StringBuilder
                    oStr.Append(FormatField(pRow.Item(SentenceDetailFile.RecordType), 2).Trim & "|")
                    oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
                    oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CountyCode), 2).Trim & "|") 'County No.
                    oStr.Append(FormatField(pRow.Item(SentenceDetailFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
                    oStr.Append(FormatField(pRow.Item(SentenceDetailFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
                    oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CourtSequenceNumber), 15).Trim & "|") 'Defendent Sent.such.
                    oStr.Append(FormatField(iSentenceCount.ToString, 15).Trim & "|") 'initial seq. number.
                    oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceStatus), 1).Trim & "|") 'Sentence Status.
                    oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceImposedDate), 10).Trim & "|") 'Sent. imposed date.
                    oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceEffectiveDate), 10).Trim & "|") 'Sent. effective date.
                    oStr.Append(FormatField(ConfinementType, 2).Trim & "|") 'Confinement type.
                    oStr.Append(FormatField(CCISSentenceCCISCode, 6).Trim & "|") 'Minimum confinement
                    oStr.Append(FormatField(pRow.Item(SentenceDetailFile.ConfinementTypeCode), 1).Trim & "|") 'Max confinement
                    oStr.Append(FormatField(pRow.Item(SentenceDetailFile.JudgeName), 30).Trim & "|") 'Judge Name
                    oStr.Append(FormatField(pRow.Item(SentenceDetailFile.Division), 30).Trim & "|") 'Division
                    oStr.Append(Chr(10))

                    msRecord = oStr.ToString
                    WriteRecord(True)
                    oStr = Nothing
                End If
            End If

            'Probation Length
            If Convert.ToInt16(pRow.Item(SentenceDetailFile.ProbationLengthYears)) <> 0 Or Convert.ToInt16(pRow.Item(SentenceDetailFile.ProbationLengthMonths)) <> 0 Or Convert.ToInt16(pRow.Item(SentenceDetailFile.ProbationLengthDays)) <> 0 Then

                ' Probation lines use confinement type 01. A LIFE or DEATH code from earlier is
                ' kept, so LIFE with 3 years of probation writes LIFE rather than "030000";
                ' otherwise the probation term replaces the code.
                ConfinementType = "01"
        iSentenceCount += 1
        If CCISSentenceCCISCode <> "LIFE" And CCISSentenceCCISCode <> "DEATH" Then
          'Sentence Term
          CCISSentenceCCISCode = FormatField(pRow.Item(SentenceDetailFile.ProbationLengthYears), 2, "L", "0") & FormatField(pRow.Item(SentenceDetailFile.ProbationLengthMonths), 2, "L", "0") & FormatField(pRow.Item(SentenceDetailFile.ProbationLengthDays), 2, "L", "0")
        End If

        oStr = New StringBuilder
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.RecordType), 2).Trim & "|")
        oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CountyCode), 2).Trim & "|") 'County No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CourtSequenceNumber), 15).Trim & "|") 'Defendent Sent.such.
        oStr.Append(FormatField(iSentenceCount.ToString, 15).Trim & "|") 'initial seq. number.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceStatus), 1).Trim & "|") 'Sentence Status.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceImposedDate), 10).Trim & "|") 'Sent. imposed date.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceEffectiveDate), 10).Trim & "|") 'Sent. effective date.
        oStr.Append(FormatField(ConfinementType, 2).Trim & "|") 'Confinement type.
        oStr.Append(FormatField(CCISSentenceCCISCode, 6).Trim & "|") 'Minimum confinement
        oStr.Append(FormatField("N", 1).Trim & "|") '"Y" only if Prisoner program.  Else "N"
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.JudgeName), 30).Trim & "|") 'Judge Name
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.Division), 30).Trim & "|") 'Division
        oStr.Append(Chr(10))

        msRecord = oStr.ToString
        WriteRecord(True)
        oStr = Nothing
      End If

      'Community Control
      If Convert.ToInt16(pRow.Item(SentenceDetailFile.CommunityControlYears)) <> 0 Or Convert.ToInt16(pRow.Item(SentenceDetailFile.CommunityControlMonths)) <> 0 Or Convert.ToInt16(pRow.Item(SentenceDetailFile.CommunityControlDays)) <> 0 Then
        ' Community control lines use type 02 and always take their own term, so from this block
        ' on any LIFE or DEATH code is replaced. For example, 2 years and 6 months gives "020600".
        ConfinementType = "02"
        iSentenceCount += 1
        CCISSentenceCCISCode = FormatField(pRow.Item(SentenceDetailFile.CommunityControlYears), 2, "L", "0") & FormatField(pRow.Item(SentenceDetailFile.CommunityControlMonths), 2, "L", "0") & FormatField(pRow.Item(SentenceDetailFile.CommunityControlDays), 2, "L", "0")

        oStr = New StringBuilder
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.RecordType), 2).Trim & "|")
        oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CountyCode), 2).Trim & "|") 'County No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CourtSequenceNumber), 15).Trim & "|") 'Defendent Sent.such.
        oStr.Append(FormatField(iSentenceCount.ToString, 15).Trim & "|") 'initial seq. number.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceStatus), 1).Trim & "|") 'Sentence Status.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceImposedDate), 10).Trim & "|") 'Sent. imposed date.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceEffectiveDate), 10).Trim & "|") 'Sent. effective date.
        oStr.Append(FormatField(ConfinementType, 2).Trim & "|") 'Confinement type.
        oStr.Append(FormatField(CCISSentenceCCISCode, 6).Trim & "|") 'Minimum confinement
        oStr.Append(FormatField("N", 1).Trim & "|") '"Y" only if Prisoner program.  Else "N"
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.JudgeName), 30).Trim & "|") 'Judge Name
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.Division), 30).Trim & "|") 'Division
        oStr.Append(Chr(10))

        msRecord = oStr.ToString
        WriteRecord(True)
        oStr = Nothing
      End If

      'Suspended Confinement
      If Convert.ToInt16(pRow.Item(SentenceDetailFile.SuspendConfinementYears)) <> 0 Or Convert.ToInt16(pRow.Item(SentenceDetailFile.SuspendConfinementMonths)) <> 0 Or Convert.ToInt16(pRow.Item(SentenceDetailFile.SuspendConfinementDays)) <> 0 Then
        ' Suspended confinement lines use type 25, with the suspended years, months and days as
        ' the term.
        ConfinementType = "25"
        iSentenceCount += 1
        CCISSentenceCCISCode = FormatField(pRow.Item(SentenceDetailFile.SuspendConfinementYears), 2, "L", "0") & FormatField(pRow.Item(SentenceDetailFile.SuspendConfinementMonths), 2, "L", "0") & FormatField(pRow.Item(SentenceDetailFile.SuspendConfinementDays), 2, "L", "0")

        oStr = New StringBuilder
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.RecordType), 2).Trim & "|")
        oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CountyCode), 2).Trim & "|") 'County No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CourtSequenceNumber), 15).Trim & "|") 'Defendent Sent.such.
        oStr.Append(FormatField(iSentenceCount.ToString, 15).Trim & "|") 'initial seq. number.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceStatus), 1).Trim & "|") 'Sentence Status.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceImposedDate), 10).Trim & "|") 'Sent. imposed date.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceEffectiveDate), 10).Trim & "|") 'Sent. effective date.
        oStr.Append(FormatField(ConfinementType, 2).Trim & "|") 'Confinement type.
        oStr.Append(FormatField(CCISSentenceCCISCode, 6).Trim & "|") 'Minimum confinement
        oStr.Append(FormatField("N", 1).Trim & "|") '"Y" only if Prisoner program.  Else "N"
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.JudgeName), 30).Trim & "|") 'Judge Name
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.Division), 30).Trim & "|") 'Division
        oStr.Append(Chr(10))

        msRecord = oStr.ToString
        WriteRecord(True)
        oStr = Nothing
      End If

      'License Restricted
      If Convert.ToInt16(pRow.Item(SentenceDetailFile.LicenseRestrictedYears)) <> 0 Or Convert.ToInt16(pRow.Item(SentenceDetailFile.LicenseRestrictedMonths)) <> 0 Or Convert.ToInt16(pRow.Item(SentenceDetailFile.LicenseRestrictedDays)) <> 0 Then
        ' License restricted lines and the license suspended lines that follow both use type 26,
        ' so the two differ only by their term.
        ConfinementType = "26"
        iSentenceCount += 1
        CCISSentenceCCISCode = FormatField(pRow.Item(SentenceDetailFile.LicenseRestrictedYears), 2, "L", "0") & FormatField(pRow.Item(SentenceDetailFile.LicenseRestrictedMonths), 2, "L", "0") & FormatField(pRow.Item(SentenceDetailFile.LicenseRestrictedDays), 2, "L", "0")

        oStr = New StringBuilder
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.RecordType), 2).Trim & "|")
        oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CountyCode), 2).Trim & "|") 'County No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CourtSequenceNumber), 15).Trim & "|") 'Defendent Sent.such.
        oStr.Append(FormatField(iSentenceCount.ToString, 15).Trim & "|") 'initial seq. number.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceStatus), 1).Trim & "|") 'Sentence Status.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceImposedDate), 10).Trim & "|") 'Sent. imposed date.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceEffectiveDate), 10).Trim & "|") 'Sent. effective date.
        oStr.Append(FormatField(ConfinementType, 2).Trim & "|") 'Confinement type.
        oStr.Append(FormatField(CCISSentenceCCISCode, 6).Trim & "|") 'Minimum confinement
        oStr.Append(FormatField("N", 1).Trim & "|") '"Y" only if Prisoner program.  Else "N"
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.JudgeName), 30).Trim & "|") 'Judge Name
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.Division), 30).Trim & "|") 'Division
        oStr.Append(Chr(10))

        msRecord = oStr.ToString
        WriteRecord(True)
        oStr = Nothing
      End If

      'License Suspended
      If Convert.ToInt16(pRow.Item(SentenceDetailFile.LicenseSuspendedYears)) <> 0 Or Convert.ToInt16(pRow.Item(SentenceDetailFile.LicenseSuspendedMonths)) <> 0 Or Convert.ToInt16(pRow.Item(SentenceDetailFile.LicenseSuspendedDays)) <> 0 Then
        ConfinementType = "26"
        iSentenceCount += 1
        CCISSentenceCCISCode = FormatField(pRow.Item(SentenceDetailFile.LicenseSuspendedYears), 2, "L", "0") & FormatField(pRow.Item(SentenceDetailFile.LicenseSuspendedMonths), 2, "L", "0") & FormatField(pRow.Item(SentenceDetailFile.LicenseSuspendedDays), 2, "L", "0")

        oStr = New StringBuilder
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.RecordType), 2).Trim & "|")
        oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CountyCode), 2).Trim & "|") 'County No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CourtSequenceNumber), 15).Trim & "|") 'Defendent Sent.such.
        oStr.Append(FormatField(iSentenceCount.ToString, 15).Trim & "|") 'initial seq. number.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceStatus), 1).Trim & "|") 'Sentence Status.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceImposedDate), 10).Trim & "|") 'Sent. imposed date.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceEffectiveDate), 10).Trim & "|") 'Sent. effective date.
        oStr.Append(FormatField(ConfinementType, 2).Trim & "|") 'Confinement type.
        oStr.Append(FormatField(CCISSentenceCCISCode, 6).Trim & "|") 'Minimum confinement
        oStr.Append(FormatField("N", 1).Trim & "|") '"Y" only if Prisoner program.  Else "N"
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.JudgeName), 30).Trim & "|") 'Judge Name
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.Division), 30).Trim & "|") 'Division
        oStr.Append(Chr(10))

        msRecord = oStr.ToString
        WriteRecord(True)
        oStr = Nothing
      End If

      'Credit Time Served
      If Convert.ToInt16(pRow.Item(SentenceDetailFile.CreditTimeServedYears)) <> 0 Or Convert.ToInt16(pRow.Item(SentenceDetailFile.CreditTimeServedMonths)) <> 0 Or Convert.ToInt16(pRow.Item(SentenceDetailFile.CreditTimeServedDays)) <> 0 Then
        ' Credit time served lines use type 27, with the credited years, months and days as the
        ' term.
        ConfinementType = "27"
        iSentenceCount += 1
        CCISSentenceCCISCode = FormatField(pRow.Item(SentenceDetailFile.CreditTimeServedYears), 2, "L", "0") & FormatField(pRow.Item(SentenceDetailFile.CreditTimeServedMonths), 2, "L", "0") & FormatField(pRow.Item(SentenceDetailFile.CreditTimeServedDays), 2, "L", "0")

        oStr = New StringBuilder
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.RecordType), 2).Trim & "|")
        oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CountyCode), 2).Trim & "|") 'County No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CourtSequenceNumber), 15).Trim & "|") 'Defendent Sent.such.
        oStr.Append(FormatField(iSentenceCount.ToString, 15).Trim & "|") 'initial seq. number.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceStatus), 1).Trim & "|") 'Sentence Status.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceImposedDate), 10).Trim & "|") 'Sent. imposed date.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceEffectiveDate), 10).Trim & "|") 'Sent. effective date.
        oStr.Append(FormatField(ConfinementType, 2).Trim & "|") 'Confinement type.
        oStr.Append(FormatField(CCISSentenceCCISCode, 6).Trim & "|") 'Minimum confinement
        oStr.Append(FormatField("N", 1).Trim & "|") '"Y" only if Prisoner program.  Else "N"
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.JudgeName), 30).Trim & "|") 'Judge Name
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.Division), 30).Trim & "|") 'Division
        oStr.Append(Chr(10))

        msRecord = oStr.ToString
        WriteRecord(True)
        oStr = Nothing
      End If

      'Money Imposed
      If pRow.Table.Columns.Count > SentenceDetailFile.MoneyImposed AndAlso CDec(pRow.Item(SentenceDetailFile.MoneyImposed)) > 0 Then
        ' Runs only when the result has a MoneyImposed column, meaning more than 48 columns, and
        ' the amount is above zero; CDec throws on a NULL amount. The line has type 28 and an
        ' empty term, since money has no duration, so a fine of 150.00 leaves the code field
        ' empty.
        ConfinementType = "28"
        iSentenceCount += 1
        CCISSentenceCCISCode = ""

        oStr = New StringBuilder
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.RecordType), 2).Trim & "|")
        oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CountyCode), 2).Trim & "|") 'County No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CourtSequenceNumber), 15).Trim & "|") 'Defendent Sent.such.
        oStr.Append(FormatField(iSentenceCount.ToString, 15).Trim & "|") 'initial seq. number.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceStatus), 1).Trim & "|") 'Sentence Status.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceImposedDate), 10).Trim & "|") 'Sent. imposed date.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceEffectiveDate), 10).Trim & "|") 'Sent. effective date.
        oStr.Append(FormatField(ConfinementType, 2).Trim & "|") 'Confinement type.
        oStr.Append(FormatField(CCISSentenceCCISCode, 6).Trim & "|") 'Minimum confinement
        oStr.Append(FormatField("N", 1).Trim & "|") '"Y" only if Prisoner program.  Else "N"
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.JudgeName), 30).Trim & "|") 'Judge Name
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.Division), 30).Trim & "|") 'Division
        oStr.Append(Chr(10))

        msRecord = oStr.ToString
        WriteRecord(True)
        oStr = Nothing
      End If

      'Drug Trafficking Term
      If Convert.ToInt16(pRow.Item(SentenceDetailFile.DrugTraffickingTermYears)) <> 0 Or Convert.ToInt16(pRow.Item(SentenceDetailFile.DrugTraffickingTermMonths)) <> 0 Or Convert.ToInt16(pRow.Item(SentenceDetailFile.DrugTraffickingTermDays)) <> 0 Then
        ' Drug trafficking lines come last. Like the confinement lines, they leave the type blank
        ' and put the row's ConfinementTypeCode after the term.
        ConfinementType = ""
        iSentenceCount += 1
        CCISSentenceCCISCode = FormatField(pRow.Item(SentenceDetailFile.DrugTraffickingTermYears), 2, "L", "0") & FormatField(pRow.Item(SentenceDetailFile.DrugTraffickingTermMonths), 2, "L", "0") & FormatField(pRow.Item(SentenceDetailFile.DrugTraffickingTermDays), 2, "L", "0")

        oStr = New StringBuilder
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.RecordType), 2).Trim & "|")
        oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CountyCode), 2).Trim & "|") 'County No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.CourtSequenceNumber), 15).Trim & "|") 'Defendent Sent.such.
        oStr.Append(FormatField(iSentenceCount.ToString, 15).Trim & "|") 'initial seq. number.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceStatus), 1).Trim & "|") 'Sentence Status.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceImposedDate), 10).Trim & "|") 'Sent. imposed date.
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.SentenceEffectiveDate), 10).Trim & "|") 'Sent. effective date.
        oStr.Append(FormatField(ConfinementType, 2).Trim & "|") 'Confinement type.
        oStr.Append(FormatField(CCISSentenceCCISCode, 6).Trim & "|") 'Minimum confinement
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.ConfinementTypeCode), 1).Trim & "|") 'Max confinement
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.JudgeName), 30).Trim & "|") 'Judge Name
        oStr.Append(FormatField(pRow.Item(SentenceDetailFile.Division), 30).Trim & "|") 'Division
        oStr.Append(Chr(10))

        msRecord = oStr.ToString
        WriteRecord(True)
        oStr = Nothing
      End If

    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "ExportCCISOBTSAuditFile"
  ''' <summary>
  ''' Writes one OBTS line linking the person, charge sequence, SID and OBTS number for the case.
  ''' </summary>
  Protected Function ExportCCISOBTSAuditFile(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As StringBuilder = New StringBuilder
    Try
      oStr.Append(FormatField(pRow.Item(OBTSFile.RecordType), 2).Trim & "|")
      oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
      oStr.Append(FormatField(pRow.Item(OBTSFile.CountyCode), 2).Trim & "|") 'County No.
      oStr.Append(FormatField(pRow.Item(OBTSFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
      oStr.Append(FormatField(pRow.Item(OBTSFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
      oStr.Append(FormatField(pRow.Item(OBTSFile.PIN), 15).Trim & "|") 'Person Id No
      oStr.Append(FormatField(pRow.Item(OBTSFile.ChargeSequenceNumber), 15).Trim & "|") 'Charge Seq No
      oStr.Append(FormatField(pRow.Item(OBTSFile.SID), 8).Trim & "|") 'SID
      oStr.Append(FormatField(pRow.Item(OBTSFile.OBTSNumber), 10).Trim & "|") 'OBTS
      oStr.Append(Chr(10))

      msRecord = oStr.ToString
      WriteRecord(True)

    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "ExportCCISJudgeHistoryFile"
  ''' <summary>
  ''' Writes one judge history line for a person on the case: judge name and type, assign and
  ''' withdraw dates, and bar ID.
  ''' </summary>
  Protected Function ExportCCISJudgeHistoryFile(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As StringBuilder = New StringBuilder
    Try
      oStr.Append(FormatField(pRow.Item(JudgeHistoryFile.RecordType), 2).Trim & "|")
      oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
      oStr.Append(FormatField(pRow.Item(JudgeHistoryFile.CountyCode), 2).Trim & "|") 'County No.
      oStr.Append(FormatField(pRow.Item(JudgeHistoryFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
      oStr.Append(FormatField(pRow.Item(JudgeHistoryFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
      oStr.Append(FormatField(pRow.Item(JudgeHistoryFile.PIN), 15).Trim & "|") 'Person Id No
      oStr.Append(FormatField(pRow.Item(JudgeHistoryFile.JudgeName), 30).Trim & "|") 'Judge Name
      oStr.Append(FormatField(pRow.Item(JudgeHistoryFile.JudgeType), 2).Trim & "|") 'Judge type
      oStr.Append(FormatField(pRow.Item(JudgeHistoryFile.AssignDate), 10).Trim & "|") 'Assign date
      oStr.Append(FormatField(pRow.Item(JudgeHistoryFile.WithdrawDate), 10).Trim & "|") 'Close date
      oStr.Append(FormatField(pRow.Item(JudgeHistoryFile.FLBarID), 8).Trim & "|") 'FLBar Id
      oStr.Append(Chr(10))

      msRecord = oStr.ToString
      WriteRecord(True)

    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "ExportCCISActionCauseFile"
  ''' <summary>
  ''' Writes one action or cause filing line. ExportReportData fetches its row using the first two
  ''' characters of the record key alongside the source ID.
  ''' </summary>
  Protected Function ExportCCISActionCauseFile(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As StringBuilder = New StringBuilder
    Try
      oStr.Append(FormatField(pRow.Item(ActionCauseFile.RecordType), 2).Trim & "|")
      oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
      oStr.Append(FormatField(pRow.Item(ActionCauseFile.CountyCode), 2).Trim & "|") 'County No.
      oStr.Append(FormatField(pRow.Item(ActionCauseFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
      oStr.Append(FormatField(pRow.Item(ActionCauseFile.UniformCaseNumber), 20).Trim & "|") 'Uniform Case No.
      oStr.Append(FormatField(pRow.Item(ActionCauseFile.FilingID), 15).Trim & "|") 'Filing Id
      oStr.Append(FormatField(pRow.Item(ActionCauseFile.FilingDate), 10).Trim & "|") 'Filing date
      oStr.Append(FormatField(pRow.Item(ActionCauseFile.FilingDescription), 255).Trim & "|") 'Filing desc
      oStr.Append(FormatField(pRow.Item(ActionCauseFile.FilingType), 10).Trim & "|") 'filing type
      oStr.Append(FormatField(pRow.Item(ActionCauseFile.SRSCategory), 3).Trim & "|") 'SRS Category
      oStr.Append(FormatField(pRow.Item(ActionCauseFile.Active), 1).Trim & "|") 'Active
      oStr.Append(FormatField(pRow.Item(ActionCauseFile.Contested), 1).Trim & "|") 'Contested
      oStr.Append(FormatField(pRow.Item(ActionCauseFile.JudgmentDate), 10).Trim & "|") 'JudgementDate
      oStr.Append(Chr(10))
      msRecord = oStr.ToString
      WriteRecord(True)

    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "ExportCCISJudgeFile"
  ''' <summary>
  ''' Writes one judge reference line that is not tied to a case, so it carries no uniform case
  ''' number. The CCIS-formatted judge name follows the plain name.
  ''' </summary>
  Protected Function ExportCCISJudgeFile(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As StringBuilder = New StringBuilder
    Try
      oStr.Append(FormatField(pRow.Item(JudgeFile.RecordType), 2).Trim & "|")
      oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
      oStr.Append(FormatField(pRow.Item(JudgeFile.CountyCode), 2).Trim & "|") 'County No.
      oStr.Append(FormatField(pRow.Item(JudgeFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
      oStr.Append(FormatField(pRow.Item(JudgeFile.JudgeName), 30).Trim & "|") 'judgeName
      oStr.Append(FormatField(pRow.Item(JudgeFile.CCISJudgeNameFormat), 30).Trim & "|") 'Personee Id No
      oStr.Append(FormatField(pRow.Item(JudgeFile.Division), 30).Trim & "|") 'Division
      oStr.Append(FormatField(pRow.Item(JudgeFile.JudgeType), 2).Trim & "|") 'Judge type
      oStr.Append(Chr(10))
      msRecord = oStr.ToString
      WriteRecord(True)

    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "ExportCCISDocketMapFile"
  ''' <summary>
  ''' Writes one docket code mapping line, pairing a local docket code identifier with a standard
  ''' code and description.
  ''' </summary>
  Protected Function ExportCCISDocketMapFile(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As StringBuilder = New StringBuilder
    Try
      oStr.Append(FormatField(pRow.Item(DocketMapFile.RecordType), 2).Trim & "|")
      oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
      oStr.Append(FormatField(pRow.Item(DocketMapFile.CountyCode), 2).Trim & "|") 'County No.
      oStr.Append(FormatField(pRow.Item(DocketMapFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
      oStr.Append(FormatField(pRow.Item(DocketMapFile.DocketCodeIdentifier), 10).Trim & "|") 'Docket code Id
      oStr.Append(FormatField(pRow.Item(DocketMapFile.StandardDocketCode), 3).Trim & "|") 'Std docket code
      oStr.Append(FormatField(pRow.Item(DocketMapFile.StandardDocketDescription), 100).Trim & "|") 'Std docket desc
      oStr.Append(Chr(10))
      msRecord = oStr.ToString
      WriteRecord(True)

    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "ExportCCISCourtEventMapFile"
  ''' <summary>
  ''' Writes one court event mapping line, pairing a local event name with a standard event code and
  ''' description.
  ''' </summary>
  Protected Function ExportCCISCourtEventMapFile(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As StringBuilder = New StringBuilder
    Try
      oStr.Append(FormatField(pRow.Item(EventMapFile.RecordType), 2).Trim & "|")
      oStr.Append(FormatField(GetUpdateType(iUpdateType), 1).Trim & "|")
      oStr.Append(FormatField(pRow.Item(EventMapFile.CountyCode), 2).Trim & "|") 'County No.
      oStr.Append(FormatField(pRow.Item(EventMapFile.ApplicationSystemID), 2).Trim & "|") 'Application System ID
      oStr.Append(FormatField(pRow.Item(EventMapFile.CourtEvent), 40).Trim & "|") 'Court event
      oStr.Append(FormatField(pRow.Item(EventMapFile.StandardCourtEventCode), 3).Trim & "|") 'Std event code
      oStr.Append(FormatField(pRow.Item(EventMapFile.StandardCourtEventDescription), 50).Trim & "|") 'Std event desc
      oStr.Append(Chr(10))
      msRecord = oStr.ToString
      WriteRecord(True)

    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "ClearCCISTable"
  ''' <summary>
  ''' Wraps bCCIS.ClearCCIS; LoadExportReportData calls bCCIS.ClearCCIS directly rather than through
  ''' this method.
  ''' </summary>
  Protected Function ClearCCISTable() As Boolean
    Try
      Return bCCIS.ClearCCIS
    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "ExportCCISAttorneyFile"
  ''' <summary>
  ''' Writes one attorney line in a layout that, unlike the other writers, has no record type,
  ''' update letter, county or application prefix; the bar ID is the first field.
  ''' </summary>
  Protected Function ExportCCISAttorneyFile(ByVal iUpdateType As Integer, ByVal pRow As DataRow) As Boolean
    Dim oStr As StringBuilder = New StringBuilder
    Try
      oStr.Append(FormatField(pRow.Item(StateBarAttorneyFile.FLBarID), 8).Trim & "|") 'FL Bar ID - 8 char
      oStr.Append(FormatField(pRow.Item(StateBarAttorneyFile.AttorneyName), 30).Trim & "|") 'Attorney Name
      oStr.Append(FormatField(pRow.Item(StateBarAttorneyFile.Address1), 30).Trim & "|") 'Address 1
      oStr.Append(FormatField(pRow.Item(StateBarAttorneyFile.Address2), 30).Trim & "|") 'Address 2
      oStr.Append(FormatField(pRow.Item(StateBarAttorneyFile.CityStateZip), 35).Trim & "|") 'City State Zip
      oStr.Append(FormatField(pRow.Item(StateBarAttorneyFile.TypeOfLawyer), 30).Trim & "|") 'Type of Lawyer
      oStr.Append(FormatField(pRow.Item(StateBarAttorneyFile.TelephoneNumber), 13).Trim & "|") 'Phone Number
      oStr.Append(Chr(10))
      msRecord = oStr.ToString
      WriteRecord(True)

    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region
#End Region

#Region "Private Methods"

  ''' <summary>
  ''' Maps enum value 1 (Insert) and 2 (Update) to U, and 3 (Delete) to D. Any other value, such as
  ''' 0, also gives U, so the result is never anything but U or D.
  ''' </summary>
  Private Function GetUpdateType(ByVal iUpdateType As Integer) As String
    Try
      Select Case iUpdateType
        Case CCISUpdateType.Insert
          Return "U"
        Case CCISUpdateType.Update
          Return "U"
        Case CCISUpdateType.Delete
          Return "D"
        Case Else 'This should never happen
          Return "U"
      End Select
    Catch ex As Exception
      Throw
    End Try
  End Function

  ''' <summary>
  ''' Keeps only the digits 0 to 9; for example, "12-34 56" becomes "123456". A Nothing argument
  ''' makes Regex.Replace throw ArgumentNullException.
  ''' </summary>
  Private Function ReformatSSN(ByVal psSSN As String) As String
    '===================================================================================================
    'Remove all non-numeric characters...
    'Effective Date January 19, 2005
    '===================================================================================================
    Try
      Return System.Text.RegularExpressions.Regex.Replace(psSSN, "[^0-9]", "")
    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "Protected Methods"

  Protected Function VerifyRecord(ByVal pRow As DataRow) As Boolean

  End Function

#End Region

#Region "Internal Methods"
#Region "ExportReportData"
  ''' <summary>
  ''' Fetches the source row for one work item and writes it with the report's writer. For most
  ''' reports, a Delete item is looked up with tQueryD and the item's ExportRecord text, and any
  ''' other item with tQuery and SourceTableID. Each data object uses the ConnectionString app
  ''' setting and is disposed by its Using block. Returns True unless an exception escapes;
  ''' ExportData then reports that item.
  ''' </summary>
  Public Function ExportReportData(ByVal sReportCode As String, ByVal sReportType As String, ByVal tCCIS As cCCIS) As Boolean
    Dim iSourceTableID, iParentTableID As Long
    Dim sParentTableName As String = String.Empty
    Dim sExportRecord As String = String.Empty
    Try
      ' Copied to locals because the warrant branch rewrites the two IDs before querying.
      iSourceTableID = tCCIS.SourceTableID
      iParentTableID = tCCIS.ParentTableID
      sParentTableName = tCCIS.ParentTableName
      sExportRecord = tCCIS.ExportRecord
      Select Case sReportType
        Case CCISCaseNameFile
          ' Each branch opens its own data object, so one connection object exists per work item
          ' rather than per report.
          Using oData As New dCCISCaseName(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
            ' Delete items are fetched by their ExportRecord text rather than by ID; what that
            ' text must contain is set by the delete query.
            If tCCIS.UpdateType = cCCIS.CCISUpdateType.Delete Then
              dtExportReport = oData.GetDataTable(tQueryD.QueryText, sExportRecord)
            Else
              dtExportReport = oData.GetDataTable(tQuery.QueryText, iSourceTableID)
            End If
            ' Only the first row is written even when the query returns several, and an empty
            ' result writes nothing for the item.
            If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
              row = dtExportReport.Rows(0)
              ExportCCISCaseNameFileRecord(tCCIS.UpdateType, row)
            End If
          End Using

        ' Case data reverses the usual pattern. Non-delete items use tQuery, while delete items
        ' pick one of the three built-in queries by ExportRecord instead of using tQueryD.
        Case CCISCaseDataFile
          Using oData As New dCCISCaseData(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
            If tCCIS.UpdateType <> cCCIS.CCISUpdateType.Delete Then
              dtExportReport = oData.GetDataTable(tQuery.QueryText, iSourceTableID)
              If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
                row = dtExportReport.Rows(0)
                ExportCCISCaseDataFileRecord(tCCIS.UpdateType, row)
              End If
            Else
              Select Case tCCIS.ExportRecord
                ' An audit delete: SourceTableID is an audit ID, and the case values come from
                ' that audit entry's snapshot.
                Case "tblAuditDelete"
                  dtExportReport = oData.GetAuditDataTable(_getDeletedCaseAuditActionDelete, iSourceTableID)
                  If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
                    row = dtExportReport.Rows(0)
                    ExportCCISDeletedCaseDataFileRecord(tCCIS.UpdateType, row)
                  End If
                ' A case number change: the old numbers from the audit snapshot are exported as a
                ' deleted case.
                Case "tblAuditChangeCaseNbr"
                  dtExportReport = oData.GetAuditDataTable(_getDeletedCaseAuditActionChangeCaseNbr, iSourceTableID)
                  If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
                    row = dtExportReport.Rows(0)
                    ExportCCISDeletedCaseDataFileRecord(tCCIS.UpdateType, row)
                  End If
                ' Any other delete reads the case as it still stands in tblCase, with
                ' SourceTableID as the case ID, through GetDataTable rather than
                ' GetAuditDataTable.
                Case Else
                  dtExportReport = oData.GetDataTable(_getDeletedCaseStatusDeleted, iSourceTableID)
                  If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
                    row = dtExportReport.Rows(0)
                    ExportCCISDeletedCaseDataFileRecord(tCCIS.UpdateType, row)
                  End If
              End Select
            End If

          End Using

        Case CCISCourtEventsDetailFile
          Using oData As New dCCISCourtEvents(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
            If tCCIS.UpdateType = cCCIS.CCISUpdateType.Delete Then
              dtExportReport = oData.GetDataTable(tQueryD.QueryText, sExportRecord)
            Else
              dtExportReport = oData.GetDataTable(tQuery.QueryText, iSourceTableID)
            End If
            If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
              row = dtExportReport.Rows(0)
              ExportCCISCourtEventsDetailFile(tCCIS.UpdateType, row)
            End If
          End Using

        Case CCISFinancialDetailFile
          Using oData As New dCCISFinancialDetail(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
            If tCCIS.UpdateType = cCCIS.CCISUpdateType.Delete Then
              dtExportReport = oData.GetDataTable(tQueryD.QueryText, sExportRecord)
            Else
              dtExportReport = oData.GetDataTable(tQuery.QueryText, iSourceTableID)
            End If
            If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
              row = dtExportReport.Rows(0)
              ExportCCISFinancialDetailFile(tCCIS.UpdateType, row)
            End If
          End Using

        Case CCISProgressDocketDetailFile
          Using oData As New dCCISProgressDocketDetail(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
            If tCCIS.UpdateType = cCCIS.CCISUpdateType.Delete Then
              dtExportReport = oData.GetDataTable(tQueryD.QueryText, sExportRecord)
            Else
              dtExportReport = oData.GetDataTable(tQuery.QueryText, iSourceTableID)
            End If
            If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
              row = dtExportReport.Rows(0)
              ExportCCISProgressDocketDetailFile(tCCIS.UpdateType, row)
            End If
          End Using

        ' Shares the case-name data class with the case name report but uses the name-type writer,
        ' so the two reports fetch alike and differ in layout.
        Case CCISNameTypeFile
          Using oData As New dCCISCaseName(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
            If tCCIS.UpdateType = cCCIS.CCISUpdateType.Delete Then
              dtExportReport = oData.GetDataTable(tQueryD.QueryText, sExportRecord)
            Else
              dtExportReport = oData.GetDataTable(tQuery.QueryText, iSourceTableID)
            End If
            If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
              row = dtExportReport.Rows(0)
              ExportCCISCaseNameTypeFile(tCCIS.UpdateType, row)
            End If
          End Using

        Case CCISReopenDateHistory
          Using oData As New dCCISCaseReopenDateHistory(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
            If tCCIS.UpdateType = cCCIS.CCISUpdateType.Delete Then
              dtExportReport = oData.GetDataTable(tQueryD.QueryText, sExportRecord)
            Else
              dtExportReport = oData.GetDataTable(tQuery.QueryText, iSourceTableID)
            End If
            If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
              row = dtExportReport.Rows(0)
              ExportCCISCaseReopenHistoryFile(tCCIS.UpdateType, row)
            End If
          End Using

        Case CCISAttorneyCrossReferenceFile
          Using oData As New dCCISAttorneyCrossRef(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
            ' An attorney cross-reference delete with an empty ExportRecord falls back to the
            ' regular query by SourceTableID, so it is still written, with update letter D.
            If (tCCIS.UpdateType = cCCIS.CCISUpdateType.Delete) AndAlso sExportRecord <> String.Empty Then
              dtExportReport = oData.GetDataTable(tQueryD.QueryText, sExportRecord)
            Else
              dtExportReport = oData.GetDataTable(tQuery.QueryText, iSourceTableID)
            End If
            If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
              row = dtExportReport.Rows(0)
              ExportCCISAttorneyCrossReferenceFile(tCCIS.UpdateType, row)
            End If
          End Using

        Case CCISParcelFile
          Using oData As New dCCISParcelDetail(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
            If tCCIS.UpdateType = cCCIS.CCISUpdateType.Delete Then
              dtExportReport = oData.GetDataTable(tQueryD.QueryText, sExportRecord)
            Else
              dtExportReport = oData.GetDataTable(tQuery.QueryText, iSourceTableID)
            End If
            If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
              row = dtExportReport.Rows(0)
              ExportCCISParcelFile(tCCIS.UpdateType, row)
            End If
          End Using

        Case CCISChargesDetailFile
          Using oData As New dCCISChargesDetail(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
            If tCCIS.UpdateType = cCCIS.CCISUpdateType.Delete Then
              dtExportReport = oData.GetDataTable(tQueryD.QueryText, sExportRecord)
            Else
              dtExportReport = oData.GetDataTable(tQuery.QueryText, iSourceTableID)
            End If
            If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
              row = dtExportReport.Rows(0)
              ExportCCISChargesDetailFile(tCCIS.UpdateType, row)
            End If
          End Using

        Case CCISWarrantSummonsCapiasDetailFile

          ' When the work item's parent is the case itself, the source ID is the case ID. It moves
          ' to iParentTableID and the source becomes 0; for example, source 5012 under tblCase
          ' queries with (5012, 0).
          If sParentTableName = "tblCase" Then
            iParentTableID = iSourceTableID
            iSourceTableID = 0
          End If
          Using oData As New dCCISWarrantSummonsCapiasDetail(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
            If tCCIS.UpdateType = cCCIS.CCISUpdateType.Delete Then
              ' The delete lookup passes ExportRecord together with the possibly zeroed source ID.
              dtExportReport = oData.GetDataTable(tQueryD.QueryText, sExportRecord, iSourceTableID)
            Else
              dtExportReport = oData.GetDataTable(tQuery.QueryText, iParentTableID, iSourceTableID)
            End If
            If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
              row = dtExportReport.Rows(0)
              ExportCCISWarrantsCapiasSummonsFile(tCCIS.UpdateType, row)
            End If
          End Using

        Case CCISSentenceDetailFile
          Using oData As New dCCISSentenceDetail(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
            ' Sentence rows are always fetched with tQuery by SourceTableID, even for deletes. The
            ' update letter still follows the work item, so a delete writes D lines.
            dtExportReport = oData.GetDataTable(tQuery.QueryText, iSourceTableID)
            If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
              row = dtExportReport.Rows(0)
              ExportCCISSentenceDetailFile(tCCIS.UpdateType, row)
            End If
          End Using

        Case CCISOBTSFile
          Using oData As New dCCISOBTSAudit(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
            If tCCIS.UpdateType = cCCIS.CCISUpdateType.Delete Then
              dtExportReport = oData.GetDataTable(tQueryD.QueryText, sExportRecord)
            Else
              dtExportReport = oData.GetDataTable(tQuery.QueryText, iSourceTableID)
            End If
            If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
              row = dtExportReport.Rows(0)
              ExportCCISOBTSAuditFile(tCCIS.UpdateType, row)
            End If
          End Using

        Case CCISJudgeHistoryFile
          Using oData As New dCCISJudgeHistoryFile(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
            If tCCIS.UpdateType = cCCIS.CCISUpdateType.Delete Then
              dtExportReport = oData.GetDataTable(tQueryD.QueryText, sExportRecord)
            Else
              dtExportReport = oData.GetDataTable(tQuery.QueryText, iSourceTableID)
            End If
            If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
              row = dtExportReport.Rows(0)
              ExportCCISJudgeHistoryFile(tCCIS.UpdateType, row)
            End If
          End Using

        Case CCISActionCauseFile
          Using oData As New dCCISActionCauseFile(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
            ' The four reference-style reports pass the first two characters of RecordKey as a
            ' third argument and have no delete branch. Left returns the whole key when it is
            ' shorter than two characters.
            dtExportReport = oData.GetDataTable(tQuery.QueryText, iSourceTableID, Left(tCCIS.RecordKey, 2))
            If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
              row = dtExportReport.Rows(0)
              Call ExportCCISActionCauseFile(tCCIS.UpdateType, row)
            End If
          End Using

        Case CCISJudgeFile
          Using oData As New dCCISPartyName(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
            dtExportReport = oData.GetDataTable(tQuery.QueryText, iSourceTableID, Left(tCCIS.RecordKey, 2))
            If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
              row = dtExportReport.Rows(0)
              Call ExportCCISJudgeFile(tCCIS.UpdateType, row)
            End If
          End Using

        Case CCISDocketMapFile
          Using oData As New dCCISDocketMapFile(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
            dtExportReport = oData.GetDataTable(tQuery.QueryText, iSourceTableID, Left(tCCIS.RecordKey, 2))
            If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
              row = dtExportReport.Rows(0)
              Call ExportCCISDocketMapFile(tCCIS.UpdateType, row)
            End If
          End Using

        Case CCISCourtEventMapFile
          Using oData As New dCCISCourtEventMapFile(System.Configuration.ConfigurationManager.AppSettings("ConnectionString"))
            dtExportReport = oData.GetDataTable(tQuery.QueryText, iSourceTableID, Left(tCCIS.RecordKey, 2))
            If Not dtExportReport Is Nothing And dtExportReport.Rows.Count <> 0 Then
              row = dtExportReport.Rows(0)
              Call ExportCCISCourtEventMapFile(tCCIS.UpdateType, row)
            End If
          End Using
      End Select

      ' Reached for every report type, whether or not a row was found or a line written.
      Return True

    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "WriteTrailerRecord"
  Public Sub WriteTrailerRecord(ByVal psReportType As String)
    Try
      ' The trailer is EOF, the base class's miWriteTotal and an empty last field, ended by a line
      ' feed; with 125 written, it reads "EOF|125|". It goes out with WriteRecord(False), unlike
      ' the data lines.
      msRecord = "EOF|" & miWriteTotal.ToString & "|" & Chr(10)
      WriteRecord(False)
    Catch ex As Exception
      Throw
    End Try
  End Sub

#End Region

#Region "LoadExportReportData"
  ''' <summary>
  ''' Clears the CCIS change table, then refills it for the date range from the audit query. If the
  ''' clear reports failure, nothing is loaded and False comes back. loadAuditQuery is passed ByRef
  ''' but is not changed here.
  ''' </summary>
  Public Function LoadExportReportData(ByVal fromDate As Date, ByVal thruDate As Date, ByRef loadAuditQuery As String) As Boolean
    Try
      ' The clear must succeed first so the load never adds to rows left from an earlier run.
      If bCCIS.ClearCCIS Then
        Return bCCIS.LoadData(fromDate, thruDate, loadAuditQuery)
      Else
        Return False
      End If
    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "LoadExportReportList"
  ''' <summary>
  ''' Replaces tCCISs with a fresh empty list, then fills it from bCCIS.GetCCISs for any recognised
  ''' report type. Every recognised type makes the same call with the same arguments.
  ''' </summary>
  Public Function LoadExportReportList(ByVal psReportType As String, ByVal psReportCode As String) As Boolean
    tCCISs = New cCCISs
    Try
      Select Case psReportType
        Case CCISCaseNameFile
          tCCISs = bCCIS.GetCCISs(psReportType, psReportCode)

        Case CCISCaseDataFile
          tCCISs = bCCIS.GetCCISs(psReportType, psReportCode)

        Case CCISCaseDataFileDelete
          tCCISs = bCCIS.GetCCISs(psReportType, psReportCode)

        Case CCISCourtEventsDetailFile
          tCCISs = bCCIS.GetCCISs(psReportType, psReportCode)

        Case CCISFinancialDetailFile
          tCCISs = bCCIS.GetCCISs(psReportType, psReportCode)

        Case CCISProgressDocketDetailFile
          tCCISs = bCCIS.GetCCISs(psReportType, psReportCode)

        Case CCISNameTypeFile
          tCCISs = bCCIS.GetCCISs(psReportType, psReportCode)

        Case CCISReopenDateHistory
          tCCISs = bCCIS.GetCCISs(psReportType, psReportCode)

        Case CCISAttorneyCrossReferenceFile
          tCCISs = bCCIS.GetCCISs(psReportType, psReportCode)

        Case CCISParcelFile
          tCCISs = bCCIS.GetCCISs(psReportType, psReportCode)

        Case CCISChargesDetailFile
          tCCISs = bCCIS.GetCCISs(psReportType, psReportCode)

        Case CCISWarrantSummonsCapiasDetailFile
          tCCISs = bCCIS.GetCCISs(psReportType, psReportCode)

        Case CCISSentenceDetailFile
          tCCISs = bCCIS.GetCCISs(psReportType, psReportCode)

        Case CCISOBTSFile
          tCCISs = bCCIS.GetCCISs(psReportType, psReportCode)

        Case CCISJudgeHistoryFile
          tCCISs = bCCIS.GetCCISs(psReportType, psReportCode)

        Case CCISActionCauseFile
          tCCISs = bCCIS.GetCCISs(psReportType, psReportCode)

        Case CCISJudgeFile
          tCCISs = bCCIS.GetCCISs(psReportType, psReportCode)

        Case CCISDocketMapFile
          tCCISs = bCCIS.GetCCISs(psReportType, psReportCode)
        Case CCISCourtEventMapFile
          tCCISs = bCCIS.GetCCISs(psReportType, psReportCode)

        ' An unrecognised type returns False with tCCISs left empty, which makes ExportData end
        ' the run.
        Case Else
          Return False
      End Select
      Return True

    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "FormatFileName"
  ''' <summary>
  ''' Builds the name from the report code, the run date as yyyyMMdd, "id", the creation count, the
  ''' report type from its ninth character on, a dot and the county code. It stores both the name
  ''' and msFilePath followed by the name; msFilePath is joined with no separator, so it must end
  ''' with one.
  ''' </summary>
  Public Function FormatFileName(ByVal psReportType As String, ByVal psReportCode As String) As Boolean
    Dim iFileCreationCount As Integer = 0
    Try
      '=============================================================================================================
      '<I><MM><DD><YYYY><id><n>(Type of file).<CountyNo>   (02 COUNTY ONLY)
      '(Type of file).<CountyNo>
      '=============================================================================================================
      iFileCreationCount = GetFileCreationCount()
      ' Counts above 9 are reduced by 9, so 10 becomes 1 and 12 becomes 3. Only counts up to 18
      ' end up as one digit; 19 gives 10.
      If iFileCreationCount > 9 Then
        iFileCreationCount -= 9
      End If

      ' With code cv, count 3 and county setting 12, the name is cv, the eight-digit run date,
      ' id3, the type text from index 8, then .12.
      msFileName = psReportCode & mdExportRunDate.ToString("yyyyMMdd") & "id" & iFileCreationCount.ToString("0") & psReportType.Substring(8, psReportType.Length - 8) & "." & CCISCountyCode
      msFileNameFullPath = msFilePath & msFileName
      Return True
    Catch ex As Exception
      Throw
    End Try
  End Function

#End Region

#Region "GetAppConfigCommandTimeout"
  ''' <summary>
  ''' Reads CommandTimeout from appSettings; a non-numeric value makes CInt throw
  ''' InvalidCastException.
  ''' </summary>
  Public Function GetAppConfigCommandTimeout() As Integer
    Return CInt(System.Configuration.ConfigurationManager.AppSettings().Item("CommandTimeout"))
  End Function

#End Region

#End Region

#Region "Enums"

#Region "CCIS Update Types"
  ''' <summary>
  ''' Starts at 1, so Update is 2 and Delete is 3; GetUpdateType compares against these values.
  ''' </summary>
  Enum CCISUpdateType As Integer
    Insert = 1
    Update
    Delete
  End Enum

#End Region

#Region "CCIS Case Name Export Fields"
  ''' <summary>
  ''' Member ordinals are the column indexes the record writers read: NameType is 8, the column
  ''' tested for a blank name type. Query result columns must keep this order.
  ''' </summary>
  Enum CaseNameFile As Integer
    RecordType
    UpdateType
    CountyCode
    ApplicationSystemID
    UniformCaseNumber
    PIN
    SSN
    Name
    NameType
    DOB
    Gender
    Race
    PartyAddress1
    PartyAddress2
    PartyCityStateZip
    PrivacyCode
    DLNumber
    LastName
    FirstName
    MiddleName
    Suffix
    PlaceOfBirth
    DateOfDeath
    OBTSNumber
    SID
    DomesticViolenceIndicator
    AddressCountry
    PrimaryPartyPIN
    JuvenileIndicator
  End Enum

#End Region

#Region "Case Data Export Fields"
  ''' <summary>
  ''' Ordinals are column indexes into the case data result. The full writer reads index 0 and
  ''' indexes 2 to 34. The deleted-case writer reads only 3 to 8, the positions the three built-in
  ''' deleted-case queries also produce.
  ''' </summary>
  Enum CaseDataFile As Integer
    RecordType
    UpdateType
    CountyCode
    ApplicationSystemID
    UniformCaseNumber
    CaseNumber
    CaseOpenDate
    CourtType
    CourtTypeDescription
    JudgeName
    OutstandingWarrantSummonCapias
    ReOpenDate
    ReOpenReason
    ReOpenCloseDate
    CaseStatusDescription
    AppealDate
    LastDocketDate
    DispositionDate
    Contested
    JuryTrial
    JudgeAtDisposition
    SecurityFlag
    ClosedCase
    CourtCaseWebUrl
    CaseSystemEntryDate
    SRSCategory
    SpecialReportCategory
    SRSDispositionType
    EstimatedEstatevalue
    ProbateBondAmount
    EstateTax
    Heirs
    Division
    CaseViewingMatrix
    CaseStatusCode
  End Enum

#End Region

#Region "Court Events Detail Export Fields"
  ''' <summary>
  ''' Ordinals index the court events result. CourtResultCCISCode, the last column at index 14,
  ''' decides the update letter and is not written.
  ''' </summary>
  Enum CourtEventsDetailFile As Integer
    RecordType
    UpdateType
    CountyCode
    ApplicationSystemID
    UniformCaseNumber
    CourtAppearanceDate
    JudgeName
    DocketType
    CourtAppearanceTime
    CourtLocation
    CourtRoom
    PlaintiffAttorneyName
    DefendantAttorneyName
    Division
    CourtResultCCISCode
  End Enum

#End Region

#Region "Financial Detail Export Fields"
  ''' <summary>
  ''' Ordinals index the financial result. The totals at indexes 6 to 9 and the lien amount at 11
  ''' are formatted as currency; the last payment date at 10 is not.
  ''' </summary>
  Enum FinancialDetailFile As Integer
    RecordType
    UpdateType
    CountyCode
    ApplicationSystemID
    UniformCaseNumber
    ChargeSequenceNumber
    TotalAmountDue
    TotalAmountPaid
    TotalRestitutionDue
    TotalTestitutionPaid
    LastPaymentDate
    AttorneyLienAssessmentAmount
  End Enum

#End Region

#Region "Case Progress Docket Detail Export Fields"
  ''' <summary>
  ''' Ordinals index the progress docket result: 15 columns in the same order the line is written.
  ''' </summary>
  Enum CaseProgressDocket As Integer
    RecordType
    UpdateType
    CountyCode
    ApplicationSystemID
    UniformCaseNumber
    DocketIdentifier
    DocketActionDate
    DocketCode
    DocketText
    CountyInfo
    SystemEntryDate
    NonActivityFlag
    DocketSecurity
    PageCount
    LocalSequenceNumber
  End Enum

#End Region

#Region "Case Name Type Export Fields"
  ''' <summary>
  ''' Ordinals index the name type result, whose seven columns are written in order with the update
  ''' letter in place of column 1.
  ''' </summary>
  Enum NameTypeFile As Integer
    RecordType
    UpdateType
    CountyCode
    ApplicationSystemID
    UniformCaseNumber
    PersonalIdentificationNumber
    NameType
  End Enum

#End Region

#Region "Case Reopen Date History Export Fields"
  ''' <summary>
  ''' Ordinals index the reopen history result: the case identity followed by reopen date, reason
  ''' and close date.
  ''' </summary>
  Enum ReopenDateHistory As Integer
    RecordType
    UpdateType
    CountyCode
    ApplicationSystemID
    UniformCaseNumber
    ReopenDate
    ReopenReason
    ReopenCloseDate
  End Enum

#End Region

#Region "Attorney Cross Reference Export Fields"
  ''' <summary>
  ''' Ordinals index the attorney cross-reference result: the case identity, then client PIN, bar
  ''' number, attorney type and the appointment details.
  ''' </summary>
  Enum AttorneyCrossReference As Integer
    RecordType
    UpdateType
    CountyCode
    ApplicationSystemID
    UniformCaseNumber
    ClientPin
    FloridaBarNumber
    AttorneyType
    AppointmentDate
    AppointingJudge
    WithdrawalDate
  End Enum

#End Region

#Region "Parcel Detail Export Fields"
  ''' <summary>
  ''' Ordinals index the parcel result; the disposition type at index 8 is the last column read.
  ''' </summary>
  Enum ParcelFile As Integer
    RecordType
    UpdateType
    CountyCode
    ApplicationSystemID
    UniformCaseNumber
    ParcelID
    ClerkFileDate
    DispositionDate
    SRSDispositionType
  End Enum

#End Region

#Region "Charges Detail Export Fields"
  ''' <summary>
  ''' Ordinals index the charges result; the line writes every column from 0 to 30 except
  ''' UpdateType.
  ''' </summary>
  Enum ChargesDetailFile As Integer
    RecordType
    UpdateType
    CountyCode
    ApplicationSystemID
    UniformCaseNumber
    ChargeSequenceNumber
    InitialStatusDate
    OffenseDate
    FLInitialStatuteNumber
    FLInitialStatuteDescription
    ProsecutorAction
    FLProsecutorStatuteNumber
    FLProsecutorStatuteDescription
    ProsecutorDecisionDate
    FLCourtStatuteNumber
    FLCourtStatuteDescription
    CourtDecisionDate
    CourtAction
    D6Date
    TrialType
    TrafficDispositionCode
    CitationIssued
    CitationNumber
    FinalPlea
    InitialChargeLevel
    InitialChargeDegree
    ProsecutorChargeLevel
    ProsecutorChargeDegree
    ProsecutorChargeCount
    CourtChargeLevel
    CourtChargeDegree
  End Enum

#End Region

#Region "Warrants Capias Summons Detail Export Fields"
  ''' <summary>
  ''' Ordinals index the warrant result; Division at index 12 is the last field written.
  ''' </summary>
  Enum WarrantsCapiasSummonsFile As Integer
    RecordType
    UpdateType
    CountyCode
    ApplicationSystemID
    UniformCaseNumber
    ChargeSequenceNumber
    WarrantSequenceNumber
    ActionOrdered
    IssuingJudge
    IssueDate
    ExecutionDate
    ExecutionStatus
    Division
  End Enum

#End Region

#Region "Sentence Detail Export Fields"
  ''' <summary>
  ''' Ordinals index the sentence result. The writer relies on MoneyImposed sitting at index 48,
  ''' since it detects that column by counting columns; Division at index 49 follows it.
  ''' </summary>
  Enum SentenceDetailFile As Integer
    RecordType
    UpdateType
    CountyCode
    ApplicationSystemID
    UniformCaseNumber
    ChargePhase
    InitialSequenceNumber
    ProsecutorSequenceNumber
    CourtSequenceNumber
    SentenceStatus
    SentenceImposedDate
    SentenceEffectiveDate
    ConfinementTypeCode
    MinConfinementCode
    MinConfinementYears
    MinConfinementMonths
    MinConfinementDays
    MaxConfinementCode
    MaxConfinementYears
    MaxConfinementMonths
    MaxConfinementDays
    SuspendConfinementYears
    SuspendConfinementMonths
    SuspendConfinementDays
    CreditTimeServedYears
    CreditTimeServedMonths
    CreditTimeServedDays
    ProbationTypeCode
    ProbationLengthCode
    ProbationLengthYears
    ProbationLengthMonths
    ProbationLengthDays
    CommunityControlYears
    CommunityControlMonths
    CommunityControlDays
    LicenseSuspendedCode
    LicenseSuspendedYears
    LicenseSuspendedMonths
    LicenseSuspendedDays
    DrugTraffickingTermYears
    DrugTraffickingTermMonths
    DrugTraffickingTermDays
    DLRestrictedCode
    LicenseRestrictedCode
    LicenseRestrictedYears
    LicenseRestrictedMonths
    LicenseRestrictedDays
    JudgeName
    ''' <summary>
    ''' At index 48, ExportCCISSentenceDetailFile writes the money line only when the result has
    ''' more than 48 columns.
    ''' </summary>
    MoneyImposed
    Division
  End Enum

#End Region

#Region "DocketMapFile Export Fields"
  ''' <summary>
  ''' Ordinals index the docket map result, which, unlike the case-level results, has no uniform
  ''' case number.
  ''' </summary>
  Enum DocketMapFile As Integer
    RecordType
    UpdateType
    CountyCode
    ApplicationSystemID
    DocketCodeIdentifier
    StandardDocketCode
    StandardDocketDescription
  End Enum

#End Region

#Region "EventMapFile Export Fields"
  ''' <summary>
  ''' Ordinals index the event map result, which, like the docket map, has no uniform case number.
  ''' </summary>
  Enum EventMapFile As Integer
    RecordType
    UpdateType
    CountyCode
    ApplicationSystemID
    CourtEvent
    StandardCourtEventCode
    StandardCourtEventDescription
  End Enum

#End Region

#Region "State Bar Attorney File"
  ''' <summary>
  ''' Ordinals index the attorney result, which starts with the bar ID and has no record type or
  ''' county columns.
  ''' </summary>
  Enum StateBarAttorneyFile As Integer
    FLBarID
    AttorneyName
    Address1
    Address2
    CityStateZip
    TypeOfLawyer
    TelephoneNumber
  End Enum

#End Region

#Region "ActionCauseFile Export Fields"
  ''' <summary>
  ''' Ordinals index the action cause result, 13 columns written in order with the update letter in
  ''' place of column 1.
  ''' </summary>
  Enum ActionCauseFile As Integer
    RecordType
    UpdateType
    CountyCode
    ApplicationSystemID
    UniformCaseNumber
    FilingID
    FilingDate
    FilingDescription
    FilingType
    SRSCategory
    Active
    Contested
    JudgmentDate
  End Enum

#End Region

#Region "CCISJudge Export Fields"
  ''' <summary>
  ''' Ordinals index the judge result; the judge name at index 4 follows the application ID directly
  ''' because there is no case number.
  ''' </summary>
  Enum JudgeFile As Integer
    RecordType
    UpdateType
    CountyCode
    ApplicationSystemID
    JudgeName
    CCISJudgeNameFormat
    Division
    JudgeType
  End Enum

#End Region

#Region "JudgeHistoryFile Export Fields"
  ''' <summary>
  ''' Ordinals index the judge history result, ending with the bar ID at index 10.
  ''' </summary>
  Enum JudgeHistoryFile As Integer
    RecordType
    UpdateType
    CountyCode
    ApplicationSystemID
    UniformCaseNumber
    PIN
    JudgeName
    JudgeType
    AssignDate
    WithdrawDate
    FLBarID
  End Enum

#End Region

#Region "OBTS Audit Export Fields"
  ''' <summary>
  ''' Ordinals index the OBTS result, ending with the OBTS number at index 8.
  ''' </summary>
  Enum OBTSFile As Integer
    RecordType
    UpdateType
    CountyCode
    ApplicationSystemID
    UniformCaseNumber
    PIN
    ChargeSequenceNumber
    SID
    OBTSNumber
  End Enum

#End Region

#End Region

End Class
