' Part of the SQL Server stand-in (see Program.vb): the TDS 7.x server side of one client
' connection: PRELOGIN (no encryption), LOGIN7 (any login), SQL batches, RPC calls of
' sp_executesql, and results as COLMETADATA, ROW, DONE and ERROR tokens.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports Npgsql
Imports NpgsqlTypes

Public Class TdsConnection
    Implements IResultSink

    Private ReadOnly _client As TcpClient
    Private ReadOnly _pgConn As String
    Private _stream As NetworkStream
    Private _session As Session
    Private _packetSize As Integer = 4096
    Private _out As New MemoryStream
    Private _inRpc As Boolean
    Private Shared ReadOnly Collation() As Byte = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub New(client As TcpClient, pgConn As String)
        _client = client
        _pgConn = pgConn
    End Sub

    Public Sub Run()
        Try
            _stream = _client.GetStream()
            While True
                Dim type As Byte, msg() As Byte = ReadMessage(type)
                If msg Is Nothing Then Exit While
                Select Case type
                    Case &H12 : PreLogin()
                    Case &H10 : Login(msg)
                    Case &H1 : Batch(msg)
                    Case &H3 : Rpc(msg)
                    Case &H6 : Done(&H20, 0, 0, &HFD) : Flush()
                    Case Else
                        _inRpc = False : [Error]("Unsupported TDS message type " & type) : FinishBatch()
                End Select
            End While
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString)
        Finally
            If _session IsNot Nothing Then _session.Close()
            _client.Close()
        End Try
    End Sub

    ' ---- Packets ----

    Private Function ReadExact(n As Integer) As Byte()
        Dim b(n - 1) As Byte, got As Integer = 0
        While got < n
            Dim k As Integer = _stream.Read(b, got, n - got)
            If k <= 0 Then Return Nothing
            got += k
        End While
        Return b
    End Function

    ''' <summary>Reads packets up to the end of one message.</summary>
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream
        Do
            Dim h() As Byte = ReadExact(8)
            If h Is Nothing Then Return Nothing
            type = h(0)
            Dim len As Integer = h(2) * 256 + h(3)
            Dim body() As Byte = ReadExact(len - 8)
            If body Is Nothing Then Return Nothing
            ms.Write(body, 0, body.Length)
            If (h(1) And 1) = 1 Then Return ms.ToArray()
        Loop
    End Function

    ''' <summary>Sends what was written as type 4 (tabular result) packets.</summary>
    Private Sub Flush()
        Dim data() As Byte = _out.ToArray(), pos As Integer = 0, id As Byte = 1
        _out = New MemoryStream
        Do
            Dim n As Integer = Math.Min(_packetSize - 8, data.Length - pos)
            Dim last As Boolean = pos + n >= data.Length
            Dim pkt(n + 7) As Byte
            pkt(0) = 4 : pkt(1) = If(last, 1, 0) : pkt(2) = CByte((n + 8) >> 8) : pkt(3) = CByte((n + 8) And 255) : pkt(6) = id
            Array.Copy(data, pos, pkt, 8, n)
            _stream.Write(pkt, 0, pkt.Length)
            pos += n : id = CByte((id + 1) And 255)
            If last Then Exit Do
        Loop
    End Sub

    Private Sub W(ParamArray b() As Byte)
        _out.Write(b, 0, b.Length)
    End Sub
    Private Sub W16(v As Integer)
        W(CByte(v And 255), CByte((v >> 8) And 255))
    End Sub
    Private Sub W32(v As Integer)
        W(BitConverter.GetBytes(v))
    End Sub
    Private Sub W64(v As Long)
        W(BitConverter.GetBytes(v))
    End Sub
    Private Sub WBVarChar(s As String)
        W(CByte(s.Length)) : W(Encoding.Unicode.GetBytes(s))
    End Sub
    Private Sub WUSVarChar(s As String)
        W16(s.Length) : W(Encoding.Unicode.GetBytes(s))
    End Sub

    ' ---- Handshake ----

    Private Sub PreLogin()
        ' VERSION, ENCRYPTION (2: not supported), INSTOPT, THREADID, MARS, terminator
        Dim opts()() As Byte = {New Byte() {15, 0, 7, 208, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim offset As Integer = opts.Length * 5 + 1
        For i As Integer = 0 To opts.Length - 1
            W(CByte(i), CByte(offset >> 8), CByte(offset And 255), 0, CByte(opts(i).Length))
            offset += opts(i).Length
        Next
        W(&HFF)
        For Each o() As Byte In opts : W(o) : Next
        Flush()
    End Sub

    Private Sub EnvChange(type As Byte, newValue As String, oldValue As String)
        W(&HE3) : W16(3 + 2 * (newValue.Length + oldValue.Length)) : W(type) : WBVarChar(newValue) : WBVarChar(oldValue)
    End Sub

    Private Sub Login(msg() As Byte)
        Dim version As Integer = BitConverter.ToInt32(msg, 4)
        _packetSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(msg, 8)))
        Dim extension As Boolean = (msg(27) And &H10) <> 0
        _session = New Session(_pgConn)
        ' The database is always reported as master, whatever database the client named in LOGIN7.
        ' SQL Server switches to the requested database or to the login's default one.
        EnvChange(1, "master", "master")
        W(&HE3) : W16(3 + Collation.Length) : W(7, CByte(Collation.Length)) : W(Collation) : W(0)
        EnvChange(4, _packetSize.ToString, _packetSize.ToString)
        ' LOGINACK: interface, TDS version (sent high byte first), program name, program version
        Dim prog As String = "TdsServer"
        W(&HAD) : W16(1 + 4 + 1 + 2 * prog.Length + 4) : W(1)
        W(CByte((version >> 24) And 255), CByte((version >> 16) And 255), CByte((version >> 8) And 255), CByte(version And 255))
        WBVarChar(prog) : W(15, 0, 7, 208)
        If extension Then W(&HAE, &HFF)
        Done(0, 0, 0, &HFD)
        Flush()
    End Sub

    ' ---- Requests ----

    ''' <summary>Skips ALL_HEADERS (TDS 7.2 and later).</summary>
    Private Shared Function HeadersEnd(msg() As Byte) As Integer
        If msg.Length < 4 Then Return 0
        Dim total As Integer = BitConverter.ToInt32(msg, 0)
        Return If(total >= 4 AndAlso total <= msg.Length, total, 0)
    End Function

    Private Sub Batch(msg() As Byte)
        Dim p As Integer = HeadersEnd(msg)
        _inRpc = False
        _session.RunBatch(Encoding.Unicode.GetString(msg, p, msg.Length - p), New List(Of NpgsqlParameter), Me)
        FinishBatch()
    End Sub

    Private Sub FinishBatch()
        If _inRpc Then
            W(&H79) : W32(0)
            Done(_lastStatus And &H2, 0, 0, &HFE)
        ElseIf Not _anyDone Then
            Done(_lastStatus And &H2, 0, 0, &HFD)
        Else
            ' the last DONE must not say that more follows
            Dim b() As Byte = _out.ToArray()
            b(_lastDonePos + 1) = CByte(b(_lastDonePos + 1) And Not 1)
            _out = New MemoryStream : W(b)
        End If
        _anyDone = False : _lastStatus = 0
        Flush()
    End Sub

    Private Sub Rpc(msg() As Byte)
        Dim p As Integer = HeadersEnd(msg)
        Dim nameLen As Integer = BitConverter.ToUInt16(msg, p) : p += 2
        Dim procName As String
        If nameLen = &HFFFF Then
            Dim id As Integer = BitConverter.ToUInt16(msg, p) : p += 2
            procName = If(id = 10, "sp_executesql", "proc " & id)
        Else
            procName = Encoding.Unicode.GetString(msg, p, nameLen * 2) : p += nameLen * 2
        End If
        p += 2 ' option flags
        Dim values As New List(Of KeyValuePair(Of String, Object)), types As New List(Of NpgsqlDbType)
        While p < msg.Length
            Dim n As Integer = msg(p) : p += 1
            Dim name As String = Encoding.Unicode.GetString(msg, p, n * 2) : p += n * 2
            p += 1 ' status flags
            Dim t As NpgsqlDbType
            Dim v As Object = ReadValue(msg, p, t)
            values.Add(New KeyValuePair(Of String, Object)(name, v)) : types.Add(t)
        End While
        _inRpc = True
        ' Only sp_executesql is run, whether called by procedure id 10 or by a name ending in it.
        ' Any other procedure gets an error token, where SQL Server would execute the named stored
        ' procedure.
        If Not procName.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) OrElse values.Count = 0 Then
            [Error]("Only sp_executesql is supported, not " & procName)
        Else
            Dim ps As New List(Of NpgsqlParameter)
            ' The second RPC value, the @params declaration string, is skipped, so parameter types
            ' come only from each value's TYPE_INFO. SQL Server checks the passed parameters
            ' against that declaration.
            For i As Integer = 2 To values.Count - 1
                Dim np As New NpgsqlParameter(values(i).Key.TrimStart("@"c), types(i))
                np.Value = If(values(i).Value, DBNull.Value)
                ps.Add(np)
            Next
            _session.RunBatch(CStr(values(0).Value), ps, Me)
        End If
        FinishBatch()
    End Sub

    ''' <summary>Reads one TYPE_INFO and value of an RPC parameter.</summary>
    Private Shared Function ReadValue(m() As Byte, ByRef p As Integer, ByRef t As NpgsqlDbType) As Object
        Dim type As Byte = m(p) : p += 1
        Select Case type
            Case &H26, &H68, &H6D, &H6F, &H6E, &H24 ' INTN, BITN, FLTN, DATETIMN, MONEYN, GUID
                p += 1
                Dim len As Integer = m(p) : p += 1
                Dim at As Integer = p : p += len
                Select Case type
                    Case &H26 : t = If(len = 8, NpgsqlDbType.Bigint, NpgsqlDbType.Integer)
                    Case &H68 : t = NpgsqlDbType.Boolean
                    Case &H6D, &H6E : t = NpgsqlDbType.Double
                    Case &H6F : t = NpgsqlDbType.Timestamp
                    Case Else : t = NpgsqlDbType.Uuid
                End Select
                If len = 0 Then Return Nothing
                Select Case type
                    Case &H26
                        Select Case len
                            Case 1 : Return CInt(m(at))
                            Case 2 : Return CInt(BitConverter.ToInt16(m, at))
                            Case 4 : Return BitConverter.ToInt32(m, at)
                            Case Else : Return BitConverter.ToInt64(m, at)
                        End Select
                    Case &H68 : Return m(at) <> 0
                    Case &H6D : Return If(len = 4, CDbl(BitConverter.ToSingle(m, at)), BitConverter.ToDouble(m, at))
                    Case &H6E
                        Dim raw As Long = If(len = 4, BitConverter.ToInt32(m, at), (CLng(BitConverter.ToInt32(m, at)) << 32) Or BitConverter.ToUInt32(m, at + 4))
                        Return raw / 10000.0
                    Case &H6F
                        If len = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(m, at)).AddMinutes(BitConverter.ToUInt16(m, at + 2))
                        Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(m, at)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(m, at + 4) * 10.0 / 3.0))
                    Case Else
                        Dim g(15) As Byte : Array.Copy(m, at, g, 0, 16) : Return New Guid(g)
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                p += 1
                Dim scale As Integer = m(p + 1) : p += 2
                Dim len As Integer = m(p) : p += 1
                t = NpgsqlDbType.Numeric
                If len = 0 Then Return Nothing
                Dim mag As Decimal = 0, f As Decimal = 1
                For i As Integer = 1 To len - 1
                    mag += m(p + i) * f : f *= 256
                Next
                Dim sign As Boolean = m(p) = 1
                p += len
                mag /= CDec(Math.Pow(10, scale))
                Return If(sign, mag, -mag)
            Case &H28, &H29, &H2A, &H2B ' DATE, TIME, DATETIME2, DATETIMEOFFSET
                Dim scale As Integer = 7
                If type <> &H28 Then scale = m(p) : p += 1
                Dim len As Integer = m(p) : p += 1
                Dim at As Integer = p : p += len
                t = If(type = &H29, NpgsqlDbType.Time, If(type = &H28, NpgsqlDbType.Date, NpgsqlDbType.Timestamp))
                If len = 0 Then Return Nothing
                Dim timeLen As Integer = If(type = &H28, 0, If(scale <= 2, 3, If(scale <= 4, 4, 5)))
                Dim ticks As Long = 0
                For i As Integer = timeLen - 1 To 0 Step -1
                    ticks = ticks * 256 + m(at + i)
                Next
                ticks *= CLng(Math.Pow(10, 7 - scale))
                If type = &H29 Then Return New TimeSpan(ticks)
                Dim days As Integer = m(at + timeLen) Or (CInt(m(at + timeLen + 1)) << 8) Or (CInt(m(at + timeLen + 2)) << 16)
                Return New Date(1, 1, 1).AddDays(days).AddTicks(ticks)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD ' NVARCHAR, NCHAR, VARCHAR, CHAR, VARBINARY, BINARY
                Dim maxLen As Integer = BitConverter.ToUInt16(m, p) : p += 2
                Dim isText As Boolean = type <> &HA5 AndAlso type <> &HAD
                If isText Then p += 5
                t = If(isText, NpgsqlDbType.Unknown, NpgsqlDbType.Bytea)
                Dim data() As Byte
                If maxLen = &HFFFF Then
                    Dim total As ULong = BitConverter.ToUInt64(m, p) : p += 8
                    If total = ULong.MaxValue Then Return Nothing
                    Dim ms As New MemoryStream
                    Do
                        Dim chunk As Integer = BitConverter.ToInt32(m, p) : p += 4
                        If chunk = 0 Then Exit Do
                        ms.Write(m, p, chunk) : p += chunk
                    Loop
                    data = ms.ToArray()
                Else
                    Dim len As Integer = BitConverter.ToUInt16(m, p) : p += 2
                    If len = &HFFFF Then Return Nothing
                    data = New Byte(len - 1) {} : Array.Copy(m, p, data, 0, len) : p += len
                End If
                If Not isText Then Return data
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(data), Encoding.Latin1.GetString(data))
        End Select
        Throw New NotSupportedException("TDS parameter type 0x" & type.ToString("X2"))
    End Function

    ' ---- Results ----

    Private _types As New List(Of Type)
    Private _anyDone As Boolean
    Private _lastDonePos As Integer
    Private _lastStatus As Integer

    Private Sub Done(status As Integer, curCmd As Integer, count As Long, token As Byte)
        _lastDonePos = CInt(_out.Length)
        W(token) : W16(status) : W16(curCmd) : W64(count)
    End Sub

    Public Sub Columns(names As List(Of String), types As List(Of Type)) Implements IResultSink.Columns
        _types = types
        W(&H81) : W16(names.Count)
        For i As Integer = 0 To names.Count - 1
            W32(0) : W16(1)
            Dim t As Type = types(i)
            If t Is GetType(Integer) Then
                W(&H26, 4)
            ElseIf t Is GetType(Short) Then
                W(&H26, 2)
            ElseIf t Is GetType(Long) Then
                W(&H26, 8)
            ElseIf t Is GetType(Boolean) Then
                W(&H68, 1)
            ElseIf t Is GetType(Double) OrElse t Is GetType(Single) OrElse t Is GetType(Decimal) Then
                W(&H6D, 8)
            ElseIf t Is GetType(Date) OrElse t Is GetType(DateOnly) Then
                ' Date and DateOnly columns both go out as 8-byte DATETIME. SQL Server would
                ' describe a date-only column as DATE.
                W(&H6F, 8)
            Else
                W(&HE7, &HFF, &HFF) : W(Collation)
            End If
            WBVarChar(names(i))
        Next
    End Sub

    Public Sub Row(values() As Object) Implements IResultSink.Row
        W(&HD1)
        For i As Integer = 0 To values.Length - 1
            Dim v As Object = values(i), t As Type = _types(i), isNull As Boolean = v Is Nothing OrElse IsDBNull(v)
            If t Is GetType(Integer) OrElse t Is GetType(Short) OrElse t Is GetType(Long) Then
                Dim n As Integer = If(t Is GetType(Integer), 4, If(t Is GetType(Short), 2, 8))
                If isNull Then W(0) Else W(CByte(n)) : W(BitConverter.GetBytes(CLng(v)), 0, n)
            ElseIf t Is GetType(Boolean) Then
                If isNull Then W(0) Else W(1, If(CBool(v), 1, 0))
            ElseIf t Is GetType(Double) OrElse t Is GetType(Single) OrElse t Is GetType(Decimal) Then
                If isNull Then W(0) Else W(8) : W64(BitConverter.DoubleToInt64Bits(Convert.ToDouble(v)))
            ElseIf t Is GetType(Date) OrElse t Is GetType(DateOnly) Then
                If isNull Then
                    W(0)
                Else
                    Dim d As Date = If(TypeOf v Is DateOnly, CType(v, DateOnly).ToDateTime(TimeOnly.MinValue), CDate(v))
                    W(8) : W32(CInt((d.Date - New Date(1900, 1, 1)).TotalDays)) : W32(CInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                End If
            ElseIf isNull Then
                W64(-1)
            Else
                Dim b() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                W64(b.Length)
                If b.Length > 0 Then W32(b.Length) : W(b)
                W32(0)
            End If
        Next
    End Sub

    Private Sub W(b() As Byte, offset As Integer, count As Integer)
        _out.Write(b, offset, count)
    End Sub

    Public Sub DoneStatement(rowCount As Long, isSelect As Boolean, curCmd As Integer) Implements IResultSink.Done
        _anyDone = True
        Done(&H1 Or &H10, curCmd, rowCount, If(_inRpc, &HFF, &HFD))
    End Sub

    Public Sub [Error](message As String) Implements IResultSink.Error
        Dim server As String = "TdsServer"
        W(&HAA) : W16(4 + 1 + 1 + 2 + 2 * message.Length + 1 + 2 * server.Length + 1 + 4)
        W32(50000) : W(1, 16) : WUSVarChar(message) : WBVarChar(server) : W(0) : W32(1)
        _lastStatus = _lastStatus Or &H2
        _anyDone = True
        Done(&H1 Or &H2, 0, 0, If(_inRpc, &HFF, &HFD))
    End Sub
End Class
