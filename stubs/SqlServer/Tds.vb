' A stand-in for SQL Server for this project's runs and tests.
' This file: the TDS 7.4 side - packets, PRELOGIN, LOGIN7, SQL batches, RPC calls,
' ATTENTION, and the tokens sent back (COLMETADATA, ROW, DONE, INFO, ERROR, ENVCHANGE, LOGINACK).
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Public Class ColInfo
    Public Name As String
    ''' <summary>int, bigint, smallint, tinyint, bit, datetime, date, time, decimal, money, float, varchar, nvarchar, varbinary</summary>
    Public SqlType As String
    ''' <summary>Characters (bytes for varbinary); -1 means (max).</summary>
    Public Length As Integer = 4000
    Public Precision As Byte = 18
    Public Scale As Byte = 2
End Class

Public Class ResultSet
    Public Columns As New List(Of ColInfo)
    Public Rows As New List(Of Object())
End Class

''' <summary>A T-SQL error that reaches the client as an ERROR token (and a SqlException).</summary>
Public Class TsqlException
    Inherits Exception
    Public Number As Integer, Severity As Byte, State As Byte
    Public Sub New(number As Integer, severity As Byte, msg As String, Optional state As Byte = 1)
        MyBase.New(msg)
        Me.Number = number : Me.Severity = severity : Me.State = state
    End Sub
End Class

Public Class CancelledException
    Inherits Exception
End Class

Public Class TdsSession
    Private ReadOnly _client As TcpClient
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _engine As Engine
    Private _packetSize As Integer = 4096
    Private ReadOnly _out As New MemoryStream()
    Private _pendingDone As Byte() = Nothing
    Private _attention As Boolean
    Private _inProc As Boolean
    Public ReadOnly Sess As New SessionState()
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly Latin1 As Encoding = GetLatin1()
    Private Const ServerName As String = "CS5EXPRESS"

    Private Shared Function GetLatin1() As Encoding
        Try
            Return Encoding.GetEncoding(1252)
        Catch
            Return Encoding.GetEncoding("iso-8859-1")
        End Try
    End Function

    Public Sub New(client As TcpClient, engine As Engine)
        _client = client
        _client.NoDelay = True
        _stream = client.GetStream()
        _engine = engine
        Sess.PeerPort = CType(client.Client.RemoteEndPoint, Net.IPEndPoint).Port
    End Sub

    Public Sub Run()
        Try
            Do
                Dim status As Byte
                Dim type As Integer = 0
                Dim payload = ReadMessage(type, status)
                If payload Is Nothing Then Exit Do
                If (status And &H18) <> 0 AndAlso Sess.LoginDatabase IsNot Nothing Then
                    ' RESETCONNECTION: a pooled connection is reused; back to the login database.
                    _engine.ResetSession(Sess)
                End If
                _attention = False
                Select Case type
                    Case &H12 : HandlePrelogin(payload)
                    Case &H10 : HandleLogin(payload)
                    Case &H1 : HandleBatch(payload)
                    Case &H3 : HandleRpc(payload)
                    Case &H6
                        WriteDone(&HFD, &H20, 0, 0)
                        SendOut(True)
                    ' A transaction manager request gets a bare DONE, so no transaction is begun,
                    ' committed or rolled back and no transaction ENVCHANGE is sent. SQL Server
                    ' acts on it, and SqlClient uses this request for BeginTransaction, Commit and
                    ' Rollback.
                    Case &HE ' transaction manager request: acknowledge
                        WriteDone(&HFD, 0, 0, 0)
                        SendOut(True)
                    Case Else
                        Program.Log("unknown packet type " & type)
                        Exit Do
                End Select
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            Program.Log("session error: " & ex.ToString())
        Finally
            _engine.CloseSession(Sess)
            Try : _client.Close() : Catch : End Try
        End Try
    End Sub

#Region "Packets"
    Private Function ReadExact(buf As Byte(), offset As Integer, count As Integer) As Boolean
        While count > 0
            Dim n = _stream.Read(buf, offset, count)
            If n <= 0 Then Return False
            offset += n : count -= n
        End While
        Return True
    End Function

    Private Function ReadMessage(ByRef type As Integer, ByRef status As Byte) As Byte()
        Dim ms As New MemoryStream()
        Dim hdr(7) As Byte
        Dim first = True
        Do
            If Not ReadExact(hdr, 0, 8) Then Return Nothing
            If first Then type = hdr(0) : status = hdr(1) : first = False
            Dim len = (CInt(hdr(2)) << 8) Or hdr(3)
            Dim body(len - 9) As Byte
            If len > 8 AndAlso Not ReadExact(body, 0, len - 8) Then Return Nothing
            ms.Write(body, 0, len - 8)
            If (hdr(1) And 1) <> 0 Then Exit Do
        Loop
        Return ms.ToArray()
    End Function

    ''' <summary>Sends the buffered tokens; final marks the end of the response message.</summary>
    Private Sub SendOut(final As Boolean)
        If final AndAlso _pendingDone IsNot Nothing Then
            _out.Write(_pendingDone, 0, _pendingDone.Length) : _pendingDone = Nothing
        End If
        Dim data = _out.ToArray()
        _out.SetLength(0)
        Dim max = _packetSize - 8
        Dim pos = 0
        Do
            Dim n = Math.Min(max, data.Length - pos)
            Dim last = (pos + n >= data.Length)
            Dim pkt(n + 7) As Byte
            pkt(0) = 4
            pkt(1) = CByte(If(last AndAlso final, 1, 0))
            pkt(2) = CByte((n + 8) >> 8) : pkt(3) = CByte((n + 8) And &HFF)
            pkt(4) = 0 : pkt(5) = 51 : pkt(6) = 1 : pkt(7) = 0
            Buffer.BlockCopy(data, pos, pkt, 8, n)
            If n > 0 OrElse final Then _stream.Write(pkt, 0, pkt.Length)
            pos += n
            If last Then Exit Do
        Loop
        _stream.Flush()
    End Sub

    ''' <summary>True when the client sent ATTENTION (cancel) while a request runs.</summary>
    Public Function Cancelled() As Boolean
        If _attention Then Return True
        Try
            If _client.Client.Available >= 8 Then
                Dim hdr(7) As Byte
                If ReadExact(hdr, 0, 8) Then
                    Dim len = (CInt(hdr(2)) << 8) Or hdr(3)
                    If len > 8 Then
                        Dim body(len - 9) As Byte
                        ReadExact(body, 0, len - 8)
                    End If
                    If hdr(0) = 6 Then _attention = True
                End If
            End If
        Catch
        End Try
        Return _attention
    End Function
#End Region

#Region "Token writing"
    Private Sub W(b As Byte)
        _out.WriteByte(b)
    End Sub
    Private Sub W(b As Byte())
        _out.Write(b, 0, b.Length)
    End Sub
    Private Sub W16(v As Integer)
        W(CByte(v And &HFF)) : W(CByte((v >> 8) And &HFF))
    End Sub
    Private Sub W32(v As Integer)
        W(BitConverter.GetBytes(v))
    End Sub
    Private Sub W64(v As Long)
        W(BitConverter.GetBytes(v))
    End Sub
    Private Sub BVarchar(s As String)
        s = If(s, "")
        W(CByte(s.Length)) : W(Encoding.Unicode.GetBytes(s))
    End Sub
    Private Sub UsVarchar(s As String)
        s = If(s, "")
        W16(s.Length) : W(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Sub FlushPendingDone()
        If _pendingDone IsNot Nothing Then
            _pendingDone(1) = CByte(_pendingDone(1) Or 1) ' DONE_MORE
            W(_pendingDone) : _pendingDone = Nothing
        End If
    End Sub

    Private Function DoneBytes(token As Byte, status As Integer, curCmd As Integer, count As Long) As Byte()
        Dim b(12) As Byte
        b(0) = token
        b(1) = CByte(status And &HFF) : b(2) = CByte(status >> 8)
        b(3) = CByte(curCmd And &HFF) : b(4) = CByte(curCmd >> 8)
        Buffer.BlockCopy(BitConverter.GetBytes(count), 0, b, 5, 8)
        Return b
    End Function

    Private Sub WriteDone(token As Byte, status As Integer, curCmd As Integer, count As Long)
        FlushPendingDone()
        W(DoneBytes(token, status, curCmd, count))
    End Sub

    Public Sub StatementDone(curCmd As Integer, count As Long, hasCount As Boolean)
        FlushPendingDone()
        _pendingDone = DoneBytes(If(_inProc, CByte(&HFF), CByte(&HFD)), If(hasCount AndAlso Not Sess.NoCount, &H10, 0), curCmd, count)
    End Sub

    Public Sub SendInfo(number As Integer, cls As Byte, msg As String)
        FlushPendingDone()
        WriteMessageToken(&HAB, number, 1, cls, msg)
    End Sub

    Private Sub WriteMessageToken(token As Byte, number As Integer, state As Byte, cls As Byte, msg As String)
        Dim saved = _out.ToArray() : _out.SetLength(0)
        W32(number) : W(state) : W(cls) : UsVarchar(msg) : BVarchar(ServerName) : BVarchar("") : W32(1)
        Dim tok = _out.ToArray()
        _out.SetLength(0) : W(saved)
        W(token) : W16(tok.Length) : W(tok)
    End Sub

    Public Sub SendEnvDatabase(newDb As String, oldDb As String)
        FlushPendingDone()
        WriteEnvChange(1, newDb, oldDb)
        WriteMessageToken(&HAB, 5701, 2, 0, "Changed database context to '" & newDb & "'.")
    End Sub

    Private Sub WriteEnvChange(type As Byte, newV As String, oldV As String)
        Dim len = 1 + 1 + newV.Length * 2 + 1 + oldV.Length * 2
        W(&HE3) : W16(len) : W(type) : BVarchar(newV) : BVarchar(oldV)
    End Sub

    Public Sub Flush()
        SendOut(False)
    End Sub

    Public Sub SendResultSet(rs As ResultSet)
        FlushPendingDone()
        W(&H81) : W16(rs.Columns.Count)
        For Each c In rs.Columns
            ' Every column is flagged nullable with user type 0, unlike SQL Server, which reports
            ' each column's real nullability.
            W32(0) : W16(&H9) ' nullable, updateable-unknown
            WriteTypeInfo(c)
            BVarchar(c.Name)
        Next
        For Each row In rs.Rows
            W(&HD1)
            For i = 0 To rs.Columns.Count - 1
                WriteValue(rs.Columns(i), row(i))
            Next
        Next
    End Sub

    Private Sub WriteTypeInfo(c As ColInfo)
        Select Case c.SqlType
            Case "int" : W(&H26) : W(4)
            Case "bigint" : W(&H26) : W(8)
            Case "smallint" : W(&H26) : W(2)
            Case "tinyint" : W(&H26) : W(1)
            Case "bit" : W(&H68) : W(1)
            Case "float" : W(&H6D) : W(8)
            Case "money" : W(&H6E) : W(8)
            Case "datetime" : W(&H6F) : W(8)
            Case "date" : W(&H28)
            Case "time" : W(&H29) : W(7)
            Case "decimal" : W(&H6A) : W(17) : W(c.Precision) : W(c.Scale)
            Case "varchar" : W(&HA7) : W16(If(c.Length < 0 OrElse c.Length > 8000, &HFFFF, Math.Max(1, c.Length))) : W(Collation)
            Case "varbinary" : W(&HA5) : W16(If(c.Length < 0 OrElse c.Length > 8000, &HFFFF, Math.Max(1, c.Length)))
            Case Else : W(&HE7) : W16(If(c.Length < 0 OrElse c.Length > 4000, &HFFFF, Math.Max(1, c.Length) * 2)) : W(Collation)
        End Select
    End Sub

    Private Sub WriteValue(c As ColInfo, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case c.SqlType
            Case "int", "bigint", "smallint", "tinyint"
                If isNull Then W(0) : Return
                Dim l = Convert.ToInt64(v)
                Select Case c.SqlType
                    Case "int" : W(4) : W32(CInt(l))
                    Case "bigint" : W(8) : W64(l)
                    Case "smallint" : W(2) : W16(CInt(l))
                    Case Else : W(1) : W(CByte(l And &HFF))
                End Select
            Case "bit"
                If isNull Then W(0) : Return
                W(1) : W(CByte(If(Convert.ToBoolean(v), 1, 0)))
            Case "float"
                If isNull Then W(0) : Return
                W(8) : W(BitConverter.GetBytes(Convert.ToDouble(v)))
            Case "money"
                If isNull Then W(0) : Return
                Dim m = CLng(Decimal.Round(Convert.ToDecimal(v) * 10000D))
                W(8) : W32(CInt(m >> 32)) : W32(CInt(m And &HFFFFFFFFL))
            Case "datetime"
                If isNull Then W(0) : Return
                Dim d = CDate(v)
                Dim days = CInt((d.Date - New DateTime(1900, 1, 1)).TotalDays)
                Dim ticks = CLng(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
                If ticks >= 25920000L Then ticks = 25919999L
                W(8) : W32(days) : W32(CInt(ticks))
            Case "date"
                If isNull Then W(0) : Return
                Dim days = CInt((CDate(v).Date - DateTime.MinValue).TotalDays)
                W(3) : W(CByte(days And &HFF)) : W(CByte((days >> 8) And &HFF)) : W(CByte((days >> 16) And &HFF))
            Case "time"
                If isNull Then W(0) : Return
                Dim ts As TimeSpan = If(TypeOf v Is TimeSpan, CType(v, TimeSpan), CDate(v).TimeOfDay)
                Dim b = BitConverter.GetBytes(ts.Ticks)
                W(5) : _out.Write(b, 0, 5)
            Case "decimal"
                If isNull Then W(0) : Return
                Dim d = Decimal.Round(Convert.ToDecimal(v), c.Scale)
                Dim neg = d < 0
                Dim scaled = Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, c.Scale)))
                Dim bits = Decimal.GetBits(scaled)
                W(17) : W(CByte(If(neg, 0, 1))) : W32(bits(0)) : W32(bits(1)) : W32(bits(2)) : W32(0)
            Case "varbinary"
                If isNull Then
                    If c.Length < 0 OrElse c.Length > 8000 Then W64(-1L) Else W16(&HFFFF)
                    Return
                End If
                WriteBytesValue(c, CType(v, Byte()), 8000)
            Case Else
                Dim isVar = (c.SqlType = "varchar")
                If isNull Then
                    If c.Length < 0 OrElse c.Length > If(isVar, 8000, 4000) Then W64(-1L) Else W16(&HFFFF)
                    Return
                End If
                Dim s = ValueToString(v)
                WriteBytesValue(c, If(isVar, Latin1.GetBytes(s), Encoding.Unicode.GetBytes(s)), If(isVar, 8000, 4000))
        End Select
    End Sub

    Private Sub WriteBytesValue(c As ColInfo, b As Byte(), limit As Integer)
        If c.Length < 0 OrElse c.Length > limit Then
            W64(b.Length)
            If b.Length > 0 Then W32(b.Length) : W(b)
            W32(0)
        Else
            W16(b.Length) : W(b)
        End If
    End Sub

    Public Shared Function ValueToString(v As Object) As String
        If TypeOf v Is DateTime Then Return CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff")
        If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", Globalization.CultureInfo.InvariantCulture)
        Return Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Sub SendError(ex As TsqlException)
        FlushPendingDone()
        WriteMessageToken(&HAA, ex.Number, ex.State, ex.Severity, ex.Message)
    End Sub
#End Region

#Region "PRELOGIN / LOGIN7"
    Private Sub HandlePrelogin(p As Byte())
        ' VERSION, ENCRYPTION = NOT_SUP, INSTOPT, THREADID, MARS, terminator
        Dim opts As New List(Of KeyValuePair(Of Byte, Byte()))
        opts.Add(New KeyValuePair(Of Byte, Byte())(0, New Byte() {15, 0, 7, &HD0, 0, 0}))
        ' Encryption is answered as not supported, so no TLS handshake ever happens, even for
        ' login. SQL Server encrypts at least the login packet, and clients that demand encryption
        ' cannot connect here.
        opts.Add(New KeyValuePair(Of Byte, Byte())(1, New Byte() {2}))
        opts.Add(New KeyValuePair(Of Byte, Byte())(2, New Byte() {0}))
        opts.Add(New KeyValuePair(Of Byte, Byte())(3, New Byte() {}))
        opts.Add(New KeyValuePair(Of Byte, Byte())(4, New Byte() {0}))
        Dim offset = opts.Count * 5 + 1
        For Each o In opts
            W(o.Key) : W(CByte(offset >> 8)) : W(CByte(offset And &HFF)) : W(CByte(o.Value.Length >> 8)) : W(CByte(o.Value.Length And &HFF))
            offset += o.Value.Length
        Next
        W(&HFF)
        For Each o In opts : W(o.Value) : Next
        SendOut(True)
    End Sub

    Private Shared Function LoginString(p As Byte(), pos As Integer) As String
        Dim ib = BitConverter.ToUInt16(p, pos), cch = BitConverter.ToUInt16(p, pos + 2)
        If cch = 0 OrElse ib + cch * 2 > p.Length Then Return ""
        Return Encoding.Unicode.GetString(p, ib, cch * 2)
    End Function

    Private Sub HandleLogin(p As Byte())
        Dim requested = BitConverter.ToInt32(p, 8)
        Dim db = LoginString(p, 68)
        Dim user = LoginString(p, 40)
        Dim app = LoginString(p, 48)
        If db = "" Then db = "master"
        Program.Log("login user=" & user & " app=" & app & " db=" & db)
        ' Any user and password are accepted as long as the database opens. SQL Server
        ' authenticates the login and rejects bad credentials with error 18456.
        Try
            _engine.OpenSession(Sess, db)
        Catch ex As TsqlException
            SendError(New TsqlException(4060, 11, "Cannot open database """ & db & """ requested by the login. The login failed."))
            WriteMessageToken(&HAA, 18456, 1, 14, "Login failed for user '" & user & "'.")
            WriteDone(&HFD, 2, 0, 0)
            SendOut(True)
            Return
        End Try
        WriteEnvChange(1, Sess.Database, "master")
        WriteMessageToken(&HAB, 5701, 2, 0, "Changed database context to '" & Sess.Database & "'.")
        ' collation
        W(&HE3) : W16(1 + 1 + 5 + 1) : W(7) : W(5) : W(Collation) : W(0)
        WriteEnvChange(2, "us_english", "")
        WriteMessageToken(&HAB, 5703, 1, 0, "Changed language setting to us_english.")
        ' LOGINACK
        Dim prog = "Microsoft SQL Server"
        Dim ackLen = 1 + 4 + 1 + prog.Length * 2 + 4
        W(&HAD) : W16(ackLen) : W(1) : W(New Byte() {&H74, 0, 0, 4}) : BVarchar(prog) : W(New Byte() {15, 0, 7, &HD0})
        Dim newSize = If(requested >= 512 AndAlso requested <= 32767, requested, 4096)
        WriteEnvChange(4, newSize.ToString(), _packetSize.ToString())
        WriteDone(&HFD, 0, 0, 0)
        SendOut(True)
        _packetSize = newSize
    End Sub
#End Region

#Region "Batches and RPC"
    Private Shared Function SkipAllHeaders(p As Byte()) As Integer
        If p.Length >= 4 Then
            Dim total = BitConverter.ToInt32(p, 0)
            If total >= 4 AndAlso total <= p.Length AndAlso total < 1024 Then Return total
        End If
        Return 0
    End Function

    Private Sub HandleBatch(p As Byte())
        Dim pos = SkipAllHeaders(p)
        Dim sql = Encoding.Unicode.GetString(p, pos, p.Length - pos)
        _inProc = False
        RunGuarded(Sub() _engine.ExecuteBatch(Sess, sql, New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase), Me), False)
    End Sub

    Private Sub RunGuarded(action As Action, isRpc As Boolean)
        Dim failed = False
        Try
            action()
        Catch ex As CancelledException
            _out.SetLength(0) : _pendingDone = Nothing
            WriteDone(&HFD, &H20, 0, 0)
            SendOut(True)
            Return
        Catch ex As TsqlException
            SendError(ex) : failed = True
        Catch ex As Exception
            Program.Log("error: " & ex.ToString())
            SendError(New TsqlException(50000, 16, ex.Message)) : failed = True
        End Try
        If Cancelled() Then
            _out.SetLength(0) : _pendingDone = Nothing
            WriteDone(&HFD, &H20, 0, 0)
            SendOut(True)
            Return
        End If
        If isRpc Then
            FlushPendingDone()
            W(&H79) : W32(If(failed, -6, 0))
            WriteDone(&HFE, If(failed, 2, 0), &HE0, 0)
        ElseIf failed Then
            WriteDone(&HFD, 2, 0, 0)
        ElseIf _pendingDone Is Nothing Then
            WriteDone(&HFD, 0, 0, 0)
        Else
            _pendingDone(1) = CByte(_pendingDone(1) And &HFE)
        End If
        SendOut(True)
    End Sub

    Private Sub HandleRpc(p As Byte())
        Dim r As New TdsReader(p, SkipAllHeaders(p))
        Dim nameLen = r.U16()
        Dim procName As String
        If nameLen = &HFFFF Then
            Dim id = r.U16()
            procName = Select1(id)
        Else
            procName = r.Str(nameLen)
        End If
        r.U16() ' option flags
        Dim prms As New List(Of KeyValuePair(Of String, Object))
        While Not r.Eof
            Dim peek = r.PeekByte()
            If peek = &H80 OrElse peek = &HFF Then Exit While ' further RPCs in the batch are not used by the program
            Dim pname = r.Str(r.Byte1())
            r.Byte1() ' status flags
            Dim value = r.ReadTypedValue()
            If pname <> "" AndAlso Not pname.StartsWith("@") Then pname = "@" & pname
            prms.Add(New KeyValuePair(Of String, Object)(pname, value))
        End While
        _inProc = True
        If procName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            Dim sql = If(prms.Count > 0, Convert.ToString(prms(0).Value), "")
            Dim d As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i = 2 To prms.Count - 1 : d(prms(i).Key) = prms(i).Value : Next
            RunGuarded(Sub() _engine.ExecuteBatch(Sess, sql, d, Me), True)
        Else
            RunGuarded(Sub() _engine.ExecuteProcedure(Sess, procName, prms, Me), True)
        End If
    End Sub

    ''' <summary>
    ''' Only ids 10 and 13 get real names; any other id yields a made-up name that no procedure
    ''' matches. In TDS, ids 1 to 15 each stand for a system procedure such as sp_cursoropen,
    ''' sp_prepare or sp_unprepare.
    ''' </summary>
    Private Shared Function Select1(id As Integer) As String
        Select Case id
            Case 10 : Return "sp_executesql"
            Case 13 : Return "sp_prepexec"
            Case Else : Return "sp_procid_" & id
        End Select
    End Function
#End Region

End Class

''' <summary>Reads the parts of an RPC request payload, including typed parameter values.</summary>
Public Class TdsReader
    Private ReadOnly _b As Byte()
    Private _p As Integer
    Private Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(1252)
    Public Sub New(b As Byte(), pos As Integer)
        _b = b : _p = pos
    End Sub
    Public ReadOnly Property Eof As Boolean
        Get
            Return _p >= _b.Length
        End Get
    End Property
    Public Function PeekByte() As Byte
        Return _b(_p)
    End Function
    Public Function Byte1() As Byte
        _p += 1 : Return _b(_p - 1)
    End Function
    Public Function U16() As Integer
        _p += 2 : Return BitConverter.ToUInt16(_b, _p - 2)
    End Function
    Public Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Buffer.BlockCopy(_b, _p, r, 0, n) : _p += n
        Return r
    End Function
    Public Function Str(chars As Integer) As String
        Dim s = Encoding.Unicode.GetString(_b, _p, chars * 2) : _p += chars * 2
        Return s
    End Function
    Private Function LE(n As Integer) As Long
        Dim v As Long = 0
        For i = n - 1 To 0 Step -1 : v = (v << 8) Or _b(_p + i) : Next
        _p += n
        Return v
    End Function

    Private Function ReadPlp() As Byte()
        Dim total = BitConverter.ToUInt64(_b, _p) : _p += 8
        If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = BitConverter.ToInt32(_b, _p) : _p += 4
            If n = 0 Then Exit Do
            ms.Write(_b, _p, n) : _p += n
        Loop
        Return ms.ToArray()
    End Function

    Private Shared Function DateStr(d As DateTime) As String
        Return d.ToString("yyyy-MM-dd HH:mm:ss.fff")
    End Function

    Private Function Time(scale As Integer, len As Integer) As TimeSpan
        Dim v = LE(len)
        For i = scale To 6 : v *= 10 : Next
        Return New TimeSpan(v)
    End Function

    ''' <summary>Reads TYPE_INFO and the value; dates come back as ISO text, ready for SQLite.</summary>
    Public Function ReadTypedValue() As Object
        Dim t = Byte1()
        Select Case t
            Case &H30 : Return CLng(Byte1())
            Case &H32 : Return CLng(Byte1())
            Case &H34 : Return LE(2)
            Case &H38 : Return CLng(CInt(LE(4)))
            Case &H7F : Return LE(8)
            Case &H3B : Dim f = BitConverter.ToSingle(_b, _p) : _p += 4 : Return CDbl(f)
            Case &H3E : Dim f = BitConverter.ToDouble(_b, _p) : _p += 8 : Return f
            Case &H3D : Return ReadDateTime(8)
            Case &H3A : Return ReadDateTime(4)
            Case &H3C : Return ReadMoney(8)
            Case &H7A : Return ReadMoney(4)
            Case &H26, &H68
                Byte1()
                Dim n = Byte1()
                If n = 0 Then Return Nothing
                Dim v = LE(n)
                If n = 4 Then v = CInt(v)
                If n = 2 Then v = CShort(v And &HFFFF)
                Return v
            Case &H6D
                Byte1()
                Dim n = Byte1()
                If n = 0 Then Return Nothing
                If n = 4 Then Dim f = BitConverter.ToSingle(_b, _p) : _p += 4 : Return CDbl(f)
                Dim d = BitConverter.ToDouble(_b, _p) : _p += 8 : Return d
            Case &H6E
                Byte1()
                Dim n = Byte1()
                If n = 0 Then Return Nothing
                Return ReadMoney(n)
            Case &H6F
                Byte1()
                Dim n = Byte1()
                If n = 0 Then Return Nothing
                Return ReadDateTime(n)
            Case &H6A, &H6C, &H37, &H3F
                Byte1()
                Byte1()
                Dim scale = Byte1()
                Dim n = Byte1()
                If n = 0 Then Return Nothing
                Dim sign = Byte1()
                Dim raw(3) As Integer
                For i = 0 To 3
                    If (i + 1) * 4 <= n - 1 Then raw(i) = CInt(LE(4))
                Next
                Dim d = New Decimal(raw(0), raw(1), raw(2), sign = 0, scale)
                ' Decimal, numeric and money-like decimal parameters come back as Double, so
                ' values beyond about 15 significant digits lose precision. SQL Server keeps the
                ' exact decimal.
                Return CDbl(d)
            Case &H28
                Dim n = Byte1()
                If n = 0 Then Return Nothing
                Return DateTime.MinValue.AddDays(LE(3)).ToString("yyyy-MM-dd")
            Case &H29
                Dim scale = Byte1()
                Dim n = Byte1()
                If n = 0 Then Return Nothing
                Dim ts = Time(scale, n)
                ' Fractions below a millisecond are dropped, and milliseconds appear only when
                ' nonzero, while SQL Server's time keeps 100 ns precision.
                Return New DateTime(1900, 1, 1).Add(ts).ToString("HH:mm:ss" & If(ts.Milliseconds <> 0, ".fff", ""))
            Case &H2A, &H2B
                Dim scale = Byte1()
                Dim n = Byte1()
                If n = 0 Then Return Nothing
                Dim tlen = n - 3 - If(t = &H2B, 2, 0)
                Dim ts = Time(scale, tlen)
                Dim d = DateTime.MinValue.AddDays(LE(3)).Add(ts)
                ' The offset is added to the UTC time and then dropped, so only local wall-clock
                ' text remains. SQL Server keeps both the time and its offset.
                If t = &H2B Then d = d.AddMinutes(CShort(LE(2) And &HFFFF))
                Return DateStr(d)
            Case &H24
                Byte1()
                Dim n = Byte1()
                If n = 0 Then Return Nothing
                Return New Guid(Bytes(16)).ToString()
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD
                Dim maxLen = U16()
                Dim isText = (t <> &HA5 AndAlso t <> &HAD)
                If isText Then Bytes(5)
                Dim data As Byte()
                If maxLen = &HFFFF Then
                    data = ReadPlp()
                Else
                    Dim n = U16()
                    If n = &HFFFF Then Return Nothing
                    data = Bytes(n)
                End If
                If data Is Nothing Then Return Nothing
                If Not isText Then Return data
                ' The collation bytes skipped above are ignored, and every varchar or text value
                ' is decoded as code page 1252. SQL Server decodes with the code page of the
                ' value's collation.
                Return If(t = &HE7 OrElse t = &HEF, Encoding.Unicode.GetString(data), Latin1.GetString(data))
            Case &H23, &H63, &H22
                _p += 4
                If t <> &H22 Then Bytes(5)
                Dim ptrLen = Byte1()
                If ptrLen = 0 Then Return Nothing
                _p += ptrLen + 8
                Dim n = BitConverter.ToInt32(_b, _p) : _p += 4
                Dim data = Bytes(n)
                If t = &H22 Then Return data
                Return If(t = &H63, Encoding.Unicode.GetString(data), Latin1.GetString(data))
            Case Else
                Throw New TsqlException(8009, 16, "The incoming RPC parameter type 0x" & t.ToString("X2") & " is not supported by the stand-in.")
        End Select
    End Function

    Private Function ReadMoney(n As Integer) As Object
        If n = 4 Then Return CDbl(CInt(LE(4))) / 10000.0
        Dim hi = CLng(CInt(LE(4))), lo = LE(4)
        Return CDbl((hi << 32) Or lo) / 10000.0
    End Function

    Private Function ReadDateTime(n As Integer) As Object
        If n = 4 Then
            Dim days = LE(2), mins = LE(2)
            Return DateStr(New DateTime(1900, 1, 1).AddDays(days).AddMinutes(mins))
        End If
        Dim d = CInt(LE(4)), ticks = LE(4)
        Return DateStr(New DateTime(1900, 1, 1).AddDays(d).AddMilliseconds(Math.Round(ticks / 0.3)))
    End Function
End Class
