' Stand-in for SQL Server Management Objects (Microsoft.SqlServer.Management.Smo and .Common):
' only the members SyneTec calls. It does its work by sending T-SQL over SqlClient to the server
' and raises the backup events from the server's messages.
Imports System.Data.SqlClient

Namespace Microsoft.SqlServer.Management.Common
    Public Class ServerMessageEventArgs
        Inherits EventArgs
        Public ReadOnly Property [Error] As SqlError
        Public Sub New(err As SqlError)
            [Error] = err
        End Sub
        Public Overrides Function ToString() As String
            If [Error] Is Nothing Then Return ""
            Return [Error].Message
        End Function
    End Class

    Public Delegate Sub ServerMessageEventHandler(sender As Object, e As ServerMessageEventArgs)

    Public Class ServerConnection
        Private oConnection As SqlConnection
        Public Property ConnectionString As String

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return oConnection IsNot Nothing AndAlso oConnection.State = ConnectionState.Open
            End Get
        End Property

        ''' <summary>The open connection, on the given database.</summary>
        Friend Function Open(database As String) As SqlConnection
            If Not IsOpen Then
                oConnection = New SqlConnection(ConnectionString)
                oConnection.Open()
            End If
            If database <> "" AndAlso oConnection.Database <> database Then oConnection.ChangeDatabase(database)
            Return oConnection
        End Function

        Friend Function Execute(database As String, sql As String, ParamArray parameters As Object()) As Object
            Using cmd As New SqlCommand(sql, Open(database))
                cmd.CommandTimeout = 0
                For i = 0 To parameters.Length - 1 Step 2
                    cmd.Parameters.AddWithValue(CStr(parameters(i)), parameters(i + 1))
                Next
                Return cmd.ExecuteScalar()
            End Using
        End Function

        Public Sub Disconnect()
            If oConnection IsNot Nothing Then oConnection.Close()
            oConnection = Nothing
        End Sub
    End Class
End Namespace

Namespace Microsoft.SqlServer.Management.Smo
    Public Class PercentCompleteEventArgs
        Inherits Microsoft.SqlServer.Management.Common.ServerMessageEventArgs
        Public ReadOnly Property Percent As Integer
        Public Sub New(err As SqlError, percent As Integer)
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
        Inaccessible = 992
    End Enum

    Public Enum RecoveryModel
        Full = 1
        BulkLogged = 2
        Simple = 3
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
        Friend ReadOnly Connection As Microsoft.SqlServer.Management.Common.ServerConnection

        Public Sub New(connection As Microsoft.SqlServer.Management.Common.ServerConnection)
            Me.Connection = connection
        End Sub

        ''' <summary>The database of that name, or Nothing when the server has none.</summary>
        Public ReadOnly Property Databases(name As String) As Database
            Get
                If Connection.Execute("", "SELECT name FROM sys.databases WHERE name = @name", "@name", name) Is Nothing Then Return Nothing
                Return New Database(Me, name)
            End Get
        End Property
    End Class

    Public Class DatabaseOptions
        Private ReadOnly oDatabase As Database
        Friend Sub New(db As Database)
            oDatabase = db
        End Sub
        Public Property RecoveryModel As RecoveryModel
            Get
                ' The getter reads the server's current model, so after a set it still shows the
                ' old value until Alter runs; SMO's property gives back the value just set.
                Return oDatabase.RecoveryModel
            End Get
            Set(value As RecoveryModel)
                oDatabase.PendingRecoveryModel = value
            End Set
        End Property
    End Class

    Public Class LogFile
        Private ReadOnly oDatabase As Database
        Private ReadOnly iFileId As Integer
        Friend Sub New(db As Database, fileId As Integer)
            oDatabase = db
            iFileId = fileId
        End Sub
        ''' <summary>
        ''' Only TRUNCATEONLY reaches the DBCC SHRINKFILE text in this stub, so NoTruncate and
        ''' EmptyFile shrink toward the target size like Default; SMO sends NOTRUNCATE or EMPTYFILE
        ''' for those methods.
        ''' </summary>
        Public Sub Shrink(newSizeInMB As Integer, method As ShrinkMethod)
            oDatabase.Server.Connection.Execute(oDatabase.Name, "DBCC SHRINKFILE (" & iFileId & ", " & newSizeInMB & If(method = ShrinkMethod.TruncateOnly, ", TRUNCATEONLY", "") & ")")
        End Sub
    End Class

    Public Class Database
        Friend ReadOnly Server As Server
        Public ReadOnly Property Name As String

        Friend Sub New(srv As Server, name As String)
            Server = srv
            Me.Name = name
        End Sub

        Private Function Column(name As String) As String
            Return CStr(Server.Connection.Execute("", "SELECT " & name & " FROM sys.databases WHERE name = @name", "@name", Me.Name))
        End Function

        Public ReadOnly Property Status As DatabaseStatus
            Get
                Select Case Column("state_desc")
                    Case "ONLINE" : Return DatabaseStatus.Normal
                    Case "RESTORING" : Return DatabaseStatus.Restoring
                    Case "RECOVERING" : Return DatabaseStatus.Recovering
                    Case "RECOVERY_PENDING" : Return DatabaseStatus.RecoveryPending
                    Case "SUSPECT" : Return DatabaseStatus.Suspect
                    Case "EMERGENCY" : Return DatabaseStatus.EmergencyMode
                    Case "OFFLINE" : Return DatabaseStatus.Offline
                    Case Else : Return DatabaseStatus.Inaccessible
                End Select
            End Get
        End Property

        Public ReadOnly Property RecoveryModel As RecoveryModel
            Get
                Select Case Column("recovery_model_desc")
                    Case "FULL" : Return RecoveryModel.Full
                    Case "BULK_LOGGED" : Return RecoveryModel.BulkLogged
                    Case Else : Return RecoveryModel.Simple
                End Select
            End Get
        End Property

        ' A recovery model set through DatabaseOptions, sent to the server by Alter.
        Friend PendingRecoveryModel As RecoveryModel?

        Public Sub Alter()
            If PendingRecoveryModel.HasValue Then
                Server.Connection.Execute("", "ALTER DATABASE [" & Name.Replace("]", "]]") & "] SET RECOVERY " & If(PendingRecoveryModel.Value = RecoveryModel.BulkLogged, "BULK_LOGGED", PendingRecoveryModel.Value.ToString().ToUpperInvariant()))
                PendingRecoveryModel = Nothing
            End If
        End Sub

        Public ReadOnly Property DatabaseOptions As DatabaseOptions
            Get
                Return New DatabaseOptions(Me)
            End Get
        End Property

        ''' <summary>The database's log files in file order.</summary>
        Public ReadOnly Property LogFiles(index As Integer) As LogFile
            Get
                Dim ids As New List(Of Integer)
                Using cmd As New SqlCommand("SELECT file_id FROM sys.database_files WHERE type = 1 ORDER BY file_id", Server.Connection.Open(Name))
                    Using rs = cmd.ExecuteReader()
                        While rs.Read()
                            ids.Add(rs.GetInt32(0))
                        End While
                    End Using
                End Using
                Return New LogFile(Me, ids(index))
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
        Public Property LogTruncation As BackupTruncateLogType = BackupTruncateLogType.Truncate
        Public ReadOnly Property Devices As New List(Of BackupDeviceItem)

        ''' <summary>SqlBackup runs to its end before it returns, so there is nothing to wait for.</summary>
        Public Sub Wait()
        End Sub

        ''' <summary>
        ''' Sends BACKUP DATABASE or BACKUP LOG to the devices, with the server's percent (3211)
        ''' and completion (3014) messages raised as PercentComplete and Complete, the rest as
        ''' Information.
        ''' </summary>
        Public Sub SqlBackup(srv As Server)
            Dim sql As New Text.StringBuilder(If(Action = BackupActionType.Log, "BACKUP LOG @db TO ", "BACKUP DATABASE @db TO "))
            For i = 0 To Devices.Count - 1
                ' Every device is written as DISK whatever its DeviceType, and Action Files is
                ' sent as a whole-database backup; SMO names tape and logical devices as such.
                sql.Append(If(i > 0, ", ", "") & "DISK = @dev" & i)
            Next
            ' NOINIT and STATS = 10 are fixed in this stub; SMO takes them from its Initialize and
            ' PercentCompleteNotification properties, which this stub does not offer.
            sql.Append(" WITH " & If(FormatMedia, "FORMAT", "NOFORMAT") & ", NOINIT, NAME = @name, DESCRIPTION = @desc, STATS = 10")
            If Incremental Then sql.Append(", DIFFERENTIAL")
            If Action = BackupActionType.Log AndAlso LogTruncation = BackupTruncateLogType.NoTruncate Then sql.Append(", NO_TRUNCATE")

            Dim cn = srv.Connection.Open("")
            Dim handler As SqlInfoMessageEventHandler = AddressOf OnInfoMessage
            AddHandler cn.InfoMessage, handler
            Try
                Using cmd As New SqlCommand(sql.ToString(), cn)
                    cmd.CommandTimeout = 0
                    cmd.Parameters.AddWithValue("@db", Database)
                    For i = 0 To Devices.Count - 1
                        cmd.Parameters.AddWithValue("@dev" & i, Devices(i).Name)
                    Next
                    cmd.Parameters.AddWithValue("@name", If(BackupSetName, ""))
                    cmd.Parameters.AddWithValue("@desc", If(BackupSetDescription, ""))
                    cmd.ExecuteNonQuery()
                End Using
            Finally
                RemoveHandler cn.InfoMessage, handler
            End Try
        End Sub

        Private Sub OnInfoMessage(sender As Object, e As SqlInfoMessageEventArgs)
            For Each err As SqlError In e.Errors
                Select Case err.Number
                    Case 3211
                        RaiseEvent PercentComplete(Me, New PercentCompleteEventArgs(err, CInt(Val(err.Message))))
                    Case 3014
                        RaiseEvent Complete(Me, New Microsoft.SqlServer.Management.Common.ServerMessageEventArgs(err))
                    Case Else
                        RaiseEvent Information(Me, New Microsoft.SqlServer.Management.Common.ServerMessageEventArgs(err))
                End Select
            Next
        End Sub
    End Class
End Namespace
