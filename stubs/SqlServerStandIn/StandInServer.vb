' Stand-in for SQL Server used only to run/test the project.
' Listens for TDS clients and runs every request, translated to SQLite, on one shared SQLite connection.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Microsoft.Data.Sqlite

Public Class StandInServer
    Private ReadOnly _requestedPort As Integer
    Private ReadOnly _databaseFile As String
    Private ReadOnly _scripts As List(Of String)
    Private ReadOnly _translator As New TSqlTranslator()
    Private ReadOnly _lock As New Object()
    Private ReadOnly _clients As New List(Of TcpClient)
    Private _connection As SqliteConnection
    Private _transaction As SqliteTransaction
    Private _listener As TcpListener
    Private _stopping As Boolean

    Public ReadOnly Property Port As Integer

    Public Sub New(port As Integer, databaseFile As String, scripts As IEnumerable(Of String))
        _requestedPort = port
        _Port = port
        _databaseFile = databaseFile
        _scripts = If(scripts Is Nothing, New List(Of String), scripts.ToList())
    End Sub

    ''' <summary>Opens the database (running the scripts when the file is new) and starts listening.</summary>
    Public Sub Start()
        Dim isNew = Not File.Exists(_databaseFile)
        _connection = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = _databaseFile, .Pooling = False}.ToString())
        _connection.Open()
        TSqlTranslator.Register(_connection)
        Try
            If isNew Then _transaction = _connection.BeginTransaction()
            For Each script In _scripts
                For Each batch In SplitBatches(File.ReadAllText(script))
                    ' An existing database only needs the translator to see the batches again (it remembers functions).
                    Dim statements = _translator.Translate(batch)
                    If Not isNew Then Continue For
                    For Each statement In statements
                        RunStatement(statement, Nothing, New TokenWriter(), True)
                    Next
                Next
            Next
            If _transaction IsNot Nothing Then _transaction.Commit()
            _transaction = Nothing
        Catch
            _connection.Dispose()
            If isNew Then File.Delete(_databaseFile)
            Throw
        End Try
        ' Listens on the loopback address only, so unlike a SQL Server instance with TCP enabled
        ' it accepts no connections from other machines.
        _listener = New TcpListener(IPAddress.Loopback, _requestedPort)
        _listener.Start()
        _Port = CType(_listener.LocalEndpoint, IPEndPoint).Port
        Dim acceptThread As New Thread(AddressOf AcceptLoop) With {.IsBackground = True, .Name = "StandIn accept"}
        acceptThread.Start()
    End Sub

    Public Sub [Stop]()
        If _stopping Then Return
        _stopping = True
        If _listener IsNot Nothing Then _listener.Stop()
        SyncLock _clients
            For Each client In _clients
                client.Close()
            Next
            _clients.Clear()
        End SyncLock
        SyncLock _lock
            If _connection IsNot Nothing Then _connection.Dispose()
            _connection = Nothing
        End SyncLock
    End Sub

    Private Shared Iterator Function SplitBatches(script As String) As IEnumerable(Of String)
        Dim current As New Text.StringBuilder()
        For Each line In script.Replace(vbCrLf, vbLf).Split(ChrW(10))
            If String.Equals(line.Trim(), "GO", StringComparison.OrdinalIgnoreCase) Then
                If current.ToString().Trim().Length > 0 Then Yield current.ToString()
                current.Clear()
            Else
                current.Append(line).Append(vbLf)
            End If
        Next
        If current.ToString().Trim().Length > 0 Then Yield current.ToString()
    End Function

    Private Sub AcceptLoop()
        Do While Not _stopping
            Dim client As TcpClient
            Try
                client = _listener.AcceptTcpClient()
            Catch When _stopping
                Return
            Catch ex As SocketException
                Continue Do
            End Try
            client.NoDelay = True
            SyncLock _clients
                _clients.Add(client)
            End SyncLock
            Dim connection As New TdsConnection(Me, client)
            Dim clientThread As New Thread(Sub()
                                               connection.Run()
                                               SyncLock _clients
                                                   _clients.Remove(client)
                                               End SyncLock
                                           End Sub) With {.IsBackground = True, .Name = "StandIn client"}
            clientThread.Start()
        Loop
    End Sub

    ''' <summary>Runs one request and returns the complete token stream of the reply.</summary>
    Friend Function Execute(sql As String, parameters As List(Of KeyValuePair(Of String, Object))) As Byte()
        Dim output As New TokenWriter()
        ' Requests from all clients run one at a time on the single shared SQLite connection,
        ' whereas SQL Server runs each session concurrently with its own transaction state.
        SyncLock _lock
            Try
                If _connection Is Nothing Then Throw New InvalidOperationException("The server is stopping.")
                Dim statements = _translator.Translate(sql)
                For i = 0 To statements.Count - 1
                    RunStatement(statements(i), parameters, output, i = statements.Count - 1)
                Next
                If statements.Count = 0 Then output.Done(0, 0, 0)
            Catch ex As Exception
                output.ErrorToken(ex.Message)
                output.Done(TokenWriter.DoneError, 0, 0)
            End Try
        End SyncLock
        Return output.ToArray()
    End Function

    Private Sub RunStatement(statement As TranslatedStatement, parameters As List(Of KeyValuePair(Of String, Object)), output As TokenWriter, isLast As Boolean)
        Dim more As Integer = If(isLast, 0, TokenWriter.DoneMore)
        Using command = _connection.CreateCommand()
            command.CommandText = statement.Sql
            command.Transaction = _transaction
            If parameters IsNot Nothing Then
                For Each p In parameters
                    If Not command.Parameters.Contains(p.Key) Then command.Parameters.AddWithValue(p.Key, p.Value)
                Next
            End If
            Using reader = command.ExecuteReader()
                If reader.FieldCount > 0 Then
                    Dim rows As New List(Of Object())
                    While reader.Read()
                        Dim values(reader.FieldCount - 1) As Object
                        reader.GetValues(values)
                        rows.Add(values)
                    End While
                    Dim declared = DeclaredTypes(statement.Sql, reader.FieldCount)
                    Dim columns As New List(Of ColumnInfo)
                    For i = 0 To reader.FieldCount - 1
                        columns.Add(DescribeColumn(reader.GetName(i), declared(i), rows, i))
                    Next
                    Dim part As New TokenWriter()
                    part.ColMetadata(columns)
                    For Each row In rows
                        part.Row(columns, row)
                    Next
                    part.Done(TokenWriter.DoneCount Or more, &HC1, rows.Count)
                    output.Append(part)
                Else
                    Select Case If(statement.Kind, "").ToUpperInvariant()
                        Case "INSERT" : output.Done(TokenWriter.DoneCount Or more, &HC3, Math.Max(reader.RecordsAffected, 0))
                        Case "UPDATE" : output.Done(TokenWriter.DoneCount Or more, &HC5, Math.Max(reader.RecordsAffected, 0))
                        Case "DELETE" : output.Done(TokenWriter.DoneCount Or more, &HC4, Math.Max(reader.RecordsAffected, 0))
                        Case Else : output.Done(more, 0, 0)
                    End Select
                End If
            End Using
        End Using
    End Sub

    ''' <summary>Declared column types (sqlite3_column_decltype, with precision and scale) of the statement's result.</summary>
    Private Function DeclaredTypes(sql As String, count As Integer) As String()
        Dim result(count - 1) As String
        Dim stmt As SQLitePCL.sqlite3_stmt = Nothing
        Dim tail As String = Nothing
        If SQLitePCL.raw.sqlite3_prepare_v2(_connection.Handle, sql, stmt, tail) = 0 AndAlso stmt IsNot Nothing Then
            Using stmt
                If SQLitePCL.raw.sqlite3_column_count(stmt) = count Then
                    For i = 0 To count - 1
                        result(i) = SQLitePCL.raw.sqlite3_column_decltype(stmt, i).utf8_to_string()
                    Next
                End If
            End Using
        End If
        Return result
    End Function

    Private Shared ReadOnly IsoDateTime As New Regex("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}(\.\d{1,7})?$")

    Private Shared Function DescribeColumn(name As String, declared As String, rows As List(Of Object()), index As Integer) As ColumnInfo
        Dim column As New ColumnInfo With {.Name = name, .Kind = ColumnKind.NVarChar}
        Dim values = rows.Select(Function(r) r(index)).Where(Function(v) v IsNot Nothing AndAlso Not TypeOf v Is DBNull).ToList()
        If Not String.IsNullOrWhiteSpace(declared) Then
            Dim baseName = Regex.Replace(declared.Trim().ToLowerInvariant(), "\s*\(.*\)$", "")
            ' Declared types not named here, such as decimal, float, date or varchar, keep the
            ' nvarchar description, where SQL Server would report the column's own type.
            Select Case baseName
                Case "int", "integer"
                    ' Unlike SQL Server, the reported type follows the stored values: an int
                    ' column holding 3000000000 is described as bigint.
                    column.Kind = If(values.All(Function(v) FitsInt32(v)), ColumnKind.Int32, ColumnKind.Int64)
                Case "smallint" : column.Kind = ColumnKind.Int16
                Case "bigint" : column.Kind = ColumnKind.Int64
                Case "bit" : column.Kind = ColumnKind.Bit
                Case "datetime" : column.Kind = ColumnKind.DateTime
                ' Money is described as decimal(19,4) rather than as SQL Server's money type.
                Case "money" : column.SetDecimal(19, 4)
            End Select
        ElseIf values.Count > 0 Then
            ' Columns without a declared type, such as expressions, are typed from the returned
            ' values rather than from their operands as SQL Server does: whole numbers give int or
            ' bigint, and a mix with fractions gives decimal(38, at most 10) even where SQL Server
            ' would give float. Text or absent values leave nvarchar, so the type can change
            ' between calls.
            If values.All(Function(v) TypeOf v Is Long) Then
                column.Kind = If(values.All(Function(v) FitsInt32(v)), ColumnKind.Int32, ColumnKind.Int64)
            ElseIf values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then
                Dim scale = values.Max(Function(v) DecimalScale(Convert.ToDecimal(v, CultureInfo.InvariantCulture)))
                column.SetDecimal(38, Math.Min(scale, 10))
            ElseIf values.All(Function(v) TypeOf v Is String AndAlso IsoDateTime.IsMatch(CStr(v))) Then
                column.Kind = ColumnKind.DateTime
            End If
        End If
        If column.Kind = ColumnKind.Decimal Then
            ' Widen the precision when a stored value has more digits than declared.
            Dim needed = values.Select(Function(v) TokenWriter.ToDecimal(v, column.Scale)).Select(Function(d) Decimal.Truncate(Math.Abs(d)).ToString(CultureInfo.InvariantCulture).TrimStart("0"c).Length + column.Scale).DefaultIfEmpty(0).Max()
            If needed > column.Precision Then column.Precision = CByte(Math.Min(38, needed))
        End If
        Return column
    End Function

    Private Shared Function FitsInt32(value As Object) As Boolean
        If TypeOf value Is Long Then Return CLng(value) >= Integer.MinValue AndAlso CLng(value) <= Integer.MaxValue
        If TypeOf value Is Double Then Return CDbl(value) >= Integer.MinValue AndAlso CDbl(value) <= Integer.MaxValue
        Return True
    End Function

    Private Shared Function DecimalScale(value As Decimal) As Integer
        Return (value / 1.0000000000000000000000000000D).Scale
    End Function
End Class

Friend Enum ColumnKind
    Int16
    Int32
    Int64
    Bit
    DateTime
    [Decimal]
    NVarChar
End Enum

Friend Class ColumnInfo
    Public Name As String
    Public Kind As ColumnKind
    Public Precision As Byte
    Public Scale As Byte

    Public Sub SetDecimal(precision As Integer, scale As Integer)
        Kind = ColumnKind.Decimal
        Me.Precision = CByte(Math.Max(1, Math.Min(38, precision)))
        Me.Scale = CByte(Math.Max(0, Math.Min(Me.Precision, scale)))
    End Sub
End Class
