' Stand-in for the Windows Task Scheduler 2.0 interop (TaskScheduler): only the types and members
' SyneTec names. The service isn't on this machine: a registered task is kept as a task XML file,
' named as the task, in %windir%\system32\Tasks, where a later run, the schtasks stand-in and the
' Task Scheduler console stand-in (stubs/windows/) find it. Nothing runs the tasks.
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
        Private sFolder As String

        Public Sub Connect() Implements ITaskService.Connect
            If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("windir")) Then
                Throw New Runtime.InteropServices.COMException("The Task Scheduler service is not available on this machine.")
            End If
            sFolder = IO.Path.Combine(Environment.GetEnvironmentVariable("windir"), "system32", "Tasks")
            IO.Directory.CreateDirectory(sFolder)
        End Sub
        Public Function GetFolder(path As String) As ITaskFolder Implements ITaskService.GetFolder
            ' The path argument is ignored here, so every folder is the one Tasks directory. The
            ' real service returns the folder named by path, and fails if that folder doesn't
            ' exist.
            Return New TaskFolder With {.sFolder = sFolder}
        End Function
        Public Function NewTask(flags As Integer) As ITaskDefinition Implements ITaskService.NewTask
            Return New TaskDefinition
        End Function
    End Class

    Friend Class TaskFolder
        Implements ITaskFolder
        Friend sFolder As String

        Private Function TaskFile(name As String) As String
            Return IO.Path.Combine(sFolder, name.TrimStart("\"c))
        End Function
        Public Function RegisterTaskDefinition(path As String, definition As ITaskDefinition, flags As Integer, userId As Object, password As Object, logonType As _TASK_LOGON_TYPE, sddl As Object) As IRegisteredTask Implements ITaskFolder.RegisterTaskDefinition
            Dim oTask = CType(definition, TaskDefinition)
            ' The password is checked by Windows and kept by it in its own store; it isn't written here.
            Dim xTask = <Task>
                            <RegistrationInfo>
                                <Author><%= oTask.RegistrationInfo.Author %></Author>
                                <Description><%= oTask.RegistrationInfo.Description %></Description>
                            </RegistrationInfo>
                            <Triggers><%= From t As DailyTrigger In oTask.Triggers.oItems Select
                                          <CalendarTrigger id=<%= t.Id %>>
                                              <StartBoundary><%= t.StartBoundary %></StartBoundary>
                                              <ExecutionTimeLimit><%= t.ExecutionTimeLimit %></ExecutionTimeLimit>
                                              <Enabled><%= t.Enabled %></Enabled>
                                              <ScheduleByDay><DaysInterval><%= t.DaysInterval %></DaysInterval></ScheduleByDay>
                                          </CalendarTrigger> %></Triggers>
                            <Principals><Principal><UserId><%= userId %></UserId><LogonType><%= logonType %></LogonType></Principal></Principals>
                            <Settings>
                                <DisallowStartIfOnBatteries><%= oTask.Settings.DisallowStartIfOnBatteries %></DisallowStartIfOnBatteries>
                                <StopIfGoingOnBatteries><%= oTask.Settings.StopIfGoingOnBatteries %></StopIfGoingOnBatteries>
                                <AllowStartOnDemand><%= oTask.Settings.AllowDemandStart %></AllowStartOnDemand>
                                <MultipleInstancesPolicy><%= oTask.Settings.MultipleInstances %></MultipleInstancesPolicy>
                                <ExecutionTimeLimit><%= oTask.Settings.ExecutionTimeLimit %></ExecutionTimeLimit>
                                <Enabled><%= oTask.Settings.Enabled %></Enabled>
                            </Settings>
                            <Actions><%= From a As ExecAction In oTask.Actions.oItems Select
                                         <Exec id=<%= a.Id %>>
                                             <Command><%= a.Path %></Command>
                                             <Arguments><%= a.Arguments %></Arguments>
                                             <WorkingDirectory><%= a.WorkingDirectory %></WorkingDirectory>
                                         </Exec> %></Actions>
                        </Task>
            ' In this stub, flags, password and sddl are ignored, and a file of the same name is
            ' always replaced. The real service checks the account and, without the update flag,
            ' refuses a task that already exists.
            xTask.Save(TaskFile(path))
            Return New RegisteredTask With {.oDefinition = oTask}
        End Function
        Public Sub DeleteTask(name As String, flags As Integer) Implements ITaskFolder.DeleteTask
            If Not IO.File.Exists(TaskFile(name)) Then Throw New IO.FileNotFoundException("The system cannot find the file specified.", name)
            IO.File.Delete(TaskFile(name))
        End Sub
        Public Function GetTask(path As String) As IRegisteredTask Implements ITaskFolder.GetTask
            If Not IO.File.Exists(TaskFile(path)) Then Throw New IO.FileNotFoundException("The system cannot find the file specified.", path)
            Dim xTask = XElement.Load(TaskFile(path))
            ' Only the registration info, triggers and actions are read back here. Settings keep
            ' this stub's defaults, whereas the real service returns the definition as it was
            ' registered.
            Dim oTask As New TaskDefinition
            oTask.RegistrationInfo.Author = xTask.<RegistrationInfo>.<Author>.Value
            oTask.RegistrationInfo.Description = xTask.<RegistrationInfo>.<Description>.Value
            For Each xTrigger In xTask.<Triggers>.<CalendarTrigger>
                oTask.Triggers.oItems.Add(New DailyTrigger With {.Id = xTrigger.@id, .StartBoundary = xTrigger.<StartBoundary>.Value, .ExecutionTimeLimit = xTrigger.<ExecutionTimeLimit>.Value, .Enabled = CBool(xTrigger.<Enabled>.Value), .DaysInterval = CShort(xTrigger...<DaysInterval>.Value)})
            Next
            For Each xAction In xTask.<Actions>.<Exec>
                oTask.Actions.oItems.Add(New ExecAction With {.Id = xAction.@id, .Path = xAction.<Command>.Value, .Arguments = xAction.<Arguments>.Value, .WorkingDirectory = xAction.<WorkingDirectory>.Value})
            Next
            Return New RegisteredTask With {.oDefinition = oTask}
        End Function
    End Class

    Friend Class RegisteredTask
        Implements IRegisteredTask
        Friend oDefinition As ITaskDefinition
        Public ReadOnly Property Definition As ITaskDefinition Implements IRegisteredTask.Definition
            Get
                Return oDefinition
            End Get
        End Property
    End Class

    Friend Class TaskDefinition
        Implements ITaskDefinition
        Public ReadOnly Property RegistrationInfo As IRegistrationInfo = New RegistrationInfo Implements ITaskDefinition.RegistrationInfo
        Public ReadOnly Property Settings As ITaskSettings = New TaskSettings Implements ITaskDefinition.Settings
        Public ReadOnly Property Triggers As New TriggerCollection
        Public ReadOnly Property Actions As New ActionCollection
        Private ReadOnly Property ITaskDefinition_Triggers As ITriggerCollection Implements ITaskDefinition.Triggers
            Get
                Return Triggers
            End Get
        End Property
        Private ReadOnly Property ITaskDefinition_Actions As IActionCollection Implements ITaskDefinition.Actions
            Get
                Return Actions
            End Get
        End Property
    End Class

    Friend Class RegistrationInfo
        Implements IRegistrationInfo
        Public Property Author As String Implements IRegistrationInfo.Author
        Public Property Description As String Implements IRegistrationInfo.Description
    End Class

    Friend Class TaskSettings
        Implements ITaskSettings
        ''' <summary>
        ''' Here these start as False, PARALLEL and Nothing. In the real service a new task starts
        ''' enabled, can be started on demand, won't start on batteries and stops when going on
        ''' batteries, uses IGNORE_NEW for extra instances, and has a PT72H time limit.
        ''' </summary>
        Public Property DisallowStartIfOnBatteries As Boolean Implements ITaskSettings.DisallowStartIfOnBatteries
        Public Property AllowDemandStart As Boolean Implements ITaskSettings.AllowDemandStart
        Public Property MultipleInstances As _TASK_INSTANCES_POLICY Implements ITaskSettings.MultipleInstances
        Public Property StopIfGoingOnBatteries As Boolean Implements ITaskSettings.StopIfGoingOnBatteries
        Public Property ExecutionTimeLimit As String Implements ITaskSettings.ExecutionTimeLimit
        Public Property Enabled As Boolean Implements ITaskSettings.Enabled
    End Class

    Friend Class DailyTrigger
        Implements IDailyTrigger
        Public Property Id As String Implements ITrigger.Id
        Public Property ExecutionTimeLimit As String Implements ITrigger.ExecutionTimeLimit
        Public Property StartBoundary As String Implements ITrigger.StartBoundary
        Public Property Enabled As Boolean Implements ITrigger.Enabled
        Public Property DaysInterval As Short Implements IDailyTrigger.DaysInterval
    End Class

    Friend Class TriggerCollection
        Implements ITriggerCollection
        Friend ReadOnly oItems As New List(Of ITrigger)
        Public Function Create(type As _TASK_TRIGGER_TYPE2) As ITrigger Implements ITriggerCollection.Create
            ' The type argument is ignored and a daily trigger is always made, unlike the real
            ' service, which makes a trigger of the type asked for.
            oItems.Add(New DailyTrigger)
            Return oItems(oItems.Count - 1)
        End Function
        ' 1-based, as the Task Scheduler's COM collections are.
        Default Public ReadOnly Property Item(index As Integer) As ITrigger Implements ITriggerCollection.Item
            Get
                Return oItems(index - 1)
            End Get
        End Property
    End Class

    Friend Class ExecAction
        Implements IExecAction
        Public Property Id As String Implements IAction.Id
        Public Property Path As String Implements IExecAction.Path
        Public Property Arguments As String Implements IExecAction.Arguments
        Public Property WorkingDirectory As String Implements IExecAction.WorkingDirectory
    End Class

    Friend Class ActionCollection
        Implements IActionCollection
        Friend ReadOnly oItems As New List(Of IAction)
        Public Function Create(type As _TASK_ACTION_TYPE) As IAction Implements IActionCollection.Create
            ' The type argument is ignored and an exec action is always made, unlike the real
            ' service, which makes an action of the type asked for.
            oItems.Add(New ExecAction)
            Return oItems(oItems.Count - 1)
        End Function
    End Class
End Namespace
