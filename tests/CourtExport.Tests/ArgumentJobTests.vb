Imports Xunit

''' <summary>Arguments the program checks before it exports anything, and its usage line.</summary>
Public Class ArgumentJobTests

    <Theory>
    <InlineData("-t CCIS -c ELMWOOD -e cv -df 03/08/2024 -dt 03/04/2024", "***|Invalid Date Range=03/08/2024/03/04/2024;===|Unable to Run Export!")>
    <InlineData("-t CCIS -c ELMWOOD -e cv -df 02/30/2024 -dt 03/08/2024", "***|Invalid From Date=02/30/2024;===|Unable to Run Export!")>
    <InlineData("-t TCATS -c ELMWOOD -e cit extra", "***|Invalid Arguments Length=7;===|Unable to Run Export!;===|Unable to Run Export!")>
    <InlineData("-t XYZ -c ELMWOOD -e cv", "===|Invalid Export Type!")>
    Public Sub MistakeIsLoggedAndNothingIsExported(arguments As String, logged As String)
        Using run As New ProgramRun()
            run.Run(arguments.Split(" "c))

            Assert.Equal(logged.Split(";"c), run.History())
            Assert.Empty(run.Rows("SELECT * FROM tblExportReport"))
            Assert.False(IO.Directory.Exists(IO.Path.Combine(run.WorkFolder, "Exports")))
        End Using
    End Sub

    <Fact>
    Public Sub QuestionMarkPrintsTheUsageLineAndStops()
        Using run As New ProgramRun()
            Dim printed = run.Run("-t", "CCIS", "-?")

            Assert.Equal("args -c [ ELMWOOD ] -t [ CCIS ] -e [ ob|tr|cv ] -df [ { date from } ] -dt [ { date thru } ] -cd { current day } -pd { previous day } -test -? [ display arglist ]", printed.Trim())
            Assert.Empty(run.History())
        End Using
    End Sub
End Class
