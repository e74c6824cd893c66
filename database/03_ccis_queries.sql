-- CCIS 3.0 report queries (tblQuery, QueryType 'Export'). Each text returns, for the id its data class binds,
-- the columns its record writer in bExportCCIS.vb reads, in writer/enum order. Column 1 (UpdateType) is never read.
-- CountyCode is the tblSetting 'CountyCode' value. For the delete form GetQueryD adds TOP(1) to SELECT, replaces the
-- listed alias.columns with @names (filled from tblCCIS30.ExportRecord) and cuts the text at the last WHERE, so each
-- text has one SELECT and one WHERE (11002 excepted: GetQueryD leaves it alone). A delete-form date that arrives as ''
-- is turned into NULL before fnCCISReformatDate, so it prints empty.
-- Keys (exact): CCIS3.0_11001 ... CCIS3.0_11024 and CCIS3.0_11016_Delete.

-- 11001 Case Name -> ExportCCISCaseNameFileRecord (29 columns, enum CaseNameFile).
-- Live: @CasePartyID (dCCISCaseName). Delete: GetQueryD makes cp.CaseID/cp.PartyID/cp.CasePartyType the ExportRecord values
-- (caseID|partyID|'type'), adds TOP(1) and cuts the final WHERE; the case, party and name rows are found from those values.
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, QueryText) VALUES ('CCIS3.0_11001', 'Export', 'CCIS 3.0 Case Name File',
'SELECT ''01'' AS RecordType, '''' AS UpdateType, cs.SettingValue AS CountyCode, dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID, c.UniformCaseNumber,
 cp.PartyID AS PIN, p.SSN, dbo.fnGetDisplayNameByPartyID(cp.PartyID) AS Name,
 dbo.fnCCISGetNameTypeByPartyTypeCourtTypeID(cp.CasePartyType, c.CourtTypeID) AS NameType,
 dbo.fnCCISReformatDate(p.DOB) AS DOB, p.Gender, p.Race,
 p.Address1 AS PartyAddress1, p.Address2 AS PartyAddress2, p.CityStateZip AS PartyCityStateZip, '''' AS PrivacyCode,
 p.DriversLicenseNumber AS DLNumber, pn.LastName, pn.FirstName, pn.MiddleName, pn.Suffix,
 '''' AS PlaceOfBirth, '''' AS DateOfDeath, '''' AS OBTSNumber, p.SID, '''' AS DomesticViolenceIndicator, '''' AS AddressCountry,
 '''' AS PrimaryPartyPIN, '''' AS JuvenileIndicator
FROM tblCaseParty cp
 INNER JOIN tblCase c ON c.CaseID = cp.CaseID
 INNER JOIN tblCourtType ct ON ct.CourtTypeID = c.CourtTypeID
 LEFT JOIN tblParty p ON p.PartyID = cp.PartyID
 LEFT JOIN tblPartyName pn ON pn.PartyID = cp.PartyID
 LEFT JOIN tblSetting cs ON cs.SettingKey = ''CountyCode''
WHERE cp.CasePartyID = @CasePartyID')
GO

-- 11002 Case Data -> ExportCCISCaseDataFileRecord (35 columns, enum CaseDataFile).
-- Live: @CaseID (dCCISCaseData). GetQueryD leaves this text alone; deletes use the three queries in bExportCCIS.
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, QueryText) VALUES ('CCIS3.0_11002', 'Export', 'CCIS 3.0 Case Data File',
'SELECT ''02'' AS RecordType, '''' AS UpdateType, cs.SettingValue AS CountyCode, dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID, c.UniformCaseNumber,
 c.CaseNumber, dbo.fnCCISReformatDate(c.CaseOpenDate) AS CaseOpenDate, ct.CourtType, ct.CourtTypeDescription,
 dbo.fnGetDisplayNameByPartyID(c.JudgeID) AS JudgeName,
 CASE WHEN EXISTS (SELECT cpa.CaseProcessActionID FROM tblCaseProcessAction cpa WHERE cpa.CaseID = c.CaseID AND cpa.ExecuteDate IS NULL) THEN ''Y'' ELSE ''N'' END AS OutstandingWarrantSummonCapias,
 (SELECT TOP 1 dbo.fnCCISReformatDate(cr.ReopenDate) FROM tblCaseReopen cr WHERE cr.CaseID = c.CaseID ORDER BY cr.ReopenDate DESC) AS ReOpenDate,
 (SELECT TOP 1 cr.ReopenReason FROM tblCaseReopen cr WHERE cr.CaseID = c.CaseID ORDER BY cr.ReopenDate DESC) AS ReOpenReason,
 (SELECT TOP 1 dbo.fnCCISReformatDate(cr.ReopenCloseDate) FROM tblCaseReopen cr WHERE cr.CaseID = c.CaseID ORDER BY cr.ReopenDate DESC) AS ReOpenCloseDate,
 c.CaseStatus AS CaseStatusDescription, dbo.fnCCISReformatDate(c.AppealDate) AS AppealDate,
 (SELECT TOP 1 dbo.fnCCISReformatDate(cd.DocketDate) FROM tblCaseDocket cd WHERE cd.CaseID = c.CaseID ORDER BY cd.DocketDate DESC) AS LastDocketDate,
 dbo.fnCCISReformatDate(c.DispositionDate) AS DispositionDate,
 '''' AS Contested, '''' AS JuryTrial, '''' AS JudgeAtDisposition, '''' AS SecurityFlag,
 CASE WHEN c.CaseStatus = ''CLOSED'' THEN ''Y'' ELSE ''N'' END AS ClosedCase, '''' AS CourtCaseWebUrl,
 dbo.fnCCISReformatDate(c.CreateDate) AS CaseSystemEntryDate, '''' AS SRSCategory, '''' AS SpecialReportCategory, '''' AS SRSDispositionType,
 c.EstimatedEstateValue, c.ProbateBondAmount, '''' AS EstateTax, '''' AS Heirs, c.Division, '''' AS CaseViewingMatrix, '''' AS CaseStatusCode
FROM tblCase c
 INNER JOIN tblCourtType ct ON ct.CourtTypeID = c.CourtTypeID
 LEFT JOIN tblSetting cs ON cs.SettingKey = ''CountyCode''
WHERE c.CaseID = @CaseID')
GO

-- 11003 Court Events -> ExportCCISCourtEventsDetailFile (15 columns, enum CourtEventsDetailFile; column 14 'CANCEL...' writes D).
-- Live: @CaseEventID (dCCISCourtEvents). Delete: ce.CaseID/ce.EventID/ce.CaseEventTypeID become caseID|eventID|caseEventTypeID.
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, QueryText) VALUES ('CCIS3.0_11003', 'Export', 'CCIS 3.0 Court Events Detail File',
'SELECT ''03'' AS RecordType, '''' AS UpdateType, cs.SettingValue AS CountyCode, dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID, c.UniformCaseNumber,
 dbo.fnCCISReformatDate(e.StartDateTime) AS CourtAppearanceDate, dbo.fnGetDisplayNameByPartyID(c.JudgeID) AS JudgeName,
 ISNULL(cet.EventTypeDescription, et.EventTypeDescription) AS DocketType, CONVERT(varchar(5), e.StartDateTime, 108) AS CourtAppearanceTime,
 e.Location AS CourtLocation, e.CourtRoom,
 (select MIN(pn.LastName) from tblCaseParty att inner join tblCaseParty cl on cl.CasePartyID = att.ParentCasePartyID inner join tblPartyName pn on pn.PartyID = att.PartyID where att.CaseID = c.CaseID and cl.CasePartyType = ''PLT'') AS PlaintiffAttorneyName,
 (select MIN(pn.LastName) from tblCaseParty att inner join tblCaseParty cl on cl.CasePartyID = att.ParentCasePartyID inner join tblPartyName pn on pn.PartyID = att.PartyID where att.CaseID = c.CaseID and cl.CasePartyType = ''DEF'') AS DefendantAttorneyName, c.Division,
 ce.EventResult AS CourtResultCCISCode
FROM tblCaseEvent ce
 INNER JOIN tblCase c ON c.CaseID = ce.CaseID
 INNER JOIN tblCourtType ct ON ct.CourtTypeID = c.CourtTypeID
 LEFT JOIN tblEvent e ON e.EventID = ce.EventID
 LEFT JOIN tblEventType et ON et.EventTypeID = e.EventTypeID
 LEFT JOIN tblEventType cet ON cet.EventTypeID = ce.CaseEventTypeID
 LEFT JOIN tblSetting cs ON cs.SettingKey = ''CountyCode''
WHERE ce.CaseEventID = @CaseEventID')
GO

-- 11004 Financial -> ExportCCISFinancialDetailFile (12 columns, enum FinancialDetailFile; money columns 6-9, 11).
-- Live: @CaseFeeID (dCCISFinancialDetail). Delete: cf.CaseID/cf.CaseChargeID become caseID|caseChargeID.
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, QueryText) VALUES ('CCIS3.0_11004', 'Export', 'CCIS 3.0 Financial Detail File',
'SELECT ''04'' AS RecordType, '''' AS UpdateType, cs.SettingValue AS CountyCode, dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID, c.UniformCaseNumber,
 cc.InitialSequenceNumber AS ChargeSequenceNumber,
 cf.AmountDue AS TotalAmountDue, cf.AmountPaid AS TotalAmountPaid, cf.RestitutionDue AS TotalRestitutionDue, cf.RestitutionPaid AS TotalRestitutionPaid,
 dbo.fnCCISReformatDate(cf.LastPaymentDate) AS LastPaymentDate, cf.AttorneyLienAmount AS AttorneyLienAssessmentAmount
FROM tblCaseFee cf
 INNER JOIN tblCase c ON c.CaseID = cf.CaseID
 INNER JOIN tblCourtType ct ON ct.CourtTypeID = c.CourtTypeID
 LEFT JOIN tblCaseCharge cc ON cc.CaseChargeID = cf.CaseChargeID
 LEFT JOIN tblSetting cs ON cs.SettingKey = ''CountyCode''
WHERE cf.CaseFeeID = @CaseFeeID')
GO

-- 11005 Progress Docket -> ExportCCISProgressDocketDetailFile (15 columns, enum CaseProgressDocket).
-- Live: @CaseDocketID (dCCISProgressDocketDetail). GetQueryD keeps this WHERE: in the delete form cd.CaseID/cd.CCISSequenceNumber/
-- cd.DocketDate/cd.DocketCodeID/cd.CreateDate are the ExportRecord values, the WHERE reads c.CaseID = <caseID> and the docket
-- join finds nothing (the row is gone); the text still holds @CaseDocketID there, so the delete call must supply it (any value).
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, QueryText) VALUES ('CCIS3.0_11005', 'Export', 'CCIS 3.0 Progress Docket Detail File',
'SELECT ''05'' AS RecordType, '''' AS UpdateType, cs.SettingValue AS CountyCode, dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID, c.UniformCaseNumber,
 cd.CCISSequenceNumber AS DocketIdentifier, dbo.fnCCISReformatDate(cd.DocketDate) AS DocketActionDate,
 dbo.fnCCISTenCharacterDocketCode(cd.DocketCodeID) AS DocketCode, cd.DocketText, '''' AS CountyInfo,
 dbo.fnCCISReformatDate(CASE WHEN cd.CreateDate = '''' THEN NULL ELSE cd.CreateDate END) AS SystemEntryDate,
 '''' AS NonActivityFlag, '''' AS DocketSecurity, cd.PageCount, '''' AS LocalSequenceNumber
FROM tblCase c
 INNER JOIN tblCourtType ct ON ct.CourtTypeID = c.CourtTypeID
 LEFT JOIN tblCaseDocket cd ON cd.CaseDocketID = @CaseDocketID
 LEFT JOIN tblSetting cs ON cs.SettingKey = ''CountyCode''
WHERE c.CaseID = cd.CaseID')
GO

-- 11006 Name Type -> ExportCCISCaseNameTypeFile (7 columns, enum NameTypeFile).
-- Live: @CasePartyID (dCCISCaseName). Delete: as 11001 (caseID|partyID|'type').
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, QueryText) VALUES ('CCIS3.0_11006', 'Export', 'CCIS 3.0 Name Type File',
'SELECT ''06'' AS RecordType, '''' AS UpdateType, cs.SettingValue AS CountyCode, dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID, c.UniformCaseNumber,
 cp.PartyID AS PersonalIdentificationNumber,
 dbo.fnCCISGetNameTypeByPartyTypeCourtTypeID(cp.CasePartyType, c.CourtTypeID) AS NameType
FROM tblCaseParty cp
 INNER JOIN tblCase c ON c.CaseID = cp.CaseID
 INNER JOIN tblCourtType ct ON ct.CourtTypeID = c.CourtTypeID
 LEFT JOIN tblSetting cs ON cs.SettingKey = ''CountyCode''
WHERE cp.CasePartyID = @CasePartyID')
GO

-- 11007 Reopen History -> ExportCCISCaseReopenHistoryFile (8 columns, enum ReopenDateHistory).
-- Live: @CaseReopenID (dCCISCaseReopenDateHistory). Delete: cro.CaseID/cro.ReopenDate/cro.ReopenReason/cro.ReopenCloseDate
-- become caseID|'date'|'reason'|'date' (a date may be '', printed empty).
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, QueryText) VALUES ('CCIS3.0_11007', 'Export', 'CCIS 3.0 Reopen Date History File',
'SELECT ''07'' AS RecordType, '''' AS UpdateType, cs.SettingValue AS CountyCode, dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID, c.UniformCaseNumber,
 dbo.fnCCISReformatDate(CASE WHEN cro.ReopenDate = '''' THEN NULL ELSE cro.ReopenDate END) AS ReopenDate, cro.ReopenReason,
 dbo.fnCCISReformatDate(CASE WHEN cro.ReopenCloseDate = '''' THEN NULL ELSE cro.ReopenCloseDate END) AS ReopenCloseDate
FROM tblCaseReopen cro
 INNER JOIN tblCase c ON c.CaseID = cro.CaseID
 INNER JOIN tblCourtType ct ON ct.CourtTypeID = c.CourtTypeID
 LEFT JOIN tblSetting cs ON cs.SettingKey = ''CountyCode''
WHERE cro.CaseReopenID = @CaseReopenID')
GO

-- 11008 Attorney Cross Reference -> ExportCCISAttorneyCrossReferenceFile (11 columns, enum AttorneyCrossReference).
-- Live: @CasePartyID of the attorney (dCCISAttorneyCrossRef). Delete: cp.CaseID, cpCl.PartyID (client), cp.PartyID (attorney),
-- cp.CasePartySubType, cp.CreateDate, cp.DeactivateDate become the first six ExportRecord values.
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, QueryText) VALUES ('CCIS3.0_11008', 'Export', 'CCIS 3.0 Attorney Cross Reference File',
'SELECT ''08'' AS RecordType, '''' AS UpdateType, cs.SettingValue AS CountyCode, dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID, c.UniformCaseNumber,
 cpCl.PartyID AS ClientPin, dbo.fnCCISGetBarNumber(cp.PartyID) AS FloridaBarNumber, cp.CasePartySubType AS AttorneyType,
 dbo.fnCCISReformatDate(CASE WHEN cp.CreateDate = '''' THEN NULL ELSE cp.CreateDate END) AS AppointmentDate, '''' AS AppointingJudge,
 dbo.fnCCISReformatDate(CASE WHEN cp.DeactivateDate = '''' THEN NULL ELSE cp.DeactivateDate END) AS WithdrawalDate
FROM tblCaseParty cp
 INNER JOIN tblCase c ON c.CaseID = cp.CaseID
 INNER JOIN tblCourtType ct ON ct.CourtTypeID = c.CourtTypeID
 LEFT JOIN tblCaseParty cpCl ON cpCl.CasePartyID = cp.ParentCasePartyID
 LEFT JOIN tblSetting cs ON cs.SettingKey = ''CountyCode''
WHERE cp.CasePartyID = @CasePartyID')
GO

-- 11009 Parcel -> ExportCCISParcelFile (9 columns, enum ParcelFile). The parcel is a case party; its display name is the parcel id.
-- Live: @CasePartyID (dCCISParcelDetail). Delete: cp.CaseID/cp.PartyID become ExportRecord values 1 and 3.
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, QueryText) VALUES ('CCIS3.0_11009', 'Export', 'CCIS 3.0 Parcel File',
'SELECT ''09'' AS RecordType, '''' AS UpdateType, cs.SettingValue AS CountyCode, dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID, c.UniformCaseNumber,
 dbo.fnGetDisplayNameByPartyID(cp.PartyID) AS ParcelID, dbo.fnCCISReformatDate(c.CaseOpenDate) AS ClerkFileDate,
 dbo.fnCCISReformatDate(c.DispositionDate) AS DispositionDate, '''' AS SRSDispositionType
FROM tblCaseParty cp
 INNER JOIN tblCase c ON c.CaseID = cp.CaseID
 INNER JOIN tblCourtType ct ON ct.CourtTypeID = c.CourtTypeID
 LEFT JOIN tblSetting cs ON cs.SettingKey = ''CountyCode''
WHERE cp.CasePartyID = @CasePartyID')
GO

-- 11010 Charges -> ExportCCISChargesDetailFile (31 columns, enum ChargesDetailFile). Statutes are tblLookup rows
-- (LookupGroup 'Statute', LookupID = statute ID, Code = statute number, Description).
-- Live: @CaseChargeID (dCCISChargesDetail). Delete: the eleven cc. columns GetQueryD lists become the ExportRecord values.
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, QueryText) VALUES ('CCIS3.0_11010', 'Export', 'CCIS 3.0 Charges Detail File',
'SELECT ''10'' AS RecordType, '''' AS UpdateType, cs.SettingValue AS CountyCode, dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID, c.UniformCaseNumber,
 cc.InitialSequenceNumber AS ChargeSequenceNumber, dbo.fnCCISReformatDate(CASE WHEN cc.ArrestDate = '''' THEN NULL ELSE cc.ArrestDate END) AS InitialStatusDate,
 dbo.fnCCISReformatDate(CASE WHEN cc.OffenseDate = '''' THEN NULL ELSE cc.OffenseDate END) AS OffenseDate,
 sti.Code AS FLInitialStatuteNumber, sti.Description AS FLInitialStatuteDescription, cc.ProsecutorFinalAction AS ProsecutorAction,
 stp.Code AS FLProsecutorStatuteNumber, stp.Description AS FLProsecutorStatuteDescription,
 dbo.fnCCISReformatDate(CASE WHEN cc.ProsecutorFinalDecisionDate = '''' THEN NULL ELSE cc.ProsecutorFinalDecisionDate END) AS ProsecutorDecisionDate,
 stc.Code AS FLCourtStatuteNumber, stc.Description AS FLCourtStatuteDescription,
 dbo.fnCCISReformatDate(CASE WHEN cc.CourtDecisionDate = '''' THEN NULL ELSE cc.CourtDecisionDate END) AS CourtDecisionDate, cc.CourtActionTaken AS CourtAction,
 '''' AS D6Date, cc.TrialType, '''' AS TrafficDispositionCode, dbo.fnCCISReformatDate(cit.CitationDate) AS CitationIssued, cit.CitationNumber,
 cc.FinalPlea, cc.InitialChargeLevel, cc.InitialChargeDegree, cc.ProsecutorChargeLevel, cc.ProsecutorChargeDegree, cc.ProsecutorChargeCount,
 cc.CourtChargeLevel, cc.CourtChargeDegree
FROM tblCaseCharge cc
 INNER JOIN tblCase c ON c.CaseID = cc.CaseID
 INNER JOIN tblCourtType ct ON ct.CourtTypeID = c.CourtTypeID
 LEFT JOIN tblLookup sti ON sti.LookupGroup = ''Statute'' AND sti.LookupID = cc.InitialStatuteID
 LEFT JOIN tblLookup stp ON stp.LookupGroup = ''Statute'' AND stp.LookupID = cc.ProsecutorStatuteID
 LEFT JOIN tblLookup stc ON stc.LookupGroup = ''Statute'' AND stc.LookupID = cc.CourtStatuteID
 LEFT JOIN tblCitation cit ON cit.CitationID = cc.CitationID
 LEFT JOIN tblSetting cs ON cs.SettingKey = ''CountyCode''
WHERE cc.CaseChargeID = @CaseChargeID')
GO

-- 11011 Warrant/Summons/Capias -> ExportCCISWarrantsCapiasSummonsFile (13 columns, enum WarrantsCapiasSummonsFile).
-- Live: @CaseProcessActionID and @CaseProcessActionCaseChargeID (0 when the action has no charge) (dCCISWarrantSummonsCapiasDetail).
-- Delete: the cp. columns and cc.InitialSequenceNumber become the ExportRecord values; @CaseProcessActionCaseChargeID
-- (before the final WHERE) is filled by the data class.
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, QueryText) VALUES ('CCIS3.0_11011', 'Export', 'CCIS 3.0 Warrant Summons Capias Detail File',
'SELECT ''11'' AS RecordType, '''' AS UpdateType, cs.SettingValue AS CountyCode, dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID, c.UniformCaseNumber,
 cc.InitialSequenceNumber AS ChargeSequenceNumber, cp.CCISSequenceNumber AS WarrantSequenceNumber,
 cp.ProcessActionReasonCode AS ActionOrdered, dbo.fnGetDisplayNameByPartyID(cp.PartyJudgeID) AS IssuingJudge,
 dbo.fnCCISReformatDate(CASE WHEN cp.IssueDate = '''' THEN NULL ELSE cp.IssueDate END) AS IssueDate,
 dbo.fnCCISReformatDate(CASE WHEN cp.ExecuteDate = '''' THEN NULL ELSE cp.ExecuteDate END) AS ExecutionDate,
 cp.ExecuteStatusCode AS ExecutionStatus, c.Division
FROM tblCaseProcessAction cp
 INNER JOIN tblCase c ON c.CaseID = cp.CaseID
 INNER JOIN tblCourtType ct ON ct.CourtTypeID = c.CourtTypeID
 LEFT JOIN tblCaseProcessActionCaseCharge cpacc ON cpacc.CaseProcessActionCaseChargeID = @CaseProcessActionCaseChargeID
 LEFT JOIN tblCaseCharge cc ON cc.CaseChargeID = cpacc.CaseChargeID
 LEFT JOIN tblSetting cs ON cs.SettingKey = ''CountyCode''
WHERE cp.CaseProcessActionID = @CaseProcessActionID')
GO

-- 11012 Sentence -> ExportCCISSentenceDetailFile (50 columns, enum SentenceDetailFile; terms are smallint NOT NULL,
-- column 48 money NOT NULL). Live and delete: @CaseChargeID (dCCISSentenceDetail); the GetQueryD form is never run.
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, QueryText) VALUES ('CCIS3.0_11012', 'Export', 'CCIS 3.0 Sentence Detail File',
'SELECT ''12'' AS RecordType, '''' AS UpdateType, cs.SettingValue AS CountyCode, dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID, c.UniformCaseNumber,
 cc.ChargePhase, cc.InitialSequenceNumber, cc.ProsecutorSequenceNumber, cc.CourtSequenceNumber, cc.SentenceStatus,
 dbo.fnCCISReformatDate(cc.SentenceImposedDate) AS SentenceImposedDate, dbo.fnCCISReformatDate(cc.SentenceEffectiveDate) AS SentenceEffectiveDate,
 cc.ConfinementTypeCode, cc.MinConfinementCode, cc.OBTSMinConfinementYears, cc.OBTSMinConfinementMonths, cc.OBTSMinConfinementDays,
 cc.MaxConfinementCode, cc.OBTSMaxConfinementYears, cc.OBTSMaxConfinementMonths, cc.OBTSMaxConfinementDays,
 cc.OBTSSuspendConfinementYears, cc.OBTSSuspendConfinementMonths, cc.OBTSSuspendConfinementDays,
 cc.CreditTimeServedYears, cc.CreditTimeServedMonths, cc.CreditTimeServedDays,
 cc.ProbationTypeCode, cc.ProbationLengthCode, cc.OBTSProbationLengthYears, cc.OBTSProbationLengthMonths, cc.OBTSProbationLengthDays,
 cc.OBTSCommunityControlYears, cc.OBTSCommunityControlMonths, cc.OBTSCommunityControlDays,
 cc.LicenseSuspendedCode, cc.OBTSLicenseSuspendedYears, cc.OBTSLicenseSuspendedMonths, cc.OBTSLicenseSuspendedDays,
 cc.OBTSDrugTraffickingTermYears, cc.OBTSDrugTraffickingTermMonths, cc.OBTSDrugTraffickingTermDays,
 cc.DLRestrictedCode, cc.LicenseRestrictedCode, cc.OBTSLicenseRestrictedYears, cc.OBTSLicenseRestrictedMonths, cc.OBTSLicenseRestrictedDays,
 dbo.fnGetDisplayNameByPartyID(cc.SentencingJudgeID) AS JudgeName, cc.MoneyImposed, c.Division
FROM tblCaseCharge cc
 INNER JOIN tblCase c ON c.CaseID = cc.CaseID
 INNER JOIN tblCourtType ct ON ct.CourtTypeID = c.CourtTypeID
 LEFT JOIN tblSetting cs ON cs.SettingKey = ''CountyCode''
WHERE cc.CaseChargeID = @CaseChargeID')
GO

-- 11014 OBTS -> ExportCCISOBTSAuditFile (9 columns, enum OBTSFile). The person is the case's DEF party.
-- Live: @CaseChargeID (dCCISOBTSAudit). Delete: cc.CaseID/cc.InitialSequenceNumber/cc.OBTSNumber become caseID|seq|'obts'.
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, QueryText) VALUES ('CCIS3.0_11014', 'Export', 'CCIS 3.0 OBTS File',
'SELECT ''14'' AS RecordType, '''' AS UpdateType, cs.SettingValue AS CountyCode, dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID, c.UniformCaseNumber,
 dp.PartyID AS PIN, cc.InitialSequenceNumber AS ChargeSequenceNumber, p.SID, cc.OBTSNumber
FROM tblCaseCharge cc
 INNER JOIN tblCase c ON c.CaseID = cc.CaseID
 INNER JOIN tblCourtType ct ON ct.CourtTypeID = c.CourtTypeID
 LEFT JOIN tblCaseParty dp ON dp.CaseID = cc.CaseID AND dp.CasePartyType = ''DEF''
 LEFT JOIN tblParty p ON p.PartyID = dp.PartyID
 LEFT JOIN tblSetting cs ON cs.SettingKey = ''CountyCode''
WHERE cc.CaseChargeID = @CaseChargeID')
GO

-- 11016 Judge History -> ExportCCISJudgeHistoryFile (11 columns, enum JudgeHistoryFile).
-- Live: @CaseJudgeAssignmentHistoryID (dCCISJudgeHistoryFile). Deletes run CCIS3.0_11016_Delete below.
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, QueryText) VALUES ('CCIS3.0_11016', 'Export', 'CCIS 3.0 Judge History File',
'SELECT ''16'' AS RecordType, '''' AS UpdateType, cs.SettingValue AS CountyCode, dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID, c.UniformCaseNumber,
 cjah.JudgeID AS PIN, dbo.fnGetDisplayNameByPartyID(cjah.JudgeID) AS JudgeName, p.PrimaryPartySubType AS JudgeType,
 dbo.fnCCISReformatDate(cjah.AssignedDate) AS AssignDate, dbo.fnCCISReformatDate(cjah.UnassignedDate) AS WithdrawDate,
 dbo.fnCCISGetBarNumber(cjah.JudgeID) AS FLBarID
FROM tblCaseJudgeAssignmentHistory cjah
 INNER JOIN tblCase c ON c.CaseID = cjah.CaseID
 INNER JOIN tblCourtType ct ON ct.CourtTypeID = c.CourtTypeID
 LEFT JOIN tblParty p ON p.PartyID = cjah.JudgeID
 LEFT JOIN tblSetting cs ON cs.SettingKey = ''CountyCode''
WHERE cjah.CaseJudgeAssignmentHistoryID = @CaseJudgeAssignmentHistoryID')
GO

-- 11016 Judge History deletes -> ExportCCISJudgeHistoryFile. Run unchanged; dCCISJudgeHistoryFile replaces @CaseID, @JudgeID,
-- @AssignedDate, @CreateDate, @UnassignedDate with the ExportRecord values caseID|judgeID|'assigned'|'create'|'unassigned' or NULL.
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, QueryText) VALUES ('CCIS3.0_11016_Delete', 'Export', 'CCIS 3.0 Judge History File (deletes)',
'SELECT ''16'' AS RecordType, '''' AS UpdateType, cs.SettingValue AS CountyCode, dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID, c.UniformCaseNumber,
 @JudgeID AS PIN, dbo.fnGetDisplayNameByPartyID(@JudgeID) AS JudgeName, p.PrimaryPartySubType AS JudgeType,
 dbo.fnCCISReformatDate(CASE WHEN @AssignedDate = '''' THEN NULL ELSE @AssignedDate END) AS AssignDate, dbo.fnCCISReformatDate(@UnassignedDate) AS WithdrawDate,
 dbo.fnCCISGetBarNumber(@JudgeID) AS FLBarID
FROM tblCase c
 INNER JOIN tblCourtType ct ON ct.CourtTypeID = c.CourtTypeID
 LEFT JOIN tblParty p ON p.PartyID = @JudgeID
 LEFT JOIN tblSetting cs ON cs.SettingKey = ''CountyCode''
WHERE c.CaseID = @CaseID')
GO

-- 11017 Action Cause -> ExportCCISActionCauseFile (13 columns, enum ActionCauseFile). One filing per case.
-- @CaseID and @ApplicationSystemID (dCCISActionCauseFile); @ApplicationSystemID is bound but not needed here
-- (it holds the first two characters of the record key).
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, QueryText) VALUES ('CCIS3.0_11017', 'Export', 'CCIS 3.0 Action Cause File',
'SELECT ''17'' AS RecordType, '''' AS UpdateType, cs.SettingValue AS CountyCode, dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID, c.UniformCaseNumber,
 c.CaseID AS FilingID, dbo.fnCCISReformatDate(c.CaseOpenDate) AS FilingDate, cst.CaseTypeDescription AS FilingDescription,
 cst.CaseTypeCode AS FilingType, '''' AS SRSCategory, CASE WHEN c.CaseStatus = ''CLOSED'' THEN ''N'' ELSE ''Y'' END AS Active,
 '''' AS Contested, dbo.fnCCISReformatDate(c.JudgmentDate) AS JudgmentDate
FROM tblCase c
 INNER JOIN tblCourtType ct ON ct.CourtTypeID = c.CourtTypeID
 LEFT JOIN tblCaseType cst ON cst.CaseTypeID = c.CaseTypeID
 LEFT JOIN tblSetting cs ON cs.SettingKey = ''CountyCode''
WHERE c.CaseID = @CaseID')
GO

-- 11020 Judge -> ExportCCISJudgeFile (8 columns, enum JudgeFile; column 5 carries the judge's PIN used by 11016).
-- @PartyID and @ApplicationSystemID (dCCISPartyName); the 2-character code may be an application system id or an export type.
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, QueryText) VALUES ('CCIS3.0_11020', 'Export', 'CCIS 3.0 Judge File',
'SELECT ''20'' AS RecordType, '''' AS UpdateType, cs.SettingValue AS CountyCode, dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID,
 dbo.fnGetDisplayNameByPartyID(p.PartyID) AS JudgeName, p.PartyID AS PIN, p.Division, p.PrimaryPartySubType AS JudgeType
FROM tblParty p
 INNER JOIN tblCourtType ct ON (ct.CCISApplicationSystemID = @ApplicationSystemID OR ct.CCISExportType = @ApplicationSystemID)
 LEFT JOIN tblSetting cs ON cs.SettingKey = ''CountyCode''
WHERE p.PartyID = @PartyID')
GO

-- 11021 Docket Map -> ExportCCISDocketMapFile (7 columns, enum DocketMapFile). Standard codes are tblLookup rows (LookupGroup 'CCISDocketCode').
-- @DocketCodeID and @ApplicationSystemID (dCCISDocketMapFile).
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, QueryText) VALUES ('CCIS3.0_11021', 'Export', 'CCIS 3.0 Docket Map File',
'SELECT ''21'' AS RecordType, '''' AS UpdateType, cs.SettingValue AS CountyCode, dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID,
 dbo.fnCCISTenCharacterDocketCode(dc.DocketCodeID) AS DocketCodeIdentifier, dc.CCISDocketCode AS StandardDocketCode,
 sdc.Description AS StandardDocketDescription
FROM tblDocketCode dc
 INNER JOIN tblCourtType ct ON (ct.CCISApplicationSystemID = @ApplicationSystemID OR ct.CCISExportType = @ApplicationSystemID)
 LEFT JOIN tblLookup sdc ON sdc.LookupGroup = ''CCISDocketCode'' AND sdc.Code = dc.CCISDocketCode
 LEFT JOIN tblSetting cs ON cs.SettingKey = ''CountyCode''
WHERE dc.DocketCodeID = @DocketCodeID')
GO

-- 11024 Court Event Map -> ExportCCISCourtEventMapFile (7 columns, enum EventMapFile). Standard codes are tblLookup rows (LookupGroup 'CCISEventCode').
-- @EventTypeID and @ApplicationSystemID (dCCISCourtEventMapFile).
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, QueryText) VALUES ('CCIS3.0_11024', 'Export', 'CCIS 3.0 Court Event Map File',
'SELECT ''24'' AS RecordType, '''' AS UpdateType, cs.SettingValue AS CountyCode, dbo.fnCCISGetApplicationSystemID(ct.CourtType) AS ApplicationSystemID,
 et.EventTypeDescription AS CourtEvent, et.CCISEventCode AS StandardCourtEventCode, sec.Description AS StandardCourtEventDescription
FROM tblEventType et
 INNER JOIN tblCourtType ct ON (ct.CCISApplicationSystemID = @ApplicationSystemID OR ct.CCISExportType = @ApplicationSystemID)
 LEFT JOIN tblLookup sec ON sec.LookupGroup = ''CCISEventCode'' AND sec.Code = et.CCISEventCode
 LEFT JOIN tblSetting cs ON cs.SettingKey = ''CountyCode''
WHERE et.EventTypeID = @EventTypeID')
GO
