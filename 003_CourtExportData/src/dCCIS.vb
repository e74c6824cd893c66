Imports Court.Export.Core
Imports System.Xml
Imports Database_Base_Class

''' <summary>
''' Turns audit rows into staged export rows in tblCCIS30. LoadData pulls changed rows from
''' tblAudit. The Get...RecordKey methods turn one source row into a fixed-width record key and a
''' file code, and their oldXml forms also build a pipe-separated parameter string. The remaining
''' CCIS methods write, merge, pair off and clear staged rows. All SQL text lives in the private
''' constants, and every command is created through NewSqlCommand from DataModuleCore, using the
''' connection string given to the constructor.
''' </summary>
Public Class dCCIS
    Inherits Database_Base_Class.Database.DataModuleCore
    ''' <summary>
    ''' The query text is long, but its overall design is this. Each UNION ALL branch tags its rows
    ''' with a SortOrder. The final ORDER BY SortOrder, CreateDate then puts every 100 row ahead of
    ''' every 400, 500 and 999 row, no matter when each change was made, so removals under an old
    ''' key always come before additions under a new one.
    ''' </summary>
    Private Const _loadAudit As String = "SELECT 100 AS SortOrder, AuditID,SourceTableName,AuditID SourceTableID,ParentTableName,ParentTableID,[Action],OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)') AS OldXml,dbo.fnCCISGetApplicationSystemID((select top 1 ct.CourtType from tblCourtType ct WITH(NOLOCK) where ct.CourtTypeID = OldXml.value('(/CourtTypeID)[1]', 'int')) ) + '|' + a.[Action] as NewXml,a.OBTS,a.CreateDate  FROM tblAudit a WITH(NOLOCK)  WHERE SourceTableName='tblCase' AND Action='DELETE' AND CreateDate>=@fromdate AND CreateDate<DateAdd(d,1,@thrudate) UNION ALL SELECT 500 AS SortOrder, AuditID,SourceTableName,SourceTableID,ParentTableName,ParentTableID,[Action],OldXml,NewXml,OBTS,CreateDate  FROM tblAudit WITH (NOLOCK)  WHERE CreateDate >= @fromDate AND CreateDate < @thruDate AND SourceTableName IN ('tblCaseFee','tblCaseEvent','tblCaseCharge','tblCaseParty','tblCaseProcessAction','tblCaseDocket') UNION ALL SELECT 500 AS SortOrder, a.AuditID,a.SourceTableName,a.SourceTableID,a.ParentTableName,a.ParentTableID,a.[Action],a.OldXml,a.NewXml,a.OBTS,a.CreateDate  FROM tblAudit a WITH (NOLOCK) INNER JOIN tblCase c WITH(NOLOCK) ON c.CaseID = SourceTableID WHERE a.CreateDate >= @fromDate AND a.CreateDate < @thruDate AND a.SourceTableName = 'tblCase' and a.[action] <> 'delete' and c.CaseStatus <> 'deleted' UNION ALL SELECT 500 AS SortOrder, a.AuditID,'tblcaseparty' SourceTableName,cpa.CasePartyID SourceTableID,a.ParentTableName,a.ParentTableID,a.[Action],a.OldXml,a.NewXml,a.OBTS,a.CreateDate  FROM tblAudit a WITH (NOLOCK) INNER JOIN tblCasePartyAddress cpa WITH(NOLOCK) ON a.SourceTableID = cpa.CasePartyAddressID WHERE a.CreateDate >= @fromDate AND a.CreateDate < @thruDate AND a.SourceTableName IN ('tblCasePartyAddress')  UNION ALL SELECT 500 AS SortOrder, a.AuditID,'tblcaseparty' SourceTableName,cpa.CasePartyID SourceTableID,a.ParentTableName,a.ParentTableID,a.[Action],a.OldXml,a.NewXml,a.OBTS,a.CreateDate  FROM tblAudit a WITH (NOLOCK) INNER JOIN tblCasePartyAddress cpa WITH(NOLOCK) ON a.SourceTableID = cpa.PartyAddressID  WHERE a.CreateDate >= @fromDate AND a.CreateDate < @thruDate AND a.SourceTableName IN ('tblPartyAddress')  UNION ALL SELECT 500 AS SortOrder, a.AuditID,'tblcaseparty' SourceTableName,cp.casepartyid SourceTableID,a.ParentTableName,a.ParentTableID,a.[Action],a.OldXml,a.NewXml,a.OBTS,a.CreateDate  FROM tblAudit a WITH (NOLOCK) INNER JOIN tblCaseParty cp WITH(NOLOCK) ON a.ParentTableID = cp.PartyID WHERE a.CreateDate >= @fromDate AND a.CreateDate < @thruDate AND a.SourceTableName IN ('tblPartyName') UNION ALL SELECT 500 AS SortOrder, a.AuditID,'tblcaseparty' SourceTableName,cp.casepartyid SourceTableID,a.ParentTableName,a.ParentTableID,a.[Action],a.OldXml,a.NewXml,a.OBTS,a.CreateDate  FROM tblAudit a WITH (NOLOCK) INNER JOIN tblCaseParty cp WITH(NOLOCK) ON a.SourceTableID = cp.PartyID WHERE a.CreateDate >= @fromDate AND a.CreateDate < @thruDate AND a.SourceTableName IN ('tblParty') and (OldXML.exist('/DriversLicenseNumber') = 1 OR OldXML.exist('/SSN') = 1 OR OldXML.exist('/DriversLicenseState') = 1 OR OldXML.exist('/DOB') = 1 OR OldXML.exist('/Gender') = 1 OR OldXML.exist('/Race') = 1) UNION ALL SELECT 999 AS SortOrder, 0 AuditID, 'tblCase' SourceTableName, c.CaseID SourceTableID, '' ParentTableName, 0 ParentTableID, 'DELETE' as [Action], '' OldXml, '' NewXml, 1 OBTS, c.ModifyDate CreateDate FROM tblCase c WITH(NOLOCK) WHERE c.CaseStatus='DELETED' AND c.ModifyDate>=@fromdate AND c.ModifyDate<DateAdd(d,1,@thrudate) UNION ALL SELECT 100 AS SortOrder, AuditID,SourceTableName,AuditID SourceTableID,ParentTableName,ParentTableID, 'DELETE' as [Action], OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)') AS OldXml, Case When IsNull(dbo.fnCCISGetApplicationSystemID((select top 1 ct.CourtType from tblCourtType ct WITH(NOLOCK) where ct.CourtTypeID = OldXml.value('(/CourtTypeID)[1]', 'int')) ),'') <> '' Then IsNull(dbo.fnCCISGetApplicationSystemID((select top 1 ct.CourtType from tblCourtType ct WITH(NOLOCK) where ct.CourtTypeID = OldXml.value('(/CourtTypeID)[1]', 'int')) ),'') Else dbo.fnCCISGetApplicationSystemID((select top 1 ct.CourtType from tblCase c WITH(NOLOCK) INNER JOIN tblCourtType ct WITH(NOLOCK) ON ct.CourtTypeID = c.CourtTypeID where c.CaseID = a.SourceTableID) ) End + '|' + [Action] as NewXml,a.OBTS,a.CreateDate  FROM tblAudit a WITH(NOLOCK)  WHERE SourceTableName='tblCase' AND a.[Action] = 'update' AND OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)')<>NewXML.value('(/UniformCaseNumber)[1]', 'varchar(50)') AND OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)')<>'' AND a.CreateDate>=@fromdate AND a.CreateDate<DateAdd(d,1,@thrudate) UNION ALL SELECT 400 AS SortOrder, AuditID,SourceTableName,SourceTableID,ParentTableName,ParentTableID,'Insert' as [Action],OldXml,NewXml,OBTS,CreateDate  FROM tblAudit a WITH (NOLOCK)   WHERE SourceTableName='tblCase' AND a.[Action] = 'update' AND OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)')<>NewXML.value('(/UniformCaseNumber)[1]', 'varchar(50)') AND OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)')<>'' AND a.CreateDate>=@fromdate AND a.CreateDate<DateAdd(d,1,@thrudate) UNION ALL SELECT 500 AS SortOrder, a.AuditID as AuditID, 'tblCaseFee' as SourceTableName, cf.CaseFeeID as SourceTableID, 'tblCase' as ParentTableName, cf.CaseID as ParentTableID, 'INSERT' as [Action], a.OldXml as OldXml, a.NewXml as NewXml, a.OBTS as OBTS, a.CreateDate as CreateDate FROM tblAudit a WITH(NOLOCK) INNER JOIN tblCaseFee cf on cf.CaseID = a.SourceTableID WHERE SourceTableName='tblCase' AND a.[Action] = 'update' AND OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)')<>NewXML.value('(/UniformCaseNumber)[1]', 'varchar(50)') AND OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)')<>'' AND a.CreateDate>=@fromdate AND a.CreateDate<DateAdd(d,1,@thrudate) UNION ALL SELECT 500 AS SortOrder, a.AuditID as AuditID, 'tblCaseEvent' as SourceTableName, ce.CaseEventID as SourceTableID, 'tblCase' as ParentTableName, ce.CaseID as ParentTableID, 'INSERT' as [Action], a.OldXml as OldXml, a.NewXml as NewXml, a.OBTS as OBTS, a.CreateDate as CreateDate FROM tblAudit a WITH(NOLOCK) INNER JOIN tblCaseEvent ce on ce.CaseID = a.SourceTableID WHERE SourceTableName='tblCase' AND a.[Action] = 'update' AND OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)')<>NewXML.value('(/UniformCaseNumber)[1]', 'varchar(50)') AND OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)')<>'' AND a.CreateDate>=@fromdate AND a.CreateDate<DateAdd(d,1,@thrudate) UNION ALL SELECT 500 AS SortOrder, a.AuditID as AuditID, 'tblCaseCharge' as SourceTableName, cc.CaseChargeID as SourceTableID, 'tblCase' as ParentTableName, cc.CaseID as ParentTableID, 'INSERT' as [Action], a.OldXml as OldXml, a.NewXml as NewXml, a.OBTS as OBTS, a.CreateDate as CreateDate FROM tblAudit a WITH(NOLOCK) INNER JOIN tblCaseCharge cc on cc.CaseID = a.SourceTableID WHERE SourceTableName='tblCase' AND a.[Action] = 'update' AND OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)')<>NewXML.value('(/UniformCaseNumber)[1]', 'varchar(50)') AND OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)')<>'' AND a.CreateDate>=@fromdate AND a.CreateDate<DateAdd(d,1,@thrudate) UNION ALL SELECT 500 AS SortOrder, a.AuditID as AuditID, 'tblCaseParty' as SourceTableName, cp.CasePartyID as SourceTableID, 'tblCase' as ParentTableName, cp.CaseID as ParentTableID, 'INSERT' as [Action], a.OldXml as OldXml, a.NewXml as NewXml, a.OBTS as OBTS, a.CreateDate as CreateDate FROM tblAudit a WITH(NOLOCK) INNER JOIN tblCaseParty cp on cp.CaseID = a.SourceTableID WHERE SourceTableName='tblCase' AND a.[Action] = 'update' AND OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)')<>NewXML.value('(/UniformCaseNumber)[1]', 'varchar(50)') AND OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)')<>'' AND a.CreateDate>=@fromdate AND a.CreateDate<DateAdd(d,1,@thrudate) UNION ALL SELECT 500 AS SortOrder, a.AuditID as AuditID, 'tblCaseProcessAction' as SourceTableName, cpa.CaseProcessActionID as SourceTableID, 'tblCase' as ParentTableName, cpa.CaseID as ParentTableID, 'INSERT' as [Action], a.OldXml as OldXml, a.NewXml as NewXml, a.OBTS as OBTS, a.CreateDate as CreateDate FROM tblAudit a WITH(NOLOCK) INNER JOIN tblCaseProcessAction cpa on cpa.CaseID = a.SourceTableID WHERE a.SourceTableName='tblCase' AND a.[Action] = 'update' AND OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)')<>NewXML.value('(/UniformCaseNumber)[1]', 'varchar(50)') AND OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)')<>'' AND a.CreateDate>=@fromdate AND a.CreateDate<DateAdd(d,1,@thrudate) UNION ALL SELECT 500 AS SortOrder, a.AuditID as AuditID, 'tblCaseDocket' as SourceTableName, cd.CaseDocketID as SourceTableID, 'tblCase' as ParentTableName, cd.CaseID as ParentTableID, 'INSERT' as [Action], a.OldXml as OldXml, a.NewXml as NewXml, a.OBTS as OBTS, a.CreateDate as CreateDate FROM tblAudit a WITH(NOLOCK) INNER JOIN tblCaseDocket cd on cd.CaseID = a.SourceTableID WHERE a.SourceTableName='tblCase' AND a.[Action] = 'update' AND OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)')<>NewXML.value('(/UniformCaseNumber)[1]', 'varchar(50)') AND OldXML.value('(/UniformCaseNumber)[1]', 'varchar(50)')<>'' AND a.CreateDate>=@fromdate AND a.CreateDate<DateAdd(d,1,@thrudate) Order by SortOrder, CreateDate "
    ''' <summary>
    ''' The lower AuditID bound is inclusive and the upper one is exclusive. Both are written into
    ''' the SQL text, so moving the range means editing this string. The selected column names must
    ''' stay the ones DataReaderToAudits reads by name, or that reader throws.
    ''' </summary>
    Private Const _loadAuditByID As String = "SELECT AuditID,SourceTableName,SourceTableID,ParentTableName,ParentTableID,[Action],OldXml,NewXml,OBTS,CreateDate FROM tblAudit WITH (NOLOCK) WHERE (AuditID >= 6251916 AND AuditID < 6295358) AND SourceTableName IN ('tblCase','tblCaseFee','tblCaseEvent','tblCaseCharge','tblCaseParty','tblCaseProcessAction') ORDER BY CreateDate;"
    ''' <summary>
    ''' The column list and the VALUES list are positional and must stay paired. The parameter names
    ''' are the ones AddCCIS binds. ParentTableName and ParentTableID are not supplied by this
    ''' statement.
    ''' </summary>
    Private Const _addCCIS As String = "INSERT INTO tblCCIS30 (FileType,FileCode,SourceTableID,UpdateType,RecordKey,SortDateTime,ExportRecord) VALUES (@fileType,@fileCode,@sourceTableID,@updateType,@recordKey,@sortDateTime,@exportRecord);"
    Private Const _addCCISWithParent As String = "INSERT INTO tblCCIS30 (FileType,FileCode,SourceTableID,ParentTableName,ParentTableID,UpdateType,RecordKey,SortDateTime,ExportRecord) VALUES (@fileType,@fileCode,@sourceTableID,@parenttablename,@parenttableid,@updateType,@recordKey,@sortDateTime,@exportRecord);"
    ''' <summary>
    ''' DataReaderToCCIS and DataReaderToCCISs read every column listed here by name, so dropping or
    ''' renaming one makes those readers throw. WITH (NOLOCK) reads without taking shared locks, so
    ''' a row from a transaction that has not committed yet can be seen.
    ''' </summary>
    Private Const _getCCISByCCISID As String = "SELECT CCIS30ID,FileType,FileCode,SourceTableID,ParentTableName,ParentTableID,UpdateType,RecordKey,SortDateTime,ExportRecord,CreateDate FROM tblCCIS30 WITH (NOLOCK) WHERE CCIS30ID = @ccisID;"
    ''' <summary>
    ''' Uses the same column list as the lookup by ID, filtered on both FileType and FileCode. There
    ''' is no ORDER BY, so this query does not fix the order of the returned collection.
    ''' </summary>
    Private Const _getCCISByFileType As String = "SELECT CCIS30ID,FileType,FileCode,SourceTableID,ParentTableName,ParentTableID,UpdateType,RecordKey,SortDateTime,ExportRecord,CreateDate FROM tblCCIS30 WITH (NOLOCK) WHERE FileType = @fileType AND FileCode = @fileCode;"
    Private Const _deleteCCIS As String = "DELETE FROM tblCCIS30 WHERE CCIS30ID = @ccisID;SELECT @@rowcount;"
    ''' <summary>
    ''' First choice in ClearCCIS; it empties the whole table in one statement.
    ''' </summary>
    Private Const _truncateCCIS As String = "TRUNCATE TABLE tblCCIS30"
    ''' <summary>
    ''' Fallback in ClearCCIS when TRUNCATE fails. It removes the same rows as an ordinary logged
    ''' delete.
    ''' </summary>
    Private Const _deleteAllCCIS As String = "DELETE FROM tblCCIS30"
    Private Const _checkIfCCISExists As String = "SELECT ISNULL(CCIS30ID,0) CCISID FROM tblCCIS30 WITH (NOLOCK) WHERE FileType = @fileType AND FileCode = @fileCode AND UpdateType[@UpdateValue] AND RecordKey = @recordKey AND CONVERT(varchar(10),SortDateTime,112) = CONVERT(varchar(10),@sortDateTime,112);"
    ''' <summary>
    ''' Uses the same placeholder, filled by CheckForDuplicate. It has no date condition, so a
    ''' staged row from any day matches.
    ''' </summary>
    Private Const _checkForCCISDuplicates As String = "SELECT ISNULL(CCIS30ID,0) CCISID FROM tblCCIS30 WITH (NOLOCK) WHERE FileType = @fileType AND FileCode = @fileCode AND UpdateType[@UpdateValue] AND RecordKey = @recordKey"
    ''' <summary>
    ''' Only SortDateTime changes. The file type, code, key, update type and export text of the row
    ''' stay as they were staged.
    ''' </summary>
    Private Const _updateCCISSortDateTime As String = "UPDATE tblCCIS30 SET SortDateTime = @sortDateTime WHERE CCIS30ID = @ccisID;"
    ''' <summary>
    ''' The inner joins mean that a case whose court type row is missing returns nothing, and
    ''' GetUniformCaseNumber reports that as not found. fnCCISGetExportType computes the file code
    ''' from the court type the case has now, not the one it had when the audit was written.
    ''' </summary>
    Private Const _getUniformCaseNumber As String = "SELECT c.UniformCaseNumber,dbo.fnCCISGetExportType(ct.CourtType) AS FileCode FROM tblCase c WITH (NOLOCK) INNER JOIN tblCourtType ct WITH (NOLOCK) ON c.CourtTypeID = ct.CourtTypeID WHERE c.CaseID = @caseID"
    ''' <summary>
    ''' For a case that does not exist, the subquery yields NULL. No court type matches NULL, so the
    ''' query returns no row and GetFileCode empties fileCode.
    ''' </summary>
    Private Const _getFileCode As String = "SELECT dbo.fnCCISGetExportType(CourtType) AS FileCode FROM tblCourtType WITH (NOLOCK) WHERE CourtTypeID = (SELECT CourtTypeID FROM tblCase WITH (NOLOCK) WHERE CaseID = @caseID)"
    ''' <summary>
    ''' Applies the same export type function as the case-based lookups, but to a court type ID the
    ''' caller already has.
    ''' </summary>
    Private Const _getFileCodebyCourtTypeID As String = "SELECT dbo.fnCCISGetExportType(CourtType) AS FileCode FROM tblCourtType WITH (NOLOCK) WHERE CourtTypeID = @courttypeID"
    ''' <summary>
    ''' Turns a client's CasePartyID into a PartyID for the attorney cross-reference key.
    ''' </summary>
    Private Const _getPartyIDByCasePartyID As String = "SELECT PartyID from tblCaseParty WITH (NOLOCK) WHERE CasePartyID = @casepartyID"
    ''' <summary>
    ''' Fills in CaseID when the audit XML for a case party lacks it or the value does not parse.
    ''' </summary>
    Private Const _getCaseIDByCasePartyID As String = "SELECT CaseID from tblCaseParty WITH (NOLOCK) WHERE CasePartyID = @casepartyID"
    ''' <summary>
    ''' The LEFT JOIN behaves like an inner join, because the WHERE clause tests audit columns. A
    ''' row comes back only when an earlier audit of this case party holds a non-empty
    ''' CasePartyType, and the newest such row wins.
    ''' </summary>
    Private Const _getPriorCasePartyTypeFromtblAudit As String = "SELECT TOP 1 CASE ISNULL(NewXML.value('(/CasePartyType)[1]', 'varchar(100)'),'') WHEN '' THEN cp.CasePartyType ELSE NewXML.value('(/CasePartyType)[1]', 'varchar(100)') END CasePartyType FROM tblCaseParty cp WITH (NOLOCK) LEFT OUTER JOIN tblAudit a WITH (NOLOCK) ON cp.CasePartyID = SourceTableID WHERE cp.CasePartyID = @casePartyID AND SourceTableName = 'tblCaseParty' AND AuditID < @auditID AND ISNULL(NewXML.value('(/CasePartyType)[1]', 'varchar(100)'),'') <> '' ORDER BY AuditID DESC"
    ''' <summary>
    ''' TOP 1 is enough here, because only whether a row exists matters.
    ''' </summary>
    Private Const _verifyNoDuplicatePartyIDByCaseIDPartyID As String = "SELECT TOP 1 cp.CasePartyID FROM tblCaseParty cp WITH (NOLOCK) WHERE cp.CaseID = @CaseID AND cp.PartyID = @PartyID"
    ''' <summary>
    ''' Two different case party types clash whenever fnCCISGetNameTypeByPartyTypeCourtTypeID maps
    ''' them to the same value for the case's court type.
    ''' </summary>
    Private Const _VerifyNoDuplicatePartyIDCCISNameTypeByCaseIDPartyIDCasePartyType As String = "SELECT cp.CasePartyID FROM tblCase c WITH(NOLOCK) INNER JOIN tblCaseParty cp WITH(NOLOCK) ON cp.CaseID = c.CaseID WHERE c.CaseID = @CaseID AND cp.PartyID = @PartyID AND dbo.fnCCISGetNameTypeByPartyTypeCourtTypeID(cp.CasePartyType,c.CourtTypeID) = dbo.fnCCISGetNameTypeByPartyTypeCourtTypeID(@CasePartyType,c.CourtTypeID)"
    Private Const _VerifyNoDuplicateBarNumberClientPartyIDByAttyPartyIDClientPartyID As String = "SELECT cpAtt.CasePartyID FROM tblCase c WITH(NOLOCK) INNER JOIN tblCaseParty cpAtt WITH(NOLOCK) ON c.CaseID = cpAtt.CaseID INNER JOIN tblCaseParty cpCl WITH(NOLOCK) ON cpAtt.ParentCasePartyID = cpCl.CasePartyID INNER JOIN tblCasePartyType cpt WITH(NOLOCK) ON cpAtt.CasePartyType = cpt.CasePartyType AND c.CourtTypeID = cpt.CourtTypeID WHERE c.CaseID = @Caseid AND cpt.SpecialUseCode = 4 AND dbo.fnCCISGetBarNumber(cpatt.PartyID) = dbo.fnCCISGetBarNumber(@attPartyid) AND cpcl.PartyID = @clientPartyID"
    ''' <summary>
    ''' Compares display names from fnGetDisplayNameByPartyID rather than PartyIDs. A different
    ''' party with the same display name on a parcel row of the case therefore also counts as a
    ''' match. The type test is a plain equality against 'parcel'.
    ''' </summary>
    Private Const _verifyNoDuplicateParcelByCaseIDPartyID As String = "SELECT cp.CasePartyID FROM tblCaseParty cp WITH(NOLOCK) WHERE cp.CaseID = @caseID AND dbo.fnGetDisplayNameByPartyID(cp.PartyID) = dbo.fnGetDisplayNameByPartyID(@partyID) AND cp.CasePartyType = 'parcel'"
    ''' <summary>
    ''' CaseID is selected as well, but GetCaseRecordKey reads only the case number and the file
    ''' code.
    ''' </summary>
    Private Const _getCaseRecordKey As String = "SELECT c.UniformCaseNumber,c.CaseID,dbo.fnCCISGetExportType(ct.CourtType) AS FileCode FROM tblCase c WITH (NOLOCK) INNER JOIN tblCourtType ct WITH (NOLOCK) ON c.CourtTypeID = ct.CourtTypeID WHERE c.CaseID=@caseID"
    ''' <summary>
    ''' Returns the three parts that GetCasePartyRecordKey joins into its key (the case number,
    ''' PartyID and CasePartyType), plus the file code.
    ''' </summary>
    Private Const _getCasePartyRecordKey As String = "SELECT c.UniformCaseNumber,cp.PartyID,cp.CasePartyType,dbo.fnCCISGetExportType(ct.CourtType) AS FileCode FROM tblCaseParty cp WITH (NOLOCK) INNER JOIN tblCase c WITH (NOLOCK) ON cp.CaseID = c.CaseID INNER JOIN tblCourtType ct WITH (NOLOCK) ON c.CourtTypeID = ct.CourtTypeID WHERE cp.CasePartyID=@casePartyID"
    ''' <summary>
    ''' The LEFT joins mean a case event whose event or event type is missing still returns a row,
    ''' and so still produces a key.
    ''' </summary>
    Private Const _getCaseCourtEventRecordKey As String = "SELECT c.UniformCaseNumber,dbo.fnCCISReformatDate(e.StartDateTime) AS CourtAppearanceDate,et.EventTypeDescription,dbo.fnCCISGetExportType(ct.CourtType) AS FileCode FROM tblCaseEvent ce WITH (NOLOCK) INNER JOIN tblCase c WITH (NOLOCK) ON ce.CaseID = c.CaseID LEFT OUTER JOIN tblEvent e WITH (NOLOCK) ON ce.EventID = e.EventID LEFT OUTER JOIN tblEventType et WITH (NOLOCK) ON ce.CaseEventTypeID = et.EventTypeID INNER JOIN tblCourtType ct WITH (NOLOCK) ON c.CourtTypeID = ct.CourtTypeID WHERE ce.CaseEventID = @caseEventID;"
    ''' <summary>
    ''' A fee with no charge, or a charge with no sequence number, gets 0 here. This overload still
    ''' builds a key from it, ending in 00000.
    ''' </summary>
    Private Const _getCaseFinancialRecordKey As String = "SELECT c.UniformCaseNumber,ISNULL(cc.InitialSequenceNumber,0) AS InitialSequenceNumber,dbo.fnCCISGetExportType(ct.CourtType) AS FileCode FROM tblCaseFee cf WITH (NOLOCK) LEFT OUTER JOIN tblCaseCharge cc WITH (NOLOCK) ON cf.CaseChargeID = cc.CaseChargeID INNER JOIN tblCase c WITH (NOLOCK) ON cf.CaseID = c.CaseID INNER JOIN tblCourtType ct WITH (NOLOCK) ON c.CourtTypeID = ct.CourtTypeID WHERE CaseFeeID = @caseFeeID"
    ''' <summary>
    ''' Returns CaseDocketID, which the docket key pairs with the case number.
    ''' </summary>
    Private Const _getProgressDocketDetailRecordKey As String = "SELECT c.UniformCaseNumber,cd.CaseDocketID,dbo.fnCCISGetExportType(ct.CourtType) AS FileCode FROM tblCaseDocket cd WITH (NOLOCK) INNER JOIN tblCase c WITH (NOLOCK) ON cd.CaseID = c.CaseID INNER JOIN tblCourtType ct WITH (NOLOCK) ON c.CourtTypeID = ct.CourtTypeID WHERE CaseDocketID = @caseDocketID"
    ''' <summary>
    ''' Returns CaseReopenID for the reopen key. A reopen row whose case or court type is missing
    ''' returns nothing.
    ''' </summary>
    Private Const _getCaseReopenRecordKey As String = "SELECT c.UniformCaseNumber ,cr.CaseReopenID,dbo.fnCCISGetExportType(ct.CourtType) AS FileCode FROM tblCaseReopen cr WITH (NOLOCK) INNER JOIN tblCase c WITH (NOLOCK) ON cr.CaseID = c.CaseID INNER JOIN tblCourtType ct WITH (NOLOCK) ON c.CourtTypeID = ct.CourtTypeID WHERE cr.CaseReopenID = @caseReopenID"
    ''' <summary>
    ''' Returns the history row ID for the judge assignment key. The row must still exist, so a
    ''' removed assignment gives no key through this query.
    ''' </summary>
    Private Const _getCaseJudgeAssignmentHistoryRecordKey As String = "SELECT c.UniformCaseNumber,cjah.CaseJudgeAssignmentHistoryID,dbo.fnCCISGetExportType(ct.CourtType) AS FileCode FROM tblCaseJudgeAssignmentHistory cjah WITH (NOLOCK) INNER JOIN tblCase c WITH (NOLOCK) ON cjah.CaseID = c.CaseID INNER JOIN tblCourtType ct WITH (NOLOCK) ON c.CourtTypeID = ct.CourtTypeID WHERE cjah.CaseJudgeAssignmentHistoryID = @caseJudgeAssignmentHistoryID"
    ''' <summary>
    ''' cpc is the client row, the one the attorney row's ParentCasePartyID points to. That join is
    ''' inner, so an attorney row with no parent case party returns no row and no key.
    ''' </summary>
    Private Const _getAttorneyCrossRefRecordKey As String = "SELECT c.UniformCaseNumber ,cp.CasePartyID,AttPartyID = cp.PartyID,ClientPartyID = cpc.PartyID,dbo.fnCCISGetExportType(ct.CourtType) AS FileCode FROM tblCaseParty cp WITH (NOLOCK) INNER JOIN tblCase c WITH (NOLOCK) ON cp.CaseID = c.CaseID INNER JOIN tblCourtType ct WITH (NOLOCK) ON c.CourtTypeID = ct.CourtTypeID INNER JOIN tblCaseParty cpc WITH (NOLOCK) ON cpc.CasePartyID = cp.ParentCasePartyID WHERE cp.CasePartyID = @casePartyID"
    ''' <summary>
    ''' Has the same shape as the case party lookup, but GetParcelRecordKey keys on CasePartyID
    ''' instead of PartyID. The type is returned but not filtered on here.
    ''' </summary>
    Private Const _getParcelRecordKey As String = "SELECT c.UniformCaseNumber,cp.CasePartyID,cp.CasePartyType,dbo.fnCCISGetExportType(ct.CourtType) AS FileCode FROM tblCaseParty cp WITH (NOLOCK) INNER JOIN tblCase c WITH (NOLOCK) ON cp.CaseID = c.CaseID INNER JOIN tblCourtType ct WITH (NOLOCK) ON c.CourtTypeID = ct.CourtTypeID WHERE cp.CasePartyID=@casePartyID"
    ''' <summary>
    ''' ISNULL turns a missing sequence number into 0, so the charge and OBTS keys built from this
    ''' query end in 00000 for such a charge.
    ''' </summary>
    Private Const _getCaseChargeRecordKey As String = "SELECT c.UniformCaseNumber,ISNULL(cc.InitialSequenceNumber,0) AS InitialSequenceNumber,dbo.fnCCISGetExportType(ct.CourtType) AS FileCode FROM tblCaseCharge cc WITH (NOLOCK) INNER JOIN tblCase c WITH (NOLOCK) ON cc.CaseID = c.CaseID INNER JOIN tblCourtType ct WITH (NOLOCK) ON c.CourtTypeID = ct.CourtTypeID WHERE cc.CaseChargeID = @caseChargeID"
    ''' <summary>
    ''' Returns only the case number and file code. The process action ID that goes into the key
    ''' comes from the caller's argument.
    ''' </summary>
    Private Const _getCaseWarrantSummonsCapiasCPARecordKey As String = "SELECT c.UniformCaseNumber,dbo.fnCCISGetExportType(ct.CourtType) AS FileCode FROM tblCaseProcessAction cp WITH (NOLOCK) INNER JOIN tblCase c WITH (NOLOCK) ON cp.CaseID = c.CaseID INNER JOIN tblCourtType ct WITH (NOLOCK) ON c.CourtTypeID = ct.CourtTypeID WHERE cp.CaseProcessActionID = @caseProcessActionID"
    ''' <summary>
    ''' Both IDs must point at the same tblCaseProcessActionCaseCharge row. A link row that belongs
    ''' to a different process action returns nothing.
    ''' </summary>
    Private Const _getCaseWarrantSummonsCapiasCPACCRecordKey As String = "SELECT c.UniformCaseNumber,dbo.fnCCISGetExportType(ct.CourtType) AS FileCode,cc.InitialSequenceNumber FROM tblCaseProcessAction cp WITH (NOLOCK) INNER JOIN tblCaseProcessActionCaseCharge cpacc WITH (NOLOCK) ON cpacc.CaseProcessActionID = cp.CaseProcessActionID INNER JOIN tblCaseCharge cc WITH(NOLOCK) ON cc.CaseChargeID = cpacc.CaseChargeID INNER JOIN tblCase c WITH (NOLOCK) ON cp.CaseID = c.CaseID INNER JOIN tblCourtType ct WITH (NOLOCK) ON c.CourtTypeID = ct.CourtTypeID WHERE cp.CaseProcessActionID = @caseProcessActionID AND cpacc.CaseProcessActionCaseChargeID = @CaseProcessActionCaseChargeID"
    ''' <summary>
    ''' Returns CaseChargeID, which the database form of GetCaseSentenceRecordKey puts in its
    ''' 35-character key.
    ''' </summary>
    Private Const _getCaseSentenceRecordKey As String = "SELECT c.UniformCaseNumber,cc.CaseChargeID,dbo.fnCCISGetExportType(ct.CourtType) AS FileCode FROM tblCaseCharge cc WITH (NOLOCK) INNER JOIN tblCase c WITH (NOLOCK) ON cc.CaseID = c.CaseID INNER JOIN tblCourtType ct WITH (NOLOCK) ON c.CourtTypeID = ct.CourtTypeID WHERE cc.CaseChargeID = @caseChargeID"
    ''' <summary>
    ''' Looks for the party's rows of type 'DEF' on any case. The joins to tblParty and tblPartyName
    ''' repeat a row once for each name the party has. With no ORDER BY,
    ''' GetCasePartyRecordKeyByParty takes whichever matching row comes first.
    ''' </summary>
    Private Const _getCasePartyRecordKeyByParty As String = "SELECT c.UniformCaseNumber,cp.PartyID,cp.CasePartyType,dbo.fnCCISGetExportType(ct.CourtType) AS FileCode FROM tblCaseParty cp WITH (NOLOCK) INNER JOIN tblParty p WITH (NOLOCK) ON cp.PartyID = p.PartyID INNER JOIN tblPartyName pn WITH (NOLOCK) ON p.PartyID = pn.PartyID INNER JOIN tblCase c WITH (NOLOCK) ON cp.CaseID = c.CaseID INNER JOIN tblCourtType ct WITH (NOLOCK) ON c.CourtTypeID = ct.CourtTypeID WHERE p.PartyID = @partyID AND cp.CasePartyType = 'DEF'"
    ''' <summary>
    ''' A party on several cases returns one row per case. GetPartyPrimaryPartyType uses only the
    ''' first, and the query does not order the rows.
    ''' </summary>
    Private Const _getPartyByPrimaryPartyType As String = "SELECT c.UniformCaseNumber,p.PartyID,p.PartyCode,p.PrimaryPartyType,p.PrimaryPartySubType,dbo.fnCCISGetExportType(ct.CourtType) AS FileCode FROM tblParty p WITH (NOLOCK) INNER JOIN tblCaseParty cp WITH (NOLOCK) ON cp.PartyID = p.PartyID INNER JOIN tblCase c WITH (NOLOCK) ON cp.CaseID = c.CaseID INNER JOIN tblCourtType ct WITH (NOLOCK) ON c.CourtTypeID = ct.CourtTypeID WHERE p.PartyID = @partyID AND p.PrimaryPartyType = @primaryPartyType"
    ''' <summary>
    ''' Reads the party's own row with no case join, so it also works for a party that is not on any
    ''' case.
    ''' </summary>
    Private Const _getPartyPrimaryPartySubType As String = "SELECT p.PartyID,p.PartyCode,p.PrimaryPartyType,p.PrimaryPartySubType FROM tblParty p WITH (NOLOCK) WHERE p.PartyID = @partyID"
    Private Const _getCaseCourtEvent As String = "SELECT dbo.fnCCISReformatDate(e.StartDateTime) AS CourtAppearanceDate,ISNULL(cet.EventTypeDescription,et.EventTypeDescription) EventTypeDescription FROM tblEvent e WITH (NOLOCK) LEFT OUTER JOIN tblEventType cet WITH (NOLOCK) ON cet.EventTypeID = @caseEventTypeID LEFT OUTER JOIN tblEventType et WITH (NOLOCK) ON e.EventTypeID=et.EventTypeID WHERE e.EventID=@EventID"
    ''' <summary>
    ''' Returns one row even when the sequence number is NULL, because ISNULL maps it to 0. Only a
    ''' missing charge returns no row.
    ''' </summary>
    Private Const _getInitialSequenceNumber As String = "SELECT ISNULL(cc.InitialSequenceNumber,0) AS InitialSequenceNumber FROM tblCaseCharge cc WITH (NOLOCK) WHERE cc.CaseChargeID = @caseChargeID"
    ''' <summary>
    ''' The code text is whatever fnCCISTenCharacterDocketCode returns; nothing here pads or trims
    ''' it.
    ''' </summary>
    Private Const _getDocketCode As String = "SELECT dbo.fnCCISTenCharacterDocketCode(DocketCodeID) AS DocketCode FROM tblDocketCode WITH (NOLOCK) WHERE DocketCodeID = @DocketCodeID"
    ''' <summary>
    ''' ISNULL makes a NULL bar number read back as an empty string, so the caller gets True with an
    ''' empty value.
    ''' </summary>
    Private Const _getBarNumber As String = "SELECT BarNumber = ISNULL(p.BarNumber,'') FROM tblParty p WITH(NOLOCK) WHERE p.PartyID = @PartyID"
    ''' <summary>
    ''' GetCaseProcessAction reads these column names. _getDeletedCaseProcessAction uses the same
    ''' aliases, so both methods read their rows with the same field names.
    ''' </summary>
    Private Const _getCaseProcessAction As String = "SELECT ProcessActionReasonCode,IssueDate,ExecuteDate,ExecuteStatusCode,CaseID,PartyJudgeID,CCISSequenceNumber,ProcessActionTypeID FROM tblCaseProcessAction WITH(NOLOCK) WHERE CaseProcessActionID = @CaseProcessActionID"
    Private Const _getDeletedCaseProcessAction As String = "SELECT TOP(1) ProcessActionReasonCode = OldXML.value('(/ProcessActionReasonCode)[1]', 'VARCHAR(75)'),IssueDate = OldXML.value('(/IssueDate)[1]', 'DATETIME'),ExecuteDate = OldXML.value('(/ExecuteDate)[1]', 'DATETIME'),ExecuteStatusCode = OldXML.value('(/ExecuteStatusCode)[1]', 'VARCHAR(50)'),CaseID = OldXML.value('(/CaseID)[1]', 'INT'),PartyJudgeID = OldXML.value('(/PartyJudgeID)[1]', 'INT'),CCISSequenceNumber = OldXML.value('(/CCISSequenceNumber)[1]', 'INT'),ProcessActionTypeID = OldXML.value('(/ProcessActionTypeID)[1]', 'INT') FROM tblAudit WITH(NOLOCK) WHERE AuditID > @AuditID  AND SourceTableName = 'tblCaseProcessAction' AND SourceTableID = @caseProcessActionID ORDER BY AuditID"

#Region "Constructors"
    ''' <summary>
    ''' Only hands the connection string to DataModuleCore. Every command in the class is later
    ''' created from it through NewSqlCommand.
    ''' </summary>
    Public Sub New(ByVal connectionString As String)
        MyBase.New(connectionString)
    End Sub
#End Region

    Public Function LoadData(ByVal fromDate As DateTime, ByVal thruDate As DateTime, ByRef loadAuditQuery As String) As cAudits

        Try
            ' With _loadAudit, branches that test CreateDate < DateAdd(d,1,@thrudate) add a second
            ' day on top of the one added below. For a thruDate at midnight, those branches run up
            ' to midnight two days later. Branches that test < @thruDate stop at the end of
            ' thruDate itself.
            Using command = NewSqlCommand(loadAuditQuery)
                ' fromDate is bound as given. If it has a time part, changes made earlier that
                ' same day are left out.
                command.NewParameter.DateTimeParameter("@fromDate", fromDate)
                ' thruDate is moved forward one day so that a plain "CreateDate < @thruDate" still
                ' takes in every time on thruDate itself. For example, a thruDate at midnight
                ' becomes midnight of the next day, and a change made late on thruDate is
                ' included.
                command.NewParameter.DateTimeParameter("@thruDate", thruDate.AddDays(1))
                ' The reader stays open only while DataReaderToAudits copies every row into the
                ' list. The Using blocks close the reader and the command even when an error is
                ' rethrown.
                Using reader = command.ExecuteReader
                    Return DataReaderToAudits(reader)
                End Using
            End Using
        Catch ex As Exception
            ' Throw with no argument rethrows the same exception with its original stack trace, so
            ' callers see the database error unchanged.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Reads a fixed AuditID range set in _loadAuditByID with no date filter. Its table list has no
    ''' tblCaseDocket, and its rows carry no SortOrder; results are in CreateDate order only.
    ''' </summary>
    Public Function LoadDataByID() As cAudits

        Try
            ' No parameters are bound, because the AuditID range is written into the SQL text
            ' itself.
            Using command = NewSqlCommand(_loadAuditByID)
                Using reader = command.ExecuteReader
                    Return DataReaderToAudits(reader)
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Every column read here must be present in each branch of the load query. SortOrder is
    ''' selected but not read, so ordering survives only as the order of the list. A column missing
    ''' from the result makes the read throw, and the exception is rethrown.
    ''' </summary>
    Private Function DataReaderToAudits(ByVal reader As Database_Base_Class.Database.DataReader) As cAudits

        ' The list is created before the loop, so an empty result gives an empty cAudits rather
        ' than Nothing.
        Dim audits As New cAudits
        Try
            ' Rows are added in the order the query returns them. The load query's SortOrder and
            ' CreateDate ordering therefore becomes the list order.
            Do While reader.Read
                Dim audit As New cAudit
                With audit
                    ' In the SortOrder 999 branch, AuditID and ParentTableID are 0. In the
                    ' SortOrder 100 branches, SourceTableID holds the AuditID. These fields
                    ' therefore do not always name a real source row.
                    .AuditID = reader.ReadInt64("AuditID")
                    .SourceTableName = reader.ReadString("SourceTableName")
                    .ParentTableName = reader.ReadString("ParentTableName")
                    .SourceTableID = reader.ReadInt64("SourceTableID")
                    .ParentTableID = reader.ReadInt64("ParentTableID")
                    ' The text is kept exactly as the query gave it. The branches of _loadAudit do
                    ' not agree on case: they give 'DELETE', 'Insert' or 'INSERT', or whatever
                    ' tblAudit holds.
                    .Action = reader.ReadString("Action")
                    ' For SortOrder 100 rows, OldXml holds only the old UniformCaseNumber, and
                    ' NewXml holds the fnCCISGetApplicationSystemID value joined to the action by
                    ' a pipe. The other branches pass the audit XML through, and the 999 branch
                    ' passes empty strings.
                    .OldXml = reader.ReadString("OldXml")
                    .NewXml = reader.ReadString("NewXml")
                    ' OBTS is read as a Boolean; the SortOrder 999 branch supplies the literal 1.
                    .Obts = reader.ReadBoolean("Obts")
                    .CreateDate = reader.ReadDateTime("CreateDate")
                End With
                audits.Add(audit)
            Loop
            Return audits
        Catch
            ' A read that throws abandons the partly built list, and the caller receives the
            ' exception instead.
            Throw
        End Try

    End Function

    ''' <summary>
    ''' The insert does not set ParentTableName or ParentTableID. AddCCISWithParent is the form that
    ''' fills them.
    ''' </summary>
    Public Function AddCCIS(ByVal tccis As cCCIS) As Int64

        Try
            Using command = NewSqlCommand(_addCCIS)
                command.NewParameter.StringParameter("@fileType", tccis.FileType)
                command.NewParameter.StringParameter("@fileCode", tccis.FileCode)
                command.NewParameter.Int64Parameter("@sourceTableID", tccis.SourceTableID)
                ' UpdateType is bound as Int32. CheckIfExists and CheckForDuplicate later compare
                ' the stored values with 1, 2 and 3.
                command.NewParameter.Int32Parameter("@updateType", tccis.UpdateType)
                command.NewParameter.StringParameter("@recordKey", tccis.RecordKey)
                ' SortDateTime is the value CheckIfExists later compares by calendar day and may
                ' overwrite when the same key is staged again.
                command.NewParameter.DateTimeParameter("@sortDateTime", tccis.SortDateTime)
                command.NewParameter.StringParameter("@exportRecord", tccis.ExportRecord)
                ' Returns whatever ExecuteScalarInt64 yields for this insert. A database error is
                ' rethrown unchanged.
                Return command.ExecuteScalarInt64()
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' This is the same insert as AddCCIS plus the two parent columns. The SQL column list and the
    ''' parameter list must keep the same order and names.
    ''' </summary>
    Public Function AddCCISWithParent(ByVal tccis As cCCIS) As Int64

        Try
            ' The bindings below must cover every @ name in _addCCISWithParent. An unbound name
            ' makes the server reject the whole insert.
            Using command = NewSqlCommand(_addCCISWithParent)
                command.NewParameter.StringParameter("@fileType", tccis.FileType)
                command.NewParameter.StringParameter("@fileCode", tccis.FileCode)
                command.NewParameter.Int64Parameter("@sourceTableID", tccis.SourceTableID)
                command.NewParameter.StringParameter("@parenttablename", tccis.ParentTableName)
                command.NewParameter.Int64Parameter("@parenttableID", tccis.ParentTableID)
                command.NewParameter.Int32Parameter("@updateType", tccis.UpdateType)
                command.NewParameter.StringParameter("@recordKey", tccis.RecordKey)
                command.NewParameter.DateTimeParameter("@sortDateTime", tccis.SortDateTime)
                command.NewParameter.StringParameter("@exportRecord", tccis.ExportRecord)
                Return command.ExecuteScalarInt64()
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns a cCCIS even for an unknown ID. A miss shows only as an object whose fields were
    ''' never set from a row.
    ''' </summary>
    Public Function GetCCIS(ByVal ccisID As Int64) As cCCIS

        Try
            Using command = NewSqlCommand(_getCCISByCCISID)
                ' The ID is bound as Int64, matching the CCIS30ID that DataReaderToCCIS reads
                ' back.
                command.NewParameter.Int64Parameter("@ccisID", ccisID)
                Using reader = command.ExecuteReader
                    Return DataReaderToCCIS(reader)
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Both values must match as stored. The order of the collection is whatever the unordered
    ''' query returns.
    ''' </summary>
    Public Function GetCCIS(ByVal fileType As String, ByVal fileCode As String) As cCCISs

        Try
            Using command = NewSqlCommand(_getCCISByFileType)
                command.NewParameter.StringParameter("@fileType", fileType)
                command.NewParameter.StringParameter("@fileCode", fileCode)
                Using reader = command.ExecuteReader
                    Return DataReaderToCCISs(reader)
                End Using
            End Using
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' The reader loop overwrites one object, so only the last row survives. When no row comes
    ''' back, the result is a new cCCIS with default values, not Nothing.
    ''' </summary>
    Private Function DataReaderToCCIS(ByVal reader As Database_Base_Class.Database.DataReader) As cCCIS

        Try
            ' The object is created before the loop, which is why a miss returns an empty object
            ' rather than Nothing.
            Dim tccis As New cCCIS
            Do While reader.Read
                With tccis
                    .CCISID = reader.ReadInt64("CCIS30ID")
                    .FileType = reader.ReadString("FileType")
                    .FileCode = reader.ReadString("FileCode")
                    .SourceTableID = reader.ReadInt64("SourceTableID")
                    ' These are read on every row, including rows written by AddCCIS, which never
                    ' sets them.
                    .ParentTableName = reader.ReadString("ParentTableName")
                    .ParentTableID = reader.ReadInt64("ParentTableID")
                    .UpdateType = reader.ReadInt32("UpdateType")
                    .RecordKey = reader.ReadString("RecordKey")
                    .SortDateTime = reader.ReadDateTime("SortDateTime")
                    .ExportRecord = reader.ReadString("ExportRecord")
                    .CreateDate = reader.ReadDateTime("CreateDate")
                End With
            Loop
            Return tccis
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Returns an empty collection, never Nothing, when no staged row matches the file type and
    ''' code.
    ''' </summary>
    Private Function DataReaderToCCISs(ByVal reader As Database_Base_Class.Database.DataReader) As cCCISs

        Dim tccisCollection As New cCCISs
        Try
            Do While reader.Read
                ' A new object is made for each row, unlike DataReaderToCCIS, which writes every
                ' row into the same object.
                Dim tccis As New cCCIS
                With tccis
                    .CCISID = reader.ReadInt64("CCIS30ID")
                    .FileType = reader.ReadString("FileType")
                    .FileCode = reader.ReadString("FileCode")
                    .SourceTableID = reader.ReadInt64("SourceTableID")
                    .ParentTableName = reader.ReadString("ParentTableName")
                    .ParentTableID = reader.ReadInt64("ParentTableID")
                    .UpdateType = reader.ReadInt32("UpdateType")
                    .RecordKey = reader.ReadString("RecordKey")
                    .SortDateTime = reader.ReadDateTime("SortDateTime")
                    .ExportRecord = reader.ReadString("ExportRecord")
                    .CreateDate = reader.ReadDateTime("CreateDate")
                End With
                tccisCollection.Add(tccis)
            Loop
            Return tccisCollection
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' The case record key is just the UniformCaseNumber, padded to 20 characters. Returns False
    ''' with empty outputs when the case is not found, or when any error occurs.
    ''' </summary>
    Public Function GetCaseRecordKey(ByVal sourceTableID As Int64, ByRef recordKey As String, ByRef fileCode As String) As Boolean

        ' The Else branch below has no Return, so it ends the function with this False.
        GetCaseRecordKey = False
        Try
            Using command = NewSqlCommand(_getCaseRecordKey)
                ' For this overload, sourceTableID is a CaseID.
                command.NewParameter.Int64Parameter("@caseID", sourceTableID)
                Using reader = command.ExecuteReader
                    ' Only the first row is read. CaseID picks out one case, so at most one key is
                    ' built.
                    If reader.Read Then
                        ' PadRight only pads and never cuts, so a case number longer than 20
                        ' characters keeps its full length and pushes every later key field to the
                        ' right. A 7-character number gains 13 trailing spaces.
                        recordKey = reader.ReadString("UniformCaseNumber").PadRight(20)
                        fileCode = reader.ReadString("FileCode")
                        Return True
                    Else
                        GetCaseRecordKey = False
                        recordKey = ""
                        fileCode = ""
                    End If
                End Using
            End Using
        Catch
            ' Errors are swallowed. recordKey and fileCode keep whatever they held when the error
            ' happened.
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Builds the case key from the UniformCaseNumber written in the audit XML, which may be an
    ''' older number than the case has now. fileCode comes from the case as it stands today.
    ''' </summary>
    Public Function GetCaseRecordKey(ByVal oldXml As String, ByRef recordKey As String, ByRef fileCode As String) As Boolean

        ' Every XML overload below follows this scheme: wrap the audit XML in a root element, walk
        ' it with an XmlNodeReader, pick out the known element names, then look up the remaining
        ' facts in the database.
        Dim xmlDoc As New XmlDocument

        Dim nodeList As XmlNode
        Dim xmlReader As XmlNodeReader
        GetCaseRecordKey = False
        Dim caseID As Int64 = 0
        Dim uniformCaseNumber As String = String.Empty
        Try
            ' Audit XML is a list of column elements with no single root. Wrapping it in <root>
            ' makes it one well-formed document. An empty string gives an empty <root/> and every
            ' field keeps its default. Malformed XML throws and is reported as False.
            xmlDoc.LoadXml("<root>" & oldXml & "</root>")
            ' SelectSingleNode("/root") returns the wrapper element itself, so the reader walks
            ' the wrapper and every element inside it, nested ones included.
            nodeList = xmlDoc.DocumentElement.SelectSingleNode("/root")
            xmlReader = New XmlNodeReader(nodeList)
            ' Each element name is matched case-sensitively. If an element repeats, the last
            ' occurrence wins. Unknown elements are skipped.
            While xmlReader.Read
                If xmlReader.NodeType = XmlNodeType.Element Then
                    Select Case xmlReader.Name
                        Case "CaseID"
                            ' ReadString returns the element's text and moves the reader on. Text
                            ' that is not a whole number, such as a blank, gives 0 instead of an
                            ' exception.
                            If Not Int64.TryParse(xmlReader.ReadString, caseID) Then
                                caseID = 0
                            End If
                        Case "UniformCaseNumber"
                            ' Read as text with no trimming, so leading or trailing spaces stay in
                            ' the key.
                            uniformCaseNumber = xmlReader.ReadString
                    End Select
                End If
            End While

            ' An element that is present but empty also gives length 0, and so False.
            If uniformCaseNumber.Length > 0 Then
                ' The key width is fixed here, because this number comes from the XML and not from
                ' GetUniformCaseNumber, which pads its own result.
                recordKey = uniformCaseNumber.PadRight(20)
                ' The GetFileCode result is ignored. A case that no longer exists still returns
                ' True, with the key from the XML and an empty fileCode.
                GetFileCode(caseID, fileCode)
                Return True
            Else
                recordKey = ""
                fileCode = ""
                Return False
            End If

        Catch
            ' recordKey and fileCode keep any values already set before the error, for example a
            ' key built just before the file code lookup failed.
            Return False

        End Try

    End Function

    ''' <summary>
    ''' For this overload, sourceTableID is a CasePartyID.
    ''' </summary>
    Public Function GetCasePartyRecordKey(ByVal sourceTableID As Int64, ByRef recordKey As String, ByRef fileCode As String) As Boolean

        GetCasePartyRecordKey = False
        Try
            Using command = NewSqlCommand(_getCasePartyRecordKey)
                command.NewParameter.Int64Parameter("@casePartyID", sourceTableID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        ' The key is 45 characters: the case number padded to 20, then PartyID
                        ' zero-filled to 15, then CasePartyType padded to 10. For example, PartyID
                        ' 4821 becomes 000000000004821.
                        recordKey = reader.ReadString("UniformCaseNumber").PadRight(20) & reader.ReadInt64("PartyID").ToString.PadLeft(15, "0"c) & reader.ReadString("CasePartyType").PadRight(10)
                        ' fileCode comes from the same row, so it follows the case the party is on
                        ' now.
                        fileCode = reader.ReadString("FileCode")
                        Return True
                    Else
                        GetCasePartyRecordKey = False
                        recordKey = ""
                        fileCode = ""
                    End If
                End Using
            End Using
        Catch
            ' On an error, the ByRef outputs keep whatever they held, and False is returned.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the case party key from audit XML, filling gaps from the database. A missing CaseID
    ''' comes from the current tblCaseParty row. A missing CasePartyType comes from the newest
    ''' earlier audit of this case party.
    ''' </summary>
    Public Function GetCasePartyRecordKey(ByVal auditID As Int64, ByVal oldXml As String, ByVal casePartyID As Int64, ByVal fileType As String, ByRef recordKey As String, ByRef fileCode As String, ByRef recordParams As String) As Boolean

        Dim xmlDoc As New XmlDocument

        Dim nodeList As XmlNode
        Dim xmlReader As XmlNodeReader
        GetCasePartyRecordKey = False
        Dim caseID As Int64 = 0
        Dim uniformCaseNumber As String = String.Empty
        Dim partyID As Int64 = 0
        Dim casePartyType As String = String.Empty
        Dim returnValue As Boolean = False
        Dim verifyDupe As Boolean = False

        Try
            ' Uses the same wrapping and walking scheme as the case overload. A malformed oldXml
            ' throws, and the Finally turns that into False.
            xmlDoc.LoadXml("<root>" & oldXml & "</root>")
            nodeList = xmlDoc.DocumentElement.SelectSingleNode("/root")
            xmlReader = New XmlNodeReader(nodeList)
            While xmlReader.Read
                If xmlReader.NodeType = XmlNodeType.Element Then
                    Select Case xmlReader.Name
                        Case "CaseID"
                            If Not Int64.TryParse(xmlReader.ReadString, caseID) Then
                                caseID = 0
                            End If
                        ' PartyID has no database fallback. When the XML lacks it, partyID stays 0
                        ' and the key is refused below.
                        Case "PartyID"
                            If Not Int64.TryParse(xmlReader.ReadString, partyID) Then
                                partyID = 0
                            End If
                        Case "CasePartyType"
                            ' Read as text with no trimming. An empty element counts as missing in
                            ' the next steps.
                            casePartyType = xmlReader.ReadString
                    End Select
                End If
            End While

            ' A CaseID of 0, whether missing or unparseable, is looked up from the current
            ' tblCaseParty row. If that row is gone as well, caseID stays 0 and
            ' GetUniformCaseNumber finds no case.
            If caseID = 0 Then
                GetCaseIDByCasePartyID(casePartyID, caseID)
            End If

            ' Only an empty string triggers the audit lookup. A type made of spaces is kept as it
            ' is and padded as it is.
            If casePartyType = String.Empty Then
                GetPriorCasePartyTypeFromtblAudit(auditID, casePartyID, casePartyType)
            End If

            ' That one file type treats any other current row for this party on the case as a
            ' clash. Every other file type clashes only when the two case party types map to the
            ' same name type for the case's court type.
            If fileType = "CCIS3.0_11001" Then
                ' Runs against the current tables, not the audit XML, so the outcome depends on
                ' the state of the case when the export runs.
                verifyDupe = VerifyNoDuplicatePartyIDByCaseIDPartyID(caseID, partyID)
            Else
                ' Passes the type from the XML, or from the earlier audit, to
                ' fnCCISGetNameTypeByPartyTypeCourtTypeID inside the query. A clash is decided by
                ' the mapped name type, not by the raw type text.
                verifyDupe = VerifyNoDuplicatePartyIDCCISNameTypeByCaseIDPartyIDCasePartyType(caseID, partyID, casePartyType)
            End If

            ' Runs after the duplicate check and always sets fileCode. On a missing case it also
            ' empties uniformCaseNumber, which blocks the key below.
            GetUniformCaseNumber(caseID, uniformCaseNumber, fileCode)

            ' verifyDupe is True only when no current tblCaseParty row matches. The case party
            ' described by oldXml therefore has to be gone already, or at least not match, for a
            ' key to be built. A failed lookup also gives False.
            If uniformCaseNumber.Length > 0 And partyID > 0 And verifyDupe Then
                ' For example, PartyID 12 becomes 000000000000012, and the type DEF becomes DEF
                ' followed by seven spaces. The result has the same 45-character layout as the
                ' database overload.
                recordKey = uniformCaseNumber.PadRight(20) & partyID.ToString.PadLeft(15, "0"c) & casePartyType.PadRight(10)
                ' The parameters are caseID, partyID and the trimmed, quoted case party type,
                ' separated by pipes. The key uses the untrimmed type padded to 10.
                recordParams = caseID.ToString & "|" & partyID.ToString & "|" & "'" & casePartyType.Trim & "'"
                returnValue = True
            Else
                recordKey = ""
                fileCode = ""
                recordParams = ""
                returnValue = False
            End If

        Catch
            ' recordKey, fileCode and recordParams keep whatever they held at the moment of the
            ' error.
            returnValue = False

        Finally
            ' The Finally block sets the result on every path, so an exception always ends in
            ' False with the ByRef outputs left as they were at the time of the error.
            GetCasePartyRecordKey = returnValue

        End Try

    End Function

    ''' <summary>
    ''' For this overload, sourceTableID is the attorney's CasePartyID.
    ''' </summary>
    Public Function GetAttorneyCrossRefRecordKey(ByVal sourceTableID As Int64, ByRef recordKey As String, ByRef fileCode As String) As Boolean

        GetAttorneyCrossRefRecordKey = False
        Try
            Using command = NewSqlCommand(_getAttorneyCrossRefRecordKey)
                command.NewParameter.Int64Parameter("@casePartyID", sourceTableID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        ' The key is 65 characters: the case number padded to 20, then the
                        ' attorney's CasePartyID, the attorney's PartyID and the client's PartyID,
                        ' each zero-filled to 15, as the delete keys built from OldXml.
                        recordKey = reader.ReadString("UniformCaseNumber").PadRight(20) _
                        & reader.ReadInt64("CasePartyID").ToString.PadLeft(15, "0"c) _
                        & reader.ReadInt64("AttPartyID").ToString.PadLeft(15, "0"c) _
                        & reader.ReadInt64("ClientPartyID").ToString.PadLeft(15, "0"c)
                        ' fileCode comes from the attorney's case, through the same row that
                        ' supplies the key parts.
                        fileCode = reader.ReadString("FileCode")
                        Return True
                    Else
                        GetAttorneyCrossRefRecordKey = False
                        recordKey = ""
                        fileCode = ""
                    End If
                End Using
            End Using
        Catch
            ' Errors are swallowed and reported only as False.
            Return False

        End Try

    End Function

    '3.0 overload includes fileCode and recordParams
    Public Function GetAttorneyCrossRefRecordKey(ByVal oldXml As String, ByRef recordKey As String, ByRef fileCode As String, ByRef recordParams As String, Optional ByVal sourceTableID As Int64 = 0) As Boolean

        Dim xmlDoc As New XmlDocument

        Dim nodeList As XmlNode
        Dim xmlReader As XmlNodeReader
        GetAttorneyCrossRefRecordKey = False
        Dim caseID As Int64 = 0
        Dim uniformCaseNumber As String = String.Empty
        Dim attPartyID As Int64 = 0
        Dim clientCasePartyID As Int64 = 0
        Dim clientPartyID As Int64 = 0
        Dim casePartyID As Int64 = 0
        Dim casePartySubType As String = String.Empty
        Dim createDate As String = String.Empty
        Dim tempDate As DateTime
        Dim deactivateDate As String = String.Empty
        Dim active As Boolean = False
        Dim caseStatus As String = String.Empty
        Dim returnValue As Boolean = False
        ' Uses the same wrapping scheme as the other XML overloads. Here PartyID is the attorney's
        ' PartyID, and ParentCasePartyID names the client's case party row, which is turned into a
        ' PartyID after the walk.
        Try
            xmlDoc.LoadXml("<root>" & oldXml & "</root>")
            nodeList = xmlDoc.DocumentElement.SelectSingleNode("/root")
            xmlReader = New XmlNodeReader(nodeList)
            While xmlReader.Read
                If xmlReader.NodeType = XmlNodeType.Element Then
                    Select Case xmlReader.Name
                        Case "CaseID"
                            If Not Int64.TryParse(xmlReader.ReadString, caseID) Then
                                caseID = 0
                            End If
                        Case "CasePartyID"
                            If Not Int64.TryParse(xmlReader.ReadString, casePartyID) Then
                                casePartyID = 0
                            End If
                        Case "ParentCasePartyID"
                            If Not Int64.TryParse(xmlReader.ReadString, clientCasePartyID) Then
                                clientCasePartyID = 0
                            End If
                        Case "PartyID"
                            If Not Int64.TryParse(xmlReader.ReadString, attPartyID) Then
                                attPartyID = 0
                            End If
                        Case "CasePartySubType"
                            ' The subtype is copied as text and later quoted as it stands when
                            ' recordParams is built, with no trimming.
                            casePartySubType = xmlReader.ReadString
                        Case "CreateDate"
                            createDate = xmlReader.ReadString
                            ' The same date pattern appears in every XML parser below. Text that
                            ' does not parse, or that starts with "1/1/0001", becomes the
                            ' two-character literal ''. Otherwise GetDateString quotes the date
                            ' part of the raw text, not of the parsed value. A date element
                            ' missing from the XML leaves the field as an empty string.
                            If Not DateTime.TryParse(createDate, tempDate) Then
                                createDate = "''"
                            Else
                                If CheckIfMinDate(createDate) Then
                                    createDate = "''"
                                Else
                                    createDate = GetDateString(createDate)
                                End If
                            End If
                        Case "DeactivateDate"
                            deactivateDate = xmlReader.ReadString
                            If Not DateTime.TryParse(deactivateDate, tempDate) Then
                                deactivateDate = "''"
                            Else
                                If CheckIfMinDate(deactivateDate) Then
                                    deactivateDate = "''"
                                Else
                                    deactivateDate = GetDateString(deactivateDate)
                                End If
                            End If
                        ' Boolean.TryParse accepts only True or False text, in any letter case and
                        ' with surrounding spaces. A value such as 1 or 0 leaves active False.
                        Case "Active"
                            If Not Boolean.TryParse(xmlReader.ReadString, active) Then
                                active = False
                            End If
                        Case "CaseStatus"
                            caseStatus = xmlReader.ReadString
                    End Select
                End If
            End While

            ' The fallback uses the attorney's CasePartyID from the XML. When that is also
            ' missing, caseID stays 0 and no case is found.
            If caseID = 0 Then
                GetCaseIDByCasePartyID(casePartyID, caseID)
            End If

            ' Sets uniformCaseNumber and fileCode together, or empties both when the case is
            ' missing.
            GetUniformCaseNumber(caseID, uniformCaseNumber, fileCode)
            ' A client case party row that no longer exists gives clientPartyID 0, and the key is
            ' refused below.
            GetPartyIDByCasePartyID(clientCasePartyID, clientPartyID)

            ' Its return value is not used here, so the key below depends only on the case and the
            ' two PartyIDs.
            VerifyNoDuplicateBarNumberClientPartyIDByAttyPartyIDClientPartyID(caseID, attPartyID, clientPartyID)

            ' Needs a found case and both PartyIDs above 0. The attorney's CasePartyID is not
            ' tested.
            If uniformCaseNumber.Length > 0 And attPartyID > 0 And clientPartyID > 0 Then
                ' The key is 65 characters: the case number padded to 20, then the attorney's
                ' CasePartyID, the attorney's PartyID and the client's PartyID, each zero-filled
                ' to 15. A CasePartyID absent from the XML gives fifteen zeros.
                recordKey = uniformCaseNumber.PadRight(20) & casePartyID.ToString.PadLeft(15, "0"c) & attPartyID.ToString.PadLeft(15, "0"c) & clientPartyID.ToString.PadLeft(15, "0"c)
                ' active is joined as the text True or False, and caseStatus is joined without
                ' quotes. The field order is positional, so inserting or moving a field shifts
                ' every field after it.
                recordParams = caseID.ToString & "|" & clientPartyID.ToString & "|" & attPartyID.ToString & "|" & "'" & casePartySubType & "'" & "|" & createDate & "|" & deactivateDate & "|" & active & "|" & caseStatus
                returnValue = True
            Else
                recordKey = ""
                fileCode = ""
                recordParams = ""
                returnValue = False
            End If

        Catch
            ' Any parse or lookup error ends here, and the Finally turns it into False.
            returnValue = False

        Finally
            GetAttorneyCrossRefRecordKey = returnValue

        End Try
    End Function

    '2.3 overload
    Public Function GetAttorneyCrossRefRecordKeyA(ByVal oldXml As String, ByRef recordKey As String, ByRef fileCode As String, ByRef recordParams As String, Optional ByVal sourceTableID As Int64 = 0) As Boolean

        Dim xmlDoc As New XmlDocument

        Dim nodeList As XmlNode
        Dim xmlReader As XmlNodeReader
        GetAttorneyCrossRefRecordKeyA = False
        Dim caseID As Int64 = 0
        Dim uniformCaseNumber As String = String.Empty
        Dim attPartyID As Int64 = 0
        Dim clientPartyID As Int64 = 0
        Dim casePartySubType As String = String.Empty
        Dim createDate As String = String.Empty
        Dim tempDate As DateTime
        Dim deactivateDate As String = String.Empty
        Dim active As Boolean = False
        Dim caseStatus As String = String.Empty
        Dim verifyDupe As Boolean = False
        Dim returnValue As Boolean = False
        Try
            ' This form reads AttyPartyID and ClientPartyID by those names, while the 3.0 overload
            ' reads PartyID and derives the client from ParentCasePartyID. CaseID,
            ' CasePartySubType, Active and CaseStatus have no Case here and keep their defaults.
            xmlDoc.LoadXml("<root>" & oldXml & "</root>")
            nodeList = xmlDoc.DocumentElement.SelectSingleNode("/root")
            xmlReader = New XmlNodeReader(nodeList)
            While xmlReader.Read
                If xmlReader.NodeType = XmlNodeType.Element Then
                    Select Case xmlReader.Name
                        Case "AttyPartyID"
                            If Not Int64.TryParse(xmlReader.ReadString, attPartyID) Then
                                attPartyID = 0
                            End If
                        Case "ClientPartyID"
                            If Not Int64.TryParse(xmlReader.ReadString, clientPartyID) Then
                                clientPartyID = 0
                            End If
                        Case "CreateDate"
                            createDate = xmlReader.ReadString
                            If Not DateTime.TryParse(createDate, tempDate) Then
                                createDate = "''"
                            Else
                                If CheckIfMinDate(createDate) Then
                                    createDate = "''"
                                Else
                                    createDate = GetDateString(createDate)
                                End If
                            End If
                        Case "DeactivateDate"
                            deactivateDate = xmlReader.ReadString
                            If Not DateTime.TryParse(deactivateDate, tempDate) Then
                                deactivateDate = "''"
                            Else
                                If CheckIfMinDate(deactivateDate) Then
                                    deactivateDate = "''"
                                Else
                                    deactivateDate = GetDateString(deactivateDate)
                                End If
                            End If
                    End Select
                End If
            End While

            ' caseID is never taken from the XML in this form, so it is always 0 here. The case
            ' always comes from sourceTableID, treated as a CasePartyID.
            If caseID = 0 Then
                GetCaseIDByCasePartyID(sourceTableID, caseID)
            End If

            ' Sets fileCode from the case found through sourceTableID. It is emptied again below
            ' if the key is refused.
            GetUniformCaseNumber(caseID, uniformCaseNumber, fileCode)

            ' Passes only when no attorney row on the case that has the same bar number already
            ' points to this client. A failed query also blocks the key.
            verifyDupe = VerifyNoDuplicateBarNumberClientPartyIDByAttyPartyIDClientPartyID(caseID, attPartyID, clientPartyID)

            If uniformCaseNumber.Length > 0 And attPartyID > 0 And clientPartyID > 0 And verifyDupe Then
                ' The key uses sourceTableID as the case party part, then the attorney and client
                ' PartyIDs, each zero-filled to 15, for 65 characters in all.
                recordKey = uniformCaseNumber.PadRight(20) & sourceTableID.ToString.PadLeft(15, "0"c) & attPartyID.ToString.PadLeft(15, "0"c) & clientPartyID.ToString.PadLeft(15, "0"c)
                ' casePartySubType, active and caseStatus always keep their defaults in this form.
                ' With no date elements, the tail of recordParams after the attorney PartyID
                ' therefore reads ''|||False| with an empty last field.
                recordParams = caseID.ToString & "|" & clientPartyID.ToString & "|" & attPartyID.ToString & "|" & "'" & casePartySubType & "'" & "|" & createDate & "|" & deactivateDate & "|" & active & "|" & caseStatus
                returnValue = True
            Else
                recordKey = ""
                fileCode = ""
                recordParams = ""
                returnValue = False
            End If

        Catch
            returnValue = False

        Finally
            GetAttorneyCrossRefRecordKeyA = returnValue

        End Try
    End Function

    ''' <summary>
    ''' sourceTableID is the parcel's CasePartyID.
    ''' </summary>
    Public Function GetParcelRecordKey(ByVal sourceTableID As Int64, ByRef recordKey As String, ByRef fileCode As String) As Boolean

        GetParcelRecordKey = False
        Try
            Using command = NewSqlCommand(_getParcelRecordKey)
                command.NewParameter.Int64Parameter("@casePartyID", sourceTableID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        ' The parcel key is 35 characters: the case number padded to 20, then
                        ' CasePartyID zero-filled to 15.
                        recordKey = reader.ReadString("UniformCaseNumber").PadRight(20) & reader.ReadInt64("CasePartyID").ToString.PadLeft(15, "0"c)
                        ' fileCode comes from the parcel row's case, in the same read as the key
                        ' parts.
                        fileCode = reader.ReadString("FileCode")
                        Return True
                    Else
                        GetParcelRecordKey = False
                        recordKey = ""
                        fileCode = ""
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' A CasePartyID missing from the XML falls back to sourceTableID. That ID then feeds the case
    ''' lookup, the prior-type lookup and the key.
    ''' </summary>
    Public Function GetParcelRecordKey(ByVal auditID As Int64, ByVal sourceTableID As Int64, ByVal oldXml As String, ByRef recordKey As String, ByRef fileCode As String, ByRef recordParams As String) As Boolean

        Dim xmlDoc As New XmlDocument

        Dim nodeList As XmlNode
        Dim xmlReader As XmlNodeReader
        GetParcelRecordKey = False
        Dim caseID As Int64 = 0
        Dim uniformCaseNumber As String = String.Empty
        Dim partyID As Int64 = 0
        Dim casePartyID As Int64 = 0
        Dim casePartyType As String = String.Empty
        Dim verifyDupe As Boolean = False
        Dim returnValue As Boolean = False

        Try
            ' Uses the same wrapping scheme. PartyID, CasePartyID and CasePartyType are all taken
            ' from the XML when present.
            xmlDoc.LoadXml("<root>" & oldXml & "</root>")
            nodeList = xmlDoc.DocumentElement.SelectSingleNode("/root")
            xmlReader = New XmlNodeReader(nodeList)
            While xmlReader.Read
                If xmlReader.NodeType = XmlNodeType.Element Then
                    Select Case xmlReader.Name
                        Case "CaseID"
                            If Not Int64.TryParse(xmlReader.ReadString, caseID) Then
                                caseID = 0
                            End If
                        Case "PartyID"
                            If Not Int64.TryParse(xmlReader.ReadString, partyID) Then
                                partyID = 0
                            End If
                        Case "CasePartyID"
                            If Not Int64.TryParse(xmlReader.ReadString, casePartyID) Then
                                casePartyID = 0
                            End If
                        Case "CasePartyType"
                            casePartyType = xmlReader.ReadString
                    End Select
                End If
            End While

            If casePartyID = 0 Then
                casePartyID = sourceTableID
            End If

            If caseID = 0 Then
                GetCaseIDByCasePartyID(casePartyID, caseID)
            End If

            If casePartyType = String.Empty Then
                GetPriorCasePartyTypeFromtblAudit(auditID, casePartyID, casePartyType)
            End If

            ' Runs before the case lookup, so it uses whatever caseID the XML or the fallback
            ' gave, 0 included.
            verifyDupe = VerifyNoDuplicateParcelByCaseIDPartyID(caseID, partyID)

            GetUniformCaseNumber(caseID, uniformCaseNumber, fileCode)

            ' The type test ignores case, so "parcel" and "PARCEL" both pass. Any other case party
            ' type fails even when every other field is present.
            If uniformCaseNumber.Length > 0 And partyID > 0 And casePartyType.ToUpper = "PARCEL" And verifyDupe Then
                ' The key uses casePartyID, not partyID, so it matches the 35-character key of the
                ' database overload for the same row.
                recordKey = uniformCaseNumber.PadRight(20) & casePartyID.ToString.PadLeft(15, "0"c)
                ' partyID goes only into the parameters, after caseID and casePartyID, separated
                ' by pipes and unquoted.
                recordParams = caseID.ToString & "|" & casePartyID.ToString & "|" & partyID.ToString
                returnValue = True
            Else
                recordKey = ""
                fileCode = ""
                recordParams = ""
                returnValue = False
            End If

        Catch
            returnValue = False

        Finally
            GetParcelRecordKey = returnValue

        End Try
    End Function

    ''' <summary>
    ''' Here sourceTableID is a PartyID, not a case party ID, and only rows of type 'DEF' are
    ''' searched.
    ''' </summary>
    Public Function GetCasePartyRecordKeyByParty(ByVal sourceTableID As Int64, ByRef recordKey As String, ByRef fileCode As String) As Boolean

        GetCasePartyRecordKeyByParty = False
        Try
            Using command = NewSqlCommand(_getCasePartyRecordKeyByParty)
                command.NewParameter.Int64Parameter("@partyID", sourceTableID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        ' Uses the same 45-character layout as GetCasePartyRecordKey, so the key
                        ' built here for a DEF row equals the one built from that row's
                        ' CasePartyID.
                        recordKey = reader.ReadString("UniformCaseNumber").PadRight(20) & reader.ReadInt64("PartyID").ToString.PadLeft(15, "0"c) & reader.ReadString("CasePartyType").PadRight(10)
                        fileCode = reader.ReadString("FileCode")
                        Return True
                    Else
                        GetCasePartyRecordKeyByParty = False
                        recordKey = ""
                        fileCode = ""
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' For this overload, sourceTableID is a CaseEventID.
    ''' </summary>
    Public Function GetCaseCourtEventRecordKey(ByVal sourceTableID As Int64, ByRef recordKey As String, ByRef fileCode As String) As Boolean

        GetCaseCourtEventRecordKey = False
        Try
            Using command = NewSqlCommand(_getCaseCourtEventRecordKey)
                command.NewParameter.Int64Parameter("@caseEventID", sourceTableID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        ' The court event key is 80 characters: the case number padded to 20, the
                        ' appearance date padded to 10, and the event type description padded to
                        ' 50.
                        recordKey = reader.ReadString("UniformCaseNumber").PadRight(20) & reader.ReadString("CourtAppearanceDate").PadRight(10) & reader.ReadString("EventTypeDescription").PadRight(50)
                        ' fileCode comes from the event's case through the same read.
                        fileCode = reader.ReadString("FileCode")
                        Return True
                    Else
                        recordKey = ""
                        fileCode = ""
                        Return False
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the court event key from the XML's CaseID, EventID and CaseEventTypeID. The date and
    ''' description are looked up from the event tables as they are now, not taken from the XML.
    ''' </summary>
    Public Function GetCaseCourtEventRecordKey(ByVal oldXml As String, ByRef recordKey As String, ByRef fileCode As String, ByRef recordParams As String) As Boolean

        Dim xmlDoc As New XmlDocument

        Dim nodeList As XmlNode
        Dim xmlReader As XmlNodeReader
        GetCaseCourtEventRecordKey = False
        Dim uniformCaseNumber As String = String.Empty
        Dim caseID As Int64 = 0
        Dim eventID As Int64 = 0
        Dim caseEventTypeID As Int64 = 0
        Dim courtAppearanceDate As String = String.Empty
        Dim eventTypeDescription As String = String.Empty

        Try
            xmlDoc.LoadXml("<root>" & oldXml & "</root>")
            nodeList = xmlDoc.DocumentElement.SelectSingleNode("/root")
            xmlReader = New XmlNodeReader(nodeList)
            While xmlReader.Read
                If xmlReader.NodeType = XmlNodeType.Element Then
                    Select Case xmlReader.Name
                        Case "CaseID"
                            If Not Int64.TryParse(xmlReader.ReadString, caseID) Then
                                caseID = 0
                            End If
                        ' EventID and CaseEventTypeID both feed GetCaseCourtEvent. When the type
                        ' ID names an existing type, it chooses the description.
                        Case "EventID"
                            If Not Int64.TryParse(xmlReader.ReadString, eventID) Then
                                eventID = 0
                            End If
                        Case "CaseEventTypeID"
                            If Not Int64.TryParse(xmlReader.ReadString, caseEventTypeID) Then
                                caseEventTypeID = 0
                            End If
                    End Select
                End If
            End While

            ' Because of that padding, "uniformCaseNumber.Length > 0" only tells whether the case
            ' row was found. It says nothing about whether the number itself is filled in.
            GetUniformCaseNumber(caseID, uniformCaseNumber, fileCode)
            ' GetCaseCourtEvent reports True even when the event is missing. In that case the date
            ' and description stay empty, and the length test below rejects the key.
            GetCaseCourtEvent(eventID, caseEventTypeID, courtAppearanceDate, eventTypeDescription)

            ' GetCaseCourtEvent returns a found event padded to 10 and 50 characters, so it passes
            ' this test even when the date or the description text is blank.
            If uniformCaseNumber.Length > 0 And courtAppearanceDate.Length > 0 And eventTypeDescription.Length > 0 Then
                recordKey = uniformCaseNumber.PadRight(20) & courtAppearanceDate.PadRight(10) & eventTypeDescription.PadRight(50)
                ' The parameters are the three IDs, unquoted and separated by pipes.
                recordParams = caseID.ToString & "|" & eventID.ToString & "|" & caseEventTypeID.ToString
                Return True
            Else
                recordKey = ""
                fileCode = ""
                recordParams = ""
                Return False
            End If

        Catch
            ' A malformed oldXml or a failed lookup ends here as False. The ByRef outputs keep
            ' whatever they held.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' For this overload, sourceTableID is a CaseFeeID.
    ''' </summary>
    Public Function GetCaseFinancialRecordKey(ByVal sourceTableID As Int64, ByRef recordKey As String, ByRef fileCode As String) As Boolean

        GetCaseFinancialRecordKey = False
        Try
            Using command = NewSqlCommand(_getCaseFinancialRecordKey)
                command.NewParameter.Int64Parameter("@caseFeeID", sourceTableID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        ' The financial key is 25 characters: the case number padded to 20, then
                        ' the charge's InitialSequenceNumber zero-filled to 5. For example, 3
                        ' becomes 00003.
                        recordKey = reader.ReadString("UniformCaseNumber").PadRight(20) & reader.ReadInt64("InitialSequenceNumber").ToString.PadLeft(5, "0"c)
                        ' fileCode comes from the fee's case through the same read.
                        fileCode = reader.ReadString("FileCode")
                        Return True
                    Else
                        GetCaseFinancialRecordKey = False
                        recordKey = ""
                        fileCode = ""
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the financial key from the fee's CaseID and CaseChargeID in the XML. The sequence
    ''' number is looked up from the charge as it is now.
    ''' </summary>
    Public Function GetCaseFinancialRecordKey(ByVal oldXml As String, ByRef recordKey As String, ByRef fileCode As String, ByRef recordParams As String) As Boolean

        Dim xmlDoc As New XmlDocument

        Dim nodeList As XmlNode
        Dim xmlReader As XmlNodeReader
        GetCaseFinancialRecordKey = False
        Dim caseID As Int64 = 0
        Dim caseChargeID As Int64 = 0
        Dim uniformCaseNumber As String = String.Empty
        Dim initialSequenceNumber As Int64 = 0

        Try
            xmlDoc.LoadXml("<root>" & oldXml & "</root>")
            nodeList = xmlDoc.DocumentElement.SelectSingleNode("/root")
            xmlReader = New XmlNodeReader(nodeList)
            While xmlReader.Read
                If xmlReader.NodeType = XmlNodeType.Element Then
                    Select Case xmlReader.Name
                        Case "CaseID"
                            If Not Int64.TryParse(xmlReader.ReadString, caseID) Then
                                caseID = 0
                            End If
                        ' The charge ID serves only to look up the sequence number. A fee with no
                        ' charge keeps 0, and a charge that no longer exists also gives 0.
                        Case "CaseChargeID"
                            If Not Int64.TryParse(xmlReader.ReadString, caseChargeID) Then
                                caseChargeID = 0
                            End If
                    End Select
                End If
            End While

            GetUniformCaseNumber(caseID, uniformCaseNumber, fileCode)
            GetInitialSequenceNumber(caseChargeID, initialSequenceNumber)

            ' The XML form refuses a fee whose charge gives sequence number 0. This differs from
            ' the database form above, which accepts it.
            If uniformCaseNumber.Length > 0 And initialSequenceNumber > 0 Then
                ' For example, sequence number 12 gives the case number padded to 20, followed by
                ' 00012.
                recordKey = uniformCaseNumber.PadRight(20) & initialSequenceNumber.ToString.PadLeft(5, "0"c)
                ' The parameters are caseID and caseChargeID, unquoted and separated by a pipe.
                recordParams = caseID.ToString & "|" & caseChargeID.ToString
                Return True
            Else
                recordKey = ""
                fileCode = ""
                recordParams = ""
                Return False
            End If

        Catch
            Return False

        End Try
    End Function

    ''' <summary>
    ''' For this overload, sourceTableID is a CaseDocketID.
    ''' </summary>
    Public Function GetProgressDocketDetailRecordKey(ByVal sourceTableID As Int64, ByRef recordKey As String, ByRef fileCode As String) As Boolean

        GetProgressDocketDetailRecordKey = False
        Try
            Using command = NewSqlCommand(_getProgressDocketDetailRecordKey)
                command.NewParameter.Int64Parameter("@caseDocketID", sourceTableID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        ' The key is 35 characters: the case number padded to 20, then
                        ' CaseDocketID zero-filled to 15.
                        recordKey = reader.ReadString("UniformCaseNumber").PadRight(20) & reader.ReadInt64("CaseDocketID").ToString.PadLeft(15, "0"c)
                        fileCode = reader.ReadString("FileCode")
                        Return True
                    Else
                        GetProgressDocketDetailRecordKey = False
                        recordKey = ""
                        fileCode = ""
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    Public Function GetProgressDocketDetailRecordKey(ByVal oldXml As String, ByRef recordKey As String, ByRef fileCode As String, ByRef recordParams As String) As Boolean

        Dim xmlDoc As New XmlDocument

        Dim nodeList As XmlNode
        Dim xmlReader As XmlNodeReader
        GetProgressDocketDetailRecordKey = False
        Dim caseID As Int64 = 0
        Dim caseDocketID As Int64 = 0
        Dim ccisSequenceNumber As Int64 = 0
        Dim docketDate As String = String.Empty
        Dim tempDate As DateTime
        Dim docketCodeID As Int64 = 0
        Dim createDate As String = String.Empty
        Dim uniformCaseNumber As String = String.Empty

        Try
            ' Uses the same wrapping scheme. Both dates go through the shared date pattern, so
            ' each ends up as a quoted date text, as '', or as an empty string.
            xmlDoc.LoadXml("<root>" & oldXml & "</root>")
            nodeList = xmlDoc.DocumentElement.SelectSingleNode("/root")
            xmlReader = New XmlNodeReader(nodeList)
            While xmlReader.Read
                If xmlReader.NodeType = XmlNodeType.Element Then
                    Select Case xmlReader.Name
                        Case "CaseID"
                            If Not Int64.TryParse(xmlReader.ReadString, caseID) Then
                                caseID = 0
                            End If
                        Case "CaseDocketID"
                            If Not Int64.TryParse(xmlReader.ReadString, caseDocketID) Then
                                caseDocketID = 0
                            End If
                        Case "CCISSequenceNumber"
                            If Not Int64.TryParse(xmlReader.ReadString, ccisSequenceNumber) Then
                                ccisSequenceNumber = 0
                            End If
                        ' An unparseable or minimum date becomes '', which the key test below
                        ' refuses. A DocketDate missing from the XML stays an empty string, which
                        ' the test lets through.
                        Case "DocketDate"
                            docketDate = xmlReader.ReadString
                            If Not DateTime.TryParse(docketDate, tempDate) Then
                                docketDate = "''"
                            Else
                                If CheckIfMinDate(docketDate) Then
                                    docketDate = "''"
                                Else
                                    docketDate = GetDateString(docketDate)
                                End If
                            End If
                        ' DocketCodeID goes into the parameters as a bare number. The docket code
                        ' text is not looked up here.
                        Case "DocketCodeID"
                            If Not Int64.TryParse(xmlReader.ReadString, docketCodeID) Then
                                docketCodeID = 0
                            End If
                        Case "CreateDate"
                            createDate = xmlReader.ReadString
                            If Not DateTime.TryParse(createDate, tempDate) Then
                                createDate = "''"
                            Else
                                If CheckIfMinDate(createDate) Then
                                    createDate = "''"
                                Else
                                    createDate = GetDateString(createDate)
                                End If
                            End If
                    End Select
                End If
            End While

            GetUniformCaseNumber(caseID, uniformCaseNumber, fileCode)

            ' A docket key needs a sequence number, a docket date that is not '' and a docket
            ' code. The CaseDocketID that fills the key may still be 0, which gives fifteen zeros.
            If uniformCaseNumber.Length > 0 And ccisSequenceNumber > 0 And docketDate <> "''" And docketCodeID > 0 Then
                recordKey = uniformCaseNumber.PadRight(20) & caseDocketID.ToString.PadLeft(15, "0"c)
                ' The parameters are caseID, sequence number, docket date, docket code ID and
                ' create date, separated by pipes. The two dates already carry their quotes.
                recordParams = caseID.ToString & "|" & ccisSequenceNumber.ToString & "|" & docketDate & "|" & docketCodeID & "|" & createDate
                Return True
            Else
                recordKey = ""
                fileCode = ""
                recordParams = ""
                Return False
            End If

        Catch
            ' A malformed oldXml ends here as False, with the ByRef outputs as they were.
            Return False

        End Try
    End Function

    ''' <summary>
    ''' For this overload, sourceTableID is a CaseReopenID.
    ''' </summary>
    Public Function GetCaseReopenRecordKey(ByVal sourceTableID As Int64, ByRef recordKey As String, ByRef fileCode As String) As Boolean

        GetCaseReopenRecordKey = False
        Try
            Using command = NewSqlCommand(_getCaseReopenRecordKey)
                command.NewParameter.Int64Parameter("@caseReopenID", sourceTableID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        ' The key is 35 characters: the case number padded to 20, then
                        ' CaseReopenID zero-filled to 15.
                        recordKey = reader.ReadString("UniformCaseNumber").PadRight(20) & reader.ReadInt64("CaseReopenID").ToString.PadLeft(15, "0"c)
                        fileCode = reader.ReadString("FileCode")
                        Return True
                    Else
                        GetCaseReopenRecordKey = False
                        recordKey = ""
                        fileCode = ""
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    Public Function GetCaseReopenRecordKey(ByVal oldXml As String, ByRef recordKey As String, ByRef fileCode As String, ByRef recordParams As String) As Boolean

        Dim xmlDoc As New XmlDocument

        Dim nodeList As XmlNode
        Dim xmlReader As XmlNodeReader
        GetCaseReopenRecordKey = False
        Dim caseID As Int64 = 0
        Dim caseReopenID As Int64 = 0
        Dim uniformCaseNumber As String = String.Empty
        Dim reopenDate As String = String.Empty
        Dim tempDate As DateTime
        Dim reopenReason As String = String.Empty
        Dim reopenCloseDate As String = String.Empty

        Try
            ' Uses the same wrapping scheme. ReopenReason is the only free text read, and both
            ' reopen dates use the shared date pattern.
            xmlDoc.LoadXml("<root>" & oldXml & "</root>")
            nodeList = xmlDoc.DocumentElement.SelectSingleNode("/root")
            xmlReader = New XmlNodeReader(nodeList)
            While xmlReader.Read
                If xmlReader.NodeType = XmlNodeType.Element Then
                    Select Case xmlReader.Name
                        Case "CaseID"
                            If Not Int64.TryParse(xmlReader.ReadString, caseID) Then
                                caseID = 0
                            End If
                        Case "CaseReopenID"
                            If Not Int64.TryParse(xmlReader.ReadString, caseReopenID) Then
                                caseReopenID = 0
                            End If
                        Case "ReopenDate"
                            reopenDate = xmlReader.ReadString
                            If Not DateTime.TryParse(reopenDate, tempDate) Then
                                reopenDate = "''"
                            Else
                                If CheckIfMinDate(reopenDate) Then
                                    reopenDate = "''"
                                Else
                                    reopenDate = GetDateString(reopenDate)
                                End If
                            End If
                        Case "ReopenReason"
                            reopenReason = xmlReader.ReadString
                        Case "ReopenCloseDate"
                            reopenCloseDate = xmlReader.ReadString
                            If Not DateTime.TryParse(reopenCloseDate, tempDate) Then
                                reopenCloseDate = "''"
                            Else
                                If CheckIfMinDate(reopenCloseDate) Then
                                    reopenCloseDate = "''"
                                Else
                                    reopenCloseDate = GetDateString(reopenCloseDate)
                                End If
                            End If
                    End Select
                End If
            End While

            GetUniformCaseNumber(caseID, uniformCaseNumber, fileCode)

            ' The reopen key needs only the case and CaseReopenID. Both dates may be '' or empty,
            ' and reopenReason is trimmed before it is quoted.
            If uniformCaseNumber.Length > 0 And caseReopenID > 0 Then
                recordKey = uniformCaseNumber.PadRight(20) & caseReopenID.ToString.PadLeft(15, "0"c)
                recordParams = caseID.ToString & "|" & reopenDate & "|" & "'" & reopenReason.Trim & "'" & "|" & reopenCloseDate
                Return True
            Else
                recordKey = ""
                fileCode = ""
                recordParams = ""
                Return False
            End If

        Catch
            Return False

        End Try
    End Function

    ''' <summary>
    ''' For this overload, sourceTableID is a CaseJudgeAssignmentHistoryID.
    ''' </summary>
    Public Function GetCaseJudgeAssignmentHistoryRecordKey(ByVal sourceTableID As Int64, ByRef recordKey As String, ByRef fileCode As String) As Boolean

        GetCaseJudgeAssignmentHistoryRecordKey = False
        Try
            Using command = NewSqlCommand(_getCaseJudgeAssignmentHistoryRecordKey)
                command.NewParameter.Int64Parameter("@caseJudgeAssignmentHistoryID", sourceTableID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        ' The key is 35 characters: the case number padded to 20, then the history
                        ' row ID zero-filled to 15.
                        recordKey = reader.ReadString("UniformCaseNumber").PadRight(20) & reader.ReadInt64("CaseJudgeAssignmentHistoryID").ToString.PadLeft(15, "0"c)
                        fileCode = reader.ReadString("FileCode")
                        Return True
                    Else
                        GetCaseJudgeAssignmentHistoryRecordKey = False
                        recordKey = ""
                        fileCode = ""
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    Public Function GetCaseJudgeAssignmentHistoryRecordKey(ByVal oldXml As String, ByRef recordKey As String, ByRef fileCode As String, ByRef recordParams As String) As Boolean

        Dim xmlDoc As New XmlDocument

        Dim nodeList As XmlNode
        Dim xmlReader As XmlNodeReader
        GetCaseJudgeAssignmentHistoryRecordKey = False
        Dim caseID As Int64 = 0
        Dim caseJudgeAssignmentHistoryID As Int64 = 0
        Dim judgeID As Int64 = 0
        Dim assignedDate As String = String.Empty
        Dim tempDate As DateTime
        Dim createDate As String = String.Empty
        Dim unassignedDate As String = String.Empty
        Dim uniformCaseNumber As String = String.Empty

        Try
            ' Uses the same wrapping scheme. Three dates go through the date pattern, but
            ' UnassignedDate has its own fallback value.
            xmlDoc.LoadXml("<root>" & oldXml & "</root>")
            nodeList = xmlDoc.DocumentElement.SelectSingleNode("/root")
            xmlReader = New XmlNodeReader(nodeList)
            While xmlReader.Read
                If xmlReader.NodeType = XmlNodeType.Element Then
                    Select Case xmlReader.Name
                        Case "CaseID"
                            If Not Int64.TryParse(xmlReader.ReadString, caseID) Then
                                caseID = 0
                            End If
                        Case "CaseJudgeAssignmentHistoryID"
                            If Not Int64.TryParse(xmlReader.ReadString, caseJudgeAssignmentHistoryID) Then
                                caseJudgeAssignmentHistoryID = 0
                            End If
                        ' JudgeID is required. A missing or unparseable value leaves 0, which
                        ' refuses the key below.
                        Case "JudgeID"
                            If Not Int64.TryParse(xmlReader.ReadString, judgeID) Then
                                judgeID = 0
                            End If
                        Case "AssignedDate"
                            assignedDate = xmlReader.ReadString
                            If Not DateTime.TryParse(assignedDate, tempDate) Then
                                assignedDate = "''"
                            Else
                                If CheckIfMinDate(assignedDate) Then
                                    assignedDate = "''"
                                Else
                                    assignedDate = GetDateString(assignedDate)
                                End If
                            End If
                        Case "CreateDate"
                            createDate = xmlReader.ReadString
                            If Not DateTime.TryParse(createDate, tempDate) Then
                                createDate = "''"
                            Else
                                If CheckIfMinDate(createDate) Then
                                    createDate = "''"
                                Else
                                    createDate = GetDateString(createDate)
                                End If
                            End If
                        Case "UnassignedDate"
                            unassignedDate = xmlReader.ReadString
                            If Not DateTime.TryParse(unassignedDate, tempDate) Then
                                ' Here a missing or unparseable value becomes unquoted NULL
                                ' instead of '', unlike every other date field in this class.
                                unassignedDate = "NULL"
                            Else
                                If CheckIfMinDate(unassignedDate) Then
                                    unassignedDate = "NULL"
                                Else
                                    unassignedDate = GetDateString(unassignedDate)
                                End If
                            End If
                    End Select
                End If
            End While

            GetUniformCaseNumber(caseID, uniformCaseNumber, fileCode)

            ' The literal '' is two characters long, so an unparseable or minimum AssignedDate
            ' still passes this test. Only an AssignedDate element missing from the XML fails it.
            If uniformCaseNumber.Length > 0 And caseJudgeAssignmentHistoryID > 0 And assignedDate.Length > 0 And judgeID > 0 Then
                ' Has the same 35-character layout as the database overload: the case number
                ' padded to 20 and the history ID zero-filled to 15.
                recordKey = uniformCaseNumber.PadRight(20) & caseJudgeAssignmentHistoryID.ToString.PadLeft(15, "0"c)
                ' unassignedDate is the one field that may be an unquoted NULL. Code that reads
                ' these parameters has to accept both that and quoted dates.
                recordParams = caseID.ToString & "|" & judgeID.ToString & "|" & assignedDate & "|" & createDate & "|" & unassignedDate
                Return True
            Else
                recordKey = ""
                fileCode = ""
                recordParams = ""
                Return False
            End If

        Catch
            Return False

        End Try
    End Function

    ''' <summary>
    ''' For this overload, sourceTableID is a CaseChargeID.
    ''' </summary>
    Public Function GetCaseChargeRecordKey(ByVal sourceTableID As Int64, ByRef recordKey As String, ByRef fileCode As String) As Boolean

        GetCaseChargeRecordKey = False
        Try
            Using command = NewSqlCommand(_getCaseChargeRecordKey)
                command.NewParameter.Int64Parameter("@caseChargeID", sourceTableID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        ' The key is 25 characters: the case number padded to 20, then
                        ' InitialSequenceNumber zero-filled to 5. A charge with no sequence number
                        ' ends in 00000.
                        recordKey = reader.ReadString("UniformCaseNumber").PadRight(20) & reader.ReadInt64("InitialSequenceNumber").ToString.PadLeft(5, "0"c)
                        fileCode = reader.ReadString("FileCode")
                        Return True
                    Else
                        GetCaseChargeRecordKey = False
                        recordKey = ""
                        fileCode = ""
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    Public Function GetCaseChargeRecordKey(ByVal oldXml As String, ByRef recordKey As String, ByRef fileCode As String, ByRef recordParams As String) As Boolean

        Dim xmlDoc As New XmlDocument

        Dim nodeList As XmlNode
        Dim xmlReader As XmlNodeReader
        GetCaseChargeRecordKey = False
        Dim caseID As Int64 = 0
        Dim uniformCaseNumber As String = String.Empty
        Dim initialSequenceNumber As Int64 = 0
        Dim arrestDate As String = String.Empty
        Dim tempDate As DateTime
        Dim offenseDate As String = String.Empty
        Dim prosecutorFinalAction As String = String.Empty
        Dim prosecutorFinalDecisionDate As String = String.Empty
        Dim courtDecisionDate As String = String.Empty
        Dim courtActionTaken As String = String.Empty
        Dim trialType As String = String.Empty
        Dim initialStatuteID As Int64 = 0
        Dim prosecutorStatuteID As Int64 = 0
        Dim courtStatuteID As Int64 = 0

        Try
            ' Uses the same wrapping scheme. Text codes are copied untrimmed, and the four charge
            ' dates use the shared date pattern.
            xmlDoc.LoadXml("<root>" & oldXml & "</root>")
            nodeList = xmlDoc.DocumentElement.SelectSingleNode("/root")
            xmlReader = New XmlNodeReader(nodeList)
            While xmlReader.Read
                If xmlReader.NodeType = XmlNodeType.Element Then
                    Select Case xmlReader.Name
                        Case "CaseID"
                            If Not Int64.TryParse(xmlReader.ReadString, caseID) Then
                                caseID = 0
                            End If
                        ' The sequence number is taken from the XML rather than looked up, so a
                        ' charge that has already been removed from tblCaseCharge still gives a
                        ' key.
                        Case "InitialSequenceNumber"
                            If Not Int64.TryParse(xmlReader.ReadString, initialSequenceNumber) Then
                                initialSequenceNumber = 0
                            End If
                        Case "ArrestDate"
                            arrestDate = xmlReader.ReadString
                            If Not DateTime.TryParse(arrestDate, tempDate) Then
                                arrestDate = "''"
                            Else
                                If CheckIfMinDate(arrestDate) Then
                                    arrestDate = "''"
                                Else
                                    arrestDate = GetDateString(arrestDate)
                                End If
                            End If

                        Case "OffenseDate"
                            offenseDate = xmlReader.ReadString
                            If Not DateTime.TryParse(offenseDate, tempDate) Then
                                offenseDate = "''"
                            Else
                                If CheckIfMinDate(offenseDate) Then
                                    offenseDate = "''"
                                Else
                                    offenseDate = GetDateString(offenseDate)
                                End If
                            End If
                        Case "ProsecutorFinalAction"
                            prosecutorFinalAction = xmlReader.ReadString
                        Case "ProsecutorFinalDecisionDate"
                            prosecutorFinalDecisionDate = xmlReader.ReadString
                            If Not DateTime.TryParse(prosecutorFinalDecisionDate, tempDate) Then
                                prosecutorFinalDecisionDate = "''"
                            Else
                                If CheckIfMinDate(prosecutorFinalDecisionDate) Then
                                    prosecutorFinalDecisionDate = "''"
                                Else
                                    prosecutorFinalDecisionDate = GetDateString(prosecutorFinalDecisionDate)
                                End If
                            End If
                        Case "CourtDecisionDate"
                            courtDecisionDate = xmlReader.ReadString
                            If Not DateTime.TryParse(courtDecisionDate, tempDate) Then
                                courtDecisionDate = "''"
                            Else
                                If CheckIfMinDate(courtDecisionDate) Then
                                    courtDecisionDate = "''"
                                Else
                                    courtDecisionDate = GetDateString(courtDecisionDate)
                                End If
                            End If
                        Case "CourtActionTaken"
                            courtActionTaken = xmlReader.ReadString
                        Case "TrialType"
                            trialType = xmlReader.ReadString
                        ' The three statute IDs go into the parameters as bare numbers, and as 0
                        ' when missing or unparseable.
                        Case "InitialStatuteID"
                            If Not Int64.TryParse(xmlReader.ReadString, initialStatuteID) Then
                                initialStatuteID = 0
                            End If
                        Case "ProsecutorStatuteID"
                            If Not Int64.TryParse(xmlReader.ReadString, prosecutorStatuteID) Then
                                prosecutorStatuteID = 0
                            End If
                        Case "CourtStatuteID"
                            If Not Int64.TryParse(xmlReader.ReadString, courtStatuteID) Then
                                courtStatuteID = 0
                            End If
                    End Select
                End If
            End While

            GetUniformCaseNumber(caseID, uniformCaseNumber, fileCode)

            ' The charge key is the same 25-character layout as the financial key. Only the case
            ' and InitialSequenceNumber are required; every other field may be empty.
            If uniformCaseNumber.Length > 0 And initialSequenceNumber > 0 Then
                recordKey = uniformCaseNumber.PadRight(20) & initialSequenceNumber.ToString.PadLeft(5, "0"c)
                ' The field order is arrest date, offense date, prosecutor action, prosecutor
                ' decision date, court decision date, court action, trial type, caseID, then the
                ' three statute IDs. Text fields are quoted; dates arrive already quoted or as ''.
                recordParams = arrestDate & "|" & offenseDate & "|" & "'" & prosecutorFinalAction & "'" & "|" & prosecutorFinalDecisionDate _
                & "|" & courtDecisionDate & "|" & "'" & courtActionTaken & "'" & "|" & "'" & trialType & "'" & "|" & caseID.ToString _
                & "|" & initialStatuteID.ToString & "|" & prosecutorStatuteID.ToString & "|" & courtStatuteID.ToString
                Return True
            Else
                recordKey = ""
                fileCode = ""
                recordParams = ""
                Return False
            End If

        Catch
            Return False

        End Try

    End Function

    ''' <summary>
    ''' For this overload, sourceTableID is a CaseProcessActionID.
    ''' </summary>
    Public Function GetCaseWarrantSummonsCapiasCPARecordKey(ByVal sourceTableID As Int64, ByRef recordKey As String, ByRef fileCode As String) As Boolean

        GetCaseWarrantSummonsCapiasCPARecordKey = False
        Try
            Using command = NewSqlCommand(_getCaseWarrantSummonsCapiasCPARecordKey)
                command.NewParameter.Int64Parameter("@caseProcessActionID", sourceTableID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        ' PadLeft(15) with no fill character pads with spaces, and the key ends
                        ' with five literal zeros. For example, ID 1234 gives eleven spaces, then
                        ' 1234, then 00000.
                        recordKey = reader.ReadString("UniformCaseNumber").PadRight(20) + sourceTableID.ToString.PadLeft(15) + "00000"
                        ' fileCode comes from the process action's case through the same read.
                        fileCode = reader.ReadString("FileCode")
                        Return True
                    Else
                        GetCaseWarrantSummonsCapiasCPARecordKey = False
                        recordKey = ""
                        fileCode = ""
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the process action key from its XML plus the case lookup alone. sourceTableID
    ''' supplies the ID part of the key.
    ''' </summary>
    Public Function GetCaseWarrantSummonsCapiasCPARecordKey(ByVal sourceTableID As Int64, ByVal oldXml As String, ByRef recordKey As String, ByRef fileCode As String, ByRef recordParams As String) As Boolean

        Dim xmlDoc As New XmlDocument

        Dim nodeList As XmlNode
        Dim xmlReader As XmlNodeReader
        GetCaseWarrantSummonsCapiasCPARecordKey = False
        Dim processActionReasonCode As String = String.Empty
        Dim issueDate As String = String.Empty
        Dim tempDate As DateTime
        Dim executeDate As String = String.Empty
        Dim executeStatusCode As String = String.Empty
        Dim caseID As Int64 = 0
        Dim partyJudgeID As Int64 = 0
        Dim uniformCaseNumber As String = String.Empty
        Dim initialSequenceNumber As Int64 = 0
        Dim processActionTypeID As Int64 = 0
        Dim ccisSequenceNumber As Int64 = 0

        Try
            xmlDoc.LoadXml("<root>" & oldXml & "</root>")
            nodeList = xmlDoc.DocumentElement.SelectSingleNode("/root")
            xmlReader = New XmlNodeReader(nodeList)
            While xmlReader.Read
                If xmlReader.NodeType = XmlNodeType.Element Then
                    Select Case xmlReader.Name
                        ' The reason code is copied untrimmed. Its length is capped after the
                        ' walk.
                        Case "ProcessActionReasonCode"
                            processActionReasonCode = xmlReader.ReadString
                        Case "IssueDate"
                            issueDate = xmlReader.ReadString
                            If Not DateTime.TryParse(issueDate, tempDate) Then
                                issueDate = "''"
                            Else
                                If CheckIfMinDate(issueDate) Then
                                    issueDate = "''"
                                Else
                                    issueDate = GetDateString(issueDate)
                                End If
                            End If
                        Case "ExecuteDate"
                            executeDate = xmlReader.ReadString
                            If Not DateTime.TryParse(executeDate, tempDate) Then
                                executeDate = "''"
                            Else
                                If CheckIfMinDate(executeDate) Then
                                    executeDate = "''"
                                Else
                                    executeDate = GetDateString(executeDate)
                                End If
                            End If
                        Case "ExecuteStatusCode"
                            executeStatusCode = xmlReader.ReadString
                        Case "CaseID"
                            If Not Int64.TryParse(xmlReader.ReadString, caseID) Then
                                caseID = 0
                            End If
                        Case "PartyJudgeID"
                            If Not Int64.TryParse(xmlReader.ReadString, partyJudgeID) Then
                                partyJudgeID = 0
                            End If
                        ' The CCIS sequence number and the process action type ID go into the
                        ' parameters unquoted, and as 0 when missing.
                        Case "CCISSequenceNumber"
                            If Not Int64.TryParse(xmlReader.ReadString, ccisSequenceNumber) Then
                                ccisSequenceNumber = 0
                            End If
                        Case "ProcessActionTypeID"
                            If Not Int64.TryParse(xmlReader.ReadString, processActionTypeID) Then
                                processActionTypeID = 0
                            End If
                    End Select
                End If
            End While

            GetUniformCaseNumber(caseID, uniformCaseNumber, fileCode)

            ' The reason code is cut to 75 characters, the same width that
            ' _getDeletedCaseProcessAction reads it at.
            If processActionReasonCode.Length > 75 Then
                ' For example, a 90-character code keeps its first 75 characters, and anything
                ' shorter is left as it is.
                processActionReasonCode = processActionReasonCode.Substring(0, 75)
            End If

            ' Only a found case is needed. Every other field may be empty or 0.
            If uniformCaseNumber.Length > 0 Then
                ' This key is 40 characters: the case number padded to 20, sourceTableID
                ' zero-filled to 15, and a fixed 00000 where the charge sequence would go.
                recordKey = uniformCaseNumber.PadRight(20) & sourceTableID.ToString.PadLeft(15, "0"c) & "00000"
                ' initialSequenceNumber is never assigned in this overload, so the last parameter
                ' is always 0.
                recordParams = "'" & processActionReasonCode & "'|" & issueDate & "|" & executeDate & "|" & "'" & executeStatusCode & "'|" & caseID.ToString & "|" & partyJudgeID.ToString & "|" & ccisSequenceNumber.ToString & "|" & processActionTypeID.ToString & "|" & initialSequenceNumber
                Return True
            Else
                recordKey = ""
                recordParams = ""
                ' fileCode is not cleared here; it keeps whatever GetUniformCaseNumber left in it.
                Return False
            End If

        Catch
            Return False

        End Try

    End Function

    ''' <summary>
    ''' parentTableID is the process action, and sourceTableID is the link row in
    ''' tblCaseProcessActionCaseCharge.
    ''' </summary>
    Public Function GetCaseWarrantSummonsCapiasCPACCRecordKey(ByVal parentTableID As Int64, ByVal sourceTableID As Int64, ByRef recordKey As String, ByRef fileCode As String) As Boolean

        GetCaseWarrantSummonsCapiasCPACCRecordKey = False
        Try
            Using command = NewSqlCommand(_getCaseWarrantSummonsCapiasCPACCRecordKey)
                command.NewParameter.Int64Parameter("@caseProcessActionID", parentTableID)
                command.NewParameter.Int64Parameter("@caseProcessActionCaseChargeID", sourceTableID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        ' The process action case charge ID is padded with spaces to 15.
                        ' InitialSequenceNumber is read as text and zero-filled to 5.
                        recordKey = reader.ReadString("UniformCaseNumber").PadRight(20) + sourceTableID.ToString.PadLeft(15) + reader.ReadString("InitialSequenceNumber").PadLeft(5, "0"c)
                        ' fileCode comes from the process action's case through the same read.
                        fileCode = reader.ReadString("FileCode")
                        Return True
                    Else
                        GetCaseWarrantSummonsCapiasCPACCRecordKey = False
                        recordKey = ""
                        fileCode = ""
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' Errors are swallowed and reported only as False, with the ByRef outputs as they
            ' were.
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Only CaseChargeID is taken from oldXml. Every process action field comes from the live row,
    ''' or from the audit trail once that row has been removed.
    ''' </summary>
    Public Function GetCaseWarrantSummonsCapiasCPACCRecordKey(ByVal auditID As Int64, ByVal parentTableID As Int64, ByVal sourceTableID As Int64, ByVal oldXml As String, ByRef recordKey As String, ByRef fileCode As String, ByRef recordParams As String) As Boolean

        Dim xmlDoc As New XmlDocument

        Dim nodeList As XmlNode
        Dim xmlReader As XmlNodeReader
        GetCaseWarrantSummonsCapiasCPACCRecordKey = False
        Dim processActionReasonCode As String = String.Empty
        Dim issueDate As String = String.Empty
        Dim executeDate As String = String.Empty
        Dim executeStatusCode As String = String.Empty
        Dim caseID As Int64 = 0
        Dim partyJudgeID As Int64 = 0
        Dim uniformCaseNumber As String = String.Empty
        Dim initialSequenceNumber As Int64 = 0
        Dim ccisSequenceNumber As Int64 = 0
        Dim processActionTypeID As Int64 = 0
        Dim caseChargeID As Int64 = 0

        Try
            ' Uses the same wrapping scheme, but only CaseChargeID is read. Every other element in
            ' oldXml is skipped.
            xmlDoc.LoadXml("<root>" & oldXml & "</root>")
            nodeList = xmlDoc.DocumentElement.SelectSingleNode("/root")
            xmlReader = New XmlNodeReader(nodeList)
            While xmlReader.Read
                If xmlReader.NodeType = XmlNodeType.Element Then
                    Select Case xmlReader.Name
                        Case "CaseChargeID"
                            If Not Int64.TryParse(xmlReader.ReadString, caseChargeID) Then
                                caseChargeID = 0
                            End If
                    End Select
                End If
            End While

            'Get case process action
            If Not GetCaseProcessAction(parentTableID, processActionReasonCode, issueDate, executeDate, executeStatusCode, caseID, partyJudgeID, ccisSequenceNumber, processActionTypeID) Then
                'if NOT CPA (case may be deleted) then lookup CPA via tblAudit OldXML was placed there when process action was removed
                GetDeletedCaseProcessAction(auditID, parentTableID, processActionReasonCode, issueDate, executeDate, executeStatusCode, caseID, partyJudgeID, ccisSequenceNumber, processActionTypeID)
            End If

            'Get Initial Sequence Number via CCID
            GetInitialSequenceNumber(caseChargeID, initialSequenceNumber)

            ' When neither process action lookup found a row, caseID is 0 here, the case lookup
            ' fails and no key is built.
            GetUniformCaseNumber(caseID, uniformCaseNumber, fileCode)

            ' The cut happens after both lookups, so a reason from either the live row or the
            ' audit snapshot is capped at 75 characters.
            If processActionReasonCode.Length > 75 Then
                processActionReasonCode = processActionReasonCode.Substring(0, 75)
            End If

            If uniformCaseNumber.Length > 0 Then
                ' This key is 40 characters: the case number padded to 20, the link row ID
                ' zero-filled to 15, and the charge's InitialSequenceNumber zero-filled to 5. For
                ' example, ID 77 and sequence 2 end in 000000000000077 and 00002.
                recordKey = uniformCaseNumber.PadRight(20) & sourceTableID.ToString.PadLeft(15, "0"c) & initialSequenceNumber.ToString.PadLeft(5, "0"c)
                ' Uses the same field order as the other process action overload, but the last
                ' field here is the charge's looked-up sequence number rather than 0.
                recordParams = "'" & processActionReasonCode & "'|" & issueDate & "|" & executeDate & "|" & "'" & executeStatusCode & "'|" & caseID.ToString & "|" & partyJudgeID.ToString & "|" & ccisSequenceNumber.ToString & "|" & processActionTypeID.ToString & "|" & initialSequenceNumber
                Return True
            Else
                ' fileCode is not cleared on this branch either. It keeps what
                ' GetUniformCaseNumber left in it, which is empty for a missing case.
                recordKey = ""
                recordParams = ""
                Return False
            End If

        Catch
            Return False

        End Try

    End Function

    ''' <summary>
    ''' For this overload, sourceTableID is a CaseChargeID.
    ''' </summary>
    Public Function GetCaseSentenceRecordKey(ByVal sourceTableID As Int64, ByRef recordKey As String, ByRef fileCode As String) As Boolean

        GetCaseSentenceRecordKey = False
        Try
            Using command = NewSqlCommand(_getCaseSentenceRecordKey)
                command.NewParameter.Int64Parameter("@caseChargeID", sourceTableID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        ' This key uses CaseChargeID zero-filled to 15, for 35 characters in all.
                        ' It differs from the 25-character key the XML overload builds.
                        recordKey = reader.ReadString("UniformCaseNumber").PadRight(20) & reader.ReadInt64("CaseChargeID").ToString.PadLeft(15, "0"c)
                        fileCode = reader.ReadString("FileCode")
                        Return True
                    Else
                        GetCaseSentenceRecordKey = False
                        recordKey = ""
                        fileCode = ""
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    'omiting some fields that are not in file layouts Offense Date and ProsecutorFinalDecisionDate for V30
    'tried to match order of fields in CaseChargeCaseSentence1100 file layout
    Public Function GetCaseSentenceRecordKey(ByVal oldXml As String, ByRef recordKey As String, ByRef fileCode As String, ByRef recordParams As String) As Boolean

        Dim xmlDoc As New XmlDocument

        Dim nodeList As XmlNode
        Dim xmlReader As XmlNodeReader
        GetCaseSentenceRecordKey = False
        Dim caseID As Int64 = 0
        Dim uniformCaseNumber As String = String.Empty
        Dim chargePhase As String = String.Empty
        Dim initialSequenceNumber As Int64 = 0
        Dim prosecutorSequenceNumber As Int64 = 0
        Dim courtSequenceNumber As Int64 = 0
        Dim sentenceStatus As String = String.Empty
        Dim sentenceImposedDate As String = String.Empty
        Dim tempDate As DateTime
        Dim sentenceEffectiveDate As String = String.Empty
        Dim confinementTypeCode As String = String.Empty
        Dim minConfinementCode As String = String.Empty
        Dim oBTSMinConfinementYears As Int64 = 0
        Dim oBTSMinConfinementMonths As Int64 = 0
        Dim oBTSMinConfinementDays As Int64 = 0
        Dim maxConfinementCode As String = String.Empty
        Dim oBTSMaxConfinementYears As Int64 = 0
        Dim oBTSMaxConfinementMonths As Int64 = 0
        Dim oBTSMaxConfinementDays As Int64 = 0
        Dim oBTSSuspendConfinementYears As Int64 = 0
        Dim oBTSSuspendConfinementMonths As Int64 = 0
        Dim oBTSSuspendConfinementDays As Int64 = 0
        Dim oBTSSuspendProbationYears As Int64 = 0
        Dim oBTSSuspendProbationMonths As Int64 = 0
        Dim oBTSSuspendProbationDays As Int64 = 0
        Dim probationLengthCode As String = String.Empty
        Dim oBTSProbationLengthYears As Int64 = 0
        Dim oBTSProbationLengthMonths As Int64 = 0
        Dim oBTSProbationLengthDays As Int64 = 0
        Dim oBTSCommunityControlYears As Int64 = 0
        Dim oBTSCommunityControlMonths As Int64 = 0
        Dim oBTSCommunityControlDays As Int64 = 0
        Dim licenseSuspendedCode As String = String.Empty
        Dim oBTSLicenseSuspendedYears As Int64 = 0
        Dim oBTSLicenseSuspendedMonths As Int64 = 0
        Dim oBTSLicenseSuspendedDays As Int64 = 0
        Dim oBTSDrugTraffickingTermYears As Int64 = 0
        Dim oBTSDrugTraffickingTermMonths As Int64 = 0
        Dim oBTSDrugTraffickingTermDays As Int64 = 0
        Dim dLRestrictedCode As String = String.Empty
        Dim licenseRestrictedCode As String = String.Empty
        Dim oBTSLicenseRestrictedYears As Int64 = 0
        Dim oBTSLicenseRestrictedMonths As Int64 = 0
        Dim oBTSLicenseRestrictedDays As Int64 = 0
        Dim sentencingJudgeID As Int64 = 0
        Dim probationTypeCode As String = String.Empty

        Try
            ' Uses the same wrapping scheme. Codes are copied untrimmed, year, month and day
            ' counts parse to 0 when missing, and the two sentence dates use the shared date
            ' pattern.
            xmlDoc.LoadXml("<root>" & oldXml & "</root>")
            nodeList = xmlDoc.DocumentElement.SelectSingleNode("/root")
            xmlReader = New XmlNodeReader(nodeList)
            While xmlReader.Read
                If xmlReader.NodeType = XmlNodeType.Element Then
                    Select Case xmlReader.Name
                        Case "CaseID"
                            If Not Int64.TryParse(xmlReader.ReadString, caseID) Then
                                caseID = 0
                            End If
                        Case "ChargePhase"
                            chargePhase = xmlReader.ReadString
                        Case "InitialSequenceNumber"
                            If Not Int64.TryParse(xmlReader.ReadString, initialSequenceNumber) Then
                                initialSequenceNumber = 0
                            End If
                        Case "ProsecutorSequenceNumber"
                            If Not Int64.TryParse(xmlReader.ReadString, prosecutorSequenceNumber) Then
                                prosecutorSequenceNumber = 0
                            End If
                        Case "CourtSequenceNumber"
                            If Not Int64.TryParse(xmlReader.ReadString, courtSequenceNumber) Then
                                courtSequenceNumber = 0
                            End If
                        Case "SentenceStatus"
                            sentenceStatus = xmlReader.ReadString
                        Case "SentenceImposedDate"
                            sentenceImposedDate = xmlReader.ReadString
                            If Not DateTime.TryParse(sentenceImposedDate, tempDate) Then
                                sentenceImposedDate = "''"
                            Else
                                If CheckIfMinDate(sentenceImposedDate) Then
                                    sentenceImposedDate = "''"
                                Else
                                    sentenceImposedDate = GetDateString(sentenceImposedDate)
                                End If
                            End If
                        Case "SentenceEffectiveDate"
                            sentenceEffectiveDate = xmlReader.ReadString
                            If Not DateTime.TryParse(sentenceEffectiveDate, tempDate) Then
                                sentenceEffectiveDate = "''"
                            Else
                                If CheckIfMinDate(sentenceEffectiveDate) Then
                                    sentenceEffectiveDate = "''"
                                Else
                                    sentenceEffectiveDate = GetDateString(sentenceEffectiveDate)
                                End If
                            End If
                        Case "ConfinementTypeCode"
                            confinementTypeCode = xmlReader.ReadString
                        Case "MinConfinementCode"
                            minConfinementCode = xmlReader.ReadString
                        Case "OBTSMinConfinementYears"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSMinConfinementYears) Then
                                oBTSMinConfinementYears = 0
                            End If
                        Case "OBTSMinConfinementMonths"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSMinConfinementMonths) Then
                                oBTSMinConfinementMonths = 0
                            End If
                        Case "OBTSMinConfinementDays"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSMinConfinementDays) Then
                                oBTSMinConfinementDays = 0
                            End If
                        Case "MaxConfinementCode"
                            maxConfinementCode = xmlReader.ReadString
                        Case "OBTSMaxConfinementYears"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSMaxConfinementYears) Then
                                oBTSMaxConfinementYears = 0
                            End If
                        Case "OBTSMaxConfinementMonths"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSMaxConfinementMonths) Then
                                oBTSMaxConfinementMonths = 0
                            End If
                        Case "OBTSMaxConfinementDays"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSMaxConfinementDays) Then
                                oBTSMaxConfinementDays = 0
                            End If
                        Case "OBTSSuspendConfinementYears"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSSuspendConfinementYears) Then
                                oBTSSuspendConfinementYears = 0
                            End If
                        Case "OBTSSuspendConfinementMonths"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSSuspendConfinementMonths) Then
                                oBTSSuspendConfinementMonths = 0
                            End If
                        Case "OBTSSuspendConfinementDays"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSSuspendConfinementDays) Then
                                oBTSSuspendConfinementDays = 0
                            End If
                        Case "ProbationLengthCode"
                            probationLengthCode = xmlReader.ReadString
                        Case "OBTSProbationLengthYears"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSProbationLengthYears) Then
                                oBTSProbationLengthYears = 0
                            End If
                        Case "OBTSProbationLengthMonths"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSProbationLengthMonths) Then
                                oBTSProbationLengthMonths = 0
                            End If
                        Case "OBTSProbationLengthDays"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSProbationLengthDays) Then
                                oBTSProbationLengthDays = 0
                            End If

                        Case "OBTSCommunityControlYears"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSCommunityControlYears) Then
                                oBTSCommunityControlYears = 0
                            End If
                        Case "OBTSCommunityControlMonths"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSCommunityControlMonths) Then
                                oBTSCommunityControlMonths = 0
                            End If
                        Case "OBTSCommunityControlDays"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSCommunityControlDays) Then
                                oBTSCommunityControlDays = 0
                            End If
                        Case "LicenseSuspendedCode"
                            licenseSuspendedCode = xmlReader.ReadString
                        Case "OBTSLicenseSuspendedYears"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSLicenseSuspendedYears) Then
                                oBTSLicenseSuspendedYears = 0
                            End If
                        Case "OBTSLicenseSuspendedMonths"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSLicenseSuspendedMonths) Then
                                oBTSLicenseSuspendedMonths = 0
                            End If
                        Case "OBTSLicenseSuspendedDays"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSLicenseSuspendedDays) Then
                                oBTSLicenseSuspendedDays = 0
                            End If
                        Case "OBTSDrugTraffickingTermYears"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSDrugTraffickingTermYears) Then
                                oBTSDrugTraffickingTermYears = 0
                            End If
                        Case "OBTSDrugTraffickingTermMonths"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSDrugTraffickingTermMonths) Then
                                oBTSDrugTraffickingTermMonths = 0
                            End If
                        Case "OBTSDrugTraffickingTermDays"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSDrugTraffickingTermDays) Then
                                oBTSDrugTraffickingTermDays = 0
                            End If
                        Case "DLRestrictedCode"
                            dLRestrictedCode = xmlReader.ReadString
                        Case "LicenseRestrictedCode"
                            licenseRestrictedCode = xmlReader.ReadString
                        Case "OBTSLicenseRestrictedYears"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSLicenseRestrictedYears) Then
                                oBTSLicenseRestrictedYears = 0
                            End If
                        Case "OBTSLicenseRestrictedMonths"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSLicenseRestrictedMonths) Then
                                oBTSLicenseRestrictedMonths = 0
                            End If
                        Case "OBTSLicenseRestrictedDays"
                            If Not Int64.TryParse(xmlReader.ReadString, oBTSLicenseRestrictedDays) Then
                                oBTSLicenseRestrictedDays = 0
                            End If
                        Case "SentencingJudgeID"
                            If Not Int64.TryParse(xmlReader.ReadString, sentencingJudgeID) Then
                                sentencingJudgeID = 0
                            End If
                        Case "ProbationTypeCode"
                            probationTypeCode = xmlReader.ReadString
                    End Select
                End If
            End While

            GetUniformCaseNumber(caseID, uniformCaseNumber, fileCode)

            If uniformCaseNumber.Length > 0 And initialSequenceNumber > 0 Then
                ' The sentence key is the same 25-character layout as the charge key. It is the
                ' case number padded to 20 plus InitialSequenceNumber zero-filled to 5, not the
                ' CaseChargeID that the database overload uses.
                recordKey = uniformCaseNumber.PadRight(20) & initialSequenceNumber.ToString.PadLeft(5, "0"c)
                ' Every field sits in a fixed position between pipes. Adding, dropping or
                ' reordering one shifts every later field. Text codes are quoted; numbers are not.
                recordParams = "'" & chargePhase & "'" & "|" & initialSequenceNumber.ToString & "|" & prosecutorSequenceNumber.ToString & "|" & courtSequenceNumber.ToString & "|'" & sentenceStatus & "'|" & sentenceImposedDate & "|" & sentenceEffectiveDate & "|'" & confinementTypeCode & "'|'" & minConfinementCode & "'" & "|" & oBTSMinConfinementYears.ToString & "|" & oBTSMinConfinementMonths.ToString & "|" & oBTSMinConfinementDays.ToString & "|'" & maxConfinementCode & "'|" & oBTSMaxConfinementYears.ToString & "|" & oBTSMaxConfinementMonths.ToString & "|" & oBTSMaxConfinementDays.ToString & "|" & oBTSSuspendConfinementYears.ToString & "|" & oBTSSuspendConfinementMonths.ToString & "|" & oBTSSuspendConfinementDays.ToString & "|" & oBTSSuspendProbationYears.ToString & "|" & oBTSSuspendProbationMonths.ToString & "|" & oBTSSuspendProbationDays.ToString & "|'" & probationLengthCode & "'" & "|" & oBTSProbationLengthYears.ToString & "|" & oBTSProbationLengthMonths.ToString & "|" & oBTSProbationLengthDays.ToString & "|" & oBTSCommunityControlYears.ToString & "|" & oBTSCommunityControlMonths.ToString & "|" & oBTSCommunityControlDays.ToString & "|'" & licenseSuspendedCode & "'" & "|" & oBTSLicenseSuspendedYears.ToString & "|" & oBTSLicenseSuspendedMonths.ToString & "|" & oBTSLicenseSuspendedDays.ToString & "|" & oBTSDrugTraffickingTermYears.ToString & "|" & oBTSDrugTraffickingTermMonths.ToString & "|" & oBTSDrugTraffickingTermDays.ToString & "|'" & dLRestrictedCode & "'|'" & licenseRestrictedCode & "'|" & oBTSLicenseRestrictedYears.ToString & "|" & oBTSLicenseRestrictedMonths.ToString & "|" & oBTSLicenseRestrictedDays.ToString & "|" & caseID.ToString & "|" & sentencingJudgeID.ToString & "|'" & probationTypeCode & "'"

                Return True
            Else
                recordKey = ""
                fileCode = ""
                recordParams = ""
                Return False
            End If

        Catch
            Return False

        End Try

    End Function

    ''' <summary>
    ''' For this overload, sourceTableID is a CaseChargeID.
    ''' </summary>
    Public Function GetOBTSAuditRecordKey(ByVal sourceTableID As Int64, ByRef recordKey As String, ByRef fileCode As String) As Boolean

        GetOBTSAuditRecordKey = False
        Try
            ' This reuses the charge key query, so an OBTS key for a charge matches that charge's
            ' own key.
            Using command = NewSqlCommand(_getCaseChargeRecordKey)
                command.NewParameter.Int64Parameter("@caseChargeID", sourceTableID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        recordKey = reader.ReadString("UniformCaseNumber").PadRight(20) & reader.ReadInt64("InitialSequenceNumber").ToString.PadLeft(5, "0"c)
                        ' fileCode comes from the charge's case, as it does for the charge key.
                        fileCode = reader.ReadString("FileCode")
                        Return True
                    Else
                        GetOBTSAuditRecordKey = False
                        recordKey = ""
                        fileCode = ""
                    End If
                End Using
            End Using
        Catch
            Return False

        End Try

    End Function

    Public Function GetOBTSAuditRecordKey(ByVal oldXml As String, ByRef recordKey As String, ByRef fileCode As String, ByRef recordParams As String) As Boolean

        Dim xmlDoc As New XmlDocument

        Dim nodeList As XmlNode
        Dim xmlReader As XmlNodeReader
        GetOBTSAuditRecordKey = False
        Dim caseID As Int64 = 0
        Dim uniformCaseNumber As String = String.Empty
        Dim initialSequenceNumber As Int64 = 0
        Dim oBTSNumber As String = String.Empty

        Try
            ' Uses the same wrapping scheme. The OBTS number is copied as text and quoted
            ' unchanged.
            xmlDoc.LoadXml("<root>" & oldXml & "</root>")
            nodeList = xmlDoc.DocumentElement.SelectSingleNode("/root")
            xmlReader = New XmlNodeReader(nodeList)
            While xmlReader.Read
                If xmlReader.NodeType = XmlNodeType.Element Then
                    Select Case xmlReader.Name
                        Case "CaseID"
                            If Not Int64.TryParse(xmlReader.ReadString, caseID) Then
                                caseID = 0
                            End If
                        Case "InitialSequenceNumber"
                            If Not Int64.TryParse(xmlReader.ReadString, initialSequenceNumber) Then
                                initialSequenceNumber = 0
                            End If
                        Case "OBTSNumber"
                            oBTSNumber = xmlReader.ReadString
                    End Select
                End If
            End While

            GetUniformCaseNumber(caseID, uniformCaseNumber, fileCode)

            If uniformCaseNumber.Length > 0 And initialSequenceNumber > 0 Then
                ' The OBTS key shares the charge key's 25-character layout. The parameters are
                ' caseID, the sequence number and the quoted OBTS number.
                recordKey = uniformCaseNumber.PadRight(20) & initialSequenceNumber.ToString.PadLeft(5, "0"c)
                recordParams = caseID.ToString & "|" & initialSequenceNumber.ToString & "|" & "'" & oBTSNumber & "'"
                Return True
            Else
                recordKey = ""
                fileCode = ""
                recordParams = ""
                Return False
            End If

        Catch
            Return False

        End Try

    End Function

    ''' <summary>
    ''' sourceTableID is a PartyID. The third part of the key is PrimaryPartyType from tblParty,
    ''' padded to 10, in place of a case party type.
    ''' </summary>
    Public Function GetPartyPrimaryPartyType(ByVal sourceTableID As Int64, ByVal primaryPartyType As String, ByRef recordKey As String, ByRef fileCode As String) As Boolean

        GetPartyPrimaryPartyType = False
        Try
            Using command = NewSqlCommand(_getPartyByPrimaryPartyType)
                command.NewParameter.Int64Parameter("@partyID", sourceTableID)
                ' A party whose PrimaryPartyType differs from this argument returns no row, and so
                ' no key.
                command.NewParameter.StringParameter("@primaryPartyType", primaryPartyType)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        recordKey = reader.ReadString("UniformCaseNumber").PadRight(20) & reader.ReadInt64("PartyID").ToString.PadLeft(15, "0"c) & reader.ReadString("PrimaryPartyType").PadRight(10)
                        fileCode = reader.ReadString("FileCode")
                        Return True
                    Else
                        GetPartyPrimaryPartyType = False
                        recordKey = ""
                        fileCode = ""
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads only the subtype. This lookup has no case, so no file code comes back.
    ''' </summary>
    Public Function GetPartyPrimaryPartySubType(ByVal sourceTableID As Int64, ByRef primaryPartySubType As String) As Boolean

        GetPartyPrimaryPartySubType = False
        Try
            Using command = NewSqlCommand(_getPartyPrimaryPartySubType)
                command.NewParameter.Int64Parameter("@partyID", sourceTableID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        ' The subtype is padded to 10 characters, the same width as the type field
                        ' in party keys.
                        primaryPartySubType = reader.ReadString("PrimaryPartySubType").PadRight(10)
                        Return True
                    Else
                        GetPartyPrimaryPartySubType = False
                        primaryPartySubType = ""
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' True means only that the query ran. The outputs are assigned only when a row comes back, so
    ''' a missing event leaves them as the caller passed them.
    ''' </summary>
    Public Function GetCaseCourtEvent(ByVal eventID As Int64, ByVal caseEventTypeID As Int64, ByRef courtAppearanceDate As String, ByRef eventTypeDescription As String) As Boolean

        GetCaseCourtEvent = False
        Try
            Using command = NewSqlCommand(_getCaseCourtEvent)
                command.NewParameter.Int64Parameter("@eventID", eventID)
                command.NewParameter.Int64Parameter("@caseEventTypeID", caseEventTypeID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        ' Padding here means every caller gets a 10-character date and a
                        ' 50-character description whenever the event exists.
                        courtAppearanceDate = reader.ReadString("CourtAppearanceDate").PadRight(10)
                        eventTypeDescription = reader.ReadString("EventTypeDescription").PadRight(50)
                    End If
                End Using
            End Using
            ' Reached whether or not a row was found, so only a query error gives False.
            Return True
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' A charge with a NULL sequence number and a charge that does not exist both give 0. Only the
    ''' return value tells the two apart.
    ''' </summary>
    Public Function GetInitialSequenceNumber(ByVal caseChargeID As Int64, ByRef initialSequenceNumber As Int64) As Boolean

        GetInitialSequenceNumber = False
        Try
            Using command = NewSqlCommand(_getInitialSequenceNumber)
                command.NewParameter.Int64Parameter("@caseChargeID", caseChargeID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        ' A NULL sequence number has already been turned into 0 by the query, so
                        ' this read sees a number in both cases.
                        initialSequenceNumber = reader.ReadInt64("InitialSequenceNumber")
                        Return True
                    Else
                        initialSequenceNumber = 0
                        Return False
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The docket code is returned as the function gives it, with no padding. On a miss it is set
    ''' to empty and False is returned.
    ''' </summary>
    Public Function GetDocketCode(ByVal docketCodeID As Int64, ByRef docketCode As String) As Boolean

        GetDocketCode = False
        Try
            Using command = NewSqlCommand(_getDocketCode)
                command.NewParameter.Int64Parameter("@DocketCodeID", docketCodeID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        docketCode = reader.ReadString("DocketCode")
                        Return True
                    Else
                        docketCode = ""
                        Return False
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' A party with no bar number still returns True, with an empty string.
    ''' </summary>
    Public Function GetAttorneyBarNumber(ByVal attyPartyID As Int64, ByRef barNumber As String) As Boolean
        GetAttorneyBarNumber = False

        Try
            Using command As Database_Base_Class.Database.DataCommand = NewSqlCommand(_getBarNumber)
                command.NewParameter.Int64Parameter("@PartyID", attyPartyID)
                Using reader As Database_Base_Class.Database.DataReader = command.ExecuteReader()
                    If reader.Read() Then
                        ' The query has already mapped a NULL bar number to an empty string.
                        barNumber = reader.ReadString("BarNumber")
                        Return True
                    Else
                        barNumber = ""
                        Return False
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' On a miss only CaseID is reset to 0. The other outputs keep the caller's values, which in
    ''' the CPACC key method are still their empty defaults at that point.
    ''' </summary>
    Public Function GetCaseProcessAction(ByVal caseProcessActionID As Int64, ByRef ProcessActionReasonCode As String, ByRef IssueDate As String, ByRef ExecuteDate As String, ByRef ExecuteStatusCode As String, ByRef CaseID As Int64, ByRef PartyJudgeID As Int64, ByRef CCISSequenceNumber As Int64, ByRef ProcessActionTypeID As Int64) As Boolean
        GetCaseProcessAction = False

        Try
            Using command As Database_Base_Class.Database.DataCommand = NewSqlCommand(_getCaseProcessAction)
                command.NewParameter.Int64Parameter("@caseProcessActionID", caseProcessActionID)
                Using reader As Database_Base_Class.Database.DataReader = command.ExecuteReader()
                    If reader.Read() Then
                        ProcessActionReasonCode = reader.ReadString("ProcessActionReasonCode")
                        ' Both dates are wrapped in quotes around the column text as read, so
                        ' recordParams receives them already quoted. An empty column gives ''.
                        IssueDate = "'" & reader.ReadString("IssueDate") & "'"
                        ExecuteDate = "'" & reader.ReadString("ExecuteDate") & "'"
                        ExecuteStatusCode = reader.ReadString("ExecuteStatusCode")
                        ' In the CPACC overload, the CaseID from the live row decides which case
                        ' the key belongs to.
                        CaseID = reader.ReadInt64("CaseID")
                        PartyJudgeID = reader.ReadInt64("PartyJudgeID")
                        CCISSequenceNumber = reader.ReadInt64("CCISSequenceNumber")
                        ProcessActionTypeID = reader.ReadInt64("ProcessActionTypeID")
                        Return True
                    Else
                        CaseID = 0
                        Return False
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Used only when the live row is gone. On no match, caseID is set to 0 and the other outputs
    ''' are left as the caller passed them.
    ''' </summary>
    Public Function GetDeletedCaseProcessAction(ByVal auditID As Int64, ByVal caseProcessActionID As Int64, ByRef ProcessActionReasonCode As String, ByRef IssueDate As String, ByRef ExecuteDate As String, ByRef ExecuteStatusCode As String, ByRef CaseID As Int64, ByRef PartyJudgeID As Int64, ByRef CCISSequenceNumber As Int64, ByRef ProcessActionTypeID As Int64) As Boolean

        GetDeletedCaseProcessAction = False
        Try
            Using command = NewSqlCommand(_getDeletedCaseProcessAction)
                ' auditID is the audit row being processed, so the snapshot comes from a later
                ' audit row of the same process action.
                command.NewParameter.Int64Parameter("@AuditID", auditID)
                command.NewParameter.Int64Parameter("@caseProcessActionID", caseProcessActionID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        ProcessActionReasonCode = reader.ReadString("ProcessActionReasonCode")
                        ' The dates are quoted in the same way as in GetCaseProcessAction, so both
                        ' sources give recordParams the same shape.
                        IssueDate = "'" & reader.ReadString("IssueDate") & "'"
                        ExecuteDate = "'" & reader.ReadString("ExecuteDate") & "'"
                        ExecuteStatusCode = reader.ReadString("ExecuteStatusCode")
                        CaseID = reader.ReadInt64("CaseID")
                        PartyJudgeID = reader.ReadInt64("PartyJudgeID")
                        CCISSequenceNumber = reader.ReadInt64("CCISSequenceNumber")
                        ProcessActionTypeID = reader.ReadInt64("ProcessActionTypeID")
                        Return True
                    Else
                        CaseID = 0
                        Return False
                    End If
                End Using
            End Using
        Catch
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Every XML overload above relies on this call. A found case fills both outputs, and a missing
    ''' case empties both, which is what refuses the key.
    ''' </summary>
    Public Function GetUniformCaseNumber(ByVal caseID As Int64, ByRef uniformCaseNumber As String, ByRef fileCode As String) As Boolean

        GetUniformCaseNumber = False
        Try
            Using command = NewSqlCommand(_getUniformCaseNumber)
                command.NewParameter.Int64Parameter("@caseID", caseID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        ' The returned number is already padded to 20. The later PadRight(20)
                        ' calls in the XML parsers therefore change nothing, and a found case
                        ' whose number is blank still has length 20.
                        uniformCaseNumber = reader.ReadString("UniformCaseNumber").PadRight(20)
                        fileCode = reader.ReadString("FileCode")
                        Return True
                    Else
                        uniformCaseNumber = String.Empty
                        fileCode = String.Empty
                        Return False
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' The case overload of GetCaseRecordKey uses this. Only fileCode is set, and a missing case
    ''' empties it.
    ''' </summary>
    Public Function GetFileCode(ByVal caseID As Int64, ByRef fileCode As String) As Boolean

        GetFileCode = False
        Try
            Using command = NewSqlCommand(_getFileCode)
                command.NewParameter.Int64Parameter("@caseID", caseID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        fileCode = reader.ReadString("FileCode")
                        Return True
                    Else
                        fileCode = String.Empty
                        Return False
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' courttypeID is ByRef but only read here.
    ''' </summary>
    Public Function GetFileCodeByCourtTypeID(ByRef courttypeID As Int64, ByRef fileCode As String) As Boolean

        GetFileCodeByCourtTypeID = False
        Try
            Using command = NewSqlCommand(_getFileCodebyCourtTypeID)
                command.NewParameter.Int64Parameter("@courttypeID", courttypeID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        fileCode = reader.ReadString("FileCode")
                        Return True
                    Else
                        fileCode = String.Empty
                        Return False
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Both arguments are ByRef, but only partyID is written. It is set to 0 when the case party
    ''' row is missing.
    ''' </summary>
    Public Function GetPartyIDByCasePartyID(ByRef casePartyID As Int64, ByRef partyID As Int64) As Boolean

        GetPartyIDByCasePartyID = False
        Try
            Using command = NewSqlCommand(_getPartyIDByCasePartyID)
                command.NewParameter.Int64Parameter("@casepartyID", casePartyID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        partyID = reader.ReadInt64("partyID")
                        Return True
                    Else
                        partyID = 0
                        Return False
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Follows the same pattern as GetPartyIDByCasePartyID. caseID is set to 0 when the case party
    ''' row is missing.
    ''' </summary>
    Public Function GetCaseIDByCasePartyID(ByRef casePartyID As Int64, ByRef caseID As Int64) As Boolean

        GetCaseIDByCasePartyID = False
        Try
            Using command = NewSqlCommand(_getCaseIDByCasePartyID)
                command.NewParameter.Int64Parameter("@casepartyID", casePartyID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        caseID = reader.ReadInt64("caseID")
                        Return True
                    Else
                        caseID = 0
                        Return False
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try

    End Function

    ''' <summary>
    ''' When no earlier audit has a type, casePartyType is set to empty. The record-key callers then
    ''' pad that empty type with spaces.
    ''' </summary>
    Public Function GetPriorCasePartyTypeFromtblAudit(ByVal auditID As Int64, ByVal casePartyID As Int64, ByRef casePartyType As String) As Boolean
        GetPriorCasePartyTypeFromtblAudit = False
        Try
            ' auditID limits the search to audit rows older than the one being processed, so a
            ' later change of type is never used.
            Using command As Database_Base_Class.Database.DataCommand = NewSqlCommand(_getPriorCasePartyTypeFromtblAudit)
                command.NewParameter.Int64Parameter("@auditID", auditID)
                command.NewParameter.Int64Parameter("@casePartyID", casePartyID)
                Using reader As Database_Base_Class.Database.DataReader = command.ExecuteReader()
                    If reader.Read() Then
                        casePartyType = reader.ReadString("casePartyType")
                        Return True
                    Else
                        casePartyType = String.Empty
                        Return False
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True means no current row links this party to the case. A found row, or any error, gives
    ''' False.
    ''' </summary>
    Public Function VerifyNoDuplicatePartyIDByCaseIDPartyID(ByVal caseID As Int64, ByVal partyID As Int64) As Boolean

        ' Any row at all counts as a clash, so the result is simply the inverse of whether the
        ' reader found a row.
        VerifyNoDuplicatePartyIDByCaseIDPartyID = False
        Try
            Using command = NewSqlCommand(_verifyNoDuplicatePartyIDByCaseIDPartyID)
                command.NewParameter.Int64Parameter("@caseID", caseID)
                command.NewParameter.Int64Parameter("@partyID", partyID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        Return False
                    Else
                        Return True
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same inversion as VerifyNoDuplicatePartyIDByCaseIDPartyID: True when the query
    ''' finds no row, False when it finds one or fails.
    ''' </summary>
    Public Function VerifyNoDuplicatePartyIDCCISNameTypeByCaseIDPartyIDCasePartyType(ByVal caseID As Int64, ByVal partyID As Int64, ByVal casePartyType As String) As Boolean
        VerifyNoDuplicatePartyIDCCISNameTypeByCaseIDPartyIDCasePartyType = False
        Try
            Using command As Database_Base_Class.Database.DataCommand = NewSqlCommand(_VerifyNoDuplicatePartyIDCCISNameTypeByCaseIDPartyIDCasePartyType)
                command.NewParameter.Int64Parameter("@caseID", caseID)
                command.NewParameter.Int64Parameter("@partyID", partyID)
                ' casePartyType is passed untrimmed, so the mapping function sees it exactly as
                ' the XML or the earlier audit gave it.
                command.NewParameter.StringParameter("@casePartyType", casePartyType)
                Using reader As Database_Base_Class.Database.DataReader = command.ExecuteReader()
                    If reader.Read Then
                        Return False
                    Else
                        Return True
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True means none of those rows exist. Any error gives False, which blocks the key in the
    ''' callers that test it.
    ''' </summary>
    Public Function VerifyNoDuplicateBarNumberClientPartyIDByAttyPartyIDClientPartyID(ByVal caseID As Int64, ByVal attPartyID As Int64, ByVal clientPartyID As Int64) As Boolean
        ' Any row found, or any error, leaves this False in place.
        VerifyNoDuplicateBarNumberClientPartyIDByAttyPartyIDClientPartyID = False
        Try
            Using command As Database_Base_Class.Database.DataCommand = NewSqlCommand(_VerifyNoDuplicateBarNumberClientPartyIDByAttyPartyIDClientPartyID)
                command.NewParameter.Int64Parameter("@caseID", caseID)
                command.NewParameter.Int64Parameter("@attPartyID", attPartyID)
                command.NewParameter.Int64Parameter("@clientPartyID", clientPartyID)
                Using reader As Database_Base_Class.Database.DataReader = command.ExecuteReader()
                    If reader.Read Then
                        Return False
                    Else
                        Return True
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' It returns True only when the case has no parcel row of the same display name as the
    ''' party; the party's other roles on the case do not count.
    ''' </summary>
    Public Function VerifyNoDuplicateParcelByCaseIDPartyID(ByVal caseID As Int64, ByVal partyID As Int64) As Boolean

        ' A query error leaves this False, which blocks the parcel key in GetParcelRecordKey.
        VerifyNoDuplicateParcelByCaseIDPartyID = False
        Try
            Using command = NewSqlCommand(_verifyNoDuplicateParcelByCaseIDPartyID)
                command.NewParameter.Int64Parameter("@caseID", caseID)
                command.NewParameter.Int64Parameter("@partyID", partyID)
                Using reader = command.ExecuteReader
                    If reader.Read Then
                        Return False
                    Else
                        Return True
                    End If
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Binds one value of a record built by the key methods above as a parameter of the delete
    ''' query: 'text' binds the text between the quotes, NULL binds DBNull and a whole number binds
    ''' that number.
    ''' </summary>
    Friend Shared Sub AddRecordParameter(ByVal command As System.Data.SqlClient.SqlCommand, ByVal parameterName As String, ByVal recordValue As String)
        Dim number As Int64
        ' Length > 1 stops a lone quote from being read as a quoted value. The two-character text
        ' '' binds an empty string.
        If recordValue.Length > 1 AndAlso recordValue.StartsWith("'") AndAlso recordValue.EndsWith("'") Then
            command.Parameters.AddWithValue(parameterName, recordValue.Substring(1, recordValue.Length - 2))
        ElseIf recordValue = "NULL" Then
            command.Parameters.AddWithValue(parameterName, DBNull.Value)
        ElseIf Int64.TryParse(recordValue, number) Then
            command.Parameters.AddWithValue(parameterName, number)
        Else
            command.Parameters.AddWithValue(parameterName, recordValue)
        End If
    End Sub

    ''' <summary>
    ''' Keeps the text before the first space and wraps it in single quotes. For example,
    ''' "&lt;date&gt; &lt;time&gt;" becomes "'&lt;date&gt;'", so the output keeps the date in
    ''' whatever format the source text used.
    ''' </summary>
    Private Function GetDateString(ByVal dateString As String) As String
        Try
            ' When the text has no space, IndexOf returns -1 and Substring throws. The Catch then
            ' returns unquoted NULL instead of a quoted value.
            Return "'" & dateString.Substring(0, dateString.IndexOf(" "c)) & "'"
        Catch
            Return "NULL"
        End Try
    End Function

    ''' <summary>
    ''' A text test, not a date test: only strings that begin with "1/1/0001" count as the minimum
    ''' date. The same date written in any other format does not match.
    ''' </summary>
    Public Function CheckIfMinDate(ByVal checkDate As String) As Boolean

        Try
            If checkDate.StartsWith("1/1/0001") Then
                Return True
            End If
            Return False
        Catch
            ' The Catch is reached only when checkDate is Nothing, and it treats that as the
            ' minimum date.
            Return True
        End Try

    End Function

    ''' <summary>
    ''' Pairs opposite update types that share the same file type, file code and record key, on any
    ''' day. A type 2 call returns True when a type 3 row already exists. A type 3 call deletes a
    ''' matching type 2 row and returns False.
    ''' </summary>
    Public Function CheckForDuplicate(ByVal fileType As String, ByVal fileCode As String, ByVal updateType As Integer, ByVal recordKey As String) As Boolean

        Dim ccisID As Int64 = 0

        ' Works on a local copy. Replace returns a new string, so the constant keeps its
        ' placeholder for the next call.
        Dim cmdString As String = _checkForCCISDuplicates
        Try
            ' Only types 2 and 3 fill the [@UpdateValue] placeholder. For any other type the text
            ' stays in the command.
            Select Case updateType
                Case cCCIS.CCISUpdateType.Update
                    cmdString = cmdString.Replace("[@UpdateValue]", " = 3")
                Case cCCIS.CCISUpdateType.Delete
                    cmdString = cmdString.Replace("[@UpdateValue]", " = 2")
            End Select
            Using command As Database.DataCommand = NewSqlCommand(cmdString)
                command.NewParameter.StringParameter("@fileType", fileType)
                command.NewParameter.StringParameter("@fileCode", fileCode)
                command.NewParameter.StringParameter("@recordKey", recordKey)
                ' ExecuteScalarInt64 yields the first CCIS30ID the query returns. When several
                ' rows match, only that one is reported or deleted.
                ccisID = command.ExecuteScalarInt64()
            End Using
            ' The second Select decides what a match means: it only reports for type 2 and only
            ' deletes for type 3. Every path that reaches the end, including an error caught by
            ' the empty Catch, returns False.
            Select Case updateType
                Case cCCIS.CCISUpdateType.Update
                    If ccisID <> 0 Then
                        Return True
                    End If
                Case cCCIS.CCISUpdateType.Delete
                    If ccisID <> 0 Then
                        ' DeleteCCIS's result is not checked, and an error it rethrows ends in the
                        ' empty Catch below.
                        DeleteCCIS(ccisID)
                    End If
            End Select
            Return False
        Catch
        End Try

    End Function

    ''' <summary>
    ''' Looks for a row already staged with the same file type, file code and record key, a matching
    ''' update type, and a SortDateTime on the same calendar day. When one exists, its SortDateTime
    ''' is moved to the new value and True is returned. When none exists nothing is written and
    ''' False is returned.
    ''' </summary>
    Public Function CheckIfExists(ByVal fileType As String, ByVal fileCode As String, ByVal updateType As Integer, ByVal recordKey As String, ByVal sortDateTime As Date) As Boolean

        Dim ccisID As Int64 = 0

        Dim cmdString As String = _checkIfCCISExists
        Try
            ' Update type 2 also matches an existing type 1 row, so a second change on the same
            ' day folds into the first one. Types 1 and 3 match only themselves. Any other integer
            ' is written into the SQL as digits.
            Select Case updateType
                Case cCCIS.CCISUpdateType.Add
                    cmdString = cmdString.Replace("[@UpdateValue]", " = 1")
                Case cCCIS.CCISUpdateType.Update
                    cmdString = cmdString.Replace("[@UpdateValue]", " IN (1,2)")
                Case cCCIS.CCISUpdateType.Delete
                    cmdString = cmdString.Replace("[@UpdateValue]", " = 3")
                Case Else
                    cmdString = cmdString.Replace("[@UpdateValue]", " = " & updateType.ToString)
            End Select
            Using command As Database.DataCommand = NewSqlCommand(cmdString)
                command.NewParameter.StringParameter("@fileType", fileType)
                command.NewParameter.StringParameter("@fileCode", fileCode)
                command.NewParameter.StringParameter("@recordKey", recordKey)
                ' @sortDateTime is used only for the day comparison in the query. The same value
                ' then becomes the matched row's new SortDateTime.
                command.NewParameter.DateTimeParameter("@sortDateTime", sortDateTime)
                ccisID = command.ExecuteScalarInt64()
                ' The SortDateTime update runs only after a match is found, so a False result
                ' leaves the table untouched.
                If ccisID <> 0 Then
                    ' The Boolean from UpdateCCISSortDateTime is not checked. Its errors come back
                    ' through the Catch below and are rethrown.
                    UpdateCCISSortDateTime(sortDateTime, ccisID)
                End If
                Return ccisID <> 0
            End Using
        Catch
            Throw

        End Try

    End Function

    ''' <summary>
    ''' Rethrows any error. CheckIfExists does not use the Boolean result.
    ''' </summary>
    Public Function UpdateCCISSortDateTime(ByVal sortDateTime As Date, ByVal ccisID As Int64) As Boolean

        Try
            Using command As Database.DataCommand = NewSqlCommand(_updateCCISSortDateTime)
                command.NewParameter.DateTimeParameter("@sortDateTime", sortDateTime)
                command.NewParameter.Int64Parameter("@ccisID", ccisID)

                Return command.ExecuteScalarInt() <> 0
            End Using
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' CheckForDuplicate calls this to drop the staged row its query found.
    ''' </summary>
    Public Function DeleteCCIS(ByVal ccisID As Int64) As Boolean

        Try
            Using command As Database.DataCommand = NewSqlCommand(_deleteCCIS)
                command.NewParameter.Int64Parameter("@ccisID", ccisID)

                ' True only when the delete removed a row. Errors are rethrown.
                Return command.ExecuteScalarInt() <> 0
            End Using
        Catch
            Throw
        End Try

    End Function

    ''' <summary>
    ''' TRUNCATE TABLE can be refused, for example for lack of permission or because of a
    ''' referencing foreign key. The inner Catch then clears the table with a full DELETE instead.
    ''' Only a failure of that DELETE reaches the caller.
    ''' </summary>
    Public Function ClearCCIS() As Boolean

        Try
            Try
                Using command As Database.DataCommand = NewSqlCommand(_truncateCCIS)
                    command.ExecuteNonQuery()
                    ' Return inside Using still disposes the command before the method returns.
                    Return True
                End Using
            Catch ex As Exception
                Using command As Database.DataCommand = NewSqlCommand(_deleteAllCCIS)
                    ' Runs only after the truncate has thrown. An error here passes to the outer
                    ' Catch and on to the caller.
                    command.ExecuteNonQuery()
                    Return True
                End Using
            End Try
        Catch
            Throw
        End Try

    End Function

End Class
