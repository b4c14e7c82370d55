Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


''' <summary>
''' Wraps a set of HTTP GET endpoints under one base address as shared functions. Each function
''' builds its own query string, sends it synchronously through a late-bound MSXML2.XMLHTTP object
''' and hands back the reply. Functions that fetch data ask for XML and parse the body into an
''' XmlDocument, and most of them then read it into a DataSet. Functions that report events return
''' the body converted to Long. On a status other than 200, all but wsm_HotFixGet_v2 pass the status
''' and body to _fenrobexGeneral.LogEntryAdd and still return what they parsed or the status code.
''' No state is shared beyond the base address, so the functions can be called in any order.
''' </summary>
Public Class clsws_wsSupport
    
    ''' <summary>
    ''' Base address that every endpoint path is appended to; it ends in a slash, so each path
    ''' starts with "api/" and has no leading slash.
    ''' </summary>
    Public Const strURL As String = "http://wssupport.example/"
    
    '****
    '* This checks for a valid registration of CS version 5
    '****
    Public Shared Function wsm_CustDemo(ByVal str_RegEmailAddr As String, ByVal str_RegLoginPWD As String) As DataSet
        
        ' The email and password go into the query unescaped, so they must already be URL-safe; a
        ' value holding &, = or a space would change the query. The trailing empty string adds
        ' nothing.
        Dim strFullURL As String = strURL & "api/Project/CustDemo?RegEmailAddr=" & str_RegEmailAddr & "&RegLoginPWD=" & str_RegLoginPWD & ""
        ' Calls on this Object are resolved at run time, which Option Strict Off allows.
        Dim objhttp = CreateObject("MSXML2.XMLHTTP")
        ' The third argument False makes the request synchronous, so Send blocks until the reply
        ' arrives and Status and responseText are ready on the following lines.
        Call objhttp.Open("GET", strFullURL, False)
        objhttp.setRequestHeader("Accept", "application/xml; charset=utf-8")
        objhttp.Send()
        ' The body is parsed before the status is checked, so an error reply that is not
        ' well-formed XML makes LoadXml throw, and the logging branch below is never reached.
        Dim xDom As Object = New Xml.XmlDocument
        Call xDom.LoadXml(objhttp.responseText)
        Dim read = New Xml.XmlNodeReader(xDom)
        Dim dst = New DataSet
        ' ReadXml maps repeating elements to DataTables, so callers find tables and columns by the
        ' element names the service sends.
        dst.ReadXml(read)
        
        ' Both branches return the same DataSet and a non-200 reply is only logged, so callers
        ' cannot tell failure from success by the return value alone.
        If objhttp.Status = 200 Then
            Return dst
        Else
            Call _fenrobexGeneral.LogEntryAdd(objhttp.Status & vbCrLf & objhttp.responseText)
            Return dst
        End If
        
    End Function
    
    '****
    '* This checks for a valid registration of CS version 5
    '****
    Public Shared Function wsm_CustSerial(ByVal str_RegEmailAddr As String, ByVal str_RegLoginPWD As String) As DataSet
        
        ' Same request, parse and log sequence as wsm_CustDemo, sent to the CustSerial path, with
        ' the credentials again unescaped.
        Dim strFullURL As String = strURL & "api/Project/CustSerial?RegEmailAddr=" & str_RegEmailAddr & "&RegLoginPWD=" & str_RegLoginPWD & ""
        Dim objhttp = CreateObject("MSXML2.XMLHTTP")
        Call objhttp.Open("GET", strFullURL, False)
        objhttp.setRequestHeader("Accept", "application/xml; charset=utf-8")
        objhttp.Send()
        Dim xDom As Object = New Xml.XmlDocument
        Call xDom.LoadXml(objhttp.responseText)
        Dim read = New Xml.XmlNodeReader(xDom)
        Dim dst = New DataSet
        dst.ReadXml(read)
        
        If objhttp.Status = 200 Then
            Return dst
        Else
            Call _fenrobexGeneral.LogEntryAdd(objhttp.Status & vbCrLf & objhttp.responseText)
            Return dst
        End If
        
    End Function
    
    ''' <summary>
    ''' Takes no arguments; the Version path is fetched and parsed like wsm_CustDemo, and the same
    ''' DataSet is returned whatever the status.
    ''' </summary>
    Public Shared Function wsm_Version() As DataSet
        
        Dim strFullURL As String = strURL & "api/Project/Version"
        Dim objhttp = CreateObject("MSXML2.XMLHTTP")
        Call objhttp.Open("GET", strFullURL, False)
        objhttp.setRequestHeader("Accept", "application/xml; charset=utf-8")
        objhttp.Send()
        Dim xDom As Object = New Xml.XmlDocument
        Call xDom.LoadXml(objhttp.responseText)
        Dim read = New Xml.XmlNodeReader(xDom)
        Dim dst = New DataSet
        dst.ReadXml(read)
        
        If objhttp.Status = 200 Then
            Return dst
        Else
            Call _fenrobexGeneral.LogEntryAdd(objhttp.Status & vbCrLf & objhttp.responseText)
            Return dst
        End If
        
    End Function
    
    '****
    '* This logs the processes that are being run, no emphasis on return value
    '****
    Public Shared Function wsm_RegLog(ByVal str_RegId As String, ByVal str_MachineName As String, ByVal str_ProcessType As String, ByVal str_VersionNum As String, ByVal str_MachineUserName As String, ByVal str_CSUserName As String) As Long
        
        ' Only MachineName, MachineUserName and CSUserName pass through Uri.EscapeDataString;
        ' RegId, ProcessType and VersionNum are inserted as given.
        Dim strFullURL As String = strURL & "api/Project/RegLog?RegId=" & str_RegId & "&MachineName=" & Uri.EscapeDataString(str_MachineName) & "&ProcessType=" & str_ProcessType & "&VersionNum=" & str_VersionNum & "&MachineUserName=" & Uri.EscapeDataString(str_MachineUserName) & "&CSUserName=" & Uri.EscapeDataString(str_CSUserName) & ""
        Dim objhttp = CreateObject("MSXML2.XMLHTTP")
        Call objhttp.Open("GET", strFullURL, False)
        ' No Accept header is set because the body is not parsed as XML, only converted to a
        ' number.
        objhttp.Send()
        ' With Option Strict Off the text body converts implicitly to Long: a body of "42" returns
        ' 42, and a non-numeric body throws InvalidCastException. Otherwise the status is
        ' returned, so a 404 reply returns 404, the same value as a body of "404".
        If objhttp.Status = 200 Then
            Return objhttp.responseText
        Else
            Call _fenrobexGeneral.LogEntryAdd(objhttp.Status & vbCrLf & objhttp.responseText)
            Return objhttp.Status
        End If
        
    End Function
    
    '****
    '* This logs the processes that are being run, no emphasis on return value, This logs by user
    '****
    Public Shared Function wsm_RegLogByUser(ByVal str_RegEmailAddr As String, ByVal str_RegLoginPWD As String, ByVal str_MachineName As String, ByVal str_ProcessType As String, ByVal str_VersionNum As String, ByVal str_MachineUserName As String, ByVal str_CSUserName As String) As Long
        
        ' Identifies the caller by email and password instead of RegId; the three free-text name
        ' fields are escaped as in wsm_RegLog, and the rest are not.
        Dim strFullURL As String = strURL & "api/Project/RegLogByUser?RegEmailAddr=" & str_RegEmailAddr & "&RegLoginPWD=" & str_RegLoginPWD & "&MachineName=" & Uri.EscapeDataString(str_MachineName) & "&ProcessType=" & str_ProcessType & "&VersionNum=" & str_VersionNum & "&MachineUserName=" & Uri.EscapeDataString(str_MachineUserName) & "&CSUserName=" & Uri.EscapeDataString(str_CSUserName) & ""
        Dim objhttp = CreateObject("MSXML2.XMLHTTP")
        Call objhttp.Open("GET", strFullURL, False)
        objhttp.Send()
        If objhttp.Status = 200 Then
            Return objhttp.responseText
        Else
            Call _fenrobexGeneral.LogEntryAdd(objhttp.Status & vbCrLf & objhttp.responseText)
            Return objhttp.Status
        End If
        
    End Function
    
    '****
    '* This logs the processes that are being run, no emphasis on return value
    '****
    Public Shared Function wsm_RegComp(ByVal str_RegId As String, ByVal str_MachineName As String, ByVal str_LastLoginDT As String, ByVal str_LocalAppFolder As String, ByVal str_SharedFolderPath As String) As Long
        
        ' None of these values is escaped, so folder paths containing spaces, & or # must be
        ' URL-safe before the call; LastLoginDT is sent in whatever string form the caller
        ' formatted.
        Dim strFullURL As String = strURL & "api/Project/RegComp?RegId=" & str_RegId & "&MachineName=" & str_MachineName & "&LastLoginDT=" & str_LastLoginDT & "&LocalAppFolder=" & str_LocalAppFolder & "&SharedFolderPath=" & str_SharedFolderPath & ""
        Dim objhttp = CreateObject("MSXML2.XMLHTTP")
        Call objhttp.Open("GET", strFullURL, False)
        objhttp.Send()
        ' Same Long return rule as wsm_RegLog: the body on 200, the status code otherwise.
        If objhttp.Status = 200 Then
            Return objhttp.responseText
        Else
            Call _fenrobexGeneral.LogEntryAdd(objhttp.Status & vbCrLf & objhttp.responseText)
            Return objhttp.Status
        End If
        
    End Function
    
    ''' <summary>
    ''' Fetches by RegId only and returns the parsed DataSet from both branches, as wsm_CustDemo
    ''' does.
    ''' </summary>
    Public Shared Function wsm_MsgGet(ByVal str_RegId As String) As DataSet
        
        Dim strFullURL As String = strURL & "api/Project/MsgGet?RegId=" & str_RegId & ""
        Dim objhttp = CreateObject("MSXML2.XMLHTTP")
        Call objhttp.Open("GET", strFullURL, False)
        objhttp.setRequestHeader("Accept", "application/xml; charset=utf-8")
        objhttp.Send()
        Dim xDom As Object = New Xml.XmlDocument
        Call xDom.LoadXml(objhttp.responseText)
        Dim read = New Xml.XmlNodeReader(xDom)
        Dim dst = New DataSet
        dst.ReadXml(read)
        
        If objhttp.Status = 200 Then
            Return dst
        Else
            Call _fenrobexGeneral.LogEntryAdd(objhttp.Status & vbCrLf & objhttp.responseText)
            Return dst
        End If
        
    End Function
    
    '****
    '* This marks a message as being read
    '****
    Public Shared Function wsm_MsgRead(ByVal str_MessageId As String, ByVal str_ReadCompName As String, ByVal str_ReadUserName As String) As Long
        
        ' MessageId, ReadCompName and ReadUserName are all sent unescaped, unlike the name fields
        ' in wsm_RegLog.
        Dim strFullURL As String = strURL & "api/Project/MsgRead?MessageId=" & str_MessageId & "&ReadCompName=" & str_ReadCompName & "&ReadUserName=" & str_ReadUserName & ""
        Dim objhttp = CreateObject("MSXML2.XMLHTTP")
        Call objhttp.Open("GET", strFullURL, False)
        objhttp.Send()
        If objhttp.Status = 200 Then
            Return objhttp.responseText
        Else
            Call _fenrobexGeneral.LogEntryAdd(objhttp.Status & vbCrLf & objhttp.responseText)
            Return objhttp.Status
        End If
        
    End Function
    
    ''' <summary>
    ''' Sends only RegId and returns the body as Long, or the status code when it is not 200.
    ''' </summary>
    Public Shared Function wsm_genKeys(ByVal str_RegId As String) As Long
        
        Dim strFullURL As String = strURL & "api/Project/genKeys?RegId=" & str_RegId & ""
        Dim objhttp = CreateObject("MSXML2.XMLHTTP")
        Call objhttp.Open("GET", strFullURL, False)
        objhttp.Send()
        If objhttp.Status = 200 Then
            Return objhttp.responseText
        Else
            Call _fenrobexGeneral.LogEntryAdd(objhttp.Status & vbCrLf & objhttp.responseText)
            Return objhttp.Status
        End If
        
    End Function
    
    '****
    '* Used for getting sql for all hotfixes on a version
    '****
    Public Shared Function wsm_HotFixGet(ByVal str_RegId As String) As Xml.XmlDocument
        
        ' Returns the XmlDocument itself rather than a DataSet, so callers walk the hotfix nodes
        ' directly.
        Dim strFullURL As String = strURL & "api/Project/HotFixGet?RegId=" & str_RegId & ""
        Dim objhttp = CreateObject("MSXML2.XMLHTTP")
        Call objhttp.Open("GET", strFullURL, False)
        objhttp.setRequestHeader("Accept", "application/xml; charset=utf-8")
        objhttp.Send()
        ' The document is loaded before the status check, so a non-XML error body throws at this
        ' point.
        Dim xDom As Object = New Xml.XmlDocument
        Call xDom.LoadXml(objhttp.responseText)
        
        If objhttp.Status = 200 Then
            Return xDom
        Else
            Call _fenrobexGeneral.LogEntryAdd(objhttp.Status & vbCrLf & objhttp.responseText)
            Return xDom
        End If
        
    End Function
    
    '****
    '* Used for getting sql for all hotfixes on a version
    '****
    Public Shared Function wsm_HotFixGet_v2(ByVal str_RegId As String) As Xml.XmlDocument
        
        ' Same request as wsm_HotFixGet but sent to the HotFixGetv2 path.
        Dim strFullURL As String = strURL & "api/Project/HotFixGetv2?RegId=" & str_RegId & ""
        Dim objhttp = CreateObject("MSXML2.XMLHTTP")
        Call objhttp.Open("GET", strFullURL, False)
        objhttp.setRequestHeader("Accept", "application/xml; charset=utf-8")
        objhttp.Send()
        Dim xDom As Object = New Xml.XmlDocument
        Call xDom.LoadXml(objhttp.responseText)
        
        ' On a non-200 status this function returns the parsed document without writing a log
        ' entry.
        If objhttp.Status = 200 Then
            Return xDom
        Else
            Return xDom
        End If
        
    End Function
    
    '****
    '* Used for getting sql for all hotfixes on a version
    '****
    Public Shared Function wsm_HotFixGet_v2ds(ByVal str_RegId As String) As DataSet
        
        ' Calls the same HotFixGetv2 path as wsm_HotFixGet_v2, but reads the reply into a DataSet
        ' through XmlNodeReader.
        Dim strFullURL As String = strURL & "api/Project/HotFixGetv2?RegId=" & str_RegId & ""
        Dim objhttp = CreateObject("MSXML2.XMLHTTP")
        Call objhttp.Open("GET", strFullURL, False)
        objhttp.setRequestHeader("Accept", "application/xml; charset=utf-8")
        objhttp.Send()
        Dim xDom As Object = New Xml.XmlDocument
        Call xDom.LoadXml(objhttp.responseText)
        Dim read = New Xml.XmlNodeReader(xDom)
        Dim dst = New DataSet
        dst.ReadXml(read)
        
        If objhttp.Status = 200 Then
            Return dst
        Else
            Call _fenrobexGeneral.LogEntryAdd(objhttp.Status & vbCrLf & objhttp.responseText)
            Return dst
        End If
        
    End Function
    
    ''' <summary>
    ''' The Long id goes through CStr, so 17 is sent as HotFixId=17, and both name fields are
    ''' escaped.
    ''' </summary>
    Public Shared Function wsm_HotFixRead(ByVal lng_HotFixId As Long, ByVal str_RanMachineName As String, ByVal str_RanUserName As String) As Long
        
        Dim strFullURL As String = strURL & "api/Project/HotFixRead?HotFixId=" & CStr(lng_HotFixId) & "&RanMachineName=" & Uri.EscapeDataString(str_RanMachineName) & "&RanUserName=" & Uri.EscapeDataString(str_RanUserName) & ""
        Dim objhttp = CreateObject("MSXML2.XMLHTTP")
        Call objhttp.Open("GET", strFullURL, False)
        objhttp.Send()
        If objhttp.Status = 200 Then
            Return objhttp.responseText
        Else
            Call _fenrobexGeneral.LogEntryAdd(objhttp.Status & vbCrLf & objhttp.responseText)
            Return objhttp.Status
        End If
        
    End Function
    
    Public Shared Function wsm_HotFixReadv2(ByVal lng_HotFixId As Long, ByVal str_RanMachineName As String, ByVal str_RanUserName As String, ByVal str_HotFixErrDesc As String) As Long
        
        ' Apostrophes are stripped before escaping, so "can't open" becomes "cant open" and is
        ' sent as cant%20open; only the error text goes through Replace.
        Dim strFullURL As String = strURL & "api/Project/HotFixReadv2?HotFixId=" & CStr(lng_HotFixId) & "&RanMachineName=" & Uri.EscapeDataString(str_RanMachineName) & "&RanUserName=" & Uri.EscapeDataString(str_RanUserName) & "&HotFixErrDesc=" & Uri.EscapeDataString(Replace(str_HotFixErrDesc, "'", ""))
        Dim objhttp = CreateObject("MSXML2.XMLHTTP")
        Call objhttp.Open("GET", strFullURL, False)
        objhttp.Send()
        If objhttp.Status = 200 Then
            Return objhttp.responseText
        Else
            Call _fenrobexGeneral.LogEntryAdd(objhttp.Status & vbCrLf & objhttp.responseText)
            Return objhttp.Status
        End If
        
    End Function
    
    '****
    '* This checks for a valid registration of CS version 5 and also pulls back messages that have to do with this registration from webservice
    '****
    Public Shared Function wsm_GetRegMsg(ByVal str_RegId As String) As DataSet
        
        ' Uses the same GET, parse and log sequence as wsm_CustDemo, keyed by RegId; the DataSet
        ' holds whatever tables the reply's elements produce.
        Dim strFullURL As String = strURL & "api/Project/GetRegMsg?RegId=" & str_RegId & ""
        Dim objhttp = CreateObject("MSXML2.XMLHTTP")
        Call objhttp.Open("GET", strFullURL, False)
        objhttp.setRequestHeader("Accept", "application/xml; charset=utf-8")
        objhttp.Send()
        Dim xDom As Object = New Xml.XmlDocument
        Call xDom.LoadXml(objhttp.responseText)
        Dim read = New Xml.XmlNodeReader(xDom)
        Dim dst = New DataSet
        dst.ReadXml(read)
        
        If objhttp.Status = 200 Then
            Return dst
        Else
            Call _fenrobexGeneral.LogEntryAdd(objhttp.Status & vbCrLf & objhttp.responseText)
            Return dst
        End If
        
    End Function
    
    '****
    '* This marks a message as being read
    '****
    Public Shared Function wsm_RegMsgRead(ByVal lng_MsgId As Long, ByVal str_MsgRcvdMachineName As String) As Long
        
        ' The message id is converted with CStr, and the machine name is sent unescaped, unlike in
        ' wsm_RegLog.
        Dim strFullURL As String = strURL & "api/Project/RegMsgRead?MsgId=" & CStr(lng_MsgId) & "&MsgRcvdMachineName=" & str_MsgRcvdMachineName & ""
        Dim objhttp = CreateObject("MSXML2.XMLHTTP")
        Call objhttp.Open("GET", strFullURL, False)
        objhttp.Send()
        ' The body converts to Long on 200, and the status code is returned otherwise, as in
        ' wsm_RegLog.
        If objhttp.Status = 200 Then
            Return objhttp.responseText
        Else
            Call _fenrobexGeneral.LogEntryAdd(objhttp.Status & vbCrLf & objhttp.responseText)
            Return objhttp.Status
        End If
        
    End Function
End Class
