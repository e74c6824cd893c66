-- TCATS 6.0 export queries, looked up by QueryKey 'TCATS6.0_' + code (QueryType 'Export').
-- Each runs for one pending row found by the list SQL: @CitationID (CIT, DIS) or @CaseComplianceID (D6, CS), int.
-- Every row returned is one record; its columns are written as text in this order (dates as yyyymmdd).
-- CIT: one row per citation (action = TCATSFlag: 1 add, 2 change, 3 delete, 4 resend).
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, LongDescription, QueryText) VALUES ('TCATS6.0_CIT', 'Export', 'TCATS 6.0 citation', 'One record per pending citation: citation, action, case, court type, defendant, citation date.',
'SELECT ci.CitationID, ci.TCATSFlag, ci.CitationNumber, c.UniformCaseNumber, ct.CourtType, pn.LastName, CONVERT(varchar(8), ci.CitationDate, 112) AS CitationDate
 FROM tblCitation ci INNER JOIN tblCase c ON c.CaseID = ci.CaseID INNER JOIN tblCourtType ct ON ct.CourtTypeID = c.CourtTypeID
 LEFT OUTER JOIN tblCaseParty cp ON cp.CaseID = c.CaseID AND cp.CasePartyType = ''DEF'' LEFT OUTER JOIN tblPartyName pn ON pn.PartyID = cp.PartyID
 WHERE ci.CitationID = @CitationID')
GO
-- DIS: one row per charge written on the citation (action = TCATSDisposition).
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, LongDescription, QueryText) VALUES ('TCATS6.0_DIS', 'Export', 'TCATS 6.0 disposition', 'One record per charge of a pending citation disposition: citation, action, case, charge sequence, court action, decision date.',
'SELECT ci.CitationID, ci.TCATSDisposition, ci.CitationNumber, c.UniformCaseNumber, cc.InitialSequenceNumber, cc.CourtActionTaken, CONVERT(varchar(8), cc.CourtDecisionDate, 112) AS CourtDecisionDate
 FROM tblCitation ci INNER JOIN tblCase c ON c.CaseID = ci.CaseID INNER JOIN tblCaseCharge cc ON cc.CitationID = ci.CitationID AND cc.CaseID = ci.CaseID
 WHERE ci.CitationID = @CitationID ORDER BY cc.InitialSequenceNumber')
GO
-- D6: one row per compliance action (action = TCATSD6Action: 1 suspend, 3 clear).
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, LongDescription, QueryText) VALUES ('TCATS6.0_D6', 'Export', 'TCATS 6.0 D6 compliance', 'One record per pending D6 compliance action: compliance, action, code, case, citation, defendant, date.',
'SELECT cm.CaseComplianceID, cm.TCATSD6Action, cm.ComplianceAction, c.UniformCaseNumber, ci.CitationNumber, pn.LastName, CONVERT(varchar(8), cm.ComplianceDate, 112) AS ComplianceDate
 FROM tblCaseCompliance cm INNER JOIN tblCase c ON c.CaseID = cm.CaseID
 LEFT OUTER JOIN tblCaseCharge cc ON cc.CaseChargeID = cm.CaseChargeID LEFT OUTER JOIN tblCitation ci ON ci.CitationID = cc.CitationID
 LEFT OUTER JOIN tblCaseParty cp ON cp.CaseID = c.CaseID AND cp.CasePartyType = ''DEF'' LEFT OUTER JOIN tblPartyName pn ON pn.PartyID = cp.PartyID
 WHERE cm.CaseComplianceID = @CaseComplianceID')
GO
-- CS: failure-of-support (ComplianceAction 'FOS') D6 actions; no citation needed.
INSERT INTO dbo.tblQuery (QueryKey, QueryType, Description, LongDescription, QueryText) VALUES ('TCATS6.0_CS', 'Export', 'TCATS 6.0 FOS D6 compliance', 'One record per pending FOS compliance action: compliance, action, case, court type, obligor, date.',
'SELECT cm.CaseComplianceID, cm.TCATSD6Action, cm.ComplianceAction, c.UniformCaseNumber, ct.CourtType, pn.LastName, CONVERT(varchar(8), cm.ComplianceDate, 112) AS ComplianceDate
 FROM tblCaseCompliance cm INNER JOIN tblCase c ON c.CaseID = cm.CaseID INNER JOIN tblCourtType ct ON ct.CourtTypeID = c.CourtTypeID
 LEFT OUTER JOIN tblCaseParty cp ON cp.CaseID = c.CaseID AND cp.CasePartyType = ''DEF'' LEFT OUTER JOIN tblPartyName pn ON pn.PartyID = cp.PartyID
 WHERE cm.CaseComplianceID = @CaseComplianceID AND cm.ComplianceAction = ''FOS''')
GO
