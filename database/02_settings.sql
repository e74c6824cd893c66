-- Settings read through bSetting.GetSetting (SettingGroup = App.config "SettingsGroup" = 'CourtExport').
INSERT INTO dbo.tblSetting (SettingGroup, SettingCategory, SettingKey, SettingValue) VALUES ('CourtExport', 'Export', 'CountyCode', '99')
INSERT INTO dbo.tblSetting (SettingGroup, SettingCategory, SettingKey, SettingValue) VALUES ('CourtExport', 'Export', 'DefaultExportPath', 'Exports/')
INSERT INTO dbo.tblSetting (SettingGroup, SettingCategory, SettingKey, SettingValue) VALUES ('CourtExport', 'Export', 'DefaultExportPathCCIS30', 'Exports/CCIS30/')
INSERT INTO dbo.tblSetting (SettingGroup, SettingCategory, SettingKey, SettingValue) VALUES ('CourtExport', 'Export', 'DefaultExportPathTCATS', 'Exports/TCATS/')
INSERT INTO dbo.tblSetting (SettingGroup, SettingCategory, SettingKey, SettingValue) VALUES ('CourtExport', 'Export', 'SendD6Clearance', 'true')
INSERT INTO dbo.tblSetting (SettingGroup, SettingCategory, SettingKey, SettingValue) VALUES ('CourtExport', 'Export', 'SendFOSClearance', 'false')
GO

-- LoadAuditCCIS3.0: run by dCCIS.LoadData with @fromDate and @thruDate (thru already +1 day, so "< @thruDate").
-- Tag (SourceTableName returned) <- tblAudit rows (Action values upper-case INSERT/UPDATE/DELETE):
--  tblCase (sort 100, delete)   <- SourceTableName 'tblCase', Action 'DELETE'; OldXml has UniformCaseNumber, CourtTypeID (CaseID, CaseNumber, CreateDate).
--                                  Returns SourceTableID = AuditID, OldXml = old UniformCaseNumber, NewXml = '<app sys id>|DELETE'.
--  tblCase (100 delete + 400 INSERT) <- 'tblCase' 'UPDATE' whose OldXml/NewXml UniformCaseNumber differ (old not ''); case must exist.
--                                  100 row: NewXml '<app sys id>|UPDATE' (change-case-number delete); 400 row: insert under the new number.
--    + tags tblCaseFee/tblCaseEvent/tblCaseCharge/tblCaseProcessAction/tblCaseDocket/tblCaseParty01 (INSERT, ParentTableName 'tblCase') for each child row of that case.
--  tblCase (500)                <- 'tblCase' INSERT/UPDATE, SourceTableID = CaseID of an existing case whose CaseStatus is not 'DELETED'.
--  tblCase (999, AuditID 0)     <- no audit row: tblCase rows with CaseStatus 'DELETED' and ModifyDate in range.
--  tblCaseFee, tblCaseEvent, tblCaseCharge, tblCaseDocket, tblCaseReopen, tblCaseJudgeAssignmentHistory,
--  tblCaseProcessAction (ParentTableName 'tblCase', ParentTableID CaseID),
--  tblCaseProcessActionCaseCharge (ParentTableName 'tblCaseProcessAction', ParentTableID CaseProcessActionID)
--                               <- audit rows of that same SourceTableName, passed through unchanged (deletes: OldXml with the row's columns).
--  tblCaseParty09 / 08 / 01     <- 'tblCaseParty' rows (SourceTableID = CasePartyID) without an AttyPartyID element in OldXml; case party type =
--                                  current tblCaseParty.CasePartyType, else OldXml CasePartyType: 'PARCEL' -> 09; a type with
--                                  tblCasePartyType.SpecialUseCode = 4 (attorney) -> 08; any other -> 01.
--  tblCaseParty06               <- the same rows that give 01 (a second row for each).
--  tblCaseParty08A              <- 'tblCaseParty' 'DELETE' whose OldXml has AttyPartyID (and ClientPartyID, CreateDate, DeactivateDate);
--                                  SourceTableID = the attorney's existing CasePartyID.
--  tblCaseParty01               <- 'tblParty' (SourceTableID = PartyID) or 'tblPartyName' (ParentTableID = PartyID): one row per tblCaseParty of
--                                  that party; 'tblCasePartyAddress' (SourceTableID = CasePartyAddressID) or 'tblPartyAddress'
--                                  (SourceTableID = tblCasePartyAddress.PartyAddressID): one row per linked case party.
--  JudgeMap                     <- 'tblParty' rows of a party with PrimaryPartyType 'JUDGE': one row per tblCourtType,
--                                  ParentTableName = export type (file code), SourceTableID = PartyID.
--  tblDocketCode                <- 'tblDocketCode' rows (SourceTableID = DocketCodeID): one row per tblCourtType,
--                                  OldXml = export type (file code), ParentTableName = application system id.
--  tblEventType                 <- 'tblEventType' rows of an existing tblEventType (SourceTableID = EventTypeID): one row per tblCourtType,
--                                  OldXml = export type, ParentTableName = '<app sys id>|<EventTypeDescription>'.
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, LongDescription, QueryText) VALUES ('LoadAuditCCIS3.0', 'Export', 'CCIS 3.0 audit load', 'Audit rows between @fromDate and @thruDate tagged with the source name LoadData branches on; removals first.',
'SELECT 100 AS SortOrder, a.AuditID, a.SourceTableName, a.AuditID AS SourceTableID, a.ParentTableName, a.ParentTableID, a.[Action], a.OldXml.value(''(/UniformCaseNumber)[1]'', ''varchar(50)'') AS OldXml, dbo.fnCCISGetApplicationSystemID(ct.CourtType) + ''|'' + a.[Action] AS NewXml, a.OBTS, a.CreateDate
 FROM tblAudit a LEFT OUTER JOIN tblCourtType ct ON ct.CourtTypeID = a.OldXml.value(''(/CourtTypeID)[1]'', ''int'')
 WHERE a.SourceTableName = ''tblCase'' AND a.[Action] = ''DELETE'' AND a.CreateDate >= @fromDate AND a.CreateDate < @thruDate
UNION ALL
SELECT 100, a.AuditID, a.SourceTableName, a.AuditID, a.ParentTableName, a.ParentTableID, ''DELETE'', a.OldXml.value(''(/UniformCaseNumber)[1]'', ''varchar(50)''), dbo.fnCCISGetApplicationSystemID(ct.CourtType) + ''|'' + a.[Action], a.OBTS, a.CreateDate
 FROM tblAudit a INNER JOIN tblCase c ON c.CaseID = a.SourceTableID INNER JOIN tblCourtType ct ON ct.CourtTypeID = c.CourtTypeID
 WHERE a.SourceTableName = ''tblCase'' AND a.[Action] = ''UPDATE'' AND a.OldXml.value(''(/UniformCaseNumber)[1]'', ''varchar(50)'') <> a.NewXml.value(''(/UniformCaseNumber)[1]'', ''varchar(50)'') AND a.OldXml.value(''(/UniformCaseNumber)[1]'', ''varchar(50)'') <> '''' AND a.CreateDate >= @fromDate AND a.CreateDate < @thruDate
UNION ALL
SELECT 400, a.AuditID, a.SourceTableName, a.SourceTableID, a.ParentTableName, a.ParentTableID, ''INSERT'', a.OldXml, a.NewXml, a.OBTS, a.CreateDate
 FROM tblAudit a
 WHERE a.SourceTableName = ''tblCase'' AND a.[Action] = ''UPDATE'' AND a.OldXml.value(''(/UniformCaseNumber)[1]'', ''varchar(50)'') <> a.NewXml.value(''(/UniformCaseNumber)[1]'', ''varchar(50)'') AND a.OldXml.value(''(/UniformCaseNumber)[1]'', ''varchar(50)'') <> '''' AND a.CreateDate >= @fromDate AND a.CreateDate < @thruDate
UNION ALL
SELECT 500, a.AuditID, k.TableName, k.ID, ''tblCase'', k.CaseID, ''INSERT'', a.OldXml, a.NewXml, a.OBTS, a.CreateDate
 FROM tblAudit a INNER JOIN (SELECT ''tblCaseFee'' AS TableName, CaseFeeID AS ID, CaseID FROM tblCaseFee
  UNION ALL SELECT ''tblCaseEvent'', CaseEventID, CaseID FROM tblCaseEvent
  UNION ALL SELECT ''tblCaseCharge'', CaseChargeID, CaseID FROM tblCaseCharge
  UNION ALL SELECT ''tblCaseProcessAction'', CaseProcessActionID, CaseID FROM tblCaseProcessAction
  UNION ALL SELECT ''tblCaseDocket'', CaseDocketID, CaseID FROM tblCaseDocket
  UNION ALL SELECT ''tblCaseParty01'', CasePartyID, CaseID FROM tblCaseParty) k ON k.CaseID = a.SourceTableID
 WHERE a.SourceTableName = ''tblCase'' AND a.[Action] = ''UPDATE'' AND a.OldXml.value(''(/UniformCaseNumber)[1]'', ''varchar(50)'') <> a.NewXml.value(''(/UniformCaseNumber)[1]'', ''varchar(50)'') AND a.OldXml.value(''(/UniformCaseNumber)[1]'', ''varchar(50)'') <> '''' AND a.CreateDate >= @fromDate AND a.CreateDate < @thruDate
UNION ALL
SELECT 500, a.AuditID, a.SourceTableName, a.SourceTableID, a.ParentTableName, a.ParentTableID, a.[Action], a.OldXml, a.NewXml, a.OBTS, a.CreateDate
 FROM tblAudit a INNER JOIN tblCase c ON c.CaseID = a.SourceTableID
 WHERE a.SourceTableName = ''tblCase'' AND a.[Action] <> ''DELETE'' AND ISNULL(c.CaseStatus, '''') <> ''DELETED'' AND a.CreateDate >= @fromDate AND a.CreateDate < @thruDate
UNION ALL
SELECT 500, a.AuditID, a.SourceTableName, a.SourceTableID, a.ParentTableName, a.ParentTableID, a.[Action], a.OldXml, a.NewXml, a.OBTS, a.CreateDate
 FROM tblAudit a
 WHERE a.SourceTableName IN (''tblCaseFee'', ''tblCaseEvent'', ''tblCaseCharge'', ''tblCaseDocket'', ''tblCaseReopen'', ''tblCaseJudgeAssignmentHistory'', ''tblCaseProcessAction'', ''tblCaseProcessActionCaseCharge'') AND a.CreateDate >= @fromDate AND a.CreateDate < @thruDate
UNION ALL
SELECT 500, a.AuditID, CASE WHEN ISNULL(cp.CasePartyType, a.OldXml.value(''(/CasePartyType)[1]'', ''varchar(100)'')) = ''PARCEL'' THEN ''tblCaseParty09'' WHEN ISNULL(cp.CasePartyType, a.OldXml.value(''(/CasePartyType)[1]'', ''varchar(100)'')) IN (SELECT t.CasePartyType FROM tblCasePartyType t WHERE t.SpecialUseCode = 4) THEN ''tblCaseParty08'' ELSE ''tblCaseParty01'' END, a.SourceTableID, a.ParentTableName, a.ParentTableID, a.[Action], a.OldXml, a.NewXml, a.OBTS, a.CreateDate
 FROM tblAudit a LEFT OUTER JOIN tblCaseParty cp ON cp.CasePartyID = a.SourceTableID
 WHERE a.SourceTableName = ''tblCaseParty'' AND a.OldXml.value(''(/AttyPartyID)[1]'', ''int'') IS NULL AND a.CreateDate >= @fromDate AND a.CreateDate < @thruDate
UNION ALL
SELECT 500, a.AuditID, ''tblCaseParty06'', a.SourceTableID, a.ParentTableName, a.ParentTableID, a.[Action], a.OldXml, a.NewXml, a.OBTS, a.CreateDate
 FROM tblAudit a LEFT OUTER JOIN tblCaseParty cp ON cp.CasePartyID = a.SourceTableID
 WHERE a.SourceTableName = ''tblCaseParty'' AND a.OldXml.value(''(/AttyPartyID)[1]'', ''int'') IS NULL AND a.CreateDate >= @fromDate AND a.CreateDate < @thruDate
  AND ISNULL(cp.CasePartyType, ISNULL(a.OldXml.value(''(/CasePartyType)[1]'', ''varchar(100)''), '''')) <> ''PARCEL''
  AND ISNULL(cp.CasePartyType, ISNULL(a.OldXml.value(''(/CasePartyType)[1]'', ''varchar(100)''), '''')) NOT IN (SELECT t.CasePartyType FROM tblCasePartyType t WHERE t.SpecialUseCode = 4)
UNION ALL
SELECT 500, a.AuditID, ''tblCaseParty08A'', a.SourceTableID, a.ParentTableName, a.ParentTableID, a.[Action], a.OldXml, a.NewXml, a.OBTS, a.CreateDate
 FROM tblAudit a
 WHERE a.SourceTableName = ''tblCaseParty'' AND a.[Action] = ''DELETE'' AND a.OldXml.value(''(/AttyPartyID)[1]'', ''int'') IS NOT NULL AND a.CreateDate >= @fromDate AND a.CreateDate < @thruDate
UNION ALL
SELECT 500, a.AuditID, ''tblCaseParty01'', cp.CasePartyID, a.ParentTableName, a.ParentTableID, a.[Action], a.OldXml, a.NewXml, a.OBTS, a.CreateDate
 FROM tblAudit a INNER JOIN tblCaseParty cp ON (a.SourceTableName = ''tblParty'' AND cp.PartyID = a.SourceTableID) OR (a.SourceTableName = ''tblPartyName'' AND cp.PartyID = a.ParentTableID)
 WHERE a.CreateDate >= @fromDate AND a.CreateDate < @thruDate
UNION ALL
SELECT 500, a.AuditID, ''tblCaseParty01'', cpa.CasePartyID, a.ParentTableName, a.ParentTableID, a.[Action], a.OldXml, a.NewXml, a.OBTS, a.CreateDate
 FROM tblAudit a INNER JOIN tblCasePartyAddress cpa ON (a.SourceTableName = ''tblCasePartyAddress'' AND cpa.CasePartyAddressID = a.SourceTableID) OR (a.SourceTableName = ''tblPartyAddress'' AND cpa.PartyAddressID = a.SourceTableID)
 WHERE a.CreateDate >= @fromDate AND a.CreateDate < @thruDate
UNION ALL
SELECT 500, a.AuditID, ''JudgeMap'', a.SourceTableID, dbo.fnCCISGetExportType(ct.CourtType), 0, a.[Action], a.OldXml, a.NewXml, a.OBTS, a.CreateDate
 FROM tblAudit a INNER JOIN tblParty p ON p.PartyID = a.SourceTableID CROSS JOIN tblCourtType ct
 WHERE a.SourceTableName = ''tblParty'' AND p.PrimaryPartyType = ''JUDGE'' AND a.CreateDate >= @fromDate AND a.CreateDate < @thruDate
UNION ALL
SELECT 500, a.AuditID, ''tblDocketCode'', a.SourceTableID, dbo.fnCCISGetApplicationSystemID(ct.CourtType), 0, a.[Action], dbo.fnCCISGetExportType(ct.CourtType), a.NewXml, a.OBTS, a.CreateDate
 FROM tblAudit a CROSS JOIN tblCourtType ct
 WHERE a.SourceTableName = ''tblDocketCode'' AND a.CreateDate >= @fromDate AND a.CreateDate < @thruDate
UNION ALL
SELECT 500, a.AuditID, ''tblEventType'', a.SourceTableID, dbo.fnCCISGetApplicationSystemID(ct.CourtType) + ''|'' + et.EventTypeDescription, 0, a.[Action], dbo.fnCCISGetExportType(ct.CourtType), a.NewXml, a.OBTS, a.CreateDate
 FROM tblAudit a INNER JOIN tblEventType et ON et.EventTypeID = a.SourceTableID CROSS JOIN tblCourtType ct
 WHERE a.SourceTableName = ''tblEventType'' AND a.CreateDate >= @fromDate AND a.CreateDate < @thruDate
UNION ALL
SELECT 999, 0, ''tblCase'', c.CaseID, '''', 0, ''DELETE'', '''', '''', 1, c.ModifyDate
 FROM tblCase c
 WHERE c.CaseStatus = ''DELETED'' AND c.ModifyDate >= @fromDate AND c.ModifyDate < @thruDate
ORDER BY SortOrder, CreateDate, AuditID')
GO
