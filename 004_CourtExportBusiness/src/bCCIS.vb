' Turns audit rows from a date range into queued CCIS export entries (cCCIS) and offers thin
' wrappers that read, delete or clear those entries. LoadData dispatches on each audit row's
' source table name. It picks a file type, converts the audit action to an update type, and
' resolves the record key and file code, either through a dCCIS lookup or straight from the audit
' row's fields. It queues the entry only when CheckIfExists finds no matching one. Each public
' method opens its own dCCIS from the "ConnectionString" app setting inside a Using block and
' rethrows any exception unchanged.
Imports System.Configuration
Imports Court.Export.Core
Imports Court.Export.Data

Public Class bCCIS

    ''' <summary>
    ''' Pipe-delimited field names handed, with an audit row's NewXml, to
    ''' mCourtExport.CheckIfContentExists in the TBLCASECHARGE branch; a True result queues a
    ''' sentence-detail entry alongside the charges-detail entry.
    ''' </summary>
    Private Const CCISSentenceFields As String = "SentenceStatus|SentenceImposedDate|SentenceEffectiveDate|" & _
    "MinConfinementCode|MinConfinementYears|MinConfinementMonths|MinConfinementDays|MaxConfinementCode|" & _
    "MaxConfinementYears|MaxConfinementMonths|MaxConfinementDays|ConfinementTypeCode|SuspendConfinementYears|" & _
    "SuspendConfinementMonths|SuspendConfinementDays|CreditTimeServedYears|CreditTimeServedMonths|" & _
    "CreditTimeServedDays|ProbationTypeCode|ProbationLengthCode|ProbationLengthYears|ProbationLengthMonths|" & _
    "ProbationLengthDays|CommunityControlYears|CommunityControlMonths|CommunityControlDays|" & _
    "LicenseSuspendedCode|LicenseSuspendedYears|LicenseSuspendedMonths|LicenseSuspendedDays|" & _
    "DrugTraffickingTermYears|DrugTraffickingTermMonths|DrugTraffickingTermDays|" & _
    "DLRestrictedCode|LicenseRestrictedCode|LicenseRestrictedYears|LicenseRestrictedMonths|LicenseRestrictedDays|" & _
    "ConfinementTypeCode"

    Private Const CCISCaseNamePartyFields As String = "SSN|DOB|Gender|Race|DriversLicenseNumber|DriversLicenseState"
    Private Const CCISCaseNameCaseFields As String = "CaseSecurity"

    ''' <summary>
    ''' Numeric values are stored in cCCIS.UpdateType and passed to CheckIfExists and
    ''' CheckForDuplicate; GetUpdateType yields 0 for unknown actions, which matches no member.
    ''' </summary>
    Private Enum CCISUpdateType
        [Add] = 1
        Update = 2
        Delete = 3
    End Enum


    ''' <summary>
    ''' loadAuditQuery is passed ByRef straight through to dCCIS.LoadData, so whatever that call
    ''' assigns reaches the caller; the only Return gives True, and any failure surfaces as the
    ''' rethrown exception instead.
    ''' </summary>
    Public Shared Function LoadData(ByVal fromDate As Date, ByVal thruDate As Date, ByRef loadAuditQuery As String) As Boolean

        ' These locals are reused on every iteration; each branch that reads isCodeExist assigns
        ' it first, so no value carries over from an earlier audit row.
        Dim audit As cAudit = Nothing
        Dim audits As cAudits = Nothing
        Dim ccis As cCCIS = Nothing
        Dim isCodeExist As Boolean = False

        Try
            'get all audit records between two dates (controls operation execution)
            Using d As New dCCIS(ConfigurationManager.AppSettings("ConnectionString"))
                ' Every audit row returned here drives the loop below; one row can queue zero, one
                ' or two entries depending on its table.
                audits = d.LoadData(fromDate, thruDate, loadAuditQuery)

                For Each audit In audits
                    ' The match ignores case; table names not listed fall through the Select and
                    ' queue nothing, and a Nothing SourceTableName raises an exception that the
                    ' Catch rethrows.
                    Select Case audit.SourceTableName.ToUpper()

                        ' Deletes resolve keys from the row's OldXml, since the source row may
                        ' already be gone, and may also fill ExportRecord; inserts and updates
                        ' look up the live row by SourceTableID. The Boolean result decides
                        ' whether anything is queued.
                        Case "TBLCASEPARTY01", "TBLCASEPARTY"   'the CCIS type for fetching data from audit table
                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISCaseNameFile
                            ccis.SourceTableID = audit.SourceTableID
                            ccis.UpdateType = GetUpdateType(audit.Action)


                            If ccis.UpdateType = CCISUpdateType.Delete Then
                                isCodeExist = d.GetCasePartyRecordKey(audit.AuditID, audit.OldXml, ccis.SourceTableID, ccis.FileType, ccis.RecordKey, ccis.FileCode, ccis.ExportRecord)
                            Else
                                isCodeExist = d.GetCasePartyRecordKey(audit.SourceTableID, ccis.RecordKey, ccis.FileCode)
                                ccis.ExportRecord = ""   'not needed for insert or update
                            End If

                            ' SortDateTime is part of the five-value CheckIfExists match, so two
                            ' audits of the same row at different times both queue entries, while
                            ' a repeat at the same CreateDate is skipped.
                            ccis.SortDateTime = audit.CreateDate

                            If isCodeExist Then
                                If Not d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime) Then
                                    d.AddCCIS(ccis)

                                End If
                            End If

                        ' Same resolve-then-dedupe pattern as the case-party branch, but queued
                        ' under the name-type file.
                        Case "TBLCASEPARTY06" 'the CCIS type for fetching data from audit table

                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISNameTypeFile
                            ccis.SourceTableID = audit.SourceTableID
                            ccis.UpdateType = GetUpdateType(audit.Action)

                            If ccis.UpdateType = CCISUpdateType.Delete Then
                                isCodeExist = d.GetCasePartyRecordKey(audit.AuditID, audit.OldXml, ccis.SourceTableID, ccis.FileType, ccis.RecordKey, ccis.FileCode, ccis.ExportRecord)
                            Else
                                isCodeExist = d.GetCasePartyRecordKey(audit.SourceTableID, ccis.RecordKey, ccis.FileCode)
                                ccis.ExportRecord = ""   'not needed for insert or update
                            End If

                            ccis.SortDateTime = audit.CreateDate

                            If isCodeExist Then
                                If Not d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime) Then
                                    d.AddCCIS(ccis)

                                End If
                            End If

                        ' The delete lookup takes no AuditID and receives SourceTableID last.
                        ' Updates and deletes also pass CheckForDuplicate, which ignores
                        ' SortDateTime, so a later update or delete for the same key is dropped
                        ' even at a different time. Adds need only the timed check.
                        Case "TBLCASEPARTY08" 'the CCIS type for Attorney Cross Ref
                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISAttorneyCrossReferenceFile
                            ccis.SourceTableID = audit.SourceTableID
                            ccis.UpdateType = GetUpdateType(audit.Action)

                            If ccis.UpdateType = CCISUpdateType.Delete Then
                                isCodeExist = d.GetAttorneyCrossRefRecordKey(audit.OldXml, ccis.RecordKey, ccis.FileCode, ccis.ExportRecord, ccis.SourceTableID)
                            Else
                                isCodeExist = d.GetAttorneyCrossRefRecordKey(audit.SourceTableID, ccis.RecordKey, ccis.FileCode)
                                ccis.ExportRecord = ""   'not needed for insert or update
                            End If

                            ccis.SortDateTime = audit.CreateDate

                            If isCodeExist Then
                                If Not d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime) Then
                                    If ccis.UpdateType = CCISUpdateType.Delete OrElse ccis.UpdateType = CCISUpdateType.Update Then
                                        If Not d.CheckForDuplicate(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey) Then
                                            d.AddCCIS(ccis)
                                        End If
                                    Else
                                        d.AddCCIS(ccis)
                                    End If
                                End If
                            End If

                        ' Only deletes can queue here: for inserts and updates isCodeExist is
                        ' forced False. Because the file type equals the TBLCASEPARTY08 branch's,
                        ' CheckForDuplicate also matches deletes queued from that table.
                        Case "TBLCASEPARTY08A"
                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISAttorneyCrossReferenceFile
                            ccis.SourceTableID = audit.SourceTableID
                            ccis.UpdateType = GetUpdateType(audit.Action)

                            If ccis.UpdateType = CCISUpdateType.Delete Then
                                isCodeExist = d.GetAttorneyCrossRefRecordKeyA(audit.OldXml, ccis.RecordKey, ccis.FileCode, ccis.ExportRecord, ccis.SourceTableID)
                            Else
                                isCodeExist = False
                            End If

                            ccis.SortDateTime = audit.CreateDate

                            If isCodeExist Then
                                If Not d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime) Then
                                    If ccis.UpdateType = CCISUpdateType.Delete OrElse ccis.UpdateType = CCISUpdateType.Update Then
                                        If Not d.CheckForDuplicate(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey) Then
                                            d.AddCCIS(ccis)
                                        End If
                                    Else
                                        d.AddCCIS(ccis)
                                    End If
                                End If
                            End If

                        ' The parcel delete lookup receives both AuditID and SourceTableID in
                        ' addition to OldXml.
                        Case "TBLCASEPARTY09"   'added for VTCCIS table
                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISParcelFile
                            ccis.SourceTableID = audit.SourceTableID
                            ccis.UpdateType = GetUpdateType(audit.Action)

                            If ccis.UpdateType = CCISUpdateType.Delete Then
                                isCodeExist = d.GetParcelRecordKey(audit.AuditID, audit.SourceTableID, audit.OldXml, ccis.RecordKey, ccis.FileCode, ccis.ExportRecord)
                            Else
                                isCodeExist = d.GetParcelRecordKey(audit.SourceTableID, ccis.RecordKey, ccis.FileCode)
                                ccis.ExportRecord = ""   'not needed for insert or update
                            End If

                            ccis.SortDateTime = audit.CreateDate

                            If isCodeExist Then
                                If Not d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime) Then
                                    d.AddCCIS(ccis)

                                End If
                            End If

                        ' A case change queues two entries, one for the case-data file and one for
                        ' the action-cause file, with identical logic. The result of
                        ' GetCaseRecordKey is not consulted, so the entry is queued whenever
                        ' CheckIfExists finds no match.
                        Case "TBLCASE" 'the CCIS type for Case table

                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISCaseDataFile
                            ccis.SourceTableID = audit.SourceTableID
                            ccis.UpdateType = GetUpdateType(audit.Action)

                            If ccis.UpdateType <> CCISUpdateType.Delete Then
                                d.GetCaseRecordKey(audit.SourceTableID, ccis.RecordKey, ccis.FileCode)

                                ccis.SortDateTime = audit.CreateDate

                                ' ExportRecord is not among the CheckIfExists arguments, so
                                ' clearing it after the check does not affect the match.
                                Dim isCheckMatch As Boolean = d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime)

                                ccis.ExportRecord = ""

                                If Not isCheckMatch Then
                                    d.AddCCIS(ccis)
                                End If
                            Else 'UpdateType is Delete
                                ' A zero AuditID sends the delete down the same live-row lookup
                                ' that inserts and updates use.
                                If audit.AuditID = 0 Then   'estabished only in audit table for key change..(change to Non-numeric case)
                                    d.GetCaseRecordKey(audit.SourceTableID, ccis.RecordKey, ccis.FileCode)

                                    ccis.SortDateTime = audit.CreateDate

                                    Dim isCheckMatch As Boolean = d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime)

                                    ccis.ExportRecord = ""

                                    If Not isCheckMatch Then
                                        d.AddCCIS(ccis)
                                    End If
                                Else
                                    ' Here the audit row itself carries the keys: OldXml is the
                                    ' record key and the first two characters of NewXml are the
                                    ' file code. For NewXml "XY-DELETE", FileCode becomes "XY" and
                                    ' Substring(3) yields "DELETE". A NewXml shorter than two
                                    ' characters throws on Substring(0, 2).
                                    ccis.RecordKey = audit.OldXml
                                    ccis.FileCode = audit.NewXml.Substring(0, 2)
                                    ccis.SortDateTime = audit.CreateDate

                                    Dim isCheckMatch As Boolean = d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime)

                                    ' Character index 2 is skipped; any tail other than exactly
                                    ' "DELETE", including an empty tail when NewXml has three
                                    ' characters, selects the case-number-change marker.
                                    If audit.NewXml.Substring(3) = "DELETE" Then
                                        ' On this path ExportRecord holds a marker naming the kind
                                        ' of delete rather than record content.
                                        ccis.ExportRecord = "tblAuditDelete"
                                    Else
                                        ccis.ExportRecord = "tblAuditChangeCaseNbr"
                                    End If

                                    If Not isCheckMatch Then
                                        d.AddCCIS(ccis)

                                    End If
                                End If

                            End If

                            ' A fresh object is built for the second entry so none of the
                            ' case-data entry's fields are reused; the branching repeats the
                            ' case-data logic exactly, with only FileType differing.
                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISActionCauseFile
                            ccis.SourceTableID = audit.SourceTableID
                            ccis.UpdateType = GetUpdateType(audit.Action)

                            If ccis.UpdateType <> CCISUpdateType.Delete Then
                                d.GetCaseRecordKey(audit.SourceTableID, ccis.RecordKey, ccis.FileCode)

                                ccis.SortDateTime = audit.CreateDate

                                Dim isCheckMatch As Boolean = d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime)

                                ccis.ExportRecord = ""

                                If Not isCheckMatch Then
                                    d.AddCCIS(ccis)

                                End If
                            Else   'UpdateType is Delete
                                ' As above, a zero AuditID means the delete is resolved from the
                                ' live case row.
                                If audit.AuditID = 0 Then   'estabished only in audit table for key change..(change to Non-Numeric case)
                                    d.GetCaseRecordKey(audit.SourceTableID, ccis.RecordKey, ccis.FileCode)

                                    ccis.SortDateTime = audit.CreateDate

                                    Dim isCheckMatch As Boolean = d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime)

                                    ccis.ExportRecord = ""

                                    If Not isCheckMatch Then
                                        d.AddCCIS(ccis)

                                    End If
                                Else
                                    ' Same OldXml/NewXml decoding as the case-data delete: key
                                    ' from OldXml, two-character file code, and marker chosen by
                                    ' the text after index 3.
                                    ccis.RecordKey = audit.OldXml
                                    ccis.FileCode = audit.NewXml.Substring(0, 2)
                                    ccis.SortDateTime = audit.CreateDate

                                    Dim isCheckMatch As Boolean = d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime)

                                    If audit.NewXml.Substring(3) = "DELETE" Then
                                        ccis.ExportRecord = "tblAuditDelete"
                                    Else
                                        ccis.ExportRecord = "tblAuditChangeCaseNbr"
                                    End If

                                    If Not isCheckMatch Then
                                        d.AddCCIS(ccis)

                                    End If
                                End If

                            End If

                        ' A docket insert also queues a case-data entry for the parent case, keyed
                        ' on ParentTableID rather than the docket row's own ID; docket updates and
                        ' deletes skip that entry.
                        Case "TBLCASEDOCKET"  'the CCIS type for fetching key change data from audit table

                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISCaseDataFile
                            ccis.SourceTableID = audit.ParentTableID
                            ccis.UpdateType = GetUpdateType(audit.Action)

                            If ccis.UpdateType = CCISUpdateType.Add Then
                                d.GetCaseRecordKey(audit.ParentTableID, ccis.RecordKey, ccis.FileCode)

                                ccis.SortDateTime = audit.CreateDate

                                ' The check uses UpdateType Add, so it matches only case-data adds
                                ' with the same key and CreateDate, not updates queued by the
                                ' TBLCASE branch.
                                Dim isCheckMatch As Boolean = d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime)

                                ccis.ExportRecord = ""

                                If Not isCheckMatch Then
                                    d.AddCCIS(ccis)
                                End If
                            End If

                            ' The docket row itself always produces a progress-docket-detail
                            ' entry, resolved from OldXml on delete and from SourceTableID
                            ' otherwise.
                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISProgressDocketDetailFile
                            ccis.SourceTableID = audit.SourceTableID
                            ccis.UpdateType = GetUpdateType(audit.Action)

                            If ccis.UpdateType = CCISUpdateType.Delete Then
                                isCodeExist = d.GetProgressDocketDetailRecordKey(audit.OldXml, ccis.RecordKey, ccis.FileCode, ccis.ExportRecord)
                            Else
                                isCodeExist = d.GetProgressDocketDetailRecordKey(audit.SourceTableID, ccis.RecordKey, ccis.FileCode)
                                ccis.ExportRecord = "" 'not needed for insert or update
                            End If

                            ccis.SortDateTime = audit.CreateDate

                            If isCodeExist Then
                                If Not d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime) Then
                                    d.AddCCIS(ccis)

                                End If
                            End If

                        ' Court event rows follow the common pattern: lookup result gates the
                        ' entry, then CheckIfExists deduplicates on all five values.
                        Case "TBLCASEEVENT" 'the CCIS type for fetching data from audit table

                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISCourtEventsDetailFile
                            ccis.SourceTableID = audit.SourceTableID
                            ccis.UpdateType = GetUpdateType(audit.Action)

                            If ccis.UpdateType = CCISUpdateType.Delete Then
                                isCodeExist = d.GetCaseCourtEventRecordKey(audit.OldXml, ccis.RecordKey, ccis.FileCode, ccis.ExportRecord)
                            Else
                                isCodeExist = d.GetCaseCourtEventRecordKey(audit.SourceTableID, ccis.RecordKey, ccis.FileCode)
                                ccis.ExportRecord = ""   'not needed for insert or update
                            End If

                            ccis.SortDateTime = audit.CreateDate

                            If isCodeExist Then
                                If Not d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime) Then
                                    d.AddCCIS(ccis)

                                End If
                            End If

                        ' Fee rows follow the common pattern under the financial-detail file.
                        Case "TBLCASEFEE" 'the CCIS type for fetching data from audit table

                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISFinancialDetailFile
                            ccis.SourceTableID = audit.SourceTableID
                            ccis.UpdateType = GetUpdateType(audit.Action)

                            If ccis.UpdateType = CCISUpdateType.Delete Then
                                isCodeExist = d.GetCaseFinancialRecordKey(audit.OldXml, ccis.RecordKey, ccis.FileCode, ccis.ExportRecord)
                            Else
                                isCodeExist = d.GetCaseFinancialRecordKey(audit.SourceTableID, ccis.RecordKey, ccis.FileCode)
                                ccis.ExportRecord = ""   'not needed for insert or update
                            End If

                            ccis.SortDateTime = audit.CreateDate

                            If isCodeExist Then
                                If Not d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime) Then
                                    d.AddCCIS(ccis)

                                End If
                            End If

                        ' Reopen rows follow the common pattern under the reopen-date-history
                        ' file.
                        Case "TBLCASEREOPEN"  'the CCIS type for fetching data from audit table

                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISReopenDateHistory
                            ccis.SourceTableID = audit.SourceTableID
                            ccis.UpdateType = GetUpdateType(audit.Action)

                            If ccis.UpdateType = CCISUpdateType.Delete Then
                                isCodeExist = d.GetCaseReopenRecordKey(audit.OldXml, ccis.RecordKey, ccis.FileCode, ccis.ExportRecord)
                            Else
                                isCodeExist = d.GetCaseReopenRecordKey(audit.SourceTableID, ccis.RecordKey, ccis.FileCode)
                                ccis.ExportRecord = ""   'not needed for insert or update
                            End If

                            ccis.SortDateTime = audit.CreateDate

                            If isCodeExist Then
                                If Not d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime) Then
                                    d.AddCCIS(ccis)

                                End If
                            End If

                        ' A charge change can queue up to three entries: charges detail, sentence
                        ' detail when sentence fields appear in NewXml, and an OBTS entry resolved
                        ' separately.
                        Case "TBLCASECHARGE"  'the CCIS type for fetching data from audit table

                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISChargesDetailFile
                            ccis.SourceTableID = audit.SourceTableID
                            ccis.UpdateType = GetUpdateType(audit.Action)

                            If ccis.UpdateType = CCISUpdateType.Delete Then
                                isCodeExist = d.GetCaseChargeRecordKey(audit.OldXml, ccis.RecordKey, ccis.FileCode, ccis.ExportRecord)
                            Else
                                isCodeExist = d.GetCaseChargeRecordKey(audit.SourceTableID, ccis.RecordKey, ccis.FileCode)
                                ccis.ExportRecord = ""   'not needed for insert or update
                            End If

                            ccis.SortDateTime = audit.CreateDate

                            If isCodeExist Then
                                If Not d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime) Then
                                    d.AddCCIS(ccis)
                                End If
                                'Added for VTCCIS table 11012 duplicated record with 11010
                                If mCourtExport.CheckIfContentExists(CCISSentenceFields, audit.NewXml) Then
                                    ' The same object already passed to AddCCIS is changed here;
                                    ' only FileType and ExportRecord differ, so the sentence entry
                                    ' shares RecordKey, FileCode, UpdateType and SortDateTime with
                                    ' the charges entry. For deletes this also clears the
                                    ' ExportRecord set by the charge lookup.
                                    ccis.FileType = bExportCCISBase.CCISSentenceDetailFile
                                    ccis.ExportRecord = ""
                                    If Not d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime) Then
                                        d.AddCCIS(ccis)
                                    End If
                                End If

                            End If

                            ' The OBTS entry depends only on its own lookup, not on whether the
                            ' charges or sentence entries were queued.
                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISOBTSFile
                            ccis.SourceTableID = audit.SourceTableID
                            ccis.UpdateType = GetUpdateType(audit.Action)

                            If ccis.UpdateType = CCISUpdateType.Delete Then
                                isCodeExist = d.GetOBTSAuditRecordKey(audit.OldXml, ccis.RecordKey, ccis.FileCode, ccis.ExportRecord)
                            Else
                                isCodeExist = d.GetOBTSAuditRecordKey(audit.SourceTableID, ccis.RecordKey, ccis.FileCode)
                                ccis.ExportRecord = ""   'not needed for insert or update
                            End If

                            ccis.SortDateTime = audit.CreateDate

                            If isCodeExist Then
                                If Not d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime) Then
                                    d.AddCCIS(ccis)

                                End If
                            End If

                        ' Process-action entries also carry the parent table name and ID from the
                        ' audit row and are stored through AddCCISWithParent; the delete lookup
                        ' gets SourceTableID along with OldXml.
                        Case "TBLCASEPROCESSACTION"  'the CCIS type for fetching data from audit table

                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISWarrantSummonsCapiasDetailFile
                            ccis.SourceTableID = audit.SourceTableID
                            ccis.ParentTableName = audit.ParentTableName
                            ccis.ParentTableID = audit.ParentTableID

                            ccis.UpdateType = GetUpdateType(audit.Action)

                            If ccis.UpdateType = CCISUpdateType.Delete Then
                                isCodeExist = d.GetCaseWarrantSummonsCapiasCPARecordKey(audit.SourceTableID, audit.OldXml, ccis.RecordKey, ccis.FileCode, ccis.ExportRecord)
                            Else
                                isCodeExist = d.GetCaseWarrantSummonsCapiasCPARecordKey(audit.SourceTableID, ccis.RecordKey, ccis.FileCode)
                                ccis.ExportRecord = ""   'not needed for insert or update
                            End If

                            ccis.SortDateTime = audit.CreateDate

                            If isCodeExist Then
                                If Not d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime) Then
                                    d.AddCCISWithParent(ccis)
                                End If
                            End If

                        ' Shares the warrant/summons/capias file type with TBLCASEPROCESSACTION,
                        ' so CheckIfExists can match entries from either table. Both lookups take
                        ' ParentTableID and SourceTableID, and the delete lookup also takes
                        ' AuditID and OldXml.
                        Case "TBLCASEPROCESSACTIONCASECHARGE"  'the CCIS type for fetching data from audit table

                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISWarrantSummonsCapiasDetailFile
                            ccis.SourceTableID = audit.SourceTableID
                            ccis.ParentTableName = audit.ParentTableName
                            ccis.ParentTableID = audit.ParentTableID

                            ccis.UpdateType = GetUpdateType(audit.Action)

                            If ccis.UpdateType = CCISUpdateType.Delete Then
                                isCodeExist = d.GetCaseWarrantSummonsCapiasCPACCRecordKey(audit.AuditID, audit.ParentTableID, audit.SourceTableID, audit.OldXml, ccis.RecordKey, ccis.FileCode, ccis.ExportRecord)
                            Else
                                isCodeExist = d.GetCaseWarrantSummonsCapiasCPACCRecordKey(audit.ParentTableID, audit.SourceTableID, ccis.RecordKey, ccis.FileCode)
                                ccis.ExportRecord = ""   'not needed for insert or update
                            End If

                            ccis.SortDateTime = audit.CreateDate

                            If isCodeExist Then
                                If Not d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime) Then
                                    d.AddCCISWithParent(ccis)
                                End If
                            End If
                        ' Judge assignment history rows follow the common pattern under the
                        ' judge-history file.
                        Case "TBLCASEJUDGEASSIGNMENTHISTORY"
                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISJudgeHistoryFile
                            ccis.SourceTableID = audit.SourceTableID
                            ccis.UpdateType = GetUpdateType(audit.Action)

                            If ccis.UpdateType = CCISUpdateType.Delete Then
                                isCodeExist = d.GetCaseJudgeAssignmentHistoryRecordKey(audit.OldXml, ccis.RecordKey, ccis.FileCode, ccis.ExportRecord)
                            Else
                                isCodeExist = d.GetCaseJudgeAssignmentHistoryRecordKey(audit.SourceTableID, ccis.RecordKey, ccis.FileCode)
                                ccis.ExportRecord = ""   'not needed for insert or update
                            End If

                            ccis.SortDateTime = audit.CreateDate

                            If isCodeExist Then
                                If Not d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime) Then
                                    d.AddCCIS(ccis)
                                End If
                            End If

                        ' No lookup is made: the audit row's ParentTableName serves as the file
                        ' code, and the key is built directly, so every such row is queued unless
                        ' CheckIfExists matches.
                        Case "JUDGEMAP"     'the CCIS type for fetching data from audit table
                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISJudgeFile
                            ccis.FileCode = audit.ParentTableName
                            ccis.SourceTableID = audit.SourceTableID
                            ccis.UpdateType = GetUpdateType(audit.Action)
                            ccis.ExportRecord = ""


                            ' The ID is zero-padded to 15 characters behind the name;
                            ' ParentTableName "JX" with SourceTableID 42 gives
                            ' "JX000000000000042". PadLeft never truncates, so longer IDs keep all
                            ' their digits.
                            ccis.RecordKey = audit.ParentTableName & audit.SourceTableID.ToString.PadLeft(15, "0"c)
                            ccis.SortDateTime = audit.CreateDate

                            If Not d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime) Then
                                d.AddCCIS(ccis)
                            End If
                        ' Here the file code comes from OldXml, while the record key is built with
                        ' the same name-plus-padded-ID rule as the judge map.
                        Case "TBLDOCKETCODE"    'the CCIS type for fetching data from audit table
                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISDocketMapFile
                            ccis.FileCode = audit.OldXml
                            ccis.SourceTableID = audit.SourceTableID
                            ccis.UpdateType = GetUpdateType(audit.Action)
                            ccis.ExportRecord = ""

                            ccis.RecordKey = audit.ParentTableName & audit.SourceTableID.ToString.PadLeft(15, "0"c)
                            ccis.SortDateTime = audit.CreateDate

                            If Not d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime) Then
                                d.AddCCIS(ccis)
                            End If
                        ' Unlike the two branches above, the record key is ParentTableName alone
                        ' with no ID appended, so rows sharing that name and file code collide in
                        ' CheckIfExists when their action and CreateDate also match.
                        Case "TBLEVENTTYPE"
                            ccis = New cCCIS
                            ccis.FileType = bExportCCISBase.CCISCourtEventMapFile
                            ccis.FileCode = audit.OldXml
                            ccis.SourceTableID = audit.SourceTableID
                            ccis.UpdateType = GetUpdateType(audit.Action)
                            ccis.ExportRecord = ""
                            ccis.RecordKey = audit.ParentTableName
                            ccis.SortDateTime = audit.CreateDate

                            If Not d.CheckIfExists(ccis.FileType, ccis.FileCode, ccis.UpdateType, ccis.RecordKey, ccis.SortDateTime) Then
                                d.AddCCIS(ccis)
                            End If

                    End Select
                Next
            End Using
            ' Reached only after every audit row is processed; the Using block has already
            ' disposed the data object.
            Return True
        Catch ex As Exception
            ' A bare Throw keeps the original stack trace; entries queued before the failure are
            ' not undone here.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Maps an audit action text to a CCISUpdateType value, ignoring case; a Nothing action throws
    ''' and the exception is rethrown.
    ''' </summary>
    Private Shared Function GetUpdateType(ByVal action As String) As Integer

        Try
            Dim retValue As Integer

            Select Case action.ToUpper
                Case "INSERT"
                    retValue = CCISUpdateType.Add
                Case "UPDATE"
                    retValue = CCISUpdateType.Update
                Case "DELETE"
                    retValue = CCISUpdateType.Delete
                Case Else
                    ' An unrecognised action yields 0. In LoadData such a row takes the non-delete
                    ' paths: it is dropped in the TBLCASEPARTY08A branch and skips the docket's
                    ' case-data entry, which requires Add.
                    retValue = 0
            End Select

            Return retValue

        Catch ex As Exception
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Fetches one queued entry by its ID through a short-lived dCCIS.
    ''' </summary>
    Public Shared Function GetCCIS(ByVal ccisID As Long) As cCCIS
        Try
            Using d As New dCCIS(ConfigurationManager.AppSettings("ConnectionString"))
                Return d.GetCCIS(ccisID)
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Calls the two-argument dCCIS.GetCCIS overload, returning every queued entry for the given
    ''' file type and file code as a collection.
    ''' </summary>
    Public Shared Function GetCCISs(ByVal fileType As String, ByVal fileCode As String) As cCCISs
        Try
            Using d As New dCCIS(ConfigurationManager.AppSettings("ConnectionString"))
                Return d.GetCCIS(fileType, fileCode)
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Removes one queued entry by ID and returns the data layer's Boolean result.
    ''' </summary>
    Public Shared Function DeleteCCIS(ByVal ccisID As Long) As Boolean
        Try
            Using d As New dCCIS(ConfigurationManager.AppSettings("ConnectionString"))
                Return d.DeleteCCIS(ccisID)
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Empties the queue through dCCIS.ClearCCIS and returns its Boolean result.
    ''' </summary>
    Public Shared Function ClearCCIS() As Boolean
        Try
            Using d As New dCCIS(ConfigurationManager.AppSettings("ConnectionString"))
                Return d.ClearCCIS
            End Using
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
