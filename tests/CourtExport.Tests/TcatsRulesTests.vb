Imports System.IO
Imports Court.Export.Business
Imports Court.Export.Data
Imports Xunit

''' <summary>
''' The TCATS rules the export rests on: clearances follow their setting, a citation is listed once,
''' a reset clears the latest run, and a config value saved again replaces the old one.
''' </summary>
<Collection("InProcess")>
Public Class TcatsRulesTests
    Private ReadOnly _db As SharedDatabase

    Public Sub New(db As SharedDatabase)
        _db = db
    End Sub

    <Fact>
    Public Sub D6ClearanceIsNotSentWhileItsSettingIsOff()
        Using run As New ProgramRun()
            run.Execute("UPDATE tblSetting SET SettingValue = @p0 WHERE SettingKey = @p1", "false", "SendD6Clearance")
            run.Run("-t", "TCATSTR", "-c", "ELMWOOD", "-e", "d6")

            ' Compliance 3 is a clearance (action 3): not written, not stored and still pending.
            Assert.Equal({"21D6992024TR000301CIT-3001ROADWAY20240305"}, run.Lines("Exports/TCATS/d6" & Date.Today.ToString("yyyyMMdd") & "id1.99"))
            Assert.Equal({"2"}, run.Column("SELECT SourceTableID FROM tblTCATS"))
            Assert.Equal({"1|1", "2|0", "3|3", "4|1", "5|1", "6|2"}, run.Rows("SELECT CaseComplianceID, TCATSD6Action FROM tblCaseCompliance ORDER BY CaseComplianceID").Select(Function(r) r(0) & "|" & r(1)))
        End Using
    End Sub

    <Fact>
    Public Sub ResetOnANewExporterClearsTheReportDataOfTheLatestRun()
        Const latestRunData As String = "SELECT ExportReportDataID FROM tblExportReportData WHERE ExportReportID = (SELECT MAX(ExportReportID) FROM tblExportReport WHERE ExportType = 'TCATS6.0_')"
        Dim folder = Path.Combine(_db.Folder, "tcats") & Path.DirectorySeparatorChar
        Assert.True(New bExportTCATS("TCATS", folder, "dis", False, True, False).ExportData())
        Assert.NotEmpty(_db.Column(latestRunData))

        Dim reset As New bExportTCATS("TCATS", folder, "dis", False, True, False)
        reset.ResetTCATS()
        Assert.Empty(_db.Column(latestRunData))
    End Sub

    <Fact>
    Public Sub ACitationWithSeveralChargesIsListedOnce()
        Using db As New TestDatabase()
            ' Traffic citation 2 gets a second charge.
            db.Execute("INSERT INTO tblCaseCharge (CaseID, CitationID, ChargePhase, InitialSequenceNumber) VALUES (3, 2, 'C', 2)")
            Assert.Equal({2L, 3L}, New dTCATSCitation(db.ConnectionString).LoadList(True).Select(Function(i) i.ID))
            Assert.Equal({2L, 3L}, New dTCATSDisposition(db.ConnectionString).LoadList(True).Select(Function(i) i.ID))
        End Using
    End Sub

    <Fact>
    Public Sub ConfigValueSavedAgainReplacesTheOldOne()
        Assert.True(bConfig.SetValue("AutoDocketTCATS", "1"))
        Assert.True(bConfig.SetValue("AutoDocketTCATS", "0"))
        Assert.Equal("0", bConfig.GetValue("AutoDocketTCATS"))
    End Sub
End Class
