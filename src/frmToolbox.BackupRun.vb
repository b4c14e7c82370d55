' Runs the toolbox form and the backup sequence it starts. The form load writes a log header and
' reads the command line. The Start, Stop, Cancel and Close clicks set the shared bCancel and
' lStartCountDown and change the form state. TimerStart counts down and then runs a fixed
' sequence: archive appointments, create a backup log row, run the data backup, run the local file
' backup, and finish with rollover and log cleanup or a failure email. DataBackup calls
' SecondPassNeeded to decide whether maintenance and a second pass run before the upload. Each
' stage checks bCancel first.
Imports Microsoft.SqlServer.Management.Smo
Imports System.Data.SqlClient
Imports Xceed.Zip
Imports Xceed.Ftp
Imports Xceed.FileSystem

Partial Public Class frmToolbox
    Inherits System.Windows.Forms.Form

#Region " Form Events "

    ''' <summary>
    ''' Writes the log header, sets the title and version label from the ini file and product
    ''' version, and sets bCmdLineAuto from the command line. Any exception is shown and logged, and
    ''' the form still opens.
    ''' </summary>
    Private Sub frmToolbox_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            LogEntryAdd("Toolbox start: " & Format(Now, "ddd MMM dd, yyyy HH:mm:ss tt"))
            LogEntryAdd("Toolbox Version: v" & Mid(Application.ProductVersion, 3))
            LogEntryAdd(StrDup(80, "-"))

            LoadDailyPicture()
            CheckForSchdTask()
            Me.Text = "SyneTec - " & IniSettingRead("v5", "CSClinicName", "cs5.ini")
            lblVersion.Text = "v" & Mid(Application.ProductVersion, 3)

            '*********************************************************
            cmdHotFix.Visible = InStr(1, Environment.MachineName(), "devuser") > 0 Or InStr(1, Environment.UserName(), "devuser") > 0
            ' Argument 0 is the executable path. Each argument has every "-" removed before the
            ' compare, so "-auto", "--auto" and "auto" all set bCmdLineAuto.
            For intIndex = 0 To UBound(Environment.GetCommandLineArgs)
                If Replace(Environment.GetCommandLineArgs(intIndex), "-", "") = "auto" Then
                    bCmdLineAuto = True
                End If
            Next

            '*********************************************************

        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbCritical)
            LogEntryAdd("Error during startup: ", ex)
        End Try
    End Sub
    ''' <summary>
    ''' One button does four jobs, chosen by its current caption. SetFormState is expected to change
    ''' the caption, so the next click does something else. fenrobexBusy(False) sits in Finally so
    ''' the busy state is cleared even when an action throws.
    ''' </summary>
    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Set before the Try, so it is True even if the chosen action fails.
        bInteractive = True
        Try
            fenrobexBusy(True)
            If cmdCancel.Text = "&Cancel" Then
                LogEntryAdd("User pressed the Cancel button.")
                ' Only raises the flag. The running sequence checks bCancel between stages, so the
                ' current stage is allowed to finish.
                bCancel = True
                SetFormState(FormState.fsCancelling)
                LogEntryAdd("User cancelled the backup manually.")
            ElseIf cmdCancel.Text Like "&Close*" Then
                ' Any caption starting with "&Close" lands here. The configuration is saved before
                ' the form closes so pending setting changes are kept.
                LogEntryAdd("User pressed the Close button.")
                bCancel = True
                dbBackupConfig.Save()
                LogEntryAdd("Closing...")
                Me.Close()
            ElseIf cmdCancel.Text = "&Stop" Then
                ' Stopping TimerStart before it reaches zero means TimerStart_Tick never runs the
                ' backup.
                LogEntryAdd("User pressed the Stop button.")
                bCancel = True
                '** Disable the Auto Start.
                TimerStart.Stop()
                lblStart.Text = ""
                SetFormState(FormState.fsIdle)
                LogEntryAdd("User manually stopped the backup before it began.")
            ElseIf cmdCancel.Text = "&Start" Then
                LogEntryAdd("User pressed the Start button.")
                ' With the countdown at zero, the first tick after Start finds 0 and begins the
                ' backup at once instead of counting down.
                lStartCountDown = 0
                ' Saved before the run so the stages read the settings the user just chose.
                ' bCancel is cleared because an earlier Stop or Cancel would otherwise skip every
                ' stage.
                dbBackupConfig.Save()
                TimerStart.Start()
                bCancel = False
                SetFormState(FormState.fsProcessing)
                LogEntryAdd("User manually started the backup.")
            End If
        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbCritical)
            LogEntryAdd("An error occurred during a user request. (Cancel/Close/Start/Stop).", ex)
        Finally
            fenrobexBusy(False)
        End Try
    End Sub
    ''' <summary>
    ''' Decrements lStartCountDown on each tick until it reaches 0, then stops the timer and runs
    ''' the whole backup inside this one tick. A False result from DataBackup or FileBackupLocal
    ''' marks the run failed and skips the later stages. Cancelling during DataBackup also reports
    ''' failure, because DataBackup returns False when bCancel is set. A cancelled run therefore
    ''' takes the failure path and sends the email before logging the cancel.
    ''' </summary>
    Private Sub TimerStart_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerStart.Tick
        Try
            ' The label shows the value before the decrement, and the backup starts on the tick
            ' that finds 0. Starting from 10, the label shows 10 down to 0 and work begins on the
            ' eleventh tick.
            lblStart.Text = "Start in [" & lStartCountDown & "] s"

            '* Has the countdown expired?
            If lStartCountDown = 0 Then
                ' Starts False and only becomes True from a stage's result. Once True, every later
                ' stage guarded by it is skipped.
                Dim bBackupFailed As Boolean = False
                Dim dtBackupStart As Date
                Dim sTimeStamp As String

                '* Countdown has expired.
                lblStart.Text = ""
                TimerStart.Stop()
                LogEntryAdd("Starting via start timer.")

                '** Start Bot.   
                SetFormState(FormState.fsProcessing)

                '* Initialize Program
                dtBackupStart = Now()
                ' One timestamp is taken here and passed to both backup stages, so the data and
                ' file backup names share it.
                pbrStatus.Value = 0

                '** Get Time Stamp.
                sTimeStamp = Format(Now(), "yyyyMMdd.HHmmss")

                '** Cancel Button
                If bCancel = False Then
                    ArchiveAppts(15)

                    '** Create an entry in the Backup Log table.
                    '** Done here so the table starts getting populated 
                    '** immediately instead of right before the data backup.
                    gBackupLogId = LogBackupStart()

                    '** Data Backup
                    If bCancel = False And bBackupFailed = False Then
                        ' If both data flags are off, no data backup is attempted and
                        ' bBackupFailed stays False, so the run can still finish as successful.
                        If dbBackupConfig.DataLocalYN Or dbBackupConfig.DataOnlineYN Then
                            bBackupFailed = Not DataBackup(sTimeStamp)
                        Else
                            LogEntryAdd("")
                            LogEntryAdd(StrDup(70, "*"))
                            LogEntryAdd("The database backup has been turned off and will not be done.")
                            LogEntryAdd(StrDup(70, "*"))
                            LogEntryAdd("")
                        End If
                    End If

                    '** Local File Backup
                    If dbBackupConfig.FileLocalYN = False Then
                        ' The two file notices below are only log entries. The local file backup
                        ' itself is guarded again further down.
                        LogEntryAdd("")
                        LogEntryAdd(StrDup(70, "*"))
                        LogEntryAdd("The local file backup has been turned off and will not be done.")
                        LogEntryAdd(StrDup(70, "*"))
                        LogEntryAdd("")
                    End If

                    '** Online File Backup
                    If dbBackupConfig.FileOnlineYN = False Then
                        LogEntryAdd("")
                        LogEntryAdd(StrDup(70, "*"))
                        LogEntryAdd("The online file backup has been turned off and will not be done.")
                        LogEntryAdd(StrDup(70, "*"))
                        LogEntryAdd("")
                    End If

                    ' The online file flag is cleared after its notice is logged. Nothing later in
                    ' this run reads it as on, and only the local file backup below can run.
                    dbBackupConfig.FileOnlineYN = False

                    '** local backup of files
                    If bCancel = False And bBackupFailed = False Then
                        If dbBackupConfig.FileLocalYN Then
                            ' The False argument and the two callbacks are passed straight to
                            ' FileBackupLocal. Its Boolean result becomes the run's failure state.
                            bBackupFailed = Not FileBackupLocal(eZipEvents, AddressOf FTPTransferProgression, sTimeStamp, False)
                        End If
                    End If

                    ' Reached as successful when every enabled stage returned True. It is also
                    ' reached when all stages were turned off.
                    If bBackupFailed = False Then
                        '**** We got here so it worked. Calculate the total time it took to make this backup.
                        pbrStatus.Value = 100
                        pbrStatus.Refresh()
                        lblStatus.Text = "Backup Completed Successfully!"
                        lblStatus.Refresh()
                        pbrStatus.Value = 0
                        Call LogBackupUpdate(gBackupLogId, "CompletedYN", "1")
                        ' The duration is whole seconds from dtBackupStart. A run started at
                        ' 10:00:00 and finishing at 10:02:30 stores "150".
                        Call LogBackupUpdate(gBackupLogId, "TotalBackupDuration", DateDiff(DateInterval.Second, dtBackupStart, Now()).ToString)

                        LogEntryAdd("Backup Completed.")
                        LogEntryAdd(StrDup(80, "-"))

                        ' Rollover and log cleanup run only after a successful backup, never after
                        ' a failed one.
                        RolloverAuto()
                        LogEntryAdd(StrDup(80, "-"))

                        LogFileCleanup()
                        LogEntryAdd(StrDup(80, "-"))
                    Else
                        '***** Backup did not complete. *****
                        pbrStatus.Value = 0
                        pbrStatus.Refresh()
                        lblStatus.Text = "Backup did not complete!"
                        LogEntryAdd("")
                        LogEntryAdd(StrDup(70, "*"))
                        LogEntryAdd("*  Backup Did NOT Complete!  *")
                        LogEntryAdd(StrDup(70, "*"))
                        LogEntryAdd("")
                        ' The current log file name is passed so the notification can refer to
                        ' this run's log.
                        Call BackupFailureEmailNotify(gLogFileName)
                    End If

                    '** Backup complete, start the auto-close timer if not canceled.
                    If bCancel = False Then
                        ' Only an uncancelled run, successful or failed, arms the auto-close
                        ' timer. A cancelled run returns the form to idle so the user can start
                        ' again.
                        TimerClose.Start()
                    Else
                        SetFormState(FormState.fsIdle)
                    End If

                    '** Cancel
                    If bCancel Then
                        pbrStatus.Value = 0
                        pbrStatus.Refresh()
                        lblStatus.Text = "Backup cancelled."
                        lblStatus.Refresh()
                        LogEntryAdd("Backup was cancelled by the user.")
                    End If
                End If
            Else
                ' Still counting down. The label above shows the value before this decrement.
                lStartCountDown = lStartCountDown - 1
            End If
        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbCritical)
            LogEntryAdd("An error occurred in the start timer.", ex)
        End Try
    End Sub

#End Region

#Region "Support Routines"

    ''' <summary>
    ''' With no argument, the online data checkbox follows BackupValid() and the stored setting is
    ''' left alone. With an argument, the string is converted to Boolean for the checkbox and also
    ''' written to dbBackupConfig.DataOnlineYN. A string that does not convert to Boolean, such as
    ''' "yes", throws. BackupValid is called twice on the empty path.
    ''' </summary>
    Public Sub ToggleOnlineBackup(Optional ByVal bEnable As String = "")
        If bEnable = "" Then
            chkDataBackupOnline.Checked = BackupValid()
            chkDataBackupOnline.Enabled = BackupValid()
        Else
            chkDataBackupOnline.Checked = bEnable
            chkDataBackupOnline.Enabled = bEnable
            dbBackupConfig.DataOnlineYN = bEnable
        End If
        ' Called directly because CheckedChanged is raised only when the value changes. This way
        ' the dependent logic runs even when Checked was already at the new value.
        chkOnline_CheckedChanged(vbNull, System.EventArgs.Empty)
    End Sub
    ''' <summary>
    ''' Returns True only after the database file is made and, if requested, uploaded. It returns
    ''' False on a missing ini setting, a failed key check, a missing first or second pass file, an
    ''' FTP failure, an exception or a cancel. When the backup is verified, the steps are: first
    ''' pass, copy to user folders, hotfix scripts, integrity check, history cleanup, index rebuild,
    ''' statistics update, DB checks upload, second pass, data upload, then deletion of the local
    ''' encrypted files.
    ''' </summary>
    Private Function DataBackup(ByVal sTimeStamp As String) As Boolean
        Dim sDBName As String                             '* Used for locations that need to reference FALCON separately from ADD-INS.
        Dim bDoVerifyBackup As Boolean                    '* Should we verify the backup.
        Dim bUploadData As Boolean                        '* Should we upload the backup file.
        Dim sFirstPassFTL As String                       '* Filename of the data backup created on the first pass. Used to copy to the user specified locations and to prepare for the second pass.
        Dim dtDataBackupStart As Date                     '* Track how long the backup takes to run.
        Dim dtDataBackupEnd As Date
        Dim sDataBackupDuration As String

        ' False is the default result. Only the two success branches set True, and the Finally
        ' block turns it back to False when bCancel is set.
        DataBackup = False
        '* Initialize Program
        dtDataBackupStart = Now()

        Try
            fenrobexBusy(True)
            sProgressMsg = ""
            LogEntryAdd("Starting Data Backup")
            LogEntryAdd("Machine: " & My.Computer.Name)
            LogEntryAdd("SQL Server Information:")
            ' Writes the server's version, level and edition to the log on a connection that is
            ' disposed before the backup starts.
            Using sqlConn As New SqlConnection(fenrobexSQLODBC("cs5"))
                sqlConn.Open()
                Using sqlComm As SqlCommand = sqlConn.CreateCommand()
                    sqlComm.CommandText = "SELECT SERVERPROPERTY('productversion')"
                    LogEntryAdd(vbTab & "Product Version: " & sqlComm.ExecuteScalar())
                    sqlComm.CommandText = "SELECT SERVERPROPERTY('productlevel')"
                    LogEntryAdd(vbTab & "Product Level: " & sqlComm.ExecuteScalar())
                    sqlComm.CommandText = "SELECT SERVERPROPERTY('edition')"
                    LogEntryAdd(vbTab & "Edition: " & sqlComm.ExecuteScalar())
                End Using
            End Using
            LogEntryAdd("")

            '****************************************************************
            '*** Backup the Database and upload the file if requested
            sProgressMsg = "Starting The Database Backup..."
            pbrStatus.Value = 0
            lblStatus.Text = sProgressMsg
            pbrStatus.Refresh()
            lblStatus.Refresh()

            If iniSettingsOK() And bCancel = False Then
                ' Appending "" turns a missing (Nothing) ini value into an empty string.
                sDBName = IniSettingRead("v5", "SQLServerDBName", "cs5.ini") & ""
                bUploadData = dbBackupConfig.DataOnlineYN
                LogBackupUpdate(gBackupLogId, "DataUploadYN", IIf(bUploadData, "1", "0"))

                ' And binds tighter than Or, and VB's And/Or evaluate both sides, so BackupValid()
                ' is called even when there is no upload. The backup proceeds when upload is off,
                ' or when upload is on and either BackupValid() is True or bKeyUpdateOk is False.
                If bUploadData And (BackupValid() Or Not bKeyUpdateOk) = True Or bUploadData = False Then
                    ' SecondPassNeeded is always evaluated here because Or does not short-circuit,
                    ' so its size check and log lines appear even when upload alone would force
                    ' verification.
                    bDoVerifyBackup = SecondPassNeeded() Or bUploadData
                    LogBackupUpdate(gBackupLogId, "DataSizeStart", fenrobexSQLGetFileSizeMB().ToString)
                    LogBackupUpdate(gBackupLogId, "LogSizeStart", fenrobexSQLGetLogFileSizeMB.ToString)
                    '*********************************************************
                    '***** Backup the database.
                    sProgressMsg = "Backing up the database (1st Pass)..."
                    lblStatus.Text = sProgressMsg
                    lblStatus.Refresh()
                    ' FirstPass returns the path of the file it created. The existence check below
                    ' is the only test of whether it worked.
                    sFirstPassFTL = FirstPass(sDBName, eZipEvents, AddressOf BackupProgress, AddressOf BackupComplete, AddressOf BackupInfo, sTimeStamp)
                    pbrStatus.Value = 0
                    pbrStatus.Refresh()
                    lblStatus.Text = "First pass complete..."
                    lblStatus.Refresh()

                    '*********************************************************
                    '* Copy the FTL to the user defined locations if selected.
                    '* Note that we are OK with the fact that this may return false as the setting could disable all locations.
                    '** sFirstPassFTL = backup base file. 
                    If bCancel = False Then
                        ' If the first pass file is missing, nothing is copied, verified or
                        ' uploaded, and the result stays False.
                        If IO.File.Exists(sFirstPassFTL) Then
                            If bCancel = False Then
                                If dbBackupConfig.CopyToDataPath1YN = True Or dbBackupConfig.CopyToDataPath2YN = True Then
                                    CopyToUserBackupFolders(sFirstPassFTL, sTimeStamp)
                                Else
                                    LogEntryAdd(vbTab & "No user defined backup locations selected to copy the database backup to.")
                                End If
                            End If

                            ' No Catch here. An exception in the maintenance, second pass or
                            ' upload goes to the outer Catch only after the Finally below has run
                            ' its deletion.
                            Try
                                '** Apply hotfix
                                If bCancel = False Then
                                    pbrStatus.Value = 0
                                    pbrStatus.Refresh()
                                    lblStatus.Text = "Checking for HotFix scripts"
                                    pbrStatus.Refresh()
                                    ' Hotfix scripts run on every uncancelled data backup, whether
                                    ' or not verification follows.
                                    modHotFix.Process()

                                    ' Maintenance runs between the two passes, so the second pass
                                    ' file holds the database after the integrity check, cleanup,
                                    ' index rebuild and statistics update. The progress bar steps
                                    ' 0, 25, 50, 75 and 100 across them.
                                    If bDoVerifyBackup = True Then
                                        '** Do Integrity Check
                                        pbrStatus.Value = 0
                                        pbrStatus.Refresh()
                                        sProgressMsg = "Running the database integrity checks..."
                                        lblStatus.Text = sProgressMsg
                                        lblStatus.Refresh()
                                        DBCheckIntegrity("cs5")

                                        '*** Clean Up Old DB Backup History, 
                                        pbrStatus.Value = 25
                                        pbrStatus.Refresh()
                                        sProgressMsg = "Cleaning up old database history..."
                                        lblStatus.Text = sProgressMsg
                                        lblStatus.Refresh()
                                        DBCleanUpHistory("cs5")

                                        '*** Rebuild Indexes and optimize.
                                        pbrStatus.Value = 50
                                        pbrStatus.Refresh()
                                        sProgressMsg = "Rebuilding indexes..."
                                        lblStatus.Text = sProgressMsg
                                        lblStatus.Refresh()
                                        DBIndexRebuild("cs5")

                                        '*** Update Statistics
                                        pbrStatus.Value = 75
                                        pbrStatus.Refresh()
                                        sProgressMsg = "Uploading file..."
                                        lblStatus.Text = sProgressMsg
                                        lblStatus.Refresh()
                                        ' The DB checks zip is named from a fresh timestamp, not
                                        ' from sTimeStamp, so its name can differ from the backup
                                        ' files of the same run.
                                        DBUpdateStatistics("cs5")

                                        '***** Upload the DB checks file
                                        SendDBChecksFileFTP(ZipDBChecks(Format(Now(), "yyyyMMdd.HHmmss")))

                                        ' Next, SecondPass replaces sFirstPassFTL, so from there
                                        ' on the variable holds the second pass file, and that
                                        ' file is uploaded and later deleted. DoEvents lets queued
                                        ' clicks, such as Cancel, run before it.
                                        pbrStatus.Value = 100
                                        pbrStatus.Refresh()
                                        System.Windows.Forms.Application.DoEvents()

                                        '*** Do the second pass and create an online backup
                                        sFirstPassFTL = SecondPass(sDBName, dbBackupConfig.DataOnlineYN, eZipEvents)

                                        '*** Verify that the new file exists.
                                        If IO.File.Exists(sFirstPassFTL) = False Then
                                            ' Blanking the path makes the upload block take its
                                            ' missing-file branch and return False. It also keeps
                                            ' the Finally deletion from running, because
                                            ' File.Exists("") is False.
                                            LogEntryAdd(vbTab & "The second pass backup file [" & sFirstPassFTL & "] could not be located or is otherwise inaccessible.")
                                            sFirstPassFTL = ""
                                        End If
                                    End If
                                End If

                                '*********************************************************
                                '*** Upload the Database
                                '*********************************************************
                                If bCancel = False Then
                                    ' Without verification, sFirstPassFTL is still the first pass
                                    ' file, so that file is uploaded or accepted as is.
                                    If IO.File.Exists(sFirstPassFTL) = True Then
                                        If bCancel = False Then
                                            If bUploadData = True Then
                                                ' SendDataFileFTP's Boolean decides the result. On a
                                                ' failed send the local file is still deleted in
                                                ' Finally when verification ran.
                                                If SendDataFileFTP(sFirstPassFTL, AddressOf FTPTransferProgression) Then
                                                    DataBackup = True
                                                    LogEntryAdd(vbTab & "Database backup and upload complete.")
                                                    pbrStatus.Value = 100
                                                    lblStatus.Text = "Database backup and upload complete!"
                                                    lblStatus.Refresh()
                                                    pbrStatus.Refresh()
                                                    dtDataBackupEnd = Now()
                                                    sDataBackupDuration = DateDiff(DateInterval.Second, dtDataBackupStart, dtDataBackupEnd).ToString
                                                    Call LogBackupUpdate(gBackupLogId, "DataBackupDuration", sDataBackupDuration)
                                                Else
                                                    LogEntryAdd("FTP Send error")
                                                    DataBackup = False

                                                End If
                                            Else
                                                ' Local-only result. The file is kept where
                                                ' FirstPass and the copies put it, and the form is
                                                ' moved to the completed state here.
                                                DataBackup = True
                                                LogEntryAdd("Database backup complete.")
                                                pbrStatus.Value = 100
                                                lblStatus.Text = "Database backup complete!"
                                                pbrStatus.Refresh()
                                                lblStatus.Refresh()
                                                SetFormState(FormState.fsCompleted)
                                                dtDataBackupEnd = Now()
                                                sDataBackupDuration = DateDiff(DateInterval.Second, dtDataBackupStart, dtDataBackupEnd).ToString
                                                Call LogBackupUpdate(gBackupLogId, "DataBackupDuration", sDataBackupDuration)
                                            End If
                                        End If
                                    Else
                                        ' Reached when the file vanished after the first check or
                                        ' after the second pass path was blanked. The user sees a
                                        ' message box and the result stays False.
                                        Call fenrobexMsgBox("Could not locate the encrypted database file " & vbCrLf & "[" & sFirstPassFTL & "]", MsgBoxStyle.Exclamation)
                                        LogEntryAdd("Could not locate the encrypted database file " & vbCrLf & "[" & sFirstPassFTL & "]")
                                        DataBackup = False
                                    End If
                                End If
                            Finally
                                ' Runs after success, failure, cancel or exception, but only when
                                ' verification ran and the current path still exists. That path is
                                ' the second pass file if it was made, otherwise the first pass
                                ' file.
                                If bDoVerifyBackup And IO.File.Exists(sFirstPassFTL) Then
                                    '***** NOTICE *****
                                    '***** This needs to be the last delete in the sequence. FUCKING ANNOYING TO HAVE
                                    '***** REFERENCES EVERYWHERE IN CODE AND ALL THE OTHER ENCRYPTED BACKUPS DELETED
                                    '***** KEEP THIS LAST!!!
                                    '****************************************************************

                                    '*** Delete the old file.
                                    Dim filesToDelete As String()
                                    ' The file name has two extensions stripped, and every file in
                                    ' the same folder whose name starts with what remains is
                                    ' deleted. For "D:\Bk\name.a.b" the prefix is "name", so
                                    ' "name.a.b", "name.x" and "name2.a" all match.
                                    filesToDelete = IO.Directory.GetFiles(IO.Path.GetDirectoryName(sFirstPassFTL) & "\", IO.Path.GetFileNameWithoutExtension(IO.Path.GetFileNameWithoutExtension(sFirstPassFTL)) & "*")
                                    For Each s As String In filesToDelete
                                        IO.File.Delete(s)
                                    Next

                                End If
                            End Try
                        Else
                            ' The result stays False, so the run is marked failed.
                            LogEntryAdd("The first pass backup failed. The first pass backup file [" & sFirstPassFTL & "] could not be located or is otherwise inaccessible.")
                        End If
                    End If
                Else
                    '***************************************************************************
                    '*** We want to do the online backup but something failed, so abort.
                    '***************************************************************************
                    DataBackup = False
                    ' Reached only with upload on, BackupValid() False and bKeyUpdateOk True,
                    ' assuming BackupValid gives the same answer on each call. The logs below
                    ' record which condition applied.
                    Call fenrobexMsgBox("The backup could not start." & vbCrLf & "See the log file for additional details.", MsgBoxStyle.Exclamation)
                    LogEntryAdd("The backup could not start.")

                    If bUploadData = True Then
                        LogEntryAdd("The online backup is selected.")
                        ' Repeats the check behind the failed start so the log and message box can
                        ' name the cause.
                        If (Not BackupValid() Or Not bKeyUpdateOk) = True Then
                            If bKeyUpdateOk = False Then
                                LogEntryAdd("The key update was not successful.")
                            End If
                            If BackupValid() = False Then
                                Call fenrobexMsgBox("The backup keys are invalid.", MsgBoxStyle.Exclamation)
                                LogEntryAdd("The backup keys are invalid." & vbCrLf & "See the log file for additional details.")
                            End If
                        End If
                    Else
                        LogEntryAdd("Only the local backup is set to run.")
                    End If
                End If
            Else
                ' ini settings not OK or already cancelled. It returns False without a message,
                ' and the caller treats the run as failed.
                DataBackup = False
            End If

        Catch ex As Exception
            ' Any exception in the sequence, including from SQL or file calls, ends the data
            ' backup as failed after it is shown and logged.
            DataBackup = False
            fenrobexErr(0, ex.Message, vbCritical)
            LogEntryAdd("An error occurred during the database backup.", ex)
        Finally
            ' A cancel overrides any success set earlier, so the caller never records a cancelled
            ' run as completed.
            If bCancel Then
                DataBackup = False
            End If

            LogEntryAdd(StrDup(80, "-"))
        End Try
    End Function
    ''' <summary>
    ''' Reads the data and log sizes in MB from two database functions. It returns True when the log
    ''' exceeds 10% of the data size. Any error, including a Null result that CDbl cannot convert,
    ''' gives False.
    ''' </summary>
    Private Function SecondPassNeeded() As Boolean
        Dim dbDataSize As Double
        Dim dbLogSize As Double

        LogEntryAdd(vbTab & "Check to see if a second pass is required.")
        Try
            Using sqlConnection1 As New SqlConnection(fenrobexSQLODBC("cs5"))
                sqlConnection1.Open()
                Using sqlComm = sqlConnection1.CreateCommand()
                    '* Get data size
                    sqlComm.CommandText = "SELECT DBSize FROM dbo.fenrobexGetDBSizeMB ()"
                    dbDataSize = CDbl(sqlComm.ExecuteScalar())
                    '* Get log size
                    sqlComm.CommandText = "SELECT DBSize FROM dbo.fenrobexGetDBLogSizeMB ()"
                    dbLogSize = CDbl(sqlComm.ExecuteScalar())
                End Using
            End Using

            LogEntryAdd(vbTab & "Data size: " & dbDataSize & "MB | Log size: " & dbLogSize & "MB")

            ' A zero or negative data size becomes 1, so the ratio is just the log size in MB. Any
            ' log over 0.1 MB then requires a second pass, and the division never divides by zero.
            If dbDataSize <= 0 Then
                dbDataSize = 1
                LogEntryAdd(vbTab & "The file sizes were not retrieved correctly from the database.")
            End If
            ' With 500 MB of data, a 60 MB log gives 0.12 and needs a second pass, while a 40 MB
            ' log gives 0.08 and does not.
            If dbLogSize / dbDataSize > 0.1 Then
                SecondPassNeeded = True
                LogEntryAdd(vbTab & "A second pass is required.")
            Else
                LogEntryAdd(vbTab & "A second pass is not required.")
            End If

        Catch ex As Exception
            ' Errors mean no second pass from this check. DataBackup can still verify because an
            ' upload forces it.
            SecondPassNeeded = False
            fenrobexErr(0, ex.Message, vbCritical)
            LogEntryAdd("An error occurred checking to see if a second pass was needed.", ex)
        Finally
            LogEntryAdd(vbTab & StrDup(80, "-"))
        End Try
    End Function

#End Region

End Class
