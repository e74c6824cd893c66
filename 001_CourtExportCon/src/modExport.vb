' Runs a court data export from the command line. It reads the "-t" argument to choose a CCIS or
' TCATS run, parses the remaining switches into module-level fields, loads path and flag settings,
' and hands them to a bExportCCIS or bExportTCATS object whose ExportData does the work. Those
' objects sit in WithEvents fields, so their error and progress events come back to the handler
' pairs here, which pass them to shared formatting routines. Every message, including argument
' problems and exceptions, goes through LogExportHistory, tagged with the export type or a marker
' such as "===", "***" or "Exception". Arguments must be parsed before settings are loaded,
' because the -test switch changes the loaded path.
Imports Court.Export.Core
Imports Court.Export.Business

Module modExport

    ''' <summary>
    ''' Assigning a new instance in ExportCCIS or ExportTCATS attaches the Handles routines below,
    ''' so events raised during ExportData reach this module.
    ''' </summary>
    Private WithEvents tExportCCIS As bExportCCIS
    Private WithEvents tExportTCATS As bExportTCATS
    Private mCountyCode As cSetting
    Private mSendD6Clearance As cSetting
    Private mSendFOSClearance As cSetting
    Private mDefaultExportPath As cSetting
    Private mDefaultExportPathTCATS As cSetting
    Private mDefaultExportPathCCIS As cSetting
    ''' <summary>
    ''' These defaults hold until ValidPassedArgumentsCCIS parses the date strings. With -s that
    ''' parsing is skipped, so these are the values ExportCCIS receives.
    ''' </summary>
    Private _previousDate As Date = #1/1/1753#
    Private _dateFrom As Date = #1/1/1753#
    Private _dateThru As Date = #12/31/9998#
    Private _autoDocketFlag As Boolean = False
    Private _skipAuditLoad As Boolean = False
    ''' <summary>
    ''' Read by ProcessTCATS only to choose which log banner to write.
    ''' </summary>
    Private _restartExport As Boolean
    Private _county As String
    ''' <summary>
    ''' GetExportType stores this already upper-cased, and it then serves as the tag on every
    ''' progress log line.
    ''' </summary>
    Private _exportType As String = String.Empty
    Private _exportParams As String
    Private _stringDateFrom As String
    Private _stringDateThru As String
    Private _testDirectory As Boolean = False

    ''' <summary>
    ''' Each exporter event has a CCIS handler and a TCATS handler that both delegate to one shared
    ''' routine. The catch logs through LogExportHistory, which traps its own failures, so an
    ''' exception here is not thrown back into the exporter that raised the event.
    ''' </summary>
    Private Sub tExportCCIS_ErrorMessage(ByVal errorMessage As String, ByVal textMessage As String) Handles tExportCCIS.ErrorMessage
        Try
            Call ErrorMessageLog(errorMessage, textMessage)
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message + vbCrLf + ex.StackTrace)
        End Try
    End Sub

    Private Sub tExportTCATS_ErrorMessage(ByVal errorMessage As String, ByVal textMessage As String) Handles tExportTCATS.ErrorMessage
        Try
            Call ErrorMessageLog(errorMessage, textMessage)
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Joins the two texts with a pipe, so "timeout" and "case 12" are logged as "timeout|case 12"
    ''' under the "ERROR" tag.
    ''' </summary>
    Private Sub ErrorMessageLog(ByVal errorMessage As String, ByVal textMessage As String)
        Try
            Call LogExportHistory("ERROR", errorMessage + "|" + textMessage)
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message + "|" + ex.StackTrace)
        End Try
    End Sub

    Private Sub tExportCCIS_ProgressInit(ByVal value As Integer, ByVal minValue As Integer, ByVal maxValue As Integer) Handles tExportCCIS.ProgressInit
        Try
            Call ProgressInit(value, minValue, maxValue)
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message + vbCrLf + ex.StackTrace)
        End Try
    End Sub

    Private Sub tExportTCATS_ProgressInit(ByVal value As Integer, ByVal minValue As Integer, ByVal maxValue As Integer) Handles tExportTCATS.ProgressInit
        Try
            Call ProgressInit(value, minValue, maxValue)
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Only maxValue is logged; value and minValue are ignored. The format groups thousands and
    ''' keeps at least one digit, so 1234567 gives "1,234,567" and 0 gives "0".
    ''' </summary>
    Private Sub ProgressInit(ByVal value As Integer, ByVal minValue As Integer, ByVal maxValue As Integer)
        Try
            Call LogExportHistory(_exportType, "Preparing to Export " + maxValue.ToString("###,###,##0") + " Records")
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message)
        End Try
    End Sub

    Private Sub tExportCCIS_ProgressMessage(ByVal processing As String, ByVal processed As String) Handles tExportCCIS.ProgressMessage
        Try
            Call ProgressMessage(processing, processed)
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message + vbCrLf + ex.StackTrace)
        End Try
    End Sub

    Private Sub tExportTCATS_ProgressMessage(ByVal processing As String, ByVal processed As String) Handles tExportTCATS.ProgressMessage
        Try
            Call ProgressMessage(processing, processed)
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message)
        End Try
    End Sub

    Private Sub ProgressMessage(ByVal processing As String, ByVal processed As String)
        Try
            ' An empty processed text logs processing alone; otherwise the two are joined with a
            ' pipe. If processed is Nothing, reading Length throws, and the catch logs the
            ' exception instead.
            If processed.Length = 0 Then
                Call LogExportHistory(_exportType, processing)
            Else
                Call LogExportHistory(_exportType, processing + "|" + processed)
            End If
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message)
        End Try
    End Sub

    Private Sub tExportCCIS_ProgressTotalMessage(ByVal progressCount As Integer, ByVal processing As String) Handles tExportCCIS.ProgressTotalMessage
        Try
            Call ProgressTotalMessage(progressCount, processing)
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message + vbCrLf + ex.StackTrace)
        End Try
    End Sub

    Private Sub tExportTCATS_ProgressTotalMessage(ByVal progressCount As Integer, ByVal processing As String) Handles tExportTCATS.ProgressTotalMessage
        Try
            Call ProgressTotalMessage(progressCount, processing)
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message)
        End Try
    End Sub

    Private Sub ProgressTotalMessage(ByVal progressCount As Integer, ByVal processing As String)
        Try
            ' With processing "Loading" and a count of 2500, the logged text is "Loading 2,500
            ' Records Processed".
            Call LogExportHistory(_exportType, processing + " " + progressCount.ToString("###,###,##0") + " Records Processed")
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message)
        End Try
    End Sub

    Public Sub Main(ByVal args() As String)
        Try
            ' Get the type of export
            If Not GetExportType(args) Then
                ' The message is logged before End, which stops the process at once, so no export
                ' branch runs.
                Call LogExportHistory("===", "Unable to Get Export Type!")
                End
            End If

            ' Process the export according to type
            Select Case _exportType.ToUpper()
                Case "CCIS"
                    Call ProcessCCIS(args)
                ' "TCATSTR" takes the same path as "TCATS" and is passed unchanged to bExportTCATS
                ' as the export type.
                Case "TCATS", "TCATSTR"
                    Call ProcessTCATS(args)
                ' Also reached when no "-t" was given, because _exportType then stays empty while
                ' GetExportType still returns True.
                Case Else
                    Call LogExportHistory("===", "Invalid Export Type!")
            End Select
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns False only when an exception occurs; for example, "-t" as the last argument makes
    ''' args(intArg + 1) go out of range. Without any "-t" the result is True and _exportType stays
    ''' empty. Only the first "-t" counts, because the loop exits as soon as one is assigned.
    ''' </summary>
    Private Function GetExportType(ByVal args() As String) As Boolean
        Dim result As Boolean = True

        Try
            ' Get the argument that specifies the export type
            Dim intArg As Integer = 0
            Dim intArgLen As Integer = args.Length
            Dim strArg As String
            Dim bAssigned As Boolean = False

            For intArg = 0 To intArgLen - 1
                strArg = args(intArg)
                Select Case strArg
                    Case "-t"
                        ' Set export type
                        _exportType = args(intArg + 1).ToUpper()
                        bAssigned = True
                End Select

                If bAssigned Then Exit For
            Next intArg
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message)
            result = False
        End Try

        ' Return result
        Return result
    End Function

#Region "CCIS"
    ''' <summary>
    ''' ValidPassedArgumentsCCIS must run first, since it sets _testDirectory, _skipAuditLoad and
    ''' the dates that InitializeSettingsCCIS and ExportCCIS depend on.
    ''' </summary>
    Private Sub ProcessCCIS(ByVal args() As String)
        Try
            ' Process passed arguments
            If Not ValidPassedArgumentsCCIS(args) Then
                Call LogExportHistory("===", "Unable to Run Export!")
                End
            End If

            ' Initialize export settings
            Call InitializeSettingsCCIS()

            ' Perform the export
            If _skipAuditLoad Then
                ' With -s the dates were never parsed, so this banner leaves out the date range
                ' that the other branch reports.
                Call LogExportHistory(_exportType, "=== " + _county + " Export preloaded data in tblCCIS30 ===")
                Call ExportCCIS(_exportType, _exportParams, mDefaultExportPathCCIS.SettingValue, _dateFrom, _dateThru, _skipAuditLoad)
            Else
                Call LogExportHistory(_exportType, "=== " + _county + " Export for " + _stringDateFrom + " thru " + _stringDateThru + " ===")
                Call ExportCCIS(_exportType, _exportParams, mDefaultExportPathCCIS.SettingValue, _dateFrom, _dateThru)
            End If
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Every argument index is passed to GetArgValueCCIS, so a switch's value, such as the county,
    ''' is also matched against the switch names. If an exception occurs, result keeps its default
    ''' of False.
    ''' </summary>
    Private Function ValidPassedArgumentsCCIS(ByVal args() As String) As Boolean
        Dim result As Boolean

        Try
            Dim intArg As Integer = 0
            Dim intArgLen As Integer = args.Length

            For intArg = 0 To intArgLen - 1
                Call GetArgValueCCIS(intArg, args)
            Next intArg

            ' With -s the dates are not checked at all, so leaving out -df and -dt is accepted.
            If _skipAuditLoad Then
                result = True
            Else
                ' Check dates for validity
                If Date.TryParse(_stringDateFrom, _dateFrom) = False Then
                    ' On failure TryParse sets _dateFrom to Date.MinValue, and Exit Function
                    ' returns result as False; a Nothing string also fails to parse.
                    Call LogExportHistory("***", "Invalid From Date=" + _stringDateFrom)
                    result = False

                    ' Invalid date
                    Exit Function
                End If

                If Date.TryParse(_stringDateThru, _dateThru) = False Then
                    Call LogExportHistory("***", "Invalid Thru Date=" + _stringDateThru)
                    result = False

                    ' Invalid date
                    Exit Function
                End If

                ' Equal dates pass, so -pd or -cd give a one-day range; a from date later than the
                ' thru date is rejected.
                If Date.Compare(_dateFrom, _dateThru) > 0 Then
                    Call LogExportHistory("***", "Invalid Date Range=" + _stringDateFrom + "/" + _stringDateThru)
                    result = False

                    ' Invalid date
                    Exit Function
                End If

                ' Valid Arguments
                result = True
            End If
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message + vbCrLf + ex.StackTrace)
        End Try

        ' Return result
        Return result
    End Function

    ''' <summary>
    ''' Each switch's value is read from args(index + 1). A switch given last throws; the catch logs
    ''' it and leaves the field unchanged. Later switches overwrite earlier ones, so "-df" followed
    ''' by "-pd" leaves the from date set by "-pd".
    ''' </summary>
    Private Sub GetArgValueCCIS(ByVal index As Integer, ByVal args() As String)
        Try
            Dim strArg As String = args(index)
            Select Case strArg
                Case "-c"
                    ' Set county
                    _county = args(index + 1).ToUpper()

                Case "-pd"
                    ' Set date previous day
                    _previousDate = bUtil.GetCurrentDate()
                    _previousDate = bUtil.GetPreviousDate(_previousDate)
                    _stringDateFrom = _previousDate.ToShortDateString()
                    _stringDateThru = _stringDateFrom

                Case "-cd"
                    ' Set date current day
                    _stringDateFrom = bUtil.GetCurrentDate().ToShortDateString()
                    _stringDateThru = _stringDateFrom

                Case "-df"
                    ' Start Date for Audit search
                    _stringDateFrom = args(index + 1)

                Case "-dt"
                    ' End Date for Audit search
                    _stringDateThru = args(index + 1)

                Case "-e"
                    ' Specific export parameters
                    _exportParams = args(index + 1).ToLower()

                Case "-s"
                    ' Skip audit logging
                    _skipAuditLoad = True

                Case "-test"
                    ' Test directory
                    _testDirectory = True

                Case "-?"
                    ' Display arguments
                    Console.WriteLine("args -c [ ELMWOOD ] -t [ CCIS ] -e [ ob|tr|cv ] -df [ { date from } ] -dt [ { date thru } ] -cd { current day } -pd { previous day } -test -? [ display arglist ]")
                    ' Console.Read blocks until input arrives, which keeps the usage line on
                    ' screen before End stops the process.
                    Console.Read()
                    End
            End Select
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message + vbCrLf + ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Must run after argument parsing, because _testDirectory decides which path is used.
    ''' </summary>
    Private Sub InitializeSettingsCCIS()
        Try
            ' Get settings
            mCountyCode = bSetting.GetSetting("CountyCode")
            mDefaultExportPath = bSetting.GetSetting("DefaultExportPath")
            mDefaultExportPathCCIS = bSetting.GetSetting("DefaultExportPathCCIS30")

            ' Replace changes every "Exports" in the path, so "D:\Exports\CCIS" becomes
            ' "D:\ExportsTest\CCIS".
            If _testDirectory Then mDefaultExportPathCCIS.SettingValue = mDefaultExportPathCCIS.SettingValue.Replace("Exports", "ExportsTest")
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message)
        End Try
    End Sub
#End Region

#Region "TCATS"
    Private Sub ProcessTCATS(ByVal args() As String)
        Try
            ' Process passed arguments
            If Not ValidPassedArgumentsTCATS(args) Then
                Call LogExportHistory("===", "Unable to Run Export!")
                End
            End If

            ' Initialize export settings
            Call InitializeSettingsTCATS()
            ' A flag is set only when its setting equals "true" after trimming and lower-casing,
            ' so " TRUE " gives True while "yes" or "1" gives False. These lines need
            ' InitializeSettingsTCATS to have filled the setting fields first.
            Dim bSendD6Clearance As Boolean = mSendD6Clearance.SettingValue.Trim().ToLower() = "true"
            Dim bSendFOSClearance As Boolean = mSendFOSClearance.SettingValue.Trim().ToLower() = "true"

            ' Perform the export
            If _restartExport Then
                ' Both branches make the same ExportTCATS call; the restart flag changes only the
                ' logged banner.
                Call LogExportHistory(_exportType, "=== " + _county + " Export for " + _exportParams + " === Restarting!!!")
                Call ExportTCATS(_exportType, mDefaultExportPathTCATS.SettingValue, _exportParams, _autoDocketFlag, bSendD6Clearance, bSendFOSClearance)
            Else
                Call LogExportHistory(_exportType, "=== " + _county + " Export for " + _exportParams + " ===")
                Call ExportTCATS(_exportType, mDefaultExportPathTCATS.SettingValue, _exportParams, _autoDocketFlag, bSendD6Clearance, bSendFOSClearance)
            End If
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The length check counts every argument, including "-t" and its value, so "-t TCATS -c
    ''' ELMWOOD -e cit" is six. A seventh is allowed only when -test is present or a restart is
    ''' flagged, and eight or more always fail. Arguments are parsed before the check, so "-?" exits
    ''' before any length is tested. If an exception occurs, result stays False.
    ''' </summary>
    Private Function ValidPassedArgumentsTCATS(ByVal args() As String) As Boolean
        Dim result As Boolean
        Dim validArguments As Boolean = True

        Try
            Dim intArg As Integer = 0
            Dim intArgLen As Integer = args.Length

            For intArg = 0 To intArgLen - 1
                Call GetArgValueTCATS(intArg, args)
            Next intArg

            ' Check passed arguments validity: six, or seven with -test or a restart
            If ((intArgLen <> 6) And (intArgLen <> 7)) Or ((intArgLen = 7) AndAlso (Not _restartExport) AndAlso (Not _testDirectory)) Then
                Call LogExportHistory("***", "Invalid Arguments Length=" + intArgLen.ToString())
                Call LogExportHistory("===", "Unable to Run Export!")
                validArguments = False
            End If

            ' Valid Arguments
            result = validArguments
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message)
        End Try

        ' Return result
        Return result
    End Function

    ''' <summary>
    ''' Uses the same value-after-switch rule as GetArgValueCCIS. A switch given last throws, is
    ''' logged, and parsing continues with the next index.
    ''' </summary>
    Private Sub GetArgValueTCATS(ByVal index As Integer, ByVal args() As String)
        Try
            Dim strArg As String = args(index)
            Select Case strArg
                Case "-c"
                    ' Set county
                    _county = args(index + 1).ToUpper()
                Case "-e"
                    ' Set export params
                    _exportParams = args(index + 1).ToLower()
                Case "-test"
                    ' Test directory
                    _testDirectory = True
                Case "-?"
                    ' Display arguments
                    Console.WriteLine("args -c [ { ELMWOOD } ] -t [ TCATS ] -e [ cit|dis|d6|cs ] -test -? [ display arglist ]")
                    Console.Read()
                    End
            End Select
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message)
        End Try
    End Sub

    Private Sub InitializeSettingsTCATS()
        Dim strSetting As String = String.Empty

        Try
            ' Get settings
            mCountyCode = bSetting.GetSetting("CountyCode")
            mDefaultExportPath = bSetting.GetSetting("DefaultExportPath")
            mDefaultExportPathTCATS = bSetting.GetSetting("DefaultExportPathTCATS")
            mSendD6Clearance = bSetting.GetSetting("SendD6Clearance")
            mSendFOSClearance = bSetting.GetSetting("SendFOSClearance")

            ' Applies the same "Exports" to "ExportsTest" substitution as the CCIS path.
            If _testDirectory Then mDefaultExportPathTCATS.SettingValue = mDefaultExportPathTCATS.SettingValue.Replace("Exports", "ExportsTest")

            strSetting = bConfig.GetValue("AutoDocketTCATS")
            ' An empty setting counts as "0". Only an exact "1" turns auto docketing on, so " 1"
            ' or "true" leave it off.
            If strSetting.Equals(String.Empty) Then strSetting = "0"
            If strSetting = "1" Then
                _autoDocketFlag = True
            Else
                _autoDocketFlag = False
            End If
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message)
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' The exporter receives the file path after any test substitution. SkipAuditLoad is set before
    ''' ExportData so the run sees it.
    ''' </summary>
    Private Function ExportCCIS(ByVal psExportType As String, ByVal psExportParams As String, ByVal psFilePath As String, ByVal pdExportFromDate As Date,
                                ByVal pdExportThruDate As Date, Optional ByVal pbSkipAuditLoad As Boolean = False) As Boolean
        Try
            tExportCCIS = New bExportCCIS(psExportType, psExportParams, psFilePath, pdExportFromDate, pdExportThruDate)
            tExportCCIS.SkipAuditLoad = pbSkipAuditLoad
            tExportCCIS.ExportData()
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message + vbCrLf + ex.StackTrace)
        End Try
    End Function

    ''' <summary>
    ''' When pbReset is True, ResetTCATS runs on the new instance before ExportData starts.
    ''' </summary>
    Private Function ExportTCATS(ByVal psExportType As String, ByVal psFilePath As String, ByVal psExportParams As String, ByVal pbAutoDocketTCATS As Boolean,
                                 ByVal pbSendD6Clearance As Boolean, ByVal pbSendFOSClearance As Boolean,
                                 Optional ByVal pbReset As Boolean = False) As Boolean
        Try
            tExportTCATS = New bExportTCATS(psExportType, psFilePath, psExportParams, pbAutoDocketTCATS, pbSendD6Clearance, pbSendFOSClearance)
            If pbReset Then tExportTCATS.ResetTCATS()
            tExportTCATS.ExportData()
        Catch ex As Exception
            Call LogExportHistory("Exception", ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Callers pass the export type or a marker such as "===" as the first value, not only a
    ''' county. If writing the history fails, the same text plus the error message is written to the
    ''' console instead.
    ''' </summary>
    Private Sub LogExportHistory(ByVal county As String, ByVal logText As String)
        Try
            bExportHistory.AddExportHistory(county, logText)
        Catch ex As System.Exception
            Console.WriteLine(county + "|" + logText + "|" + ex.Message)
        End Try

    End Sub

End Module
