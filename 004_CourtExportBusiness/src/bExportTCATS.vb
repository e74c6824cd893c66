Imports System.Configuration
Imports Court.Export.Core
Imports Court.Export.Data

''' <summary>
''' Runs the TCATS export: for each code given with -e (cit, dis, d6, cs) the pending rows are
''' listed, their report query results are staged in tblExportReportData for this run, and then
''' written to one file, stored in tblTCATS and marked as sent.
''' </summary>
Public Class bExportTCATS
    Inherits bExportTCATSBase

    Private Const TCATSFileVersion As String = "6.0"
    ' GetExportReports overwrites msExportType, so the court type is kept from the constructor.
    Private ReadOnly mbTraffic As Boolean

    Public Event ErrorMessage(ByVal errorMessage As String, ByVal textMessage As String)
    Public Event ProgressInit(ByVal value As Integer, ByVal minValue As Integer, ByVal maxValue As Integer)
    Public Event ProgressMessage(ByVal processing As String, ByVal processed As String)
    Public Event ProgressTotalMessage(ByVal value As Integer, ByVal processing As String)

    Public Sub New(ByVal psExportType As String, ByVal psFilePath As String, ByVal psExportParams As String, ByVal pbAutoDocketTCATS As Boolean, ByVal pbSendD6Clearance As Boolean, ByVal pbSendFOSClearance As Boolean)
        MyBase.New(psExportType, psFilePath, psExportParams, pbAutoDocketTCATS, pbSendD6Clearance, pbSendFOSClearance)
        mbTraffic = (msExportType = "TCATSTR")
    End Sub

    ''' <summary>
    ''' Clears the report data rows of the latest TCATS run. Runs are stored under the prefix that
    ''' GetExportReports sets, so it is set first.
    ''' </summary>
    Public Sub ResetTCATS()
        GetExportReports(New ArrayList)
        ClearExportReportTables()
    End Sub

    Public Function ExportData() As Boolean
        Dim aReports As New ArrayList
        Dim bOverallSucceeded As Boolean = False

        Try
            If Not GetExportReports(aReports) Then
                RaiseEvent ErrorMessage("Unable to load the export reports!", "Exporting TCATS report data terminated!")
                Return False
            End If

            If Not SetExportReportProcessing() Then
                RaiseEvent ErrorMessage("Unable to set export report processing!", "Exporting TCATS report data terminated!")
                Return False
            End If

            OpenLogFile()

            For Each sCode As String In msExportParams.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim sReportType As String = "TCATS6.0_" & sCode.ToUpper

                If Not aReports.Contains(sReportType) OrElse Not GetQuery(sReportType) Then
                    RaiseEvent ErrorMessage("Unable to locate report " + sReportType, " Unable to Export!")
                Else
                    RaiseEvent ProgressMessage("Loading " & sReportType & " Report Data...", "")
                    StageReportData(sCode, sReportType)
                    WriteReportFile(sCode, sReportType)
                End If
            Next

            CloseLogFile()

            If Not SetExportReportComplete() Then
                RaiseEvent ErrorMessage("Unable to set export report complete!", "Exporting TCATS report data terminated!")
                Return False
            End If
            bOverallSucceeded = True

        Catch ex As Exception
            bOverallSucceeded = False
            RaiseEvent ErrorMessage(ex.Source, ex.Message & "|" & ex.StackTrace)
        Finally
            If Not bOverallSucceeded Then
                RaiseEvent ErrorMessage("Errors Exporting TCATS.", "")
            Else
                RaiseEvent ProgressMessage("Finished Export of TCATS.", "")
            End If
        End Try

        Return bOverallSucceeded
    End Function

    ''' <summary>
    ''' Each row the report query returns for a pending ID is one record: its columns as text, in
    ''' order, then a line break. An ID already staged in this run is skipped.
    ''' </summary>
    Private Sub StageReportData(ByVal sCode As String, ByVal sReportType As String)
        Dim tIDs As cTCATSIDs = LoadList(sCode, mbTraffic)
        RaiseEvent ProgressInit(0, 0, tIDs.Count)

        Using dExportReportData As New dExportReportData(ConfigurationManager.AppSettings("ConnectionString"))
            For Each tID As cTCATSID In tIDs
                ' A clearance (action 3) goes out only when its setting is on.
                If tID.Action = 3 AndAlso ((sCode = "d6" AndAlso Not mbSendD6Clearance) OrElse (sCode = "cs" AndAlso Not mbSendFOSClearance)) Then Continue For
                If dExportReportData.CheckIfExists(miExportReportID, sReportType, tID.ID) <> 0 Then Continue For

                dtExportReport = GetDataTable(sCode, tQuery.QueryText, tID.ID)
                Dim sRecord As String = String.Empty
                For Each row In dtExportReport.Rows
                    sRecord &= String.Join("", row.ItemArray) & vbCrLf
                Next
                If sRecord.Length > 0 Then dExportReportData.AddExportReportData(miExportReportID, sReportType, tID.ID, sCode, "INSERT", Date.Now, sRecord)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Writes the staged records in key order, stores each in tblTCATS and marks its source row so
    ''' the next run no longer lists it.
    ''' </summary>
    Private Sub WriteReportFile(ByVal sCode As String, ByVal sReportType As String)
        Using dExportReportData As New dExportReportData(ConfigurationManager.AppSettings("ConnectionString"))
            tExports = dExportReportData.GetExportReportData(miExportReportID, sReportType)
        End Using

        ' Named like the CCIS files: code, run date, creation count and county code.
        msFileName = sCode & mdExportRunDate.ToString("yyyyMMdd") & "id" & GetFileCreationCount().ToString("0") & "." & bSetting.GetSetting("CountyCode").SettingValue
        msFileNameFullPath = msFilePath & msFileName
        OpenFile()
        While ReadData()
            msRecord = tExport.ReportData
            WriteRecord()
            Dim iTCATSID As Long = bTCATS.AddTCATS(msFileName, sReportType, TCATSFileVersion, tExport.ExportKeyID, msRecord)
            Select Case sCode
                Case "cit"
                    bCitation.UpdateCitation(iTCATSID, 0, tExport.ExportKeyID)
                    ' Only the citation sent; the all-rows form would also clear citations of the
                    ' other court type that this run did not export.
                    bCitation.UpdateCitationSendToTCATSFlag(tExport.ExportKeyID)
                Case "dis"
                    bCitation.UpdateDisposition(0, tExport.ExportKeyID)
                Case Else
                    bCompliance.UpdateCompliance(0, tExport.ExportKeyID)
            End Select
        End While
        RaiseEvent ProgressTotalMessage(miWriteTotal, sQueryDescription)
        CloseFile()
        WriteLogRecord()
    End Sub

    Private Function LoadList(ByVal sCode As String, ByVal bTraffic As Boolean) As cTCATSIDs
        Select Case sCode
            Case "cit"
                Return bTCATSCitation.LoadList(bTraffic)
            Case "dis"
                Return bTCATSDisposition.LoadList(bTraffic)
            Case "d6"
                Return bTCATSD6.LoadList(bTraffic)
            Case Else
                Return bTCATSFOSD6.LoadList(bTraffic)
        End Select
    End Function

    Private Function GetDataTable(ByVal sCode As String, ByVal queryText As String, ByVal id As Long) As DataTable
        Select Case sCode
            Case "cit"
                Return bTCATSCitation.GetDataTable(queryText, id)
            Case "dis"
                Return bTCATSDisposition.GetDataTable(queryText, id)
            Case "d6"
                Return bTCATSD6.GetDataTable(queryText, id)
            Case Else
                Return bTCATSFOSD6.GetDataTable(queryText, id)
        End Select
    End Function

End Class
