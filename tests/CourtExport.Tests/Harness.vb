Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq

''' <summary>Where the repository, its database scripts and the built program are.</summary>
Public Module Repo
    Public ReadOnly Property Root As String
        Get
            Dim dir = New DirectoryInfo(AppContext.BaseDirectory)
            ' Walks up from the test binaries one parent at a time until a folder holds
            ' CourtExport.slnx; reaching the file system root without one throws.
            Do Until dir Is Nothing OrElse File.Exists(Path.Combine(dir.FullName, "CourtExport.slnx"))
                dir = dir.Parent
            Loop
            If dir Is Nothing Then Throw New InvalidOperationException("CourtExport.slnx not found above " & AppContext.BaseDirectory)
            Return dir.FullName
        End Get
    End Property

    Public Function Scripts() As String()
        ' Ordinal sorting gives the scripts a fixed name order that does not depend on the file
        ' system's enumeration order or on culture.
        Return Directory.GetFiles(Path.Combine(Root, "database"), "*.sql").OrderBy(Function(f) f, StringComparer.Ordinal).ToArray()
    End Function

    ''' <summary>The output folder of 001 for the configuration these tests were built in.</summary>
    Public Function ProgramFolder() As String
        ' First throws if the test assembly carries no "Configuration" metadata, so the build must
        ' stamp it; Debug, for example, yields bin/Debug/net10.0.
        Dim configuration = GetType(Repo).Assembly.GetCustomAttributes(Of AssemblyMetadataAttribute)().First(Function(a) a.Key = "Configuration").Value
        Return Path.Combine(Root, "001_CourtExportCon", "src", "bin", configuration, "net10.0")
    End Function
End Module

''' <summary>A fresh database made from database/*.sql, served by the stand-in on a free port.</summary>
Public Class TestDatabase
    Implements IDisposable

    ''' <summary>
    ''' Every instance gets its own temp folder, holding the database file and, in ProgramRun, the
    ''' program copy, so tests never share files.
    ''' </summary>
    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("courtexport-").FullName
    Private ReadOnly _server As SqlServerStandIn.StandInServer

    Public Sub New()
        ' Port 0 is passed together with the database path and the sorted scripts;
        ' ConnectionString later reads the port the started server reports.
        _server = New SqlServerStandIn.StandInServer(0, Path.Combine(Folder, "court.db"), Scripts())
        _server.Start()
    End Sub

    Public ReadOnly Property ConnectionString As String
        Get
            Return "Data Source=127.0.0.1," & _server.Port & ";Initial Catalog=CourtExport;User ID=export;Password=export;Encrypt=False;"
        End Get
    End Property

    ''' <summary>Runs SQL whose values are passed as @p0, @p1, ...</summary>
    Public Sub Execute(sql As String, ParamArray values As Object())
        Using connection As New SqlConnection(ConnectionString), command As New SqlCommand(sql, connection)
            AddValues(command, values)
            connection.Open()
            command.ExecuteNonQuery()
        End Using
    End Sub

    Private Shared Sub AddValues(command As SqlCommand, values As Object())
        For i = 0 To values.Length - 1
            command.Parameters.AddWithValue("@p" & i, values(i))
        Next
    End Sub

    ''' <summary>Every row, each value as text (NULL as Nothing).</summary>
    Public Function Rows(sql As String, ParamArray values As Object()) As List(Of String())
        Dim result As New List(Of String())
        Using connection As New SqlConnection(ConnectionString), command As New SqlCommand(sql, connection)
            AddValues(command, values)
            connection.Open()
            Using reader = command.ExecuteReader()
                While reader.Read()
                    ' Each row becomes an array with one entry per column, converted by AsText.
                    result.Add(Enumerable.Range(0, reader.FieldCount).Select(Function(i) AsText(reader.GetValue(i))).ToArray())
                End While
            End Using
        End Using
        Return result
    End Function

    Private Shared Function AsText(value As Object) As String
        ' Text forms are fixed so tests can compare plain strings: NULL becomes Nothing, Booleans
        ' become "1" or "0", dates become yyyy-MM-dd HH:mm:ss, and everything else uses the
        ' invariant culture.
        If TypeOf value Is DBNull Then Return Nothing
        If TypeOf value Is Boolean Then Return If(CBool(value), "1", "0")
        If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss")
        Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>The first column of every row.</summary>
    Public Function Column(sql As String) As List(Of String)
        Return Rows(sql).Select(Function(r) r(0)).ToList()
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped and pooled connections cleared before deleting, so no open
        ' connection keeps the database file in use; an IOException on delete is ignored so
        ' Dispose does not throw.
        _server.Stop()
        SqlConnection.ClearAllPools()
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class

''' <summary>
''' A copy of the built program in its own folder, configured for a fresh database, run as a user runs
''' it: "dotnet CourtExportCon.dll args" in that folder, standard input closed.
''' </summary>
Public Class ProgramRun
    Inherits TestDatabase

    Public ReadOnly WorkFolder As String

    Public Sub New()
        ' The work folder lies inside Folder, so Dispose removes the program copy along with the
        ' database.
        WorkFolder = Path.Combine(Folder, "run")
        Dim source = ProgramFolder()
        For Each file In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            ' Files keep their paths relative to the build output, so subfolders the program loads
            ' from are recreated.
            Dim target = Path.Combine(WorkFolder, Path.GetRelativePath(source, file))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            IO.File.Copy(file, target)
        Next
        Dim configFile = Path.Combine(WorkFolder, "CourtExportCon.dll.config")
        Dim config = XDocument.Load(configFile)
        ' Single requires exactly one appSettings entry keyed ConnectionString; its value is
        ' replaced so the copied program talks to this instance's database.
        config.Descendants("add").Single(Function(e) CStr(e.Attribute("key")) = "ConnectionString").SetAttributeValue("value", ConnectionString)
        config.Save(configFile)
    End Sub

    ''' <summary>Runs the program and returns what it printed.</summary>
    Public Function Run(ParamArray args As String()) As String
        ' DOTNET_HOST_PATH is used when the test runner sets it; otherwise "dotnet" is found on
        ' the PATH.
        Dim start As New ProcessStartInfo(If(Environment.GetEnvironmentVariable("DOTNET_HOST_PATH"), "dotnet")) With {
            .WorkingDirectory = WorkFolder, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True, .UseShellExecute = False}
        start.ArgumentList.Add("CourtExportCon.dll")
        For Each arg In args
            start.ArgumentList.Add(arg)
        Next
        ' LC_ALL fixes the child's locale to C.UTF-8, so culture-dependent output is the same on
        ' every machine.
        start.Environment("LC_ALL") = "C.UTF-8"
        Using proc = Process.Start(start)
            ' Standard input is closed at once, so any console read in the program gets end of
            ' input instead of waiting.
            proc.StandardInput.Close()
            ' Standard error is drained asynchronously while standard output is read to the end,
            ' so neither pipe can fill and stall the child.
            Dim errors = proc.StandardError.ReadToEndAsync()
            Dim output = proc.StandardOutput.ReadToEnd()
            ' After 120 seconds the whole process tree is killed and the run fails with the
            ' arguments in the message.
            If Not proc.WaitForExit(120000) Then
                proc.Kill(True)
                Throw New TimeoutException("CourtExportCon " & String.Join(" ", args))
            End If
            ' Output and error text come back joined, output first.
            Return output & errors.Result
        End Using
    End Function

    ''' <summary>Names of the files in a folder under the work folder (empty when it does not exist).</summary>
    Public Function FileNames(folder As String) As List(Of String)
        Dim full = Path.Combine(WorkFolder, folder)
        If Not Directory.Exists(full) Then Return New List(Of String)
        Return Directory.GetFiles(full).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal).ToList()
    End Function

    Public Function Lines(file As String) As String()
        ' Lines end in CRLF or LF, and blank lines are dropped, so a file with no records gives an
        ' empty array.
        Return IO.File.ReadAllText(Path.Combine(WorkFolder, file)).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    ''' <summary>ExportType|LogText of every tblExportHistory row after the given ID.</summary>
    Public Function History(Optional afterID As Integer = 0) As List(Of String)
        ' Passing the highest ID seen before a step limits the result to rows that step added.
        Return Rows("SELECT ExportType, LogText FROM tblExportHistory WHERE ExportHistoryID > @p0 ORDER BY ExportHistoryID", afterID).Select(Function(r) r(0) & "|" & r(1)).ToList()
    End Function
End Class
