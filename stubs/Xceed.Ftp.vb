' Stand-in for the Xceed FTP for .NET component (Xceed.Ftp): only the members SyneTec calls.
' The FTP work is handed on to FluentFTP: plain FTP by default, explicit/implicit FTPS when
' Authenticate asks for it; FluentFTP's errors come out as the Xceed exception types.
Imports System.IO
Imports System.Linq
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports Fluent = FluentFTP

Namespace Xceed.Ftp
    ''' <summary>
    ''' Any key, or none, is accepted here without a check, whereas the Xceed component will not
    ''' work until a valid key is set.
    ''' </summary>
    Public Class Licenser
        Public Shared Property LicenseKey As String
    End Class

    Public Enum AuthenticationMethod
        None = 0
        Ssl = 1
        Tls = 2
    End Enum

    <Flags>
    Public Enum VerificationFlags
        None = 0
        IgnoreInvalidName = 1
        IgnoreExpired = 2
        IgnoreUntrustedRoot = 4
        IgnoreAll = 7
    End Enum

    Public Enum DataChannelProtection
        Clear = 0
        [Private] = 1
    End Enum

    Public Enum RepresentationType
        Ascii = 0
        Binary = 1
    End Enum

    Public Enum FtpClientState
        NotConnected = 0
        Connected = 1
        Busy = 2
    End Enum

    ' An X509 client certificate: a certificate file (.pfx/.p12) or its raw data (the certificate's
    ' bytes, or the bytes of its Base64 text), with its password.
    Public Class Certificate
        Friend ReadOnly X509 As X509Certificate2
        Public Sub New(fileName As String, password As String)
            X509 = New X509Certificate2(fileName, password)
        End Sub
        Public Sub New(rawData As Byte(), password As String)
            Dim data As Byte() = rawData
            Try
                data = Convert.FromBase64String(System.Text.Encoding.ASCII.GetString(rawData))
            Catch ex As FormatException
            End Try
            X509 = New X509Certificate2(data, password)
        End Sub
    End Class

    Public Class FtpException
        Inherits Exception
        Public Sub New(message As String, Optional inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class
    Public Class FtpAbortException
        Inherits FtpException
        Public Sub New(message As String, Optional inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class
    Public Class FtpInternalException
        Inherits FtpException
        Public Sub New(message As String, Optional inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class
    Public Class FtpInvalidStateException
        Inherits FtpException
        Public Sub New(message As String, Optional inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class
    Public Class FtpTimeoutException
        Inherits FtpException
        Public Sub New(message As String, Optional inner As Exception = Nothing)
            MyBase.New(message, inner)
        End Sub
    End Class
    Public Class FtpReplyException
        Inherits FtpException
        Public ReadOnly Property Reply As String
        Public Sub New(reply As String, Optional inner As Exception = Nothing)
            MyBase.New(reply, inner)
            Me.Reply = reply
        End Sub
    End Class

    Public Class FileTransferStatusEventArgs
        Inherits EventArgs
        Public Property LocalFilename As String
        Public Property AllBytesTransferred As Long
        Public Property AllBytesTotal As Long
        Public Property AllBytesPercent As Integer
    End Class

    Public Delegate Sub FileTransferStatusEventHandler(sender As Object, e As FileTransferStatusEventArgs)

    Public Class FtpClient
        Public Event FileTransferStatus As FileTransferStatusEventHandler
        Public Property SynchronizingObject As System.ComponentModel.ISynchronizeInvoke
        ' Passive with the control connection's address (PASVEX) when True, else the PASV reply's.
        Public Property UseRemoteAddress As Boolean
        Public Property PassiveTransfer As Boolean = True
        Public Property RepresentationType As RepresentationType = RepresentationType.Binary
        ' FluentFTP sends TYPE itself when it needs to; False is kept but changes nothing.
        Public Property SendTypeCommand As Boolean = True

        Private _host As String
        Private _port As Integer
        Private _method As AuthenticationMethod = AuthenticationMethod.None
        Private _flags As VerificationFlags = VerificationFlags.None
        Private _certificate As Certificate
        Private _protection As DataChannelProtection = DataChannelProtection.Private
        Private _ftp As Fluent.FtpClient
        Private _busy As Boolean

        Public ReadOnly Property State As FtpClientState
            Get
                If _host Is Nothing OrElse (_ftp IsNot Nothing AndAlso Not _ftp.IsConnected) Then Return FtpClientState.NotConnected
                Return If(_busy, FtpClientState.Busy, FtpClientState.Connected)
            End Get
        End Property

        ' The session itself is opened by Login (FluentFTP connects and logs in in one step), so
        ' Connect and Authenticate only note what Login will do.
        Public Sub Connect(hostName As String, port As Integer)
            If State <> FtpClientState.NotConnected Then Throw New FtpInvalidStateException("The client is already connected.")
            ' Nothing reaches the server until Login, so an unreachable host or a failed handshake
            ' shows only there, whereas Xceed's Connect and Authenticate fail on their own.
            _host = hostName
            _port = port
        End Sub

        ' Ssl or Tls: explicit FTPS (AUTH), implicit on port 990; Tls asks for TLS 1.2.
        Public Sub Authenticate(method As AuthenticationMethod, flags As VerificationFlags, certificate As Certificate, protection As DataChannelProtection)
            _method = method
            _flags = flags
            _certificate = certificate
            _protection = protection
        End Sub

        Public Sub Login(userName As String, password As String)
            If _host Is Nothing Then Throw New FtpInvalidStateException("The client is not connected.")
            Dim cfg As New Fluent.FtpConfig With {.ConnectTimeout = 30000, .ReadTimeout = 60000, .DataConnectionConnectTimeout = 30000, .DataConnectionReadTimeout = 60000}
            If _method <> AuthenticationMethod.None Then
                cfg.EncryptionMode = If(_port = 990, Fluent.FtpEncryptionMode.Implicit, Fluent.FtpEncryptionMode.Explicit)
                cfg.DataConnectionEncryption = (_protection = DataChannelProtection.Private)
                If _method = AuthenticationMethod.Tls Then cfg.SslProtocols = System.Security.Authentication.SslProtocols.Tls12
                If _certificate IsNot Nothing Then cfg.ClientCertificates.Add(_certificate.X509)
            End If
            _ftp = New Fluent.FtpClient(_host, userName, password, _port, cfg, Nothing)
            AddHandler _ftp.ValidateCertificate, AddressOf OnValidateCertificate
            Dim started = Now
            Try
                _ftp.Connect()
            Catch ex As Exception
                _ftp.Dispose()
                _ftp = Nothing
                ' FluentFTP under Mono reports a refused connection as an immediate TimeoutException.
                If TypeOf ex Is TimeoutException AndAlso (Now - started).TotalMilliseconds < cfg.ConnectTimeout / 2 Then
                    ex = New FtpException("Could not connect to " & _host & ":" & _port & ".", ex)
                End If
                _host = Nothing
                Throw Map(ex)
            End Try
        End Sub

        ' The local name as the program writes it ("\" separators; a leading "\" or a relative name
        ' is taken from the local current folder, Environment.CurrentDirectory).
        Public Sub SendFile(localFile As String, Optional remoteFile As String = Nothing)
            Dim sLocal = LocalName(localFile)
            If Not File.Exists(sLocal) Then Throw New FtpException("The local file """ & localFile & """ does not exist.")
            Send({sLocal}, {If(String.IsNullOrEmpty(remoteFile), Path.GetFileName(sLocal), remoteFile.Replace("\"c, "/"c))})
        End Sub

        ' localMask: a folder and a file mask with * and ?, sent to the remote current folder.
        Public Sub SendMultipleFiles(localMask As String, recursive As Boolean, preservePaths As Boolean)
            Dim sMask = LocalName(localMask)
            Dim sFolder = Path.GetDirectoryName(sMask)
            Dim files = Directory.GetFiles(sFolder, Path.GetFileName(sMask), If(recursive, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
            If files.Length = 0 Then Throw New FtpException("No local file matches """ & localMask & """.")
            Array.Sort(files, StringComparer.Ordinal)
            Send(files, files.Select(Function(f) If(preservePaths, f.Substring(sFolder.Length).TrimStart(Path.DirectorySeparatorChar).Replace(Path.DirectorySeparatorChar, "/"c), Path.GetFileName(f))).ToArray())
        End Sub

        Public Sub Disconnect()
            If _ftp IsNot Nothing Then
                Try
                    _ftp.Disconnect()
                Catch ex As Exception
                End Try
                _ftp.Dispose()
                _ftp = Nothing
            End If
            _host = Nothing
        End Sub

        Private Sub Send(localFiles As String(), remoteFiles As String())
            If _ftp Is Nothing OrElse Not _ftp.IsConnected Then Throw New FtpInvalidStateException("The client is not logged in.")
            If _busy Then Throw New FtpInvalidStateException("The client is busy.")
            _ftp.Config.DataConnectionType = If(Not PassiveTransfer, Fluent.FtpDataConnectionType.AutoActive, If(UseRemoteAddress, Fluent.FtpDataConnectionType.PASVEX, Fluent.FtpDataConnectionType.PASV))
            _ftp.Config.UploadDataType = If(RepresentationType = RepresentationType.Ascii, Fluent.FtpDataType.ASCII, Fluent.FtpDataType.Binary)
            Dim total = localFiles.Sum(Function(f) New FileInfo(f).Length), done As Long = 0
            _busy = True
            Try
                For i = 0 To localFiles.Length - 1
                    Dim sLocal = localFiles(i)
                    Dim status = _ftp.UploadFile(sLocal, remoteFiles(i), Fluent.FtpRemoteExists.Overwrite, False, Fluent.FtpVerify.None,
                                                 Sub(p) Report(sLocal, done + Math.Max(0, p.TransferredBytes), total))
                    If status <> Fluent.FtpStatus.Success Then Throw New FtpException("The file """ & sLocal & """ was not sent.")
                    done += New FileInfo(sLocal).Length
                    Report(sLocal, done, total)
                Next
            Catch ex As Exception
                Throw Map(ex)
            Finally
                _busy = False
            End Try
        End Sub

        ' FileTransferStatus, through SynchronizingObject when the caller is on another thread.
        Private Sub Report(localFile As String, transferred As Long, total As Long)
            Dim e As New FileTransferStatusEventArgs With {.LocalFilename = localFile, .AllBytesTotal = total,
                .AllBytesTransferred = Math.Min(transferred, total), .AllBytesPercent = If(total > 0, CInt(Math.Min(transferred, total) * 100 \ total), 100)}
            Dim so = SynchronizingObject
            If so IsNot Nothing AndAlso so.InvokeRequired Then
                so.Invoke(New FileTransferStatusEventHandler(AddressOf RaiseStatus), {Me, e})
            Else
                RaiseStatus(Me, e)
            End If
        End Sub
        Private Sub RaiseStatus(sender As Object, e As FileTransferStatusEventArgs)
            RaiseEvent FileTransferStatus(sender, e)
        End Sub

        ' A server certificate with errors passes only where VerificationFlags say to ignore them.
        Private Sub OnValidateCertificate(control As Object, e As Fluent.FtpSslValidationEventArgs)
            ' Only the VerificationFlags decide here, whereas the Xceed client also raises
            ' CertificateReceived so the program can accept or reject a certificate itself.
            Dim errs = e.PolicyErrors
            Dim ok = (errs And SslPolicyErrors.RemoteCertificateNotAvailable) = 0 AndAlso
                     ((errs And SslPolicyErrors.RemoteCertificateNameMismatch) = 0 OrElse _flags.HasFlag(VerificationFlags.IgnoreInvalidName))
            If ok AndAlso (errs And SslPolicyErrors.RemoteCertificateChainErrors) <> 0 Then
                If e.Chain Is Nothing OrElse e.Chain.ChainStatus.Length = 0 Then
                    ok = _flags.HasFlag(VerificationFlags.IgnoreUntrustedRoot)
                Else
                    For Each s In e.Chain.ChainStatus
                        Select Case s.Status
                            Case X509ChainStatusFlags.NoError
                            Case X509ChainStatusFlags.NotTimeValid, X509ChainStatusFlags.NotTimeNested
                                ok = ok AndAlso _flags.HasFlag(VerificationFlags.IgnoreExpired)
                            Case X509ChainStatusFlags.UntrustedRoot, X509ChainStatusFlags.PartialChain
                                ok = ok AndAlso _flags.HasFlag(VerificationFlags.IgnoreUntrustedRoot)
                            Case Else
                                ok = False
                        End Select
                    Next
                End If
            End If
            e.Accept = ok
        End Sub

        Private Shared Function LocalName(name As String) As String
            Dim s = If(name.StartsWith("\") AndAlso Not name.StartsWith("\\"), name.Substring(1), name)
            If Path.DirectorySeparatorChar <> "\"c Then s = s.Replace("\"c, Path.DirectorySeparatorChar)
            Dim i = s.LastIndexOf(Path.DirectorySeparatorChar)
            Dim sFolder = Path.GetFullPath(Path.Combine(Environment.CurrentDirectory, If(i < 0, ".", s.Substring(0, i + 1))))
            Return Path.Combine(sFolder, s.Substring(i + 1))
        End Function

        ' FluentFTP's errors as the Xceed types: a server's error reply (a refused login too) is an
        ' FtpReplyException with the reply text, a timeout an FtpTimeoutException.
        Private Shared Function Map(ex As Exception) As Exception
            If TypeOf ex Is FtpException Then Return ex
            Dim inner = ex
            Do While inner IsNot Nothing
                Dim cmd = TryCast(inner, Fluent.Exceptions.FtpCommandException)
                If cmd IsNot Nothing Then ' its Message reads "Code: 530 Message: Login incorrect."
                    Dim text = System.Text.RegularExpressions.Regex.Replace(cmd.Message, "^Code:\s*\S*\s*Message:\s*", "")
                    Return New FtpReplyException((cmd.CompletionCode & " " & text).Trim(), ex)
                End If
                Dim sock = TryCast(inner, System.Net.Sockets.SocketException)
                If TypeOf inner Is TimeoutException OrElse (sock IsNot Nothing AndAlso sock.SocketErrorCode = System.Net.Sockets.SocketError.TimedOut) Then Return New FtpTimeoutException(inner.Message, ex)
                inner = inner.InnerException
            Loop
            If TypeOf ex Is Fluent.Exceptions.FtpException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is System.Net.Sockets.SocketException OrElse
               TypeOf ex Is System.Security.Authentication.AuthenticationException Then Return New FtpException(ex.Message, ex)
            Return New FtpInternalException(ex.Message, ex)
        End Function
    End Class
End Namespace
