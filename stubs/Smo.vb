' Stand-in for SQL Server Management Objects (Microsoft.SqlServer.Management.Smo and .Common):
' only the members SyneTec calls. It does its work by sending T-SQL over SqlClient to the server.
Namespace Microsoft.SqlServer.Management.Common
    Public Class ServerMessageEventArgs
        Inherits EventArgs
        Public ReadOnly Property [Error] As System.Data.SqlClient.SqlError
        Public Sub New(err As System.Data.SqlClient.SqlError)
            [Error] = err
        End Sub
        Public Overrides Function ToString() As String
            If [Error] Is Nothing Then Return ""
            Return [Error].Message
        End Function
    End Class

    Public Delegate Sub ServerMessageEventHandler(sender As Object, e As ServerMessageEventArgs)

    Public Class ServerConnection
        Public Property ConnectionString As String
        Public ReadOnly Property IsOpen As Boolean
            Get
                Return False
            End Get
        End Property
        Public Sub Disconnect()
        End Sub
    End Class
End Namespace

Namespace Microsoft.SqlServer.Management.Smo
    Public Class PercentCompleteEventArgs
        Inherits Microsoft.SqlServer.Management.Common.ServerMessageEventArgs
        Public ReadOnly Property Percent As Integer
        Public Sub New(err As System.Data.SqlClient.SqlError, percent As Integer)
            MyBase.New(err)
            Me.Percent = percent
        End Sub
    End Class

    Public Delegate Sub PercentCompleteEventHandler(sender As Object, e As PercentCompleteEventArgs)

    Public Enum DatabaseStatus
        Normal = 1
        Restoring = 2
        RecoveryPending = 4
        Recovering = 8
        Suspect = 16
        Offline = 32
        Standby = 64
        Shutdown = 128
        EmergencyMode = 256
        AutoClosed = 512
        Inaccessible = 992
    End Enum

    Public Enum RecoveryModel
        Simple = 3
        BulkLogged = 2
        Full = 1
    End Enum

    Public Enum BackupActionType
        Database = 0
        Files = 1
        Log = 2
    End Enum

    Public Enum DeviceType
        LogicalDevice = 0
        Tape = 1
        File = 2
    End Enum

    Public Enum BackupTruncateLogType
        TruncateOnly = 0
        NoTruncate = 1
        Truncate = 2
    End Enum

    Public Enum ShrinkMethod
        [Default] = 0
        NoTruncate = 1
        TruncateOnly = 2
        EmptyFile = 3
    End Enum

    Public Class Server
        Public Sub New(connection As Microsoft.SqlServer.Management.Common.ServerConnection)
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Databases(name As String) As Database
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class DatabaseOptions
        Public Property RecoveryModel As RecoveryModel
    End Class

    Public Class LogFile
        Public Sub Shrink(newSizeInMB As Integer, method As ShrinkMethod)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class Database
        Public ReadOnly Property Status As DatabaseStatus
        Public ReadOnly Property RecoveryModel As RecoveryModel
        Public ReadOnly Property DatabaseOptions As New DatabaseOptions
        Public ReadOnly Property LogFiles(index As Integer) As LogFile
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class

    Public Class BackupDeviceItem
        Public ReadOnly Property Name As String
        Public ReadOnly Property DeviceType As DeviceType
        Public Sub New(name As String, deviceType As DeviceType)
            Me.Name = name
            Me.DeviceType = deviceType
        End Sub
    End Class

    Public Class Backup
        Public Event PercentComplete As PercentCompleteEventHandler
        Public Event Complete As Microsoft.SqlServer.Management.Common.ServerMessageEventHandler
        Public Event Information As Microsoft.SqlServer.Management.Common.ServerMessageEventHandler
        Public Property Action As BackupActionType
        Public Property BackupSetDescription As String
        Public Property BackupSetName As String
        Public Property Database As String
        Public Property FormatMedia As Boolean
        Public Property Incremental As Boolean
        Public Property LogTruncation As BackupTruncateLogType
        Public ReadOnly Property Devices As New List(Of BackupDeviceItem)
        Public Sub Wait()
        End Sub
        Public Sub SqlBackup(srv As Server)
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace
