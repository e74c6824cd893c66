' Stand-in for SQL Server used only to run/test the project.
' The TDS side: packets, prelogin, login, SQL batch, RPC (sp_executesql) and the reply tokens.
Imports System.Buffers.Binary
Imports System.Globalization
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

''' <summary>One client connection; requests are answered one after the other.</summary>
Friend Class TdsConnection
    Private ReadOnly _server As StandInServer
    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private _packetSize As Integer = 4096
    Private _packetId As Byte

    Shared Sub New()
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    Public Sub New(server As StandInServer, client As TcpClient)
        _server = server
        _client = client
        _stream = client.GetStream()
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim message = ReadMessage(type)
                If message Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : Send(PreloginReply())
                    Case &H10 : Send(LoginReply(message))
                    Case 1 : Send(_server.Execute(Encoding.Unicode.GetString(message, AllHeadersLength(message), message.Length - AllHeadersLength(message)), Nothing))
                    Case 3
                        Dim sql As String = Nothing
                        Dim parameters As List(Of KeyValuePair(Of String, Object)) = Nothing
                        Dim reply As Byte()
                        Try
                            ParseRpc(message, sql, parameters)
                            reply = Nothing
                        Catch ex As Exception
                            Dim w As New TokenWriter()
                            w.ErrorToken(ex.Message)
                            w.Done(TokenWriter.DoneError, 0, 0)
                            reply = w.ToArray()
                        End Try
                        Send(If(reply, _server.Execute(sql, parameters)))
                    Case Else
                        ' Every other packet type gets an error reply here, including an attention
                        ' sent to cancel a running request. SQL Server would cancel that request
                        ' and acknowledge it.
                        Dim w As New TokenWriter()
                        w.ErrorToken("Unsupported TDS packet type " & type & ".")
                        w.Done(TokenWriter.DoneError, 0, 0)
                        Send(w.ToArray())
                End Select
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
            ' The client went away.
        Finally
            _client.Close()
        End Try
    End Sub

    ''' <summary>Reads packets up to the end-of-message bit; Nothing when the connection closed.</summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim body As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadFully(header, 8) Then Return Nothing
            type = header(0)
            Dim length = BinaryPrimitives.ReadUInt16BigEndian(header.AsSpan(2)) - 8
            Dim data(Math.Max(length, 0) - 1) As Byte
            If Not ReadFully(data, data.Length) Then Return Nothing
            body.Write(data, 0, data.Length)
            If (header(1) And 1) <> 0 Then Return body.ToArray()
        Loop
    End Function

    Private Function ReadFully(buffer As Byte(), count As Integer) As Boolean
        Dim done = 0
        While done < count
            Dim n = _stream.Read(buffer, done, count - done)
            If n <= 0 Then Return False
            done += n
        End While
        Return True
    End Function

    ''' <summary>Sends a reply (packet type 4), split into packets of the negotiated size.</summary>
    Private Sub Send(payload As Byte())
        Dim chunk = _packetSize - 8
        Dim offset = 0
        Do
            Dim n = Math.Min(chunk, payload.Length - offset)
            Dim last = offset + n >= payload.Length
            Dim packet(n + 7) As Byte
            packet(0) = 4
            packet(1) = If(last, CByte(1), CByte(0))
            BinaryPrimitives.WriteUInt16BigEndian(packet.AsSpan(2), CUShort(n + 8))
            BinaryPrimitives.WriteUInt16BigEndian(packet.AsSpan(4), 51)
            _packetId = CByte((_packetId + 1) And &HFF)
            packet(6) = _packetId
            Buffer.BlockCopy(payload, offset, packet, 8, n)
            _stream.Write(packet, 0, packet.Length)
            offset += n
            If last Then Exit Do
        Loop
    End Sub

    Private Shared Function PreloginReply() As Byte()
        ' VERSION (6 bytes) and ENCRYPTION = NOT_SUP, then the terminator.
        Return {&H0, &H0, &HB, &H0, &H6, &H1, &H0, &H11, &H0, &H1, &HFF,
                &HF, &H0, &H7, &HD0, &H0, &H0, &H2}
    End Function

    ''' <summary>
    ''' Any login is accepted here, since no user name or password is read or checked, and any
    ''' database name the client asks for is echoed back as the current one. SQL Server refuses a
    ''' login with wrong credentials or an unknown database.
    ''' </summary>
    Private Function LoginReply(login As Byte()) As Byte()
        Dim requested = BitConverter.ToInt32(login, 8)
        Dim database = ""
        If login.Length >= 72 Then
            Dim offset = BitConverter.ToUInt16(login, 68), chars = BitConverter.ToUInt16(login, 70)
            If offset + chars * 2 <= login.Length Then database = Encoding.Unicode.GetString(login, offset, chars * 2)
        End If
        Dim w As New TokenWriter()
        If database.Length > 0 Then w.EnvChange(1, TokenWriter.BVarchar(database), TokenWriter.BVarchar("master"))
        w.EnvChange(7, New Byte() {5, &H9, &H4, &HD0, &H0, &H34}, New Byte() {0})
        Dim ack As New MemoryStream()
        ack.WriteByte(1)
        ack.Write({&H74, &H0, &H0, &H4}, 0, 4)
        Dim name = TokenWriter.BVarchar("SqlServerStandIn")
        ack.Write(name, 0, name.Length)
        ack.Write({16, 0, 0, 0}, 0, 4)
        w.Token(&HAD, ack.ToArray())
        If requested >= 512 AndAlso requested <= 32767 Then
            w.EnvChange(4, TokenWriter.BVarchar(requested.ToString(CultureInfo.InvariantCulture)), TokenWriter.BVarchar("4096"))
        End If
        w.Done(0, 0, 0)
        Dim reply = w.ToArray()
        If requested >= 512 AndAlso requested <= 32767 Then _packetSize = requested
        Return reply
    End Function

    Private Shared Function AllHeadersLength(message As Byte()) As Integer
        If message.Length < 4 Then Return 0
        Dim total = BitConverter.ToInt32(message, 0)
        Return If(total >= 4 AndAlso total <= message.Length, total, 0)
    End Function

    ''' <summary>Reads an sp_executesql RPC: SQL text, declarations (ignored) and the named parameters.</summary>
    Private Shared Sub ParseRpc(message As Byte(), ByRef sql As String, ByRef parameters As List(Of KeyValuePair(Of String, Object)))
        Dim r As New BinaryReader(New MemoryStream(message), Encoding.Unicode)
        r.BaseStream.Position = AllHeadersLength(message)
        Dim nameLength = r.ReadUInt16()
        Dim procId = r.ReadUInt16()
        ' Only sp_executesql, identified by its procedure id, can run in this stub. SQL Server
        ' runs any stored procedure that an RPC names.
        If nameLength <> &HFFFF OrElse procId <> 10 Then Throw New NotSupportedException("Only sp_executesql is supported (procedure id " & procId & ").")
        r.ReadUInt16() ' option flags
        parameters = New List(Of KeyValuePair(Of String, Object))
        Dim index = 0
        While r.BaseStream.Position < r.BaseStream.Length
            Dim name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))
            r.ReadByte() ' status flags
            Dim value = ReadValue(r)
            If index = 0 Then
                sql = If(TypeOf value Is String, CStr(value), "")
            ElseIf index > 1 Then
                parameters.Add(New KeyValuePair(Of String, Object)("@" & name.TrimStart("@"c).ToLowerInvariant(), value))
            End If
            index += 1
        End While
        If index = 0 Then Throw New InvalidDataException("sp_executesql without a statement.")
    End Sub

    ''' <summary>Reads TYPE_INFO and the value of one RPC parameter, converted to what SQLite binds.</summary>
    Private Shared Function ReadValue(r As BinaryReader) As Object
        Dim type = r.ReadByte()
        Select Case type
            Case &H26, &H6F                                   ' INTN, DATETIMN
                r.ReadByte()
                Dim length = r.ReadByte()
                If length = 0 Then Return DBNull.Value
                Select Case type
                    Case &H26
                        Select Case length
                            Case 1 : Return CLng(r.ReadByte())
                            Case 2 : Return CLng(r.ReadInt16())
                            Case 4 : Return CLng(r.ReadInt32())
                            Case Else : Return r.ReadInt64()
                        End Select
                    Case Else : Return FormatDate(ReadDateTime(r, length))
                End Select
            Case &HE7, &HA7                                   ' NVARCHAR, VARCHAR
                Dim maxLength = r.ReadUInt16()
                Dim collation = r.ReadBytes(5)
                Dim data As Byte()
                If maxLength = &HFFFF Then
                    data = ReadPlp(r)
                Else
                    Dim length = r.ReadUInt16()
                    data = If(length = &HFFFF, Nothing, r.ReadBytes(length))
                End If
                If data Is Nothing Then Return DBNull.Value
                If type = &HE7 Then Return Encoding.Unicode.GetString(data)
                Return Encoding.GetEncoding(1252).GetString(data)
            Case &H63                                         ' NTEXT (statements over 4000 characters)
                r.ReadInt32()
                r.ReadBytes(5)
                Dim length = r.ReadInt32()
                If length = -1 Then Return DBNull.Value
                Return Encoding.Unicode.GetString(r.ReadBytes(length))
            Case Else
                ' Parameter types other than int, datetime, varchar, nvarchar and ntext fail here.
                ' SQL Server also takes bit, decimal, float, binary and the rest, so a Boolean or
                ' Decimal parameter that works against SQL Server errors in this stub.
                Throw New NotSupportedException("Unsupported parameter type 0x" & type.ToString("X2") & ".")
        End Select
    End Function

    Private Shared Function ReadPlp(r As BinaryReader) As Byte()
        Dim total = r.ReadUInt64()
        If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim data As New MemoryStream()
        Do
            Dim chunk = r.ReadInt32()
            If chunk = 0 Then Exit Do
            data.Write(r.ReadBytes(chunk), 0, chunk)
        Loop
        Return data.ToArray()
    End Function

    Private Shared Function ReadDateTime(r As BinaryReader, length As Integer) As DateTime
        If length = 4 Then Return New DateTime(1900, 1, 1).AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
        Dim days = r.ReadInt32()
        Dim ticks = r.ReadUInt32()
        Return New DateTime(1900, 1, 1).AddDays(days).AddMilliseconds(Math.Round(ticks * 10.0 / 3.0))
    End Function

    Private Shared Function FormatDate(value As DateTime) As String
        Return value.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
    End Function
End Class

''' <summary>Builds a reply token stream.</summary>
Friend Class TokenWriter
    Public Const DoneMore As Integer = &H1, DoneError As Integer = &H2, DoneCount As Integer = &H10
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly SqlEpoch As New DateTime(1900, 1, 1)
    Private Shared ReadOnly DateFormats As String() = {
        "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd",
        "yyyy-MM-ddTHH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss", "yyyyMMdd",
        "M/d/yyyy h:mm:ss tt", "M/d/yyyy h:mm tt", "M/d/yyyy H:mm:ss", "M/d/yyyy H:mm", "M/d/yyyy"}
    Private ReadOnly _buffer As New MemoryStream()
    Private ReadOnly _w As New BinaryWriter(_buffer, Encoding.Unicode)

    Public Function ToArray() As Byte()
        Return _buffer.ToArray()
    End Function

    Public Sub Append(other As TokenWriter)
        Dim bytes = other.ToArray()
        _w.Write(bytes)
    End Sub

    Public Shared Function BVarchar(text As String) As Byte()
        Dim result(text.Length * 2) As Byte
        result(0) = CByte(text.Length)
        Encoding.Unicode.GetBytes(text, 0, text.Length, result, 1)
        Return result
    End Function

    ''' <summary>A token with a 2-byte length before its body.</summary>
    Public Sub Token(type As Byte, body As Byte())
        _w.Write(type)
        _w.Write(CUShort(body.Length))
        _w.Write(body)
    End Sub

    Public Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        Token(&HE3, New Byte() {type}.Concat(newValue).Concat(oldValue).ToArray())
    End Sub

    Public Sub Done(status As Integer, command As Integer, count As Long)
        _w.Write(CByte(&HFD))
        _w.Write(CUShort(status))
        _w.Write(CUShort(command))
        _w.Write(count)
    End Sub

    Public Sub ErrorToken(message As String)
        Dim body As New MemoryStream()
        Dim b As New BinaryWriter(body, Encoding.Unicode)
        If message.Length > 4000 Then message = message.Substring(0, 4000)
        b.Write(50000)
        b.Write(CByte(1))
        b.Write(CByte(16))
        b.Write(CUShort(message.Length))
        b.Write(Encoding.Unicode.GetBytes(message))
        b.Write(BVarchar("SqlServerStandIn"))
        b.Write(CByte(0))
        b.Write(1)
        b.Flush()
        Token(&HAA, body.ToArray())
    End Sub

    Public Sub ColMetadata(columns As List(Of ColumnInfo))
        _w.Write(CByte(&H81))
        _w.Write(CUShort(columns.Count))
        For Each c In columns
            _w.Write(0)           ' user type
            _w.Write(CUShort(1))  ' flags: nullable
            Select Case c.Kind
                Case ColumnKind.Int16 : _w.Write(New Byte() {&H26, 2})
                Case ColumnKind.Int32 : _w.Write(New Byte() {&H26, 4})
                Case ColumnKind.Int64 : _w.Write(New Byte() {&H26, 8})
                Case ColumnKind.Bit : _w.Write(New Byte() {&H68, 1})
                Case ColumnKind.DateTime : _w.Write(New Byte() {&H6F, 8})
                Case ColumnKind.Decimal : _w.Write(New Byte() {&H6A, 17, c.Precision, c.Scale})
                ' Every column that is not an integer, bit, datetime or decimal is described as
                ' nvarchar(max), whatever its declared type. SQL Server reports each column's own
                ' type and length.
                Case Else
                    _w.Write(CByte(&HE7))
                    _w.Write(CUShort(&HFFFF))
                    _w.Write(Collation)
            End Select
            _w.Write(BVarchar(If(c.Name, "")))
        Next
    End Sub

    Public Sub Row(columns As List(Of ColumnInfo), values As Object())
        _w.Write(CByte(&HD1))
        For i = 0 To columns.Count - 1
            Try
                WriteValue(columns(i), values(i))
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                Throw New InvalidCastException("Column '" & columns(i).Name & "': cannot convert '" & Convert.ToString(values(i), CultureInfo.InvariantCulture) & "' to " & columns(i).Kind.ToString() & ".", ex)
            End Try
        Next
    End Sub

    Private Sub WriteValue(c As ColumnInfo, value As Object)
        Dim isNull = value Is Nothing OrElse TypeOf value Is DBNull
        Select Case c.Kind
            Case ColumnKind.Int16, ColumnKind.Int32, ColumnKind.Int64
                If isNull Then _w.Write(CByte(0)) : Return
                Dim n = ToInt64(value)
                Select Case c.Kind
                    Case ColumnKind.Int16 : _w.Write(CByte(2)) : _w.Write(CShort(n))
                    Case ColumnKind.Int32 : _w.Write(CByte(4)) : _w.Write(CInt(n))
                    Case Else : _w.Write(CByte(8)) : _w.Write(n)
                End Select
            Case ColumnKind.Bit
                If isNull Then _w.Write(CByte(0)) : Return
                _w.Write(CByte(1))
                _w.Write(If(ToBoolean(value), CByte(1), CByte(0)))
            Case ColumnKind.DateTime
                Dim d As DateTime
                ' Text that does not parse as a date, or that falls before 1753, reads as NULL
                ' here. SQL Server raises a conversion error instead.
                If isNull OrElse Not TryToDateTime(value, d) Then _w.Write(CByte(0)) : Return
                Dim days = (d.Date - SqlEpoch).Days
                Dim ticks = CLng(Math.Round(d.TimeOfDay.Ticks / 10000.0 * 0.3))
                If ticks >= 25920000 Then days += 1 : ticks = 0
                _w.Write(CByte(8))
                _w.Write(days)
                _w.Write(CUInt(ticks))
            Case ColumnKind.Decimal
                If isNull Then _w.Write(CByte(0)) : Return
                Dim d = ToDecimal(value, c.Scale)
                Dim scaled = Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, c.Scale)))
                Dim bits = Decimal.GetBits(scaled)
                _w.Write(CByte(17))
                _w.Write(If(d < 0, CByte(0), CByte(1)))
                _w.Write(bits(0)) : _w.Write(bits(1)) : _w.Write(bits(2)) : _w.Write(0)
            Case Else
                If isNull Then _w.Write(&HFFFFFFFFFFFFFFFFUL) : Return
                Dim text = If(TypeOf value Is Double, CDbl(value).ToString("R", CultureInfo.InvariantCulture),
                              If(TypeOf value Is Byte(), Convert.ToBase64String(CType(value, Byte())), Convert.ToString(value, CultureInfo.InvariantCulture)))
                Dim bytes = Encoding.Unicode.GetBytes(text)
                _w.Write(CULng(bytes.Length))
                If bytes.Length > 0 Then _w.Write(bytes.Length) : _w.Write(bytes)
                _w.Write(0)
        End Select
    End Sub

    Private Shared Function ToInt64(value As Object) As Long
        If TypeOf value Is Long Then Return CLng(value)
        If TypeOf value Is Double Then Return CLng(Math.Truncate(CDbl(value)))
        If TypeOf value Is String Then
            Dim s = CStr(value).Trim()
            If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1
            If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return 0
            Return CLng(Decimal.Truncate(Decimal.Parse(s, NumberStyles.Float, CultureInfo.InvariantCulture)))
        End If
        Return Convert.ToInt64(value, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ToBoolean(value As Object) As Boolean
        If TypeOf value Is String Then
            Dim s = CStr(value).Trim()
            If Boolean.TryParse(s, ToBoolean) Then Return ToBoolean
        End If
        Return ToInt64(value) <> 0
    End Function

    Public Shared Function ToDecimal(value As Object, scale As Integer) As Decimal
        Dim d As Decimal
        If TypeOf value Is String Then
            d = Decimal.Parse(CStr(value).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture)
        Else
            d = Convert.ToDecimal(value, CultureInfo.InvariantCulture)
        End If
        Return Math.Round(d, scale, MidpointRounding.AwayFromZero)
    End Function

    Private Shared Function TryToDateTime(value As Object, ByRef result As DateTime) As Boolean
        If Not TypeOf value Is String Then Return False
        Dim s = CStr(value).Trim()
        If Not DateTime.TryParseExact(s, DateFormats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, result) AndAlso
           Not DateTime.TryParse(s, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, result) Then Return False
        Return result >= New DateTime(1753, 1, 1)
    End Function
End Class
