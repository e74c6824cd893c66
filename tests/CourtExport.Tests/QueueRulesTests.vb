Imports Court.Export.Business
Imports Court.Export.Core
Imports Court.Export.Data
Imports Xunit

''' <summary>
''' How bCCIS.LoadData queues tblCCIS30 rows from audit rows (through the stored LoadAuditCCIS3.0
''' query), and the keys and pairing dCCIS applies on the way. Audit rows are added on May 2024 days,
''' away from the sample's March rows.
''' </summary>
<Collection("InProcess")>
Public Class QueueRulesTests
    Private ReadOnly _db As SharedDatabase

    Public Sub New(db As SharedDatabase)
        _db = db
    End Sub

    Private Sub AddAudit(table As String, id As Integer, parentID As Integer, action As String, oldXml As String, newXml As String, createDate As String)
        ' Every audit row is filed under tblCase with OBTS 0, and CreateDate is parsed invariantly
        ' from yyyy-MM-dd HH:mm:ss text.
        _db.Execute("INSERT INTO tblAudit (SourceTableName, SourceTableID, ParentTableName, ParentTableID, [Action], OldXml, NewXml, OBTS, CreateDate) VALUES (@p0, @p1, 'tblCase', @p2, @p3, @p4, @p5, 0, @p6)",
                    table, id, parentID, action, oldXml, newXml, Date.Parse(createDate, Globalization.CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>Empties the queue and loads it from the audit rows of the given days.</summary>
    Private Sub Load(fromDate As Date, thruDate As Date)
        ' Audit rows from earlier tests stay in tblAudit, so the date range given to LoadData, not
        ' the clearing, keeps other tests' rows out of the queue.
        bCCIS.ClearCCIS()
        Dim query = bQuery.GetQuery("Export", "LoadAuditCCIS3.0").Single().QueryText
        ' The query text is read from the stored queries under group "Export", and Single fails if
        ' that name is missing or appears twice.
        Assert.True(bCCIS.LoadData(fromDate, thruDate, query))
    End Sub

    ''' <summary>UpdateType|SortDateTime of the queued rows of one file type and source row.</summary>
    Private Function Queued(fileType As String, sourceID As Integer) As List(Of String)
        ' Ordered by CCIS30ID, so rows come back in the order they were queued.
        Return _db.Rows("SELECT UpdateType, SortDateTime FROM tblCCIS30 WHERE FileType = @p0 AND SourceTableID = @p1 ORDER BY CCIS30ID", fileType, sourceID).
            Select(Function(r) r(0) & "|" & r(1)).ToList()
    End Function

    <Fact>
    Public Sub UpdateOnTheDayOfTheInsertFoldsIntoIt_UpdateOnALaterDayIsQueued()
        AddAudit("tblCaseFee", 1, 1, "INSERT", "", "<AmountDue>150.00</AmountDue>", "2024-05-01 08:00:00")
        AddAudit("tblCaseFee", 1, 1, "UPDATE", "<AmountPaid>0</AmountPaid>", "<AmountPaid>150.00</AmountPaid>", "2024-05-01 09:00:00")
        AddAudit("tblCaseFee", 1, 1, "UPDATE", "<AmountPaid>150.00</AmountPaid>", "<AmountPaid>140.00</AmountPaid>", "2024-05-02 10:00:00")
        Load(#5/1/2024#, #5/2/2024#)

        ' The 08:00 insert and the 09:00 update of 1 May yield one row, UpdateType 1, with the
        ' later time; the 2 May update becomes a separate row with UpdateType 2.
        Assert.Equal({"1|2024-05-01 09:00:00", "2|2024-05-02 10:00:00"}, Queued("CCIS3.0_11004", 1))
    End Sub

    <Fact>
    Public Sub AttorneyDeleteReplacesTheQueuedUpdateOfTheSameAttorney()
        ' Case party 6: attorney (party 3) of client case party 5 on case 2.
        AddAudit("tblCaseParty", 6, 2, "UPDATE", "<CasePartySubType>PD</CasePartySubType>", "<CasePartySubType>PRIV</CasePartySubType>", "2024-05-03 08:00:00")
        AddAudit("tblCaseParty", 6, 2, "DELETE", "<CaseID>2</CaseID><CasePartyID>6</CasePartyID><ParentCasePartyID>5</ParentCasePartyID><PartyID>3</PartyID><CasePartyType>ATTY</CasePartyType>", "", "2024-05-04 08:00:00")
        Load(#5/3/2024#, #5/4/2024#)

        ' The 3 May update of case party 6 would queue an UpdateType 2 row; the 4 May delete
        ' leaves only its own UpdateType 3 row.
        Assert.Equal({"3|2024-05-04 08:00:00"}, Queued("CCIS3.0_11008", 6))
    End Sub

    <Fact>
    Public Sub ChargeAuditNamingASentenceColumnIsAlsoQueuedAsSentence()
        AddAudit("tblCaseCharge", 2, 2, "UPDATE", "<SentenceStatus></SentenceStatus>", "<SentenceStatus>F</SentenceStatus>", "2024-05-05 08:00:00")
        AddAudit("tblCaseCharge", 3, 3, "UPDATE", "<CourtActionTaken></CourtActionTaken>", "<CourtActionTaken>G</CourtActionTaken>", "2024-05-05 08:01:00")
        Load(#5/5/2024#, #5/5/2024#)

        Dim types = _db.Rows("SELECT SourceTableID, FileType, RecordKey, ExportRecord FROM tblCCIS30 ORDER BY SourceTableID, FileType").Select(Function(r) String.Join("|", r)).ToList()
        ' Charge 2, whose audit names SentenceStatus, is queued under 11012 as well as the 11010
        ' and 11014 that charge 3 also gets; ExportRecord stays empty at this stage.
        Assert.Equal({"2|CCIS3.0_11010|992024CR000201      00002|", "2|CCIS3.0_11012|992024CR000201      00002|", "2|CCIS3.0_11014|992024CR000201      00002|",
                      "3|CCIS3.0_11010|992024TR000301      00001|", "3|CCIS3.0_11014|992024TR000301      00001|"}, types)
    End Sub

    <Fact>
    Public Sub CheckForDuplicatePairsAnUpdateWithADeleteOfTheSameKey()
        bCCIS.ClearCCIS()
        Const key As String = "992024CV000101      000000000000003000000000000002"
        Using d As New dCCIS(_db.ConnectionString)
            ' An update (UpdateType 2) of the key is queued first so the next check meets it.
            d.AddCCIS(New cCCIS With {.FileType = "CCIS3.0_11008", .FileCode = "CV", .SourceTableID = 3, .UpdateType = 2, .RecordKey = key, .SortDateTime = #5/6/2024#, .ExportRecord = ""})
            ' A delete removes the queued update and is itself to be queued.
            Assert.False(d.CheckForDuplicate("CCIS3.0_11008", "CV", 3, key))
            ' The check removed the queued update and queued nothing in its place; returning False
            ' leaves queuing the delete to the caller.
            Assert.Empty(_db.Rows("SELECT * FROM tblCCIS30"))

            d.AddCCIS(New cCCIS With {.FileType = "CCIS3.0_11008", .FileCode = "CV", .SourceTableID = 3, .UpdateType = 3, .RecordKey = key, .SortDateTime = #5/6/2024#, .ExportRecord = "1|2|3"})
            ' An update of a key already queued for delete is dropped; another key is not.
            Assert.True(d.CheckForDuplicate("CCIS3.0_11008", "CV", 2, key))
            ' Changing "3000" to "4000" gives a key with nothing queued, so the update may go
            ' ahead.
            Assert.False(d.CheckForDuplicate("CCIS3.0_11008", "CV", 2, key.Replace("3000", "4000")))
        End Using
        ' Neither update check queued a row, so only the delete remains.
        Assert.Equal({"3"}, _db.Column("SELECT UpdateType FROM tblCCIS30"))
    End Sub

    <Fact>
    Public Sub DeleteKeysAreBuiltFromTheAuditSnapshot()
        ' The key, the file code and the parameter text come back through ByRef arguments and are
        ' reused by every call below.
        Dim key As String = Nothing, code As String = Nothing, params As String = Nothing
        Using d As New dCCIS(_db.ConnectionString)
            Assert.True(d.GetCaseChargeRecordKey("<CaseID>2</CaseID><InitialSequenceNumber>3</InitialSequenceNumber><ArrestDate>2024-02-04 00:00:00</ArrestDate><OffenseDate>2024-02-04 00:00:00</OffenseDate>" &
                "<ProsecutorFinalAction>N</ProsecutorFinalAction><ProsecutorFinalDecisionDate>2024-02-20 00:00:00</ProsecutorFinalDecisionDate><CourtDecisionDate></CourtDecisionDate><CourtActionTaken></CourtActionTaken>" &
                "<TrialType>N</TrialType><InitialStatuteID>1</InitialStatuteID><ProsecutorStatuteID>1</ProsecutorStatuteID><CourtStatuteID>1</CourtStatuteID>", key, code, params))
            ' The key is case 2's number followed by sequence 3 padded to five digits; the
            ' parameters hold the snapshot's dates and flags quoted, empty values as '', then case
            ' ID 2 and the three statute IDs.
            Assert.Equal({"992024CR000201      00003", "OB", "'2024-02-04'|'2024-02-04'|'N'|'2024-02-20'|''|''|'N'|2|1|1|1"}, {key, code, params})

            Assert.True(d.GetCaseFinancialRecordKey("<CaseFeeID>4</CaseFeeID><CaseID>3</CaseID><CaseChargeID>3</CaseChargeID>", key, code, params))
            ' The fee's CaseChargeID 3 leads to the key of charge 3 on case 3, and the parameters
            ' are the case and charge IDs.
            Assert.Equal({"992024TR000301      00001", "TR", "3|3"}, {key, code, params})

            Assert.True(d.GetCaseCourtEventRecordKey("<CaseEventID>4</CaseEventID><CaseID>2</CaseID><EventID>2</EventID><CaseEventTypeID>3</CaseEventTypeID>", key, code, params))
            ' The event key is the case number, the date 03/13/2024 and the name "Trial" padded to
            ' 50 characters; none of the three is in the snapshot.
            Assert.Equal({"992024CR000201      03/13/2024" & "Trial".PadRight(50), "OB", "2|2|3"}, {key, code, params})

            Assert.True(d.GetProgressDocketDetailRecordKey("<CaseID>3</CaseID><CaseDocketID>4</CaseDocketID><CCISSequenceNumber>2</CCISSequenceNumber><DocketDate>2024-03-06 00:00:00</DocketDate><DocketCodeID>1</DocketCodeID><CreateDate>2024-03-06 08:00:00</CreateDate>", key, code, params))
            ' The docket key ends in CaseDocketID 4 padded to 15 digits; the parameters carry the
            ' case, the sequence number, both dates quoted and the docket code ID.
            Assert.Equal({"992024TR000301      000000000000004", "TR", "3|2|'2024-03-06'|1|'2024-03-06'"}, {key, code, params})

            Assert.True(d.GetCasePartyRecordKey(0, "<CaseID>1</CaseID><CasePartyID>10</CasePartyID><PartyID>9</PartyID><CasePartyType>WIT</CasePartyType>", 10, "CCIS3.0_11001", key, code, params))
            ' The party key is the case number, PartyID 9 padded to 15 digits and the party type
            ' padded to 10 characters.
            Assert.Equal({"992024CV000101      000000000000009WIT       ", "CV", "1|9|'WIT'"}, {key, code, params})
        End Using
    End Sub

    <Fact>
    Public Sub DeleteKeyIsRefusedWhenTheSnapshotLacksWhatTheKeyNeeds()
        Dim key As String = Nothing, code As String = Nothing, params As String = Nothing
        Using d As New dCCIS(_db.ConnectionString)
            ' Party 2 is still on case 1.
            Assert.False(d.GetCasePartyRecordKey(0, "<CaseID>1</CaseID><PartyID>2</PartyID><CasePartyType>DEF</CasePartyType>", 2, "CCIS3.0_11001", key, code, params))
            ' A refused key comes back as "", not as the value from the previous call.
            Assert.Equal("", key)
            ' A fee on no charge has no sequence number.
            Assert.False(d.GetCaseFinancialRecordKey("<CaseFeeID>9</CaseFeeID><CaseID>1</CaseID>", key, code, params))
            ' No case 99.
            Assert.False(d.GetCaseChargeRecordKey("<CaseID>99</CaseID><InitialSequenceNumber>1</InitialSequenceNumber>", key, code, params))
            ' A docket dated 1/1/0001 has no docket date.
            Assert.False(d.GetProgressDocketDetailRecordKey("<CaseID>3</CaseID><CaseDocketID>4</CaseDocketID><CCISSequenceNumber>2</CCISSequenceNumber><DocketDate>1/1/0001 00:00:00</DocketDate><DocketCodeID>1</DocketCodeID>", key, code, params))
            ' Malformed XML.
            Assert.False(d.GetCaseCourtEventRecordKey("<CaseID>2<CaseID>", key, code, params))
        End Using
    End Sub

    <Fact>
    Public Sub PartyKeysAreFoundFromThePartyAlone()
        Dim key As String = Nothing, code As String = Nothing
        Using d As New dCCIS(_db.ConnectionString)
            ' Only the party ID is given; the case, its number, the party type DEF and the code OB
            ' are looked up from the database.
            Assert.True(d.GetCasePartyRecordKeyByParty(5, key, code))
            Assert.Equal({"992024CR000201      000000000000005DEF       ", "OB"}, {key, code})
            Assert.True(d.GetPartyPrimaryPartyType(4, "PARCEL", key, code))
            Assert.Equal({"992024CV000101      000000000000004PARCEL    ", "CV"}, {key, code})
        End Using
    End Sub
End Class
