Imports System.IO
Imports Court.Export.Business
Imports Xunit

''' <summary>The TCATS rules the export rests on: clearances follow their setting, and a reset clears the latest run.</summary>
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
End Class
