' A stand-in for the vendor's support web service (http://wssupport.example/api/Project/<Call>) for
' this project's runs and tests: it answers the calls of src/clsws_wsSupport.vb from a small XML data
' file (support.xml), read on every request and written back when a call changes it. Every call is
' appended to a log. The program reaches it as its HTTP proxy (http_proxy=http://127.0.0.1:42398), so
' request lines come in absolute form (GET http://wssupport.example/api/Project/Version HTTP/1.1);
' origin form (GET /api/Project/Version) is taken too. The registration lookups and the key call
' always refuse: no registration is ever found and no key is ever made.
'   SupportServiceStandIn.exe [--port 42398] --data FILE [--log FILE (default: support.log beside it)] [--quiet]
Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Xml
Imports System.Xml.Linq

Public Module Program
    Private _dataFile As String, _logFile As String, _quiet As Boolean
    Private ReadOnly _lock As New Object()

    ' The answers' tables as "Column[:Type] ...". A row's values are the attributes (or child elements)
    ' of the same names on the data file's element.
    Private Const VersionCols = "CurVerNum ReqVerNum ReqVerDT:DateTime ReqVerNotes"
    Private Const HotFixCols = "HotFixId:Int64 RecNum:Int64 ProcOrder:Int32 HotFixDesc HotFixSQL FailOnErrorYN:Boolean IsSqlSrvYN:Boolean"
    Private Const MsgCols = "MsgId:Int64 MsgDT:DateTime MsgSubject MsgText"
    Private Const CustDemoCols = "RegId:Int64 ClinicName Address Address2 City ProvinceCode CountryCode PostalCode"
    Private Const CustSerialCols = "ModuleCode ModuleSerialNum VersionNum VersionDT:DateTime ExpiryDT:DateTime"

    Public Function Main(args As String()) As Integer
        Dim port = 42398
        Dim i = 0
        While i < args.Length
            Select Case args(i)
                Case "--port" : i += 1 : port = Integer.Parse(args(i))
                Case "--data" : i += 1 : _dataFile = Path.GetFullPath(args(i))
                Case "--log" : i += 1 : _logFile = Path.GetFullPath(args(i))
                Case "--quiet" : _quiet = True
                Case Else : _dataFile = Nothing : Exit While
            End Select
            i += 1
        End While
        If _dataFile Is Nothing Then
            Console.Error.WriteLine("usage: SupportServiceStandIn.exe [--port N] --data FILE [--log FILE] [--quiet]")
            Return 2
        End If
        If _logFile Is Nothing Then _logFile = Path.Combine(Path.GetDirectoryName(_dataFile), "support.log")
        ' No ReuseAddress: under Mono it also sets SO_REUSEPORT, and a second copy would share the port.
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("Support web service stand-in listening on 127.0.0.1:" & port & ", data in " & _dataFile)
        Do
            Dim client = listener.AcceptTcpClient()
            Dim t As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Function

    ' One request per connection: read the request line and headers, answer, close.
    Private Sub Serve(client As TcpClient)
        Try
            Using client
                Dim stream = client.GetStream()
                stream.ReadTimeout = 10000
                Dim reader As New StreamReader(stream, Encoding.UTF8)
                Dim target = reader.ReadLine().Split(" "c)(1)
                While reader.ReadLine() <> "" : End While
                If target.Contains("://") Then
                    Dim rest = target.Substring(target.IndexOf("://") + 3)
                    target = If(rest.Contains("/"), rest.Substring(rest.IndexOf("/"c)), "/")
                End If
                Dim parts = target.Split({"?"c}, 2)
                Dim q As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                If parts.Length > 1 Then
                    For Each pair In parts(1).Split("&"c)
                        Dim kv = pair.Split({"="c}, 2)
                        If kv(0) <> "" Then q(Decode(kv(0))) = If(kv.Length > 1, Decode(kv(1)), "")
                    Next
                End If
                Dim callName = If(parts(0).StartsWith("/api/Project/", StringComparison.OrdinalIgnoreCase), parts(0).Substring(13), parts(0))
                Dim status = 200, body As String
                SyncLock _lock
                    ' One line per call: time, call, then its decoded arguments (line breaks and tabs escaped).
                    Dim line = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & callName & String.Concat(q.Select(Function(p) vbTab & p.Key & "=" & p.Value.Replace(vbCr, "\r").Replace(vbLf, "\n").Replace(vbTab, "\t")))
                    File.AppendAllText(_logFile, line & vbLf)
                    If Not _quiet Then Console.WriteLine(line)
                    Try
                        body = Answer(callName, q)
                        If body Is Nothing Then status = 404 : body = "No such call: " & callName
                    Catch ex As Exception
                        status = 500 : body = ex.Message
                    End Try
                End SyncLock
                Dim bytes = Encoding.UTF8.GetBytes(body)
                Dim head = "HTTP/1.1 " & status & " " & If(status = 200, "OK", If(status = 404, "Not Found", "Internal Server Error")) & vbCrLf &
                    "Content-Type: " & If(status = 200, "application/xml", "text/plain") & "; charset=utf-8" & vbCrLf &
                    "Content-Length: " & bytes.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
                stream.Write(Encoding.ASCII.GetBytes(head), 0, head.Length)
                stream.Write(bytes, 0, bytes.Length)
            End Using
        Catch ex As Exception
            If Not _quiet Then Console.WriteLine("connection dropped: " & ex.Message)
        End Try
    End Sub

    Private Function Decode(s As String) As String
        Return Uri.UnescapeDataString(s.Replace("+", " "))
    End Function

    ' The answer's body, or Nothing for an unknown call.
    Private Function Answer(callName As String, q As Dictionary(Of String, String)) As String
        Dim doc = XDocument.Load(_dataFile)
        Select Case callName.ToLowerInvariant()
            Case "version" : Return Table(VersionCols, doc.Root.Elements("version"))
            Case "custdemo" : Return Table(CustDemoCols, {})
            Case "custserial" : Return Table(CustSerialCols, {})
            Case "genkeys" : Return "0"
            Case "hotfixget", "hotfixgetv2" : Return Table(HotFixCols, doc.Root.Elements("hotfix").Where(Function(x) x.Attribute("RanDT") Is Nothing))
            Case "msgget", "getregmsg" : Return Table(MsgCols, doc.Root.Elements("message").Where(Function(x) x.Attribute("ReadDT") Is Nothing))
            Case "hotfixread", "hotfixreadv2" : Return Mark(doc, "hotfix", "HotFixId", "HotFixId", "RanDT", q)
            Case "msgread" : Return Mark(doc, "message", "MsgId", "MessageId", "ReadDT", q)
            Case "regmsgread" : Return Mark(doc, "message", "MsgId", "MsgId", "ReadDT", q)
            Case "reglog", "reglogbyuser", "regcomp" : Return "1"
        End Select
        Return Nothing
    End Function

    ' Marks the element whose id matches the call's id argument as done (stamp = now), records the
    ' call's other arguments on it as attributes and saves the data file: "1", or "0" when none matches.
    Private Function Mark(doc As XDocument, element As String, idAttr As String, idArg As String, stamp As String, q As Dictionary(Of String, String)) As String
        Dim id = If(q.ContainsKey(idArg), q(idArg), "")
        Dim x = doc.Root.Elements(element).FirstOrDefault(Function(e) CStr(e.Attribute(idAttr)) = id)
        If x Is Nothing Then Return "0"
        x.SetAttributeValue(stamp, DateTime.Now.ToString("s"))
        For Each p In q.Where(Function(kv) Not kv.Key.Equals(idArg, StringComparison.OrdinalIgnoreCase))
            x.SetAttributeValue(p.Key, p.Value)
        Next
        doc.Save(_dataFile)
        Return "1"
    End Function

    ' A DataSet of one table with the given columns and rows, as XML with its inline schema (so that
    ' the caller's ReadXml makes the table and its columns even when there are no rows).
    Private Function Table(cols As String, rows As IEnumerable(Of XElement)) As String
        Dim ds As New DataSet("NewDataSet")
        Dim t = ds.Tables.Add("Table")
        For Each c In cols.Split(" "c)
            Dim nt = c.Split(":"c)
            t.Columns.Add(nt(0), Type.GetType("System." & If(nt.Length > 1, nt(1), "String")))
        Next
        For Each x In rows
            t.Rows.Add(t.Columns.Cast(Of DataColumn).Select(Function(c) If(CObj(If(CStr(x.Attribute(c.ColumnName)), CStr(x.Element(c.ColumnName)))), DBNull.Value)).ToArray())
        Next
        Using ms As New MemoryStream()
            Using w = XmlWriter.Create(ms, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False), .Indent = True})
                ds.WriteXml(w, XmlWriteMode.WriteSchema)
            End Using
            Return Encoding.UTF8.GetString(ms.ToArray())
        End Using
    End Function
End Module
