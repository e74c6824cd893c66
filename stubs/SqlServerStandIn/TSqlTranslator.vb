' Part of a SQL Server stand-in used only to run and test the project: translates the T-SQL the
' project sends (and its schema scripts) into SQLite statements, and registers on a SQLite
' connection the collation and helper functions those translations call.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Microsoft.Data.Sqlite

Public Class TranslatedStatement
    Public Property Sql As String    ' SQLite text; every @parameter name in lower case
    Public Property Kind As String   ' SELECT, INSERT, UPDATE, DELETE or OTHER
End Class

Public Class TSqlTranslator

    Private Class Tok
        Public Text As String
        Public Kind As Char          ' w word/identifier, s string, n number, p parameter, o operator
        Public Space As Boolean      ' whitespace before it
        Public Sub New(text As String, kind As Char, space As Boolean)
            Me.Text = text : Me.Kind = kind : Me.Space = space
        End Sub
        ' Upper-cased word without [brackets] ("" for other kinds).
        Public ReadOnly Property U As String
            Get
                If Kind <> "w"c Then Return ""
                Return If(Text.StartsWith("["), Text.Substring(1, Text.Length - 2), Text).ToUpperInvariant()
            End Get
        End Property
    End Class

    Private Class UserFunction
        Public Params As New List(Of String)
        Public Body As List(Of Tok)
    End Class

    Private Const NowSql As String = "strftime('%Y-%m-%d %H:%M:%f','now','localtime')"
    Private Shared ReadOnly CharTypes As String() = {"CHAR", "VARCHAR", "NCHAR", "NVARCHAR", "TEXT", "NTEXT", "XML"}
    Private Shared ReadOnly StatementStarts As String() = {"SELECT", "INSERT", "UPDATE", "DELETE", "CREATE", "TRUNCATE", "DROP", "ALTER"}
    Private ReadOnly _functions As New Dictionary(Of String, UserFunction)(StringComparer.OrdinalIgnoreCase)
    Private _expansions As Integer

    Public Sub New()
    End Sub

    ' ---------------------------------------------------------------- batch and statements

    Public Function Translate(ByVal batch As String) As List(Of TranslatedStatement)
        Dim t = Tokenize(batch)
        ' Only dbo. prefixes are removed, so every object lands in one SQLite namespace; other
        ' schema names are passed on unchanged.
        For i = t.Count - 2 To 0 Step -1        ' drop dbo. prefixes
            If t(i).U = "DBO" AndAlso t(i + 1).Text = "." Then
                If i + 2 < t.Count Then t(i + 2).Space = t(i).Space
                t.RemoveRange(i, 2)
            End If
        Next
        Dim result As New List(Of TranslatedStatement)
        ' A CREATE FUNCTION batch creates nothing in the database: the body is kept in this
        ' translator and inlined into later calls, unlike SQL Server, which stores the function.
        If t.Count > 1 AndAlso t(0).U = "CREATE" AndAlso t(1).U = "FUNCTION" Then
            DefineFunction(t)
            Return result
        End If
        RewriteIfExists(t)
        For Each st In SplitStatements(t)
            Dim first = st(0).U
            Dim o As List(Of Tok)
            If first = "CREATE" AndAlso st.Count > 1 AndAlso st(1).U = "TABLE" Then
                o = CreateTable(st)
            ElseIf first = "TRUNCATE" AndAlso st.Count > 2 Then
                ' TRUNCATE becomes DELETE, which leaves the AUTOINCREMENT counter in place,
                ' whereas SQL Server's TRUNCATE TABLE resets an identity column to its seed.
                o = Tokenize("DELETE FROM") : o.AddRange(st.Skip(2))
            Else
                o = Xl(st, 0, st.Count)
                If first = "DELETE" AndAlso o.Count > 1 AndAlso o(1).U <> "FROM" Then o.Insert(1, New Tok("FROM", "w"c, True))
            End If
            Dim kind = o(0).U
            If Array.IndexOf({"SELECT", "INSERT", "UPDATE", "DELETE"}, kind) < 0 OrElse first = "TRUNCATE" Then kind = "OTHER"
            result.Add(New TranslatedStatement With {.Sql = Emit(o), .Kind = kind})
        Next
        Return result
    End Function

    ' Splits at top-level ; and before a top-level statement keyword that cannot continue the current statement.
    Private Shared Function SplitStatements(t As List(Of Tok)) As List(Of List(Of Tok))
        Dim all As New List(Of List(Of Tok)), cur As New List(Of Tok), depth = 0
        For Each k In t
            If k.Text = "(" Then depth += 1
            If k.Text = ")" Then depth -= 1
            If depth = 0 AndAlso k.Text = ";" Then
                If cur.Count > 0 Then all.Add(cur)
                cur = New List(Of Tok) : Continue For
            End If
            If depth = 0 AndAlso cur.Count > 0 AndAlso Array.IndexOf(StatementStarts, k.U) >= 0 Then
                Dim prev = cur(cur.Count - 1).U
                Dim continues = Array.IndexOf({"UNION", "ALL", "ON", "AS"}, prev) >= 0
                If Not continues Then all.Add(cur) : cur = New List(Of Tok)
            End If
            cur.Add(k)
        Next
        If cur.Count > 0 Then all.Add(cur)
        Return all
    End Function

    ' IF EXISTS (q) SELECT a ELSE SELECT b  ->  SELECT CASE WHEN EXISTS (q) THEN a ELSE b END
    Private Shared Sub RewriteIfExists(t As List(Of Tok))
        Dim i = t.FindIndex(Function(k) k.U = "IF")
        While i >= 0
            If i + 2 >= t.Count OrElse t(i + 1).U <> "EXISTS" OrElse t(i + 2).Text <> "(" Then Throw New Exception("Unsupported IF statement (only IF EXISTS (...) SELECT ... ELSE SELECT ... is translated).")
            Dim c = Close(t, i + 2)
            Dim e = i + 1, depth = 0
            Do
                e += 1
                If e >= t.Count Then Throw New Exception("IF EXISTS without ELSE is not supported.")
                If t(e).Text = "(" Then depth += 1
                If t(e).Text = ")" Then depth -= 1
            Loop Until depth = 0 AndAlso t(e).U = "ELSE"
            If c + 1 >= t.Count OrElse t(c + 1).U <> "SELECT" OrElse e + 1 >= t.Count OrElse t(e + 1).U <> "SELECT" Then Throw New Exception("IF EXISTS must be followed by SELECT ... ELSE SELECT ...")
            Dim f = e + 2
            depth = 0
            While f < t.Count AndAlso Not (depth = 0 AndAlso t(f).Text = ";")
                If t(f).Text = "(" Then depth += 1
                If t(f).Text = ")" Then depth -= 1
                f += 1
            End While
            ' Each branch's tokens after SELECT are spliced into one CASE expression, so only
            ' branches that select a single value without FROM work, whereas SQL Server runs
            ' either branch as a full statement.
            Dim n = Tokenize("SELECT CASE WHEN")
            n(0).Space = t(i).Space
            n.AddRange(t.GetRange(i + 1, c - i))
            n.Add(New Tok("THEN", "w"c, True)) : n.AddRange(t.GetRange(c + 2, e - c - 2))
            n.Add(New Tok("ELSE", "w"c, True)) : n.AddRange(t.GetRange(e + 2, f - e - 2))
            n.Add(New Tok("END", "w"c, True))
            t.RemoveRange(i, f - i) : t.InsertRange(i, n)
            i = t.FindIndex(i + n.Count, Function(k) k.U = "IF")
        End While
    End Sub

    ' CREATE FUNCTION name (@p type, ...) RETURNS type AS BEGIN RETURN expr END
    Private Sub DefineFunction(t As List(Of Tok))
        Dim fn As New UserFunction, name = t(2).U
        If t(3).Text <> "(" Then Throw New Exception("CREATE FUNCTION " & name & ": parameter list expected.")
        Dim c = Close(t, 3)
        fn.Params.AddRange(t.GetRange(4, c - 4).Where(Function(k) k.Kind = "p"c).Select(Function(k) k.Text))
        Dim b = t.FindIndex(c, Function(k) k.U = "BEGIN")
        Dim e = t.FindLastIndex(Function(k) k.U = "END")
        If b < 0 OrElse e < b OrElse t(b + 1).U <> "RETURN" Then Throw New Exception("CREATE FUNCTION " & name & ": only a body of the form BEGIN RETURN <expression> END is supported.")
        fn.Body = t.GetRange(b + 2, e - b - 2).Where(Function(k) k.Text <> ";").ToList()
        _functions(name) = fn
    End Sub

    ' ---------------------------------------------------------------- DDL

    Private Function CreateTable(st As List(Of Tok)) As List(Of Tok)
        Dim open = st.FindIndex(Function(k) k.Text = "(")
        Dim items = SplitTop(st, open + 1, Close(st, open))
        Dim o = st.GetRange(0, open + 1)
        For Each r In items
            Dim it = st.GetRange(r.Item1, r.Item2 - r.Item1)
            Dim col As New List(Of Tok)
            If it.Any(Function(k) k.U = "IDENTITY") Then
                ' Any IDENTITY column becomes the primary key counting from 1 by 1; the seed,
                ' increment and other constraints after the type are dropped, unlike SQL Server.
                col.Add(it(0)) : col.AddRange(Tokenize(" INTEGER PRIMARY KEY AUTOINCREMENT"))
            Else
                col.Add(it(0))
                Dim p = 2
                If it.Count > 2 AndAlso it(2).Text = "(" Then p = Close(it, 2) + 1
                If it.GetRange(1, p - 1).Any(Function(k) k.U = "MAX") Then
                    col.Add(New Tok("[" & String.Concat(it.GetRange(1, p - 1).Select(Function(k) k.Text)) & "]", "w"c, True))
                Else
                    col.AddRange(it.GetRange(1, p - 1))
                End If
                ' Character columns compare ordinally, ignoring case and trailing spaces, rather
                ' than by the linguistic order and accent rules of a SQL Server collation.
                If Array.IndexOf(CharTypes, it(1).U) >= 0 Then col.AddRange(Tokenize(" COLLATE SQLCI"))
                While p < it.Count
                    If it(p).U = "DEFAULT" Then
                        Dim q = p + 1
                        If it(q).Text = "(" Then
                            q = Close(it, q) + 1
                        Else
                            q += 1
                        End If
                        col.Add(it(p)) : col.Add(New Tok("(", "o"c, True))
                        col.AddRange(Xl(it, p + 1, q)) : col.Add(New Tok(")", "o"c, False))
                        p = q
                    Else
                        col.Add(it(p)) : p += 1
                    End If
                End While
            End If
            If o.Count > open + 1 Then o.Add(New Tok(",", "o"c, False))
            o.AddRange(col)
        Next
        o.Add(New Tok(")", "o"c, False))
        Return o
    End Function

    ' ---------------------------------------------------------------- expressions and selects

    ' Translates the tokens [a, b) of one statement or parenthesised part.
    Private Function Xl(s As List(Of Tok), a As Integer, b As Integer) As List(Of Tok)
        Dim o As New List(Of Tok)
        Dim i = a
        While i < b
            Dim k = s(i)
            Dim nxt = If(i + 1 < b, s(i + 1).Text, "")
            If k.Text = "(" Then
                Dim c = Close(s, i)
                o.Add(k) : o.AddRange(Xl(s, i + 1, c)) : o.Add(s(c))
                i = c + 1 : Continue While
            End If
            ' Only the exact hint WITH (NOLOCK) is removed; SQLite has no table hints, and any
            ' other hint is passed through as written.
            If k.U = "WITH" AndAlso nxt = "(" AndAlso i + 3 < b AndAlso s(i + 2).U = "NOLOCK" AndAlso s(i + 3).Text = ")" Then
                i += 4 : Continue While
            End If
            ' A + becomes || only beside a string literal, so adding two string columns stays
            ' arithmetic addition in SQLite, not the concatenation SQL Server performs.
            If k.Text = "+" AndAlso ((i > a AndAlso s(i - 1).Kind = "s"c) OrElse (i + 1 < b AndAlso s(i + 1).Kind = "s"c)) Then
                o.Add(New Tok("||", "o"c, k.Space)) : i += 1 : Continue While
            End If
            ' changes() counts only rows changed by the last INSERT, UPDATE or DELETE, while SQL
            ' Server's @@ROWCOUNT also counts rows returned by a SELECT.
            If k.U = "@@ROWCOUNT" Then
                o.AddRange(Gen("changes()", k.Space)) : i += 1 : Continue While
            End If
            If k.Kind = "w"c Then
                ' qualified xml method call: x.value(...) / a.x.exist(...)
                Dim m = i
                While m + 2 < b AndAlso s(m + 1).Text = "." AndAlso s(m + 2).Kind = "w"c
                    m += 2
                End While
                If m > i AndAlso m + 1 < b AndAlso s(m + 1).Text = "(" AndAlso (s(m).U = "VALUE" OrElse s(m).U = "EXIST") Then
                    Dim c = Close(s, m + 1)
                    Dim receiver = s.GetRange(i, m - 1 - i)
                    receiver(0) = New Tok(k.Text, k.Kind, False)
                    o.AddRange(XmlCall(s(m).U, receiver, s, m + 1, c, k.Space))
                    i = c + 1 : Continue While
                End If
                If nxt = "(" Then
                    Dim c = Close(s, i + 1)
                    Dim fc = FunctionCall(k, s, i + 1, c)
                    If fc IsNot Nothing Then o.AddRange(fc) : i = c + 1 : Continue While
                End If
            End If
            o.Add(k) : i += 1
        End While
        Return SelectScope(o)
    End Function

    ' Rewrites the call name(args) whose parentheses are s(open) and s(close); Nothing for an ordinary call.
    Private Function FunctionCall(name As Tok, s As List(Of Tok), open As Integer, close As Integer) As List(Of Tok)
        Dim args = SplitTop(s, open + 1, close)
        Dim arg = Function(n As Integer) Xl(s, args(n).Item1, args(n).Item2)
        Dim o As New List(Of Tok)
        Select Case name.U
            Case "ISNULL"
                o.AddRange(Gen("ifnull(", name.Space)) : o.AddRange(Xl(s, open + 1, close)) : o.Add(New Tok(")", "o"c, False))
            Case "GETDATE"
                o.AddRange(Gen(NowSql, name.Space))
            Case "SCOPE_IDENTITY"
                ' last_insert_rowid() gives the last row inserted on the shared connection by any
                ' request, not an identity value from the current scope as SCOPE_IDENTITY does,
                ' and with no insert it gives 0 rather than NULL.
                o.AddRange(Gen("last_insert_rowid()", name.Space))
            Case "CONVERT"
                Dim style = s(args(2).Item1).Text
                If style <> "101" AndAlso style <> "112" AndAlso style <> "108" Then Throw New Exception("CONVERT style " & style & " is not supported.")
                ' The text is cut to the length of the target type, as varchar(5) keeps hh:mm of style 108.
                Dim length = Regex.Match(String.Concat(s.GetRange(args(0).Item1, args(0).Item2 - args(0).Item1).Select(Function(t) t.Text)), "\((\d+)\)").Groups(1).Value
                o.AddRange(Gen("substr(tsql_convert(", name.Space)) : o.AddRange(arg(1))
                o.AddRange(Gen(", " & style & "), 1, " & If(length = "", "8000", length) & ")", False))
            Case "DATEADD"
                If Array.IndexOf({"D", "DD", "DAY"}, s(args(0).Item1).U) < 0 Then Throw New Exception("DATEADD supports only the day datepart.")
                o.AddRange(Gen("tsql_adddays(", name.Space)) : o.AddRange(arg(2))
                o.Add(New Tok(",", "o"c, False)) : o.AddRange(arg(1)) : o.Add(New Tok(")", "o"c, False))
            Case Else
                Dim fn As UserFunction = Nothing
                If Not _functions.TryGetValue(name.U, fn) Then Return Nothing
                If fn.Params.Count <> args.Count AndAlso Not (fn.Params.Count = 0 AndAlso open + 1 = close) Then Throw New Exception("Function " & name.U & " expects " & fn.Params.Count & " argument(s).")
                ' (SELECT body FROM (SELECT (arg1) AS p1, ...) AS fnN): the arguments are evaluated in the
                ' caller's scope, so names inside the body cannot capture them.
                Dim fa = "fn" & Threading.Interlocked.Increment(_expansions)
                o.AddRange(Gen("(SELECT", name.Space))
                For Each k In Xl(fn.Body, 0, fn.Body.Count)
                    o.Add(If(k.Kind = "p"c AndAlso fn.Params.Contains(k.Text), New Tok(fa & "." & k.Text.Substring(1), "w"c, k.Space), k))
                Next
                For p = 0 To fn.Params.Count - 1
                    o.AddRange(Gen(If(p = 0, "FROM (SELECT (", ", ("), p = 0))
                    o.AddRange(arg(p)) : o.AddRange(Gen(") AS " & fn.Params(p).Substring(1), False))
                Next
                o.AddRange(Gen(If(fn.Params.Count > 0, ") AS " & fa & ")", ")"), False))
        End Select
        Return o
    End Function

    ' receiver.value('(/Name)[1]', 'type') / receiver.exist('/Name')
    Private Function XmlCall(method As String, receiver As List(Of Tok), s As List(Of Tok), open As Integer, close As Integer, space As Boolean) As List(Of Tok)
        Dim args = SplitTop(s, open + 1, close)
        Dim path = Regex.Match(Unquote(s(args(0).Item1).Text), "^\(?/([\w.-]+)\)?(\[1\])?$")
        If Not path.Success Then Throw New Exception("Unsupported XML path " & s(args(0).Item1).Text & " (only (/Name)[1] and /Name).")
        Dim o As New List(Of Tok)
        If method = "EXIST" Then
            o.AddRange(Gen("xml_exist(", space)) : o.AddRange(receiver)
            o.AddRange(Gen(", '" & path.Groups(1).Value & "')", False))
            Return o
        End If
        Dim type = Unquote(s(args(1).Item1).Text).ToUpperInvariant()
        Dim baseType = Regex.Replace(type, "\s*\(.*$", "")
        Dim isChar = Array.IndexOf(CharTypes, baseType) >= 0
        If Not isChar AndAlso Array.IndexOf({"INT", "DATETIME"}, baseType) < 0 Then Throw New Exception("Unsupported xml value type " & type & ".")
        o.AddRange(Gen(If(isChar, "(xml_value(", "xml_value("), space)) : o.AddRange(receiver)
        o.AddRange(Gen(", '" & path.Groups(1).Value & "', '" & baseType & "')" & If(isChar, " COLLATE SQLCI)", ""), False))
        Return o
    End Function

    ' Per SELECT of a translated unit: TOP n -> LIMIT n, "alias = expr" items -> "expr AS alias".
    Private Shared Function SelectScope(o As List(Of Tok)) As List(Of Tok)
        Dim branches = SplitTop(o, 0, o.Count, Function(k) k.U = "UNION")
        Dim result As New List(Of Tok)
        For bi = 0 To branches.Count - 1
            Dim bs = branches(bi).Item1, be = branches(bi).Item2
            If bi > 0 Then result.AddRange(o.GetRange(branches(bi - 1).Item2, bs - branches(bi - 1).Item2))
            Dim sel = -1, depth = 0
            For j = bs To be - 1
                If o(j).Text = "(" Then depth += 1
                If o(j).Text = ")" Then depth -= 1
                If depth = 0 AndAlso o(j).U = "SELECT" Then sel = j : Exit For
            Next
            If sel < 0 Then result.AddRange(o.GetRange(bs, be - bs)) : Continue For
            Dim br = o.GetRange(bs, sel + 1 - bs)
            Dim p = sel + 1
            If p < be AndAlso (o(p).U = "DISTINCT" OrElse o(p).U = "ALL") Then br.Add(o(p)) : p += 1
            Dim limit As List(Of Tok) = Nothing
            ' Only TOP n and TOP (n) are read; PERCENT and WITH TIES, which SQL Server accepts,
            ' are not recognised and stay in the select list.
            If p < be AndAlso o(p).U = "TOP" Then
                If o(p + 1).Text = "(" Then
                    Dim c = Close(o, p + 1)
                    limit = o.GetRange(p + 2, c - p - 2) : p = c + 1
                Else
                    limit = New List(Of Tok) From {o(p + 1)} : p += 2
                End If
                limit(0) = New Tok(limit(0).Text, limit(0).Kind, True)
            End If
            Dim listEnd = p
            depth = 0
            While listEnd < be AndAlso Not (depth = 0 AndAlso Array.IndexOf({"FROM", "INTO", "WHERE", "GROUP", "ORDER", "HAVING"}, o(listEnd).U) >= 0)
                If o(listEnd).Text = "(" Then depth += 1
                If o(listEnd).Text = ")" Then depth -= 1
                listEnd += 1
            End While
            For Each r In SplitTop(o, p, listEnd)
                If r.Item1 > p Then br.Add(o(r.Item1 - 1))
                If r.Item2 - r.Item1 > 2 AndAlso o(r.Item1).Kind = "w"c AndAlso o(r.Item1 + 1).Text = "=" Then
                    Dim expr = o.GetRange(r.Item1 + 2, r.Item2 - r.Item1 - 2)
                    expr(0) = New Tok(expr(0).Text, expr(0).Kind, o(r.Item1).Space)
                    br.AddRange(expr) : br.Add(New Tok("AS", "w"c, True))
                    br.Add(New Tok(o(r.Item1).Text, "w"c, True))
                Else
                    br.AddRange(o.GetRange(r.Item1, r.Item2 - r.Item1))
                End If
            Next
            br.AddRange(o.GetRange(listEnd, be - listEnd))
            If limit IsNot Nothing Then br.Add(New Tok("LIMIT", "w"c, True)) : br.AddRange(limit)
            result.AddRange(br)
        Next
        Return result
    End Function

    ' ---------------------------------------------------------------- tokens

    Private Shared Function Tokenize(sql As String) As List(Of Tok)
        Dim r As New List(Of Tok), i = 0, sp = False, n = sql.Length
        While i < n
            Dim c = sql(i)
            Dim c2 = If(i + 1 < n, sql(i + 1), ControlChars.NullChar)
            If Char.IsWhiteSpace(c) Then
                sp = True : i += 1 : Continue While
            ElseIf c = "-"c AndAlso c2 = "-"c Then
                i = sql.IndexOf(ControlChars.Lf, i) : If i < 0 Then i = n
                sp = True : Continue While
            End If
            Dim start = i, kind = "o"c
            If c = "'"c Then
                i += 1
                Do
                    Dim q = sql.IndexOf("'"c, i)
                    If q < 0 Then Throw New Exception("Unterminated string literal.")
                    i = q + 1
                    If i < n AndAlso sql(i) = "'"c Then i += 1 Else Exit Do
                Loop
                kind = "s"c
            ElseIf c = "["c Then
                Dim q = sql.IndexOf("]"c, i + 1)
                If q < 0 Then Throw New Exception("Unterminated quoted identifier.")
                i = q + 1 : kind = "w"c
            ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso Char.IsDigit(c2)) Then
                While i < n AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c)
                    i += 1
                End While
                kind = "n"c
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c Then
                While i < n AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse "_@$".IndexOf(sql(i)) >= 0)
                    i += 1
                End While
                kind = If(c = "@"c AndAlso c2 <> "@"c, "p"c, "w"c)
            ElseIf "<>!".IndexOf(c) >= 0 AndAlso "=>".IndexOf(c2) >= 0 Then
                i += 2
            Else
                i += 1
            End If
            Dim text = sql.Substring(start, i - start)
            r.Add(New Tok(If(kind = "p"c, text.ToLowerInvariant(), text), kind, sp))
            sp = False
        End While
        Return r
    End Function

    Private Shared Function Gen(text As String, space As Boolean) As List(Of Tok)
        Dim t = Tokenize(text)
        t(0).Space = space
        Return t
    End Function

    Private Shared Function Emit(t As List(Of Tok)) As String
        Dim sb As New StringBuilder
        For Each k In t
            If sb.Length > 0 AndAlso k.Space Then sb.Append(" "c)
            sb.Append(k.Text)
        Next
        Return sb.ToString()
    End Function

    Private Shared Function Unquote(s As String) As String
        Return s.Substring(1, s.Length - 2).Replace("''", "'")
    End Function

    ' Index of the ")" matching the "(" at t(open).
    Private Shared Function Close(t As List(Of Tok), open As Integer) As Integer
        Dim depth = 0
        For j = open To t.Count - 1
            If t(j).Text = "(" Then depth += 1
            If t(j).Text = ")" Then depth -= 1
            If depth = 0 Then Return j
        Next
        Throw New Exception("Unbalanced parentheses.")
    End Function

    ' Ranges of [a, b) between top-level separators (commas by default); the separator itself is left out.
    Private Shared Function SplitTop(t As List(Of Tok), a As Integer, b As Integer, Optional isSep As Func(Of Tok, Boolean) = Nothing) As List(Of Tuple(Of Integer, Integer))
        If isSep Is Nothing Then isSep = Function(k) k.Text = ","
        Dim r As New List(Of Tuple(Of Integer, Integer)), depth = 0, start = a
        For j = a To b - 1
            If t(j).Text = "(" Then depth += 1
            If t(j).Text = ")" Then depth -= 1
            If depth = 0 AndAlso isSep(t(j)) Then
                r.Add(Tuple.Create(start, j)) : start = j + 1
                If j + 1 < b AndAlso t(j + 1).U = "ALL" AndAlso t(j).U = "UNION" Then start = j + 2 : j += 1
            End If
        Next
        r.Add(Tuple.Create(start, b))
        Return r
    End Function

    ' ---------------------------------------------------------------- connection helpers

    Public Shared Sub Register(ByVal connection As SqliteConnection)
        connection.CreateCollation("SQLCI", Function(x As String, y As String) String.Compare(x.TrimEnd(" "c), y.TrimEnd(" "c), StringComparison.OrdinalIgnoreCase))
        connection.CreateFunction(Of Object, Long, Object)("tsql_convert",
            Function(x, style) If(x Is Nothing, Nothing, CObj(ToDate(x).ToString(If(style = 112, "yyyyMMdd", If(style = 108, "HH:mm:ss", "MM/dd/yyyy")), CultureInfo.InvariantCulture))), True)
        connection.CreateFunction(Of Object, Object, Object)("tsql_adddays",
            Function(x, n) If(x Is Nothing OrElse n Is Nothing, Nothing, CObj(DateText(ToDate(x).AddDays(Convert.ToDouble(n, CultureInfo.InvariantCulture))))), True)
        connection.CreateFunction(Of Object, String, String, Object)("xml_value",
            Function(x, name, type)
                Dim v = XmlElementText(x, name)
                If v Is Nothing Then Return Nothing
                Select Case type
                    Case "INT" : Return If(v.Trim() = "", 0L, Long.Parse(v.Trim(), CultureInfo.InvariantCulture))
                    Case "DATETIME" : Return DateText(ToDate(v))
                    Case Else : Return v
                End Select
            End Function, True)
        connection.CreateFunction(Of Object, String, Object)("xml_exist",
            Function(x, name) If(x Is Nothing, Nothing, CObj(If(XmlElementText(x, name) Is Nothing, 0L, 1L))), True)
    End Sub

    ' Text of the first top-level element "name" of a root-less xml fragment; Nothing when absent.
    Private Shared Function XmlElementText(x As Object, name As String) As String
        If x Is Nothing Then Return Nothing
        Dim settings As New XmlReaderSettings With {.ConformanceLevel = ConformanceLevel.Fragment}
        Using r = XmlReader.Create(New IO.StringReader(x.ToString()), settings)
            r.MoveToContent()
            While Not r.EOF
                If r.NodeType = XmlNodeType.Element AndAlso r.Depth = 0 Then
                    If r.LocalName = name Then Return r.ReadElementContentAsString()
                    r.Skip()
                Else
                    r.Read()
                End If
            End While
        End Using
        Return Nothing
    End Function

    ' SQL Server reads '' as 1900-01-01; other texts (ISO, yyyy-MM-ddTHH:mm:ss, M/d/yyyy [h:mm:ss tt]) are parsed.
    Private Shared Function ToDate(x As Object) As DateTime
        Dim s = x.ToString().Trim()
        If s = "" Then Return New DateTime(1900, 1, 1)
        ' Texts are parsed with the invariant culture, so ambiguous numeric dates always read
        ' month first, regardless of the SET DATEFORMAT and language settings SQL Server applies.
        Return DateTime.Parse(s, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces)
    End Function

    Private Shared Function DateText(d As DateTime) As String
        ' Dates are stored and returned as text with three-digit milliseconds, not rounded to the
        ' thirds of a millisecond that SQL Server's datetime keeps.
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function
End Class
