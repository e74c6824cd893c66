Imports Xunit

''' <summary>The TCATS export as a user runs it (six arguments, seven with -test), then what it wrote and marked.</summary>
Public Class TcatsJobTests

    ''' <summary>Runs the program and returns the records of each export file the run added, by code.</summary>
    Private Shared Function RunAndRead(run As ProgramRun, ParamArray args As String()) As Dictionary(Of String, String())
        ' Only files new since this snapshot count, so earlier runs in the same work folder do not
        ' leak into the result.
        Dim before = run.FileNames("Exports/TCATS")
        run.Run(args)
        Dim added = run.FileNames("Exports/TCATS").Except(before).Where(Function(f) f.EndsWith(".99")).ToList()
        ' Each file is keyed by its name up to today's yyyyMMdd stamp, so cit20240304id1.99 is
        ' keyed "cit"; ToDictionary throws if one run adds two files with the same code.
        Return added.ToDictionary(Function(f) f.Substring(0, f.IndexOf(Date.Today.ToString("yyyyMMdd"))), Function(f) run.Lines("Exports/TCATS/" & f))
    End Function

    <Fact>
    Public Sub CitationsOfEachCourtListAreSentOnceAndMarked()
        Using run As New ProgramRun()
            Dim civil = RunAndRead(run, "-t", "TCATS", "-c", "ELMWOOD", "-e", "cit")
            Assert.Equal({"11CIT-2001992024CR000201CRTESTCASE20240204"}, civil("cit"))
            Dim traffic = RunAndRead(run, "-t", "TCATSTR", "-c", "ELMWOOD", "-e", "cit")
            Assert.Equal({"21CIT-3001992024TR000301TRROADWAY20240209", "31CIT-3002992024TR000302TRDRIVER20240211"}, traffic("cit"))

            ' A repeat run still writes a cit file, but it is empty because every citation was
            ' marked on the first run.
            Assert.Empty(RunAndRead(run, "-t", "TCATSTR", "-c", "ELMWOOD", "-e", "cit")("cit"))
            Assert.Empty(RunAndRead(run, "-t", "TCATS", "-c", "ELMWOOD", "-e", "cit")("cit"))

            ' Each record is kept in tblTCATS, and its citation points at it and is no longer pending.
            Assert.Equal({"TCATS6.0_CIT|6.0|1|11CIT-2001992024CR000201CRTESTCASE20240204", "TCATS6.0_CIT|6.0|2|21CIT-3001992024TR000301TRROADWAY20240209", "TCATS6.0_CIT|6.0|3|31CIT-3002992024TR000302TRDRIVER20240211"},
                         run.Rows("SELECT FileType, FileVersion, SourceTableID, ExportRecord FROM tblTCATS ORDER BY TCATSID").Select(Function(r) String.Join("|", r).TrimEnd()))
            ' Citations 1 to 3 point at their tblTCATS rows and have SendToTCATS cleared; citation
            ' 4 keeps its values.
            Assert.Equal({"1|0|1|0", "2|0|2|0", "3|0|3|0", "4|1|0|1"},
                         run.Rows("SELECT ci.CitationID, ci.TCATSFlag, ci.TCATSLastID, ci.SendToTCATS FROM tblCitation ci ORDER BY ci.CitationID").Select(Function(r) String.Join("|", r)))
            ' Records were written only by the first TCATS and the first TCATSTR run, so tblTCATS
            ' names two distinct files.
            Assert.Equal(2, run.Column("SELECT DISTINCT FileName FROM tblTCATS").Count)
            Assert.Contains("TCATS|Finished Export of TCATS.", run.History())
        End Using
    End Sub

    <Fact>
    Public Sub TestSwitchWritesToTheExportsTestFolder()
        Using run As New ProgramRun()
            ' -test is the seventh argument and sends the output under ExportsTest instead of
            ' Exports.
            run.Run("-t", "TCATS", "-c", "ELMWOOD", "-e", "cit", "-test")

            Assert.Equal({"11CIT-2001992024CR000201CRTESTCASE20240204"}, run.Lines("ExportsTest/TCATS/cit" & Date.Today.ToString("yyyyMMdd") & "id1.99"))
            Assert.False(IO.Directory.Exists(IO.Path.Combine(run.WorkFolder, "Exports")))
        End Using
    End Sub

    <Fact>
    Public Sub DispositionsAndComplianceActionsAreSentOnceAndMarked()
        Using run As New ProgramRun()
            ' Several export codes go in one argument, separated by spaces, and each writes its
            ' own file.
            Dim sent = RunAndRead(run, "-t", "TCATSTR", "-c", "ELMWOOD", "-e", "dis d6 cs")
            Assert.Equal({"21CIT-3001992024TR0003011P20240301", "33CIT-3002992024TR0003021P20240302"}, sent("dis"))
            Assert.Equal({"21D6992024TR000301CIT-3001ROADWAY20240305", "33D6992024TR000302CIT-3002DRIVER20240306"}, sent("d6"))
            Assert.Equal({"51FOS992024TR000302TRDRIVER20240306"}, sent("cs"))

            Dim again = RunAndRead(run, "-t", "TCATSTR", "-c", "ELMWOOD", "-e", "dis d6 cs")
            ' The second run still writes a file for each code, each with no records.
            Assert.Equal({"cs", "d6", "dis"}, again.Keys.OrderBy(Function(k) k))
            Assert.All(again.Values, Sub(records) Assert.Empty(records))

            Assert.Equal({"1|1", "2|0", "3|0", "4|1"}, run.Rows("SELECT CitationID, TCATSDisposition FROM tblCitation ORDER BY CitationID").Select(Function(r) r(0) & "|" & r(1)))
            Assert.Equal({"1|1", "2|0", "3|0", "4|1", "5|0", "6|2"}, run.Rows("SELECT CaseComplianceID, TCATSD6Action FROM tblCaseCompliance ORDER BY CaseComplianceID").Select(Function(r) r(0) & "|" & r(1)))
            ' Five rows were added to tblTCATS: two dis, two d6 and one cs.
            Assert.Equal(5, run.Column("SELECT TCATSID FROM tblTCATS").Count)
        End Using
    End Sub
End Class
