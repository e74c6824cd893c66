-- Schema for the export program's database (T-SQL). Tables and columns are those the program's SQL uses.

CREATE TABLE dbo.tblCourtType (CourtTypeID int IDENTITY(1,1) NOT NULL PRIMARY KEY, CourtType varchar(2) NOT NULL, CourtTypeDescription varchar(40) NULL, CCISExportType varchar(2) NULL, CCISApplicationSystemID varchar(2) NULL)
GO
CREATE TABLE dbo.tblCaseType (CaseTypeID int IDENTITY(1,1) NOT NULL PRIMARY KEY, CaseTypeDescription varchar(50) NULL, CaseTypeCode varchar(10) NULL)
GO
CREATE TABLE dbo.tblCase (CaseID int IDENTITY(1,1) NOT NULL PRIMARY KEY, CourtTypeID int NOT NULL, CaseTypeID int NULL, UniformCaseNumber varchar(50) NULL, CaseNumber varchar(50) NULL, CaseStatus varchar(20) NULL, CaseOpenDate datetime NULL, ModifyDate datetime NOT NULL DEFAULT (GETDATE()), CreateDate datetime NOT NULL DEFAULT (GETDATE()), JudgeID int NULL, Division varchar(30) NULL, AppealDate datetime NULL, DispositionDate datetime NULL, JudgmentDate datetime NULL, EstimatedEstateValue money NULL, ProbateBondAmount money NULL)
GO
CREATE TABLE dbo.tblParty (PartyID int IDENTITY(1,1) NOT NULL PRIMARY KEY, PartyCode varchar(20) NULL, PrimaryPartyType varchar(10) NULL, PrimaryPartySubType varchar(10) NULL, BarNumber varchar(20) NULL, SSN varchar(11) NULL, DOB datetime NULL, Gender varchar(1) NULL, Race varchar(1) NULL, DriversLicenseNumber varchar(25) NULL, SID varchar(10) NULL, Address1 varchar(50) NULL, Address2 varchar(50) NULL, CityStateZip varchar(50) NULL, Division varchar(30) NULL)
GO
CREATE TABLE dbo.tblPartyName (PartyNameID int IDENTITY(1,1) NOT NULL PRIMARY KEY, PartyID int NOT NULL, LastName varchar(50) NULL, FirstName varchar(50) NULL, MiddleName varchar(50) NULL, Suffix varchar(10) NULL)
GO
CREATE TABLE dbo.tblCasePartyType (CasePartyTypeID int IDENTITY(1,1) NOT NULL PRIMARY KEY, CasePartyType varchar(10) NOT NULL, CourtTypeID int NOT NULL, SpecialUseCode int NULL, CCISNameType varchar(4) NULL)
GO
CREATE TABLE dbo.tblCaseParty (CasePartyID int IDENTITY(1,1) NOT NULL PRIMARY KEY, CaseID int NOT NULL, PartyID int NOT NULL, CasePartyType varchar(10) NULL, CasePartySubType varchar(10) NULL, ParentCasePartyID int NULL, CreateDate datetime NOT NULL DEFAULT (GETDATE()), DeactivateDate datetime NULL)
GO
CREATE TABLE dbo.tblCasePartyAddress (CasePartyAddressID int IDENTITY(1,1) NOT NULL PRIMARY KEY, CasePartyID int NOT NULL, PartyAddressID int NULL)
GO
CREATE TABLE dbo.tblCaseCharge (CaseChargeID int IDENTITY(1,1) NOT NULL PRIMARY KEY, CaseID int NOT NULL, CitationID int NULL, ChargePhase varchar(10) NULL,
 InitialSequenceNumber int NOT NULL DEFAULT 0, ProsecutorSequenceNumber int NULL, CourtSequenceNumber int NULL,
 ArrestDate datetime NULL, OffenseDate datetime NULL, ProsecutorFinalAction varchar(10) NULL, ProsecutorFinalDecisionDate datetime NULL, CourtDecisionDate datetime NULL, CourtActionTaken varchar(10) NULL, TrialType varchar(10) NULL,
 InitialStatuteID int NULL, ProsecutorStatuteID int NULL, CourtStatuteID int NULL, OBTSNumber varchar(20) NULL,
 SentenceStatus varchar(10) NULL, SentenceImposedDate datetime NULL, SentenceEffectiveDate datetime NULL, SentencingJudgeID int NULL, ConfinementTypeCode varchar(10) NULL,
 MinConfinementCode varchar(10) NULL, OBTSMinConfinementYears smallint NOT NULL DEFAULT 0, OBTSMinConfinementMonths smallint NOT NULL DEFAULT 0, OBTSMinConfinementDays smallint NOT NULL DEFAULT 0,
 MaxConfinementCode varchar(10) NULL, OBTSMaxConfinementYears smallint NOT NULL DEFAULT 0, OBTSMaxConfinementMonths smallint NOT NULL DEFAULT 0, OBTSMaxConfinementDays smallint NOT NULL DEFAULT 0,
 OBTSSuspendConfinementYears smallint NOT NULL DEFAULT 0, OBTSSuspendConfinementMonths smallint NOT NULL DEFAULT 0, OBTSSuspendConfinementDays smallint NOT NULL DEFAULT 0,
 CreditTimeServedYears smallint NOT NULL DEFAULT 0, CreditTimeServedMonths smallint NOT NULL DEFAULT 0, CreditTimeServedDays smallint NOT NULL DEFAULT 0,
 ProbationTypeCode varchar(10) NULL, ProbationLengthCode varchar(10) NULL, OBTSProbationLengthYears smallint NOT NULL DEFAULT 0, OBTSProbationLengthMonths smallint NOT NULL DEFAULT 0, OBTSProbationLengthDays smallint NOT NULL DEFAULT 0,
 OBTSCommunityControlYears smallint NOT NULL DEFAULT 0, OBTSCommunityControlMonths smallint NOT NULL DEFAULT 0, OBTSCommunityControlDays smallint NOT NULL DEFAULT 0,
 LicenseSuspendedCode varchar(10) NULL, OBTSLicenseSuspendedYears smallint NOT NULL DEFAULT 0, OBTSLicenseSuspendedMonths smallint NOT NULL DEFAULT 0, OBTSLicenseSuspendedDays smallint NOT NULL DEFAULT 0,
 OBTSDrugTraffickingTermYears smallint NOT NULL DEFAULT 0, OBTSDrugTraffickingTermMonths smallint NOT NULL DEFAULT 0, OBTSDrugTraffickingTermDays smallint NOT NULL DEFAULT 0,
 DLRestrictedCode varchar(10) NULL, LicenseRestrictedCode varchar(10) NULL, OBTSLicenseRestrictedYears smallint NOT NULL DEFAULT 0, OBTSLicenseRestrictedMonths smallint NOT NULL DEFAULT 0, OBTSLicenseRestrictedDays smallint NOT NULL DEFAULT 0,
 FinalPlea varchar(1) NULL, InitialChargeLevel varchar(1) NULL, InitialChargeDegree varchar(1) NULL, ProsecutorChargeLevel varchar(1) NULL, ProsecutorChargeDegree varchar(1) NULL, ProsecutorChargeCount int NULL, CourtChargeLevel varchar(1) NULL, CourtChargeDegree varchar(1) NULL, MoneyImposed money NOT NULL DEFAULT 0)
GO
CREATE TABLE dbo.tblCaseFee (CaseFeeID int IDENTITY(1,1) NOT NULL PRIMARY KEY, CaseID int NOT NULL, CaseChargeID int NULL, AmountDue money NOT NULL DEFAULT 0, AmountPaid money NOT NULL DEFAULT 0, RestitutionDue money NOT NULL DEFAULT 0, RestitutionPaid money NOT NULL DEFAULT 0, LastPaymentDate datetime NULL, AttorneyLienAmount money NOT NULL DEFAULT 0)
GO
CREATE TABLE dbo.tblEventType (EventTypeID int IDENTITY(1,1) NOT NULL PRIMARY KEY, EventTypeDescription varchar(50) NULL, CCISEventCode varchar(3) NULL)
GO
CREATE TABLE dbo.tblEvent (EventID int IDENTITY(1,1) NOT NULL PRIMARY KEY, EventTypeID int NULL, StartDateTime datetime NULL, Location varchar(50) NULL, CourtRoom varchar(10) NULL)
GO
CREATE TABLE dbo.tblCaseEvent (CaseEventID int IDENTITY(1,1) NOT NULL PRIMARY KEY, CaseID int NOT NULL, EventID int NULL, CaseEventTypeID int NULL, EventResult varchar(20) NULL)
GO
CREATE TABLE dbo.tblDocketCode (DocketCodeID int IDENTITY(1,1) NOT NULL PRIMARY KEY, DocketCode varchar(10) NULL, CCISDocketCode varchar(3) NULL)
GO
CREATE TABLE dbo.tblCaseDocket (CaseDocketID int IDENTITY(1,1) NOT NULL PRIMARY KEY, CaseID int NOT NULL, CCISSequenceNumber int NULL, DocketDate datetime NULL, DocketCodeID int NULL, CreateDate datetime NOT NULL DEFAULT (GETDATE()), DocketText varchar(255) NULL, PageCount int NULL)
GO
CREATE TABLE dbo.tblCaseReopen (CaseReopenID int IDENTITY(1,1) NOT NULL PRIMARY KEY, CaseID int NOT NULL, ReopenDate datetime NULL, ReopenReason varchar(10) NULL, ReopenCloseDate datetime NULL)
GO
CREATE TABLE dbo.tblCaseJudgeAssignmentHistory (CaseJudgeAssignmentHistoryID int IDENTITY(1,1) NOT NULL PRIMARY KEY, CaseID int NOT NULL, JudgeID int NULL, AssignedDate datetime NULL, UnassignedDate datetime NULL, CreateDate datetime NOT NULL DEFAULT (GETDATE()))
GO
CREATE TABLE dbo.tblCaseProcessAction (CaseProcessActionID int IDENTITY(1,1) NOT NULL PRIMARY KEY, CaseID int NOT NULL, PartyJudgeID int NULL, CCISSequenceNumber int NULL, ProcessActionTypeID int NULL, ProcessActionReasonCode varchar(75) NULL, ExecuteStatusCode varchar(50) NULL, IssueDate datetime NULL, ExecuteDate datetime NULL)
GO
CREATE TABLE dbo.tblCaseProcessActionCaseCharge (CaseProcessActionCaseChargeID int IDENTITY(1,1) NOT NULL PRIMARY KEY, CaseProcessActionID int NOT NULL, CaseChargeID int NOT NULL)
GO
CREATE TABLE dbo.tblCitation (CitationID int IDENTITY(1,1) NOT NULL PRIMARY KEY, CaseID int NOT NULL, TCATSFlag int NOT NULL DEFAULT 0, TCATSLastID bigint NOT NULL DEFAULT 0, TCATSDisposition int NOT NULL DEFAULT 0, TCATSHasErrors bit NOT NULL DEFAULT 0, SendToTCATS bit NOT NULL DEFAULT 0, CitationNumber varchar(20) NULL, CitationDate datetime NULL)
GO
CREATE TABLE dbo.tblCaseCompliance (CaseComplianceID int IDENTITY(1,1) NOT NULL PRIMARY KEY, CaseID int NOT NULL, CaseChargeID int NULL, TCATSD6Action int NOT NULL DEFAULT 0, ComplianceAction varchar(10) NULL, ComplianceDate datetime NULL)
GO
CREATE TABLE dbo.tblAudit (AuditID int IDENTITY(1,1) NOT NULL PRIMARY KEY, SourceTableName varchar(50) NOT NULL, SourceTableID int NOT NULL, ParentTableName varchar(50) NULL, ParentTableID int NULL, [Action] varchar(10) NOT NULL, OldXml xml NULL, NewXml xml NULL, OBTS bit NOT NULL DEFAULT 0, CreateDate datetime NOT NULL DEFAULT (GETDATE()))
GO
CREATE TABLE dbo.tblCCIS30 (CCIS30ID int IDENTITY(1,1) NOT NULL PRIMARY KEY, FileType varchar(50) NOT NULL, FileCode varchar(10) NULL, SourceTableID bigint NULL, ParentTableName varchar(50) NULL, ParentTableID bigint NULL, UpdateType int NOT NULL, RecordKey varchar(100) NULL, SortDateTime datetime NULL, ExportRecord varchar(max) NULL, CreateDate datetime NOT NULL DEFAULT (GETDATE()))
GO
CREATE TABLE dbo.tblTCATS (TCATSID int IDENTITY(1,1) NOT NULL PRIMARY KEY, FileName varchar(255) NULL, FileType varchar(20) NULL, FileVersion varchar(10) NULL, SourceTableID bigint NULL, ExportRecord varchar(max) NULL, CreateDate datetime NOT NULL DEFAULT (GETDATE()))
GO
CREATE TABLE dbo.tblExportReport (ExportReportID int IDENTITY(1,1) NOT NULL PRIMARY KEY, ExportRunDate datetime NULL, ExportType varchar(50) NULL, FormatType varchar(20) NULL, ExportStartDate datetime NULL, ExportEndDate datetime NULL, CreateByUserID bigint NULL, CreateDate datetime NOT NULL DEFAULT (GETDATE()))
GO
CREATE TABLE dbo.tblExportReportData (ExportReportDataID int IDENTITY(1,1) NOT NULL PRIMARY KEY, ExportReportID int NOT NULL, RecordType varchar(50) NULL, ExportKeyID bigint NULL, ExportKeyData varchar(max) NULL, [Action] varchar(10) NULL, ActionDate datetime NULL, ReportData varchar(max) NULL, CreateByUserID int NULL, CreateDate datetime NOT NULL DEFAULT (GETDATE()))
GO
CREATE TABLE dbo.tblExportHistory (ExportHistoryID int IDENTITY(1,1) NOT NULL PRIMARY KEY, ExportType varchar(50) NULL, LogText varchar(max) NULL)
GO
CREATE TABLE dbo.tblLookup (LookupID int IDENTITY(1,1) NOT NULL PRIMARY KEY, LookupGroup varchar(50) NOT NULL, Code varchar(50) NULL, Description varchar(100) NULL)
GO
CREATE TABLE dbo.tblSetting (SettingID int IDENTITY(1,1) NOT NULL PRIMARY KEY, SettingGroup varchar(50) NOT NULL, SettingCategory varchar(50) NULL, SettingKey varchar(50) NOT NULL, SettingValue varchar(255) NULL)
GO
CREATE TABLE dbo.tblQuery (QueryID int IDENTITY(1,1) NOT NULL PRIMARY KEY, QueryKey varchar(50) NOT NULL, QueryType varchar(20) NOT NULL, Description varchar(255) NULL, LongDescription varchar(max) NULL, QueryText varchar(max) NULL)
GO

-- Scalar functions the program's SQL calls; each body is a single RETURN.
CREATE FUNCTION dbo.fnCCISGetExportType (@CourtType varchar(2)) RETURNS varchar(2) AS BEGIN RETURN (SELECT TOP 1 CCISExportType FROM dbo.tblCourtType WHERE CourtType = @CourtType) END
GO
CREATE FUNCTION dbo.fnCCISGetApplicationSystemID (@CourtType varchar(2)) RETURNS varchar(2) AS BEGIN RETURN (ISNULL((SELECT TOP 1 CCISApplicationSystemID FROM dbo.tblCourtType WHERE CourtType = @CourtType), '  ')) END
GO
CREATE FUNCTION dbo.fnCCISReformatDate (@Date datetime) RETURNS varchar(10) AS BEGIN RETURN (CONVERT(varchar(10), @Date, 101)) END
GO
CREATE FUNCTION dbo.fnCCISGetNameTypeByPartyTypeCourtTypeID (@CasePartyType varchar(100), @CourtTypeID int) RETURNS varchar(4) AS BEGIN RETURN (SELECT TOP 1 CCISNameType FROM dbo.tblCasePartyType WHERE CasePartyType = @CasePartyType AND CourtTypeID = @CourtTypeID) END
GO
CREATE FUNCTION dbo.fnCCISGetBarNumber (@PartyID int) RETURNS varchar(20) AS BEGIN RETURN (SELECT TOP 1 BarNumber FROM dbo.tblParty WHERE PartyID = @PartyID) END
GO
CREATE FUNCTION dbo.fnCCISTenCharacterDocketCode (@DocketCodeID int) RETURNS varchar(10) AS BEGIN RETURN (SELECT TOP 1 DocketCode FROM dbo.tblDocketCode WHERE DocketCodeID = @DocketCodeID) END
GO
CREATE FUNCTION dbo.fnGetDisplayNameByPartyID (@PartyID int) RETURNS varchar(50) AS BEGIN RETURN (SELECT TOP 1 LastName FROM dbo.tblPartyName WHERE PartyID = @PartyID) END
GO
