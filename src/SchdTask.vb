''' <summary>
''' Creates, removes and reads back a daily Windows Task Scheduler task named CS5NightlyBackup,
''' which starts the running executable with the "-auto" argument. Every function that touches the
''' scheduler connects a new TaskScheduler service object and works in the root folder "\". The two
''' create functions build the same task definition and differ only in the account it is registered
''' under: a supplied user and password, or SYSTEM. CheckForSchdTask does not use the COM
''' interfaces; it has RunCommandCom run schtasks, which writes a listing to a text file, then reads
''' that file and shows either the create or the delete button on frmToolbox.
''' </summary>
Friend Module SchdTask

    ''' <summary>
    ''' Returns True only when registration succeeds; any exception is reported through fenrobexErr,
    ''' logged, and turned into False, so the caller never sees the exception.
    ''' </summary>
    Public Function CreateNightlyBackupTask(ByVal startTime As Date, ByVal sUserId As String, ByVal sUserPwd As String) As Boolean
        Dim service As TaskScheduler.ITaskService
        Dim rootFolder As TaskScheduler.ITaskFolder
        Dim task As TaskScheduler.ITaskDefinition
        Dim registrationInfo As TaskScheduler.IRegistrationInfo
        Dim settings As TaskScheduler.ITaskSettings
        Dim triggers As TaskScheduler.ITriggerCollection
        Dim trigger As TaskScheduler.IDailyTrigger
        Dim action As TaskScheduler.IExecAction
        Try
            service = New TaskScheduler.TaskScheduler

            ' With no arguments, Connect attaches to the local machine's scheduler using the
            ' current user's credentials.
            service.Connect()

            rootFolder = service.GetFolder("\")

            ' The flags argument of NewTask must be 0.
            task = service.NewTask(0)

            registrationInfo = task.RegistrationInfo
            registrationInfo.Author = "JalneDex"
            registrationInfo.Description = "CS5NightlyBackup"

            settings = task.Settings
            ' Together with StopIfGoingOnBatteries below, this keeps the backup from starting, or
            ' continuing, while the machine runs on battery.
            settings.DisallowStartIfOnBatteries = True

            settings.AllowDemandStart = True
            ' If an earlier run is still going when the trigger fires again, the new start is
            ' skipped rather than queued or run alongside.
            settings.MultipleInstances = TaskScheduler._TASK_INSTANCES_POLICY.TASK_INSTANCES_IGNORE_NEW
            settings.StopIfGoingOnBatteries = True
            ' "PT1H" is an ISO 8601 duration of one hour, after which the scheduler stops the
            ' task; the trigger below sets the same limit.
            settings.ExecutionTimeLimit = "PT1H"
            settings.Enabled = True

            triggers = task.Triggers
            trigger = triggers.Create(TaskScheduler._TASK_TRIGGER_TYPE2.TASK_TRIGGER_DAILY)

            trigger.Id = "SyneTec"
            trigger.DaysInterval = 1
            trigger.ExecutionTimeLimit = "PT1H"
            ' Only the time of day from startTime is kept; the date is fixed and, with no offset,
            ' the time is the machine's local time. For example, 11:30 PM gives
            ' "2013-01-01T23:30:00", and with DaysInterval 1 the task fires every day after that start.
            trigger.StartBoundary = "2013-01-01T" + Format(startTime, "HH:mm:ss")
            trigger.Enabled = True

            action = task.Actions.Create(TaskScheduler._TASK_ACTION_TYPE.TASK_ACTION_EXEC)

            action.Id = "CS5NightlyBackup"
            action.Path = Application.ExecutablePath
            action.Arguments = "-auto"
            ' The working directory is the executable's own folder, so relative paths resolve the
            ' same way as when the program is started from there.
            action.WorkingDirectory = System.IO.Path.GetDirectoryName(Application.ExecutablePath)

            ' CREATE_OR_UPDATE replaces an existing CS5NightlyBackup task, so calling this again
            ' with a new time changes the schedule instead of failing. PASSWORD logon stores the
            ' given user and password with the task so that it runs under that account.
            rootFolder.RegisterTaskDefinition("CS5NightlyBackup", task, CInt(TaskScheduler._TASK_CREATION.TASK_CREATE_OR_UPDATE), sUserId, sUserPwd, TaskScheduler._TASK_LOGON_TYPE.TASK_LOGON_PASSWORD, "")
            CreateNightlyBackupTask = True
            LogEntryAdd("Scheduled backup task updated.")

        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbCritical, "", "")

            LogEntryAdd("An error occurred creating the backup task.", ex)

            CreateNightlyBackupTask = False
        End Try

    End Function

    ''' <summary>
    ''' A task that does not exist is reported by the scheduler as FileNotFoundException; that case
    ''' tells the user and still returns True. Only other errors return False.
    ''' </summary>
    Public Function DeleteNightlyBackupTask() As Boolean

        Dim service As TaskScheduler.ITaskService

        Try
            service = New TaskScheduler.TaskScheduler

            service.Connect()

            ' The flags argument of DeleteTask must be 0.
            service.GetFolder("\").DeleteTask("CS5NightlyBackup", 0)

            LogEntryAdd("Scheduled backup task deleted.")
            DeleteNightlyBackupTask = True

        Catch ex As IO.FileNotFoundException
            LogEntryAdd("User attempted to delete a backup task that does not exist.", ex)
            fenrobexMsgBox("The backup task has already been removed.", vbExclamation, "")
            DeleteNightlyBackupTask = True

        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbCritical, "", "")

            LogEntryAdd("An error occurred deleting the backup task.", ex)

            DeleteNightlyBackupTask = False

        End Try

    End Function

    Public Function GetNightlyBackupTaskTime() As Date

        Dim service As TaskScheduler.ITaskService

        Try
            service = New TaskScheduler.TaskScheduler

            service.Connect()

            ' The trigger collection is 1-based, so index 1 is the daily trigger created by the
            ' create functions. For example, a boundary of "2013-01-01T23:30:00" comes back as
            ' 11:30 PM on that date.
            GetNightlyBackupTaskTime = service.GetFolder("\").GetTask("\CS5NightlyBackup").Definition.Triggers(1).StartBoundary
            LogEntryAdd("Retrieved backup task time.")

        Catch ex As IO.FileNotFoundException
            LogEntryAdd("Backup scheduled task not set up.", ex)
            ' A task that is not set up gets the same fixed fallback value as the general error
            ' path below, but shows the user no error.
            GetNightlyBackupTaskTime = "#2013-01-01 01:00 AM#"

        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbCritical, "", "")

            LogEntryAdd("An error occurred getting the nightly backup time.", ex)

            GetNightlyBackupTaskTime = "#2013-01-01 01:00 AM#"

        End Try

    End Function

#Region "Funciton that were used in our original method of setting up the backup task, but no longer used"

    ''' <summary>
    ''' Values passed to LogonUser as dwLogonType; they are the Win32 LOGON32 logon type numbers.
    ''' </summary>
    Enum LogonType As Integer
        LOGON32_LOGON_INTERACTIVE = 2
        LOGON32_LOGON_NETWORK = 3
        LOGON32_LOGON_BATCH = 4
        LOGON32_LOGON_SERVICE = 5
        LOGON32_LOGON_UNLOCK = 7
        LOGON32_LOGON_NETWORK_CLEARTEXT = 8
        LOGON32_LOGON_NEW_CREDENTIALS = 9
    End Enum

    Enum LogonProvider As Integer
        LOGON32_PROVIDER_DEFAULT = 0
        LOGON32_PROVIDER_WINNT35 = 1
        LOGON32_PROVIDER_WINNT40 = 2
        LOGON32_PROVIDER_WINNT50 = 3
    End Enum

    ''' <summary>
    ''' Checks a user name and password by asking Windows to log the user on interactively. A
    ''' nonzero result means success, and the returned token handle is closed right away because
    ''' only the outcome matters. Any exception gives False.
    ''' </summary>
    Public Function ValidateWinCredentials(ByVal sUserName As String, ByVal sUserPwd As String, ByVal sDomain As String) As Boolean
        Try

            Dim userHandle As New IntPtr(0)
            Dim sDomain2 As String = ""
            Dim loggedOn As Integer = LogonUser(sUserName, sDomain2, sUserPwd, LogonType.LOGON32_LOGON_INTERACTIVE, LogonProvider.LOGON32_PROVIDER_DEFAULT, userHandle)

            If (loggedOn <> 0) Then
                CloseHandle(userHandle)
                ValidateWinCredentials = True
            Else

                ValidateWinCredentials = False
            End If

        Catch ex As Exception

            ValidateWinCredentials = False

        End Try
    End Function

    ''' <summary>
    ''' FROM_SYSTEM looks up the system's message text for errorCode, and IGNORE_INSERTS leaves
    ''' placeholders such as %1 unexpanded. A return of zero characters means the lookup failed, and
    ''' that becomes an exception.
    ''' </summary>
    Public Function GetErrorMessage(ByVal errorCode As Integer) As String
        Dim FORMAT_MESSAGE_IGNORE_INSERTS As Integer = &H200
        Dim FORMAT_MESSAGE_FROM_SYSTEM As Integer = &H1000

        Dim nMaxLen As Integer = 255
        Dim messageDescription As String = ""
        Dim messageFlags As Integer = FORMAT_MESSAGE_FROM_SYSTEM Or FORMAT_MESSAGE_IGNORE_INSERTS

        Dim retNumCharsWithoutTerminatingNullChar As Integer
        Dim lpSource As IntPtr = IntPtr.Zero
        Dim Args As IntPtr = IntPtr.Zero

        retNumCharsWithoutTerminatingNullChar = NativeMethods.FormatMessage(messageFlags, lpSource, errorCode, 0, messageDescription, nMaxLen, Args)
        If (retNumCharsWithoutTerminatingNullChar = 0) Then
            Throw New Exception("Failed to format message for error code " & errorCode.ToString() & ". ")
        End If

        GetErrorMessage = messageDescription
    End Function


    ''' <summary>
    ''' Auto lets the runtime pick the Unicode or ANSI entry point. phToken is ByRef because it
    ''' receives the logon token handle on success.
    ''' </summary>
    Public Declare Auto Function LogonUser Lib "advapi32.dll" (ByVal lpszUsername As String, ByVal lpszDomain As String, ByVal lpszPassword As String, ByVal dwLogonType As LogonType, ByVal dwLogonProvider As LogonProvider, _
     ByRef phToken As System.IntPtr) As Integer

    Public Declare Auto Function CloseHandle Lib "kernel32.dll" (ByVal handle As IntPtr) As Boolean
#End Region

    ''' <summary>
    ''' Returns True when the check ran to the end, not when the task exists. Whether the task was
    ''' found is shown only through which button becomes visible.
    ''' </summary>
    Public Function CheckForSchdTask() As Boolean
        'This function creates a text file with all of the scheduled tasks in it and then checks it for a backup task

        Try
            Dim sRecord As String
            Dim sListFile As String = My.Application.Info.DirectoryPath & "\SchdTaskList.txt"

            Dim bTaskFound As Boolean
            bTaskFound = False

            'Hide the task buttons, only show if they are needed
            frmToolbox.cmdTaskCreate.Visible = False
            ' Both buttons start hidden so that each path below decides for itself which one to
            ' show.
            frmToolbox.cmdTaskDelete.Visible = False

            'Output all of the scheduled tasks
            RunCommandCom("schtasks", "/query /fo csv >""" & sListFile & """", False)

            'Wait one second before going on
            System.Threading.Thread.Sleep(1000)

            'Check the file for the task.
            If System.IO.File.Exists(sListFile) Then
                Using file As New System.IO.StreamReader(sListFile)
                    'Read the file back in
                    While file.Peek <> -1

                        sRecord = file.ReadLine()

                        'If any task exists with CS5NightlyBackup in the name
                        If sRecord IsNot Nothing AndAlso sRecord <> "" AndAlso InStr(1, sRecord, "CS5NightlyBackup") > 0 Then
                            bTaskFound = True
                            Exit While
                        End If

                    End While
                End Using

                'If the backup task was found, show the DeleteTask button, else the CreateTask button
                If bTaskFound Then
                    frmToolbox.cmdTaskCreate.Visible = False
                    frmToolbox.cmdTaskDelete.Visible = True
                Else
                    frmToolbox.cmdTaskCreate.Visible = True
                    frmToolbox.cmdTaskDelete.Visible = False
                End If

            Else

                'A file was not created check the system.
                frmToolbox.cmdTaskCreate.Visible = True

                'Lastly log it.
                LogEntryAdd("Unable to generate SchdTaksList.")

            End If

            Return True


        Catch ex As Exception
            LogEntryAdd("An error occurred in CheckForSchdTask.", ex)

            'Show the task creation button and suppress the error message
            frmToolbox.cmdTaskCreate.Visible = True

            Return False

        End Try


    End Function

    ''' <summary>
    ''' With permanent False the line is " /C &lt;command&gt; &lt;arguments&gt;", and cmd.exe exits
    ''' when the command ends. With True, /K keeps the window open. Start returns without waiting
    ''' for the process.
    ''' </summary>
    Public Sub RunCommandCom(ByVal command As String, ByVal arguments As String, ByVal permanent As Boolean)
        'the permanent bool determines wether we exit command prompt after being run or if it stays open indefinatly.
        Dim p As Process = New Process()
        Dim pi As ProcessStartInfo = New ProcessStartInfo()
        pi.Arguments = " " + If(permanent = True, "/K", "/C") + " " + command + " " + arguments
        pi.FileName = "cmd.exe"
        p.StartInfo = pi
        p.Start()
    End Sub

    ''' <summary>
    ''' Builds the same definition as CreateNightlyBackupTask but registers it under the SYSTEM
    ''' account. It has the same error handling and the same True/False result.
    ''' </summary>
    Public Function WinSchdTaskAdd(ByVal startTime As Date, ByVal sUserId As String, ByVal sUserPwd As String) As Boolean

        Dim service As TaskScheduler.ITaskService
        Dim rootFolder As TaskScheduler.ITaskFolder
        Dim task As TaskScheduler.ITaskDefinition
        Dim registrationInfo As TaskScheduler.IRegistrationInfo
        Dim settings As TaskScheduler.ITaskSettings
        Dim triggers As TaskScheduler.ITriggerCollection
        Dim trigger As TaskScheduler.IDailyTrigger
        Dim action As TaskScheduler.IExecAction

        Try
            service = New TaskScheduler.TaskScheduler

            service.Connect()

            rootFolder = service.GetFolder("\")

            task = service.NewTask(0)

            registrationInfo = task.RegistrationInfo
            registrationInfo.Author = "JalneDex"
            registrationInfo.Description = "CS5NightlyBackup"

            settings = task.Settings
            settings.DisallowStartIfOnBatteries = True

            settings.AllowDemandStart = True
            settings.MultipleInstances = TaskScheduler._TASK_INSTANCES_POLICY.TASK_INSTANCES_IGNORE_NEW
            settings.StopIfGoingOnBatteries = True
            settings.ExecutionTimeLimit = "PT1H"
            settings.Enabled = True

            triggers = task.Triggers
            trigger = triggers.Create(TaskScheduler._TASK_TRIGGER_TYPE2.TASK_TRIGGER_DAILY)

            trigger.Id = "SyneTec"
            trigger.DaysInterval = 1
            trigger.ExecutionTimeLimit = "PT1H"
            trigger.StartBoundary = "2013-01-01T" + Format(startTime, "HH:mm:ss")
            trigger.Enabled = True

            action = task.Actions.Create(TaskScheduler._TASK_ACTION_TYPE.TASK_ACTION_EXEC)

            action.Id = "CS5NightlyBackup"
            action.Path = Application.ExecutablePath
            action.Arguments = "-auto"
            action.WorkingDirectory = System.IO.Path.GetDirectoryName(Application.ExecutablePath)

            ' Service-account logon as SYSTEM needs no password, hence vbNullString. Because the
            ' task name matches, CREATE_OR_UPDATE replaces a task made by CreateNightlyBackupTask,
            ' and the reverse also holds.
            rootFolder.RegisterTaskDefinition("CS5NightlyBackup", task, CInt(TaskScheduler._TASK_CREATION.TASK_CREATE_OR_UPDATE), "SYSTEM", vbNullString, TaskScheduler._TASK_LOGON_TYPE.TASK_LOGON_SERVICE_ACCOUNT, "")

            WinSchdTaskAdd = True
            LogEntryAdd("Scheduled backup task updated.")
        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbCritical, "", "")
            LogEntryAdd("An error occurred creating the backup task.", ex)

            WinSchdTaskAdd = False
        End Try
    End Function

End Module
