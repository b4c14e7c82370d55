' Stand-in for the Windows Task Scheduler 2.0 interop (TaskScheduler): only the types SyneTec
' names. The Windows Task Scheduler service is not on this machine, so Connect says so.
Namespace TaskScheduler
    Public Enum _TASK_INSTANCES_POLICY
        TASK_INSTANCES_PARALLEL = 0
        TASK_INSTANCES_QUEUE = 1
        TASK_INSTANCES_IGNORE_NEW = 2
        TASK_INSTANCES_STOP_EXISTING = 3
    End Enum
    Public Enum _TASK_TRIGGER_TYPE2
        TASK_TRIGGER_DAILY = 2
    End Enum
    Public Enum _TASK_ACTION_TYPE
        TASK_ACTION_EXEC = 0
    End Enum
    Public Enum _TASK_CREATION
        TASK_CREATE_OR_UPDATE = 6
    End Enum
    Public Enum _TASK_LOGON_TYPE
        TASK_LOGON_PASSWORD = 1
        TASK_LOGON_SERVICE_ACCOUNT = 5
    End Enum

    Public Interface ITaskService
        Sub Connect()
        Function GetFolder(path As String) As ITaskFolder
        Function NewTask(flags As Integer) As ITaskDefinition
    End Interface
    Public Interface ITaskFolder
        Function RegisterTaskDefinition(path As String, definition As ITaskDefinition, flags As Integer, userId As Object, password As Object, logonType As _TASK_LOGON_TYPE, sddl As Object) As IRegisteredTask
        Sub DeleteTask(name As String, flags As Integer)
        Function GetTask(path As String) As IRegisteredTask
    End Interface
    Public Interface IRegisteredTask
        ReadOnly Property Definition As ITaskDefinition
    End Interface
    Public Interface ITaskDefinition
        ReadOnly Property RegistrationInfo As IRegistrationInfo
        ReadOnly Property Settings As ITaskSettings
        ReadOnly Property Triggers As ITriggerCollection
        ReadOnly Property Actions As IActionCollection
    End Interface
    Public Interface IRegistrationInfo
        Property Author As String
        Property Description As String
    End Interface
    Public Interface ITaskSettings
        Property DisallowStartIfOnBatteries As Boolean
        Property AllowDemandStart As Boolean
        Property MultipleInstances As _TASK_INSTANCES_POLICY
        Property StopIfGoingOnBatteries As Boolean
        Property ExecutionTimeLimit As String
        Property Enabled As Boolean
    End Interface
    Public Interface ITrigger
        Property Id As String
        Property ExecutionTimeLimit As String
        Property StartBoundary As String
        Property Enabled As Boolean
    End Interface
    Public Interface IDailyTrigger
        Inherits ITrigger
        Property DaysInterval As Short
    End Interface
    Public Interface ITriggerCollection
        Function Create(type As _TASK_TRIGGER_TYPE2) As ITrigger
        Default ReadOnly Property Item(index As Integer) As ITrigger
    End Interface
    Public Interface IAction
        Property Id As String
    End Interface
    Public Interface IExecAction
        Inherits IAction
        Property Path As String
        Property Arguments As String
        Property WorkingDirectory As String
    End Interface
    Public Interface IActionCollection
        Function Create(type As _TASK_ACTION_TYPE) As IAction
    End Interface

    Public Class TaskScheduler
        Implements ITaskService
        Public Sub Connect() Implements ITaskService.Connect
            Throw New Runtime.InteropServices.COMException("The Task Scheduler service is not available on this machine.")
        End Sub
        Public Function GetFolder(path As String) As ITaskFolder Implements ITaskService.GetFolder
            Throw New Runtime.InteropServices.COMException("The Task Scheduler service is not available on this machine.")
        End Function
        Public Function NewTask(flags As Integer) As ITaskDefinition Implements ITaskService.NewTask
            Throw New Runtime.InteropServices.COMException("The Task Scheduler service is not available on this machine.")
        End Function
    End Class
End Namespace
