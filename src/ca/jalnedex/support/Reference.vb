' Acts as a SOAP client for a remote support web service. Each remote operation gets a blocking
' method that calls Invoke and casts the first reply value, plus a pair of Async overloads that
' call InvokeAsync and later raise a matching Completed event. Blocking calls return a DataSet or
' an Integer straight from the reply. Asynchronous replies go through a lazily created
' SendOrPostCallback field into a private handler, which rewraps the InvokeCompletedEventArgs in
' an operation-specific args object. The constructor reads the endpoint from settings, and the
' shadowed Url and UseDefaultCredentials properties share one flag: default credentials switched
' on for a localhost endpoint on port 1024 or higher are dropped when the address moves elsewhere,
' unless the caller chose them.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ca.jalnedex.support
    
    ''' <summary>
    ''' SoapHttpClientProtocol, the base class, does the HTTP transport and the XML serialization.
    ''' The binding attribute names the binding and namespace that each SoapDocumentMethod attribute
    ''' below repeats. DebuggerStepThrough makes the debugger step over these members instead of
    ''' into them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.3752.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="wsSupportSoap", [Namespace]:="https://support.jalnedex.ca/wsSupport")>  _
    Public Class wsSupport
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' These thirteen callback fields each belong to one operation. Each stays Nothing until
        ''' that operation's first Async call assigns it, and is then reused for every later call,
        ''' so no new delegate is built per request.
        ''' </summary>
        Private CustDemoOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CustSerialOperationCompleted As System.Threading.SendOrPostCallback
        
        Private VersionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RegLogOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RegLogByUserOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RegCompOperationCompleted As System.Threading.SendOrPostCallback
        
        Private MsgGetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private MsgReadOperationCompleted As System.Threading.SendOrPostCallback
        
        Private genKeysOperationCompleted As System.Threading.SendOrPostCallback
        
        Private HotFixGetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private HotFixReadOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetRegMsgOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RegMsgReadOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the credential choice counts as deliberate: either the caller used the
        ''' shadowed UseDefaultCredentials setter, or the constructor found a non-local endpoint.
        ''' While it is False, moving from a local to a remote Url switches default credentials off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            ' The base constructor must run before Url is assigned, because the shadowed setter
            ' reads MyBase.Url.
            MyBase.New
            ' The assignment goes through the shadowed Url setter below. At this point the flag
            ' still holds its default False, so only the old and new addresses decide whether
            ' credentials are touched.
            Me.Url = My.MySettings.Default.SyneTec_ca_jalnedex_support_wsSupport
            ' A localhost address on port 8080 passes the test and turns default credentials on.
            ' The same host on port 80, or any other host, takes the Else branch.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowed setter, which sets the flag to True as a side
                ' effect.
                Me.UseDefaultCredentials = true
                ' This must come after the line above, which just set the flag to True. Resetting
                ' it marks the credentials as chosen by the constructor rather than the caller, so
                ' a later remote Url can still turn them off.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A remote endpoint at construction counts as an explicit choice. Later Url
                ' changes then never alter UseDefaultCredentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows hides the base property only for references typed as this class. Setting Url
        ''' through a SoapHttpClientProtocol reference reaches the base directly and skips the
        ''' credential check below.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three must hold: the current address is local, the credentials were not
                ' chosen deliberately, and the new address is not local. Example: a localhost
                ' address on port 8080 moving to a remote host switches credentials off. Moving to
                ' another localhost address on port 9000 keeps them on.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writing to the base property directly leaves the flag False, so the
                    ' constructor's choice still counts as automatic after the switch.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new address is stored only after the check, because the check must still
                ' read the old MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Also declared Shadows, so only calls through a reference typed as this class record the
        ''' explicit choice.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment here, True or False, fixes the credentials against later changes
                ' made by the Url setter.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event CustDemoCompleted As CustDemoCompletedEventHandler
        
        '''<remarks/>
        Public Event CustSerialCompleted As CustSerialCompletedEventHandler
        
        '''<remarks/>
        Public Event VersionCompleted As VersionCompletedEventHandler
        
        '''<remarks/>
        Public Event RegLogCompleted As RegLogCompletedEventHandler
        
        '''<remarks/>
        Public Event RegLogByUserCompleted As RegLogByUserCompletedEventHandler
        
        '''<remarks/>
        Public Event RegCompCompleted As RegCompCompletedEventHandler
        
        '''<remarks/>
        Public Event MsgGetCompleted As MsgGetCompletedEventHandler
        
        '''<remarks/>
        Public Event MsgReadCompleted As MsgReadCompletedEventHandler
        
        '''<remarks/>
        Public Event genKeysCompleted As genKeysCompletedEventHandler
        
        '''<remarks/>
        Public Event HotFixGetCompleted As HotFixGetCompletedEventHandler
        
        '''<remarks/>
        Public Event HotFixReadCompleted As HotFixReadCompletedEventHandler
        
        '''<remarks/>
        Public Event GetRegMsgCompleted As GetRegMsgCompletedEventHandler
        
        '''<remarks/>
        Public Event RegMsgReadCompleted As RegMsgReadCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://support.jalnedex.ca/wsSupport/CustDemo", RequestNamespace:="https://support.jalnedex.ca/wsSupport", ResponseNamespace:="https://support.jalnedex.ca/wsSupport", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CustDemo(ByVal RegEmailAddr As String, ByVal RegLoginPWD As String) As System.Data.DataSet
            ' Invoke looks up this method by the name CustDemo, reads its SoapDocumentMethod
            ' attribute and serializes the array items as the wrapped request's child elements in
            ' parameter order, so the array order must match the signature. A SOAP fault from the
            ' server is thrown here as a SoapException.
            Dim results() As Object = Me.Invoke("CustDemo", New Object() {RegEmailAddr, RegLoginPWD})
            ' The first element of the reply array holds the deserialized return value, cast here
            ' to the declared return type.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CustDemoAsync(ByVal RegEmailAddr As String, ByVal RegLoginPWD As String)
            ' Forwards with Nothing as userState. CancelAsync finds a pending call by its
            ' userState, so use the three-argument overload when the call may need cancelling.
            Me.CustDemoAsync(RegEmailAddr, RegLoginPWD, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CustDemoAsync(ByVal RegEmailAddr As String, ByVal RegLoginPWD As String, ByVal userState As Object)
            ' The callback is created on the first asynchronous CustDemo call only and then kept
            ' in the field.
            If (Me.CustDemoOperationCompleted Is Nothing) Then
                Me.CustDemoOperationCompleted = AddressOf Me.OnCustDemoOperationCompleted
            End If
            ' InvokeAsync returns at once. When the reply or an error arrives, the callback is
            ' posted through the synchronization context captured when the call started, so in a
            ' UI application the event below is raised on the thread that made the call.
            Me.InvokeAsync("CustDemo", New Object() {RegEmailAddr, RegLoginPWD}, Me.CustDemoOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the base class's completion data as a plain Object and turns it into the typed
        ''' CustDemoCompleted event.
        ''' </summary>
        Private Sub OnCustDemoOperationCompleted(ByVal arg As Object)
            ' CustDemoCompletedEvent is the backing field VB creates for the event. When nothing
            ' is subscribed, the cast and the args allocation are skipped and the reply is
            ' dropped.
            If (Not (Me.CustDemoCompletedEvent) Is Nothing) Then
                ' InvokeAsync always passes an InvokeCompletedEventArgs to this callback, so the
                ' cast cannot fail here.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState pass through unchanged. A handler must
                ' check Error and Cancelled before trusting Results, and can match the reply to
                ' its request through UserState.
                RaiseEvent CustDemoCompleted(Me, New CustDemoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://support.jalnedex.ca/wsSupport/CustSerial", RequestNamespace:="https://support.jalnedex.ca/wsSupport", ResponseNamespace:="https://support.jalnedex.ca/wsSupport", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CustSerial(ByVal RegEmailAddr As String, ByVal RegLoginPWD As String) As System.Data.DataSet
            ' Sends the same two credentials as CustDemo, in the same order, to the CustSerial
            ' operation.
            Dim results() As Object = Me.Invoke("CustSerial", New Object() {RegEmailAddr, RegLoginPWD})
            ' Casts the single return value to DataSet.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CustSerialAsync(ByVal RegEmailAddr As String, ByVal RegLoginPWD As String)
            ' Passes Nothing as the state object, so this call cannot later be singled out for
            ' cancellation.
            Me.CustSerialAsync(RegEmailAddr, RegLoginPWD, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CustSerialAsync(ByVal RegEmailAddr As String, ByVal RegLoginPWD As String, ByVal userState As Object)
            ' The delegate field is filled lazily and reused, as for every other operation.
            If (Me.CustSerialOperationCompleted Is Nothing) Then
                Me.CustSerialOperationCompleted = AddressOf Me.OnCustSerialOperationCompleted
            End If
            ' Queues the request without blocking. The reply is delivered to
            ' OnCustSerialOperationCompleted.
            Me.InvokeAsync("CustSerial", New Object() {RegEmailAddr, RegLoginPWD}, Me.CustSerialOperationCompleted, userState)
        End Sub
        
        Private Sub OnCustSerialOperationCompleted(ByVal arg As Object)
            ' Skips all work when no handler is attached to CustSerialCompleted.
            If (Not (Me.CustSerialCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the four completion values in CustSerialCompletedEventArgs for
                ' subscribers.
                RaiseEvent CustSerialCompleted(Me, New CustSerialCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://support.jalnedex.ca/wsSupport/Version", RequestNamespace:="https://support.jalnedex.ca/wsSupport", ResponseNamespace:="https://support.jalnedex.ca/wsSupport", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Version() As System.Data.DataSet
            ' New Object(-1) {} has an upper bound of -1, which makes a zero-length array: the
            ' Version operation takes no parameters, and the wrapped request element is sent
            ' empty.
            Dim results() As Object = Me.Invoke("Version", New Object(-1) {})
            ' Even with no parameters, the reply array still holds the return value at index 0.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        '''<remarks/>
        Public Overloads Sub VersionAsync()
            ' The only argument left to forward is the state object, which is Nothing here.
            Me.VersionAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub VersionAsync(ByVal userState As Object)
            If (Me.VersionOperationCompleted Is Nothing) Then
                Me.VersionOperationCompleted = AddressOf Me.OnVersionOperationCompleted
            End If
            ' Sends a fresh empty parameter array for each call; only the callback delegate is
            ' shared between calls.
            Me.InvokeAsync("Version", New Object(-1) {}, Me.VersionOperationCompleted, userState)
        End Sub
        
        Private Sub OnVersionOperationCompleted(ByVal arg As Object)
            ' No Version handler means the completion is dropped silently, including any Error it
            ' carries.
            If (Not (Me.VersionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Subscribers receive the raw Results array inside VersionCompletedEventArgs.
                RaiseEvent VersionCompleted(Me, New VersionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://support.jalnedex.ca/wsSupport/RegLog", RequestNamespace:="https://support.jalnedex.ca/wsSupport", ResponseNamespace:="https://support.jalnedex.ca/wsSupport", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RegLog(ByVal RegId As String, ByVal MachineName As String, ByVal ProcessType As String, ByVal VersionNum As String, ByVal MachineUserName As String, ByVal CSUserName As String) As Integer
            ' Six string arguments go out in the order RegId, MachineName, ProcessType,
            ' VersionNum, MachineUserName, CSUserName. Swapping two of them would still compile
            ' but would send the values under the wrong element names.
            Dim results() As Object = Me.Invoke("RegLog", New Object() {RegId, MachineName, ProcessType, VersionNum, MachineUserName, CSUserName})
            ' CType unboxes the Integer return value. With Option Strict Off, a Nothing result
            ' would convert to 0.
            Return CType(results(0),Integer)
        End Function
        
        '''<remarks/>
        Public Overloads Sub RegLogAsync(ByVal RegId As String, ByVal MachineName As String, ByVal ProcessType As String, ByVal VersionNum As String, ByVal MachineUserName As String, ByVal CSUserName As String)
            ' Adds Nothing as the seventh argument to reach the overload that takes a state
            ' object.
            Me.RegLogAsync(RegId, MachineName, ProcessType, VersionNum, MachineUserName, CSUserName, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RegLogAsync(ByVal RegId As String, ByVal MachineName As String, ByVal ProcessType As String, ByVal VersionNum As String, ByVal MachineUserName As String, ByVal CSUserName As String, ByVal userState As Object)
            ' Lazy creation of the RegLog callback.
            If (Me.RegLogOperationCompleted Is Nothing) Then
                Me.RegLogOperationCompleted = AddressOf Me.OnRegLogOperationCompleted
            End If
            ' The parameter array here must list the same six values in the same order as the
            ' blocking RegLog above.
            Me.InvokeAsync("RegLog", New Object() {RegId, MachineName, ProcessType, VersionNum, MachineUserName, CSUserName}, Me.RegLogOperationCompleted, userState)
        End Sub
        
        Private Sub OnRegLogOperationCompleted(ByVal arg As Object)
            If (Not (Me.RegLogCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises RegLogCompleted with the base class's completion values.
                RaiseEvent RegLogCompleted(Me, New RegLogCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://support.jalnedex.ca/wsSupport/RegLogByUser", RequestNamespace:="https://support.jalnedex.ca/wsSupport", ResponseNamespace:="https://support.jalnedex.ca/wsSupport", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RegLogByUser(ByVal RegEmailAddr As String, ByVal RegLoginPWD As String, ByVal MachineName As String, ByVal ProcessType As String, ByVal VersionNum As String, ByVal MachineUserName As String, ByVal CSUserName As String) As Integer
            ' Same fields as RegLog, except that RegId is replaced by the leading pair
            ' RegEmailAddr and RegLoginPWD, so seven values are sent.
            Dim results() As Object = Me.Invoke("RegLogByUser", New Object() {RegEmailAddr, RegLoginPWD, MachineName, ProcessType, VersionNum, MachineUserName, CSUserName})
            ' Unboxes the Integer return value from the first reply element.
            Return CType(results(0),Integer)
        End Function
        
        '''<remarks/>
        Public Overloads Sub RegLogByUserAsync(ByVal RegEmailAddr As String, ByVal RegLoginPWD As String, ByVal MachineName As String, ByVal ProcessType As String, ByVal VersionNum As String, ByVal MachineUserName As String, ByVal CSUserName As String)
            ' Forwards all seven values plus Nothing as the state object.
            Me.RegLogByUserAsync(RegEmailAddr, RegLoginPWD, MachineName, ProcessType, VersionNum, MachineUserName, CSUserName, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RegLogByUserAsync(ByVal RegEmailAddr As String, ByVal RegLoginPWD As String, ByVal MachineName As String, ByVal ProcessType As String, ByVal VersionNum As String, ByVal MachineUserName As String, ByVal CSUserName As String, ByVal userState As Object)
            ' Creates the RegLogByUser callback once per proxy instance.
            If (Me.RegLogByUserOperationCompleted Is Nothing) Then
                Me.RegLogByUserOperationCompleted = AddressOf Me.OnRegLogByUserOperationCompleted
            End If
            ' The seven-item array mirrors the blocking overload. The state object is kept by the
            ' base class and handed back on completion.
            Me.InvokeAsync("RegLogByUser", New Object() {RegEmailAddr, RegLoginPWD, MachineName, ProcessType, VersionNum, MachineUserName, CSUserName}, Me.RegLogByUserOperationCompleted, userState)
        End Sub
        
        Private Sub OnRegLogByUserOperationCompleted(ByVal arg As Object)
            ' Checks the implicit backing field of RegLogByUserCompleted so the args are built
            ' only when someone listens.
            If (Not (Me.RegLogByUserCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes the four completion values through unchanged.
                RaiseEvent RegLogByUserCompleted(Me, New RegLogByUserCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://support.jalnedex.ca/wsSupport/RegComp", RequestNamespace:="https://support.jalnedex.ca/wsSupport", ResponseNamespace:="https://support.jalnedex.ca/wsSupport", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RegComp(ByVal RegId As String, ByVal MachineName As String, ByVal LastLoginDT As String, ByVal LocalAppFolder As String, ByVal SharedFolderPath As String) As Integer
            ' LastLoginDT is sent as a String, so whatever date format the caller builds is what
            ' the server receives; no date conversion happens here.
            Dim results() As Object = Me.Invoke("RegComp", New Object() {RegId, MachineName, LastLoginDT, LocalAppFolder, SharedFolderPath})
            ' The Integer result is unboxed from index 0.
            Return CType(results(0),Integer)
        End Function
        
        '''<remarks/>
        Public Overloads Sub RegCompAsync(ByVal RegId As String, ByVal MachineName As String, ByVal LastLoginDT As String, ByVal LocalAppFolder As String, ByVal SharedFolderPath As String)
            ' Adds Nothing as userState after the five RegComp values.
            Me.RegCompAsync(RegId, MachineName, LastLoginDT, LocalAppFolder, SharedFolderPath, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RegCompAsync(ByVal RegId As String, ByVal MachineName As String, ByVal LastLoginDT As String, ByVal LocalAppFolder As String, ByVal SharedFolderPath As String, ByVal userState As Object)
            ' Lazy creation of the RegComp callback.
            If (Me.RegCompOperationCompleted Is Nothing) Then
                Me.RegCompOperationCompleted = AddressOf Me.OnRegCompOperationCompleted
            End If
            ' Queues the five-value request; completion arrives at OnRegCompOperationCompleted.
            Me.InvokeAsync("RegComp", New Object() {RegId, MachineName, LastLoginDT, LocalAppFolder, SharedFolderPath}, Me.RegCompOperationCompleted, userState)
        End Sub
        
        Private Sub OnRegCompOperationCompleted(ByVal arg As Object)
            If (Not (Me.RegCompCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises RegCompCompleted with the unchanged completion values.
                RaiseEvent RegCompCompleted(Me, New RegCompCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://support.jalnedex.ca/wsSupport/MsgGet", RequestNamespace:="https://support.jalnedex.ca/wsSupport", ResponseNamespace:="https://support.jalnedex.ca/wsSupport", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function MsgGet(ByVal RegId As String) As System.Data.DataSet
            ' One parameter, RegId, goes out; the reply is deserialized into a DataSet.
            Dim results() As Object = Me.Invoke("MsgGet", New Object() {RegId})
            ' Casts the lone return value to DataSet.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        '''<remarks/>
        Public Overloads Sub MsgGetAsync(ByVal RegId As String)
            ' Nothing is forwarded as the state object.
            Me.MsgGetAsync(RegId, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub MsgGetAsync(ByVal RegId As String, ByVal userState As Object)
            ' Lazy creation of the MsgGet callback, reused afterwards.
            If (Me.MsgGetOperationCompleted Is Nothing) Then
                Me.MsgGetOperationCompleted = AddressOf Me.OnMsgGetOperationCompleted
            End If
            ' Sends a one-item array; the callback posts the reply back to the calling context.
            Me.InvokeAsync("MsgGet", New Object() {RegId}, Me.MsgGetOperationCompleted, userState)
        End Sub
        
        Private Sub OnMsgGetOperationCompleted(ByVal arg As Object)
            ' Skips the event when MsgGetCompleted has no handler.
            If (Not (Me.MsgGetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the results for MsgGetCompleted subscribers.
                RaiseEvent MsgGetCompleted(Me, New MsgGetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://support.jalnedex.ca/wsSupport/MsgRead", RequestNamespace:="https://support.jalnedex.ca/wsSupport", ResponseNamespace:="https://support.jalnedex.ca/wsSupport", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function MsgRead(ByVal MessageId As String, ByVal ReadCompName As String, ByVal ReadUserName As String) As Integer
            ' MessageId is a String here, while RegMsgRead below takes its message id as an
            ' Integer; pass each the type its signature declares.
            Dim results() As Object = Me.Invoke("MsgRead", New Object() {MessageId, ReadCompName, ReadUserName})
            ' Unboxes the Integer reply value.
            Return CType(results(0),Integer)
        End Function
        
        '''<remarks/>
        Public Overloads Sub MsgReadAsync(ByVal MessageId As String, ByVal ReadCompName As String, ByVal ReadUserName As String)
            ' Forwards the three values and Nothing as userState.
            Me.MsgReadAsync(MessageId, ReadCompName, ReadUserName, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub MsgReadAsync(ByVal MessageId As String, ByVal ReadCompName As String, ByVal ReadUserName As String, ByVal userState As Object)
            ' Creates the MsgRead callback on first use.
            If (Me.MsgReadOperationCompleted Is Nothing) Then
                Me.MsgReadOperationCompleted = AddressOf Me.OnMsgReadOperationCompleted
            End If
            ' The array order MessageId, ReadCompName, ReadUserName must match the blocking
            ' overload.
            Me.InvokeAsync("MsgRead", New Object() {MessageId, ReadCompName, ReadUserName}, Me.MsgReadOperationCompleted, userState)
        End Sub
        
        Private Sub OnMsgReadOperationCompleted(ByVal arg As Object)
            If (Not (Me.MsgReadCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises MsgReadCompleted with the base class's completion data.
                RaiseEvent MsgReadCompleted(Me, New MsgReadCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://support.jalnedex.ca/wsSupport/genKeys", RequestNamespace:="https://support.jalnedex.ca/wsSupport", ResponseNamespace:="https://support.jalnedex.ca/wsSupport", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function genKeys(ByVal RegId As String) As Integer
            ' The lower-case operation name must match the method name exactly, because Invoke
            ' looks up this method by that string.
            Dim results() As Object = Me.Invoke("genKeys", New Object() {RegId})
            ' Unboxes the Integer result.
            Return CType(results(0),Integer)
        End Function
        
        '''<remarks/>
        Public Overloads Sub genKeysAsync(ByVal RegId As String)
            ' Forwards RegId with Nothing as state.
            Me.genKeysAsync(RegId, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub genKeysAsync(ByVal RegId As String, ByVal userState As Object)
            ' Lazily creates the callback for the genKeys operation.
            If (Me.genKeysOperationCompleted Is Nothing) Then
                Me.genKeysOperationCompleted = AddressOf Me.OngenKeysOperationCompleted
            End If
            ' Queues the one-parameter genKeys request.
            Me.InvokeAsync("genKeys", New Object() {RegId}, Me.genKeysOperationCompleted, userState)
        End Sub
        
        Private Sub OngenKeysOperationCompleted(ByVal arg As Object)
            If (Not (Me.genKeysCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises genKeysCompleted with the unchanged completion values.
                RaiseEvent genKeysCompleted(Me, New genKeysCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://support.jalnedex.ca/wsSupport/HotFixGet", RequestNamespace:="https://support.jalnedex.ca/wsSupport", ResponseNamespace:="https://support.jalnedex.ca/wsSupport", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HotFixGet(ByVal RegId As String) As System.Data.DataSet
            ' Sends RegId and deserializes the reply into a DataSet.
            Dim results() As Object = Me.Invoke("HotFixGet", New Object() {RegId})
            ' The first reply element is cast to DataSet.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        '''<remarks/>
        Public Overloads Sub HotFixGetAsync(ByVal RegId As String)
            ' Forwards RegId with Nothing as state.
            Me.HotFixGetAsync(RegId, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub HotFixGetAsync(ByVal RegId As String, ByVal userState As Object)
            ' Creates the HotFixGet callback once.
            If (Me.HotFixGetOperationCompleted Is Nothing) Then
                Me.HotFixGetOperationCompleted = AddressOf Me.OnHotFixGetOperationCompleted
            End If
            ' Queues the HotFixGet request without blocking.
            Me.InvokeAsync("HotFixGet", New Object() {RegId}, Me.HotFixGetOperationCompleted, userState)
        End Sub
        
        Private Sub OnHotFixGetOperationCompleted(ByVal arg As Object)
            If (Not (Me.HotFixGetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the results for HotFixGetCompleted subscribers.
                RaiseEvent HotFixGetCompleted(Me, New HotFixGetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://support.jalnedex.ca/wsSupport/HotFixRead", RequestNamespace:="https://support.jalnedex.ca/wsSupport", ResponseNamespace:="https://support.jalnedex.ca/wsSupport", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function HotFixRead(ByVal HotFixId As Integer, ByVal RanMachineName As String, ByVal RanUserName As String) As Integer
            ' HotFixId is boxed into the Object array and serialized as an integer element, unlike
            ' the string ids used by most other operations.
            Dim results() As Object = Me.Invoke("HotFixRead", New Object() {HotFixId, RanMachineName, RanUserName})
            ' Unboxes the Integer result.
            Return CType(results(0),Integer)
        End Function
        
        '''<remarks/>
        Public Overloads Sub HotFixReadAsync(ByVal HotFixId As Integer, ByVal RanMachineName As String, ByVal RanUserName As String)
            ' Forwards the three values plus Nothing.
            Me.HotFixReadAsync(HotFixId, RanMachineName, RanUserName, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub HotFixReadAsync(ByVal HotFixId As Integer, ByVal RanMachineName As String, ByVal RanUserName As String, ByVal userState As Object)
            ' Creates the HotFixRead callback on first use.
            If (Me.HotFixReadOperationCompleted Is Nothing) Then
                Me.HotFixReadOperationCompleted = AddressOf Me.OnHotFixReadOperationCompleted
            End If
            ' The boxed HotFixId goes first, matching the blocking overload's order.
            Me.InvokeAsync("HotFixRead", New Object() {HotFixId, RanMachineName, RanUserName}, Me.HotFixReadOperationCompleted, userState)
        End Sub
        
        Private Sub OnHotFixReadOperationCompleted(ByVal arg As Object)
            If (Not (Me.HotFixReadCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises HotFixReadCompleted with the completion values.
                RaiseEvent HotFixReadCompleted(Me, New HotFixReadCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://support.jalnedex.ca/wsSupport/GetRegMsg", RequestNamespace:="https://support.jalnedex.ca/wsSupport", ResponseNamespace:="https://support.jalnedex.ca/wsSupport", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetRegMsg(ByVal RegId As String) As System.Data.DataSet
            ' Sends RegId and returns the reply as a DataSet.
            Dim results() As Object = Me.Invoke("GetRegMsg", New Object() {RegId})
            ' Casts the single reply value to DataSet.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetRegMsgAsync(ByVal RegId As String)
            ' Forwards RegId with Nothing as state.
            Me.GetRegMsgAsync(RegId, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetRegMsgAsync(ByVal RegId As String, ByVal userState As Object)
            ' Lazily creates the GetRegMsg callback.
            If (Me.GetRegMsgOperationCompleted Is Nothing) Then
                Me.GetRegMsgOperationCompleted = AddressOf Me.OnGetRegMsgOperationCompleted
            End If
            ' Queues the GetRegMsg request; the reply is posted to OnGetRegMsgOperationCompleted.
            Me.InvokeAsync("GetRegMsg", New Object() {RegId}, Me.GetRegMsgOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetRegMsgOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetRegMsgCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the results for GetRegMsgCompleted subscribers.
                RaiseEvent GetRegMsgCompleted(Me, New GetRegMsgCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("https://support.jalnedex.ca/wsSupport/RegMsgRead", RequestNamespace:="https://support.jalnedex.ca/wsSupport", ResponseNamespace:="https://support.jalnedex.ca/wsSupport", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RegMsgRead(ByVal MsgId As Integer, ByVal MsgRcvdMachineName As String) As Integer
            ' MsgId is an Integer, boxed into the array before the machine name string.
            Dim results() As Object = Me.Invoke("RegMsgRead", New Object() {MsgId, MsgRcvdMachineName})
            ' Unboxes the Integer reply.
            Return CType(results(0),Integer)
        End Function
        
        '''<remarks/>
        Public Overloads Sub RegMsgReadAsync(ByVal MsgId As Integer, ByVal MsgRcvdMachineName As String)
            ' Forwards both values plus Nothing.
            Me.RegMsgReadAsync(MsgId, MsgRcvdMachineName, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub RegMsgReadAsync(ByVal MsgId As Integer, ByVal MsgRcvdMachineName As String, ByVal userState As Object)
            ' Creates the RegMsgRead callback once per instance.
            If (Me.RegMsgReadOperationCompleted Is Nothing) Then
                Me.RegMsgReadOperationCompleted = AddressOf Me.OnRegMsgReadOperationCompleted
            End If
            ' The array order MsgId, MsgRcvdMachineName matches the blocking overload.
            Me.InvokeAsync("RegMsgRead", New Object() {MsgId, MsgRcvdMachineName}, Me.RegMsgReadOperationCompleted, userState)
        End Sub
        
        Private Sub OnRegMsgReadOperationCompleted(ByVal arg As Object)
            If (Not (Me.RegMsgReadCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises RegMsgReadCompleted with the completion values.
                RaiseEvent RegMsgReadCompleted(Me, New RegMsgReadCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base, which finds the pending call whose userState is this same
            ' object. Calls started with a distinct state object can be cancelled individually.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats an address as local only when its host is named localhost and its port is 1024 or
        ''' higher. The constructor and the Url setter use it to decide whether default credentials
        ''' should follow the address.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A missing address is never treated as local, so the Uri constructor below is not
            ' reached for it.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed string makes the Uri constructor throw UriFormatException,
            ' which propagates out of the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' The host is compared by name with OrdinalIgnoreCase. A localhost address on port
            ' 5000 counts as local, as does one spelled in capitals. The same host on port 80, or
            ' a loopback IP address on port 8080, does not.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            ' Any other host, or a port below 1024, gives False.
            Return false
        End Function
    End Class
    
End Namespace
