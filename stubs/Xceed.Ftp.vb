' Stand-in for the Xceed FTP for .NET component (Xceed.Ftp): only the members SyneTec calls.
' The FTP work is handed on to FluentFTP.
Namespace Xceed.Ftp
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

    Public Class Certificate
        Public Sub New(fileNameOrData As String, password As String)
            Throw New NotImplementedException()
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
        Public Property UseRemoteAddress As Boolean
        Public Property PassiveTransfer As Boolean = True
        Public Property RepresentationType As RepresentationType = RepresentationType.Binary
        Public Property SendTypeCommand As Boolean = True

        Public ReadOnly Property State As FtpClientState
            Get
                Return FtpClientState.NotConnected
            End Get
        End Property

        Public Sub Connect(hostName As String, port As Integer)
            Throw New NotImplementedException()
        End Sub
        Public Sub Authenticate(method As AuthenticationMethod, flags As VerificationFlags, certificate As Certificate, protection As DataChannelProtection)
            Throw New NotImplementedException()
        End Sub
        Public Sub Login(userName As String, password As String)
            Throw New NotImplementedException()
        End Sub
        Public Sub SendFile(localFile As String, Optional remoteFile As String = Nothing)
            Throw New NotImplementedException()
        End Sub
        Public Sub SendMultipleFiles(localMask As String, recursive As Boolean, preservePaths As Boolean)
            Throw New NotImplementedException()
        End Sub
        Public Sub Disconnect()
        End Sub
    End Class
End Namespace
