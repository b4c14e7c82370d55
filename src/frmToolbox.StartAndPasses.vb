' Holds the startup sequence, the two database backup passes and the settings event handlers of
' the toolbox form. On Shown, the form runs a chain of checks: config file, database reachability,
' required tables, copying settings into the database, and loading the configuration. Any failed
' check logs a reason and closes the form; if all pass, the form either starts the backup
' countdown timer or waits idle for the user. FirstPass and SecondPass each back up the database
' through SMO, zip and encrypt the result into a ".cs5" file, and delete the intermediate files
' that carry the run's timestamp. bLoaded, set at the end of startup, tells the handlers to ignore
' CheckedChanged events raised before the form is populated.
Imports System.IO
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports Xceed.Zip

Partial Public Class frmToolbox
    Inherits System.Windows.Forms.Form


#Region " Private Functions "

    ''' <summary>
    ''' Returns True only when the cs5.ini [v5] section names this computer as the SQL Server
    ''' machine and also gives a non-empty database name. Each failed check shows a message box and
    ''' writes a log line, and leaves the result False.
    ''' </summary>
    Private Function iniSettingsOK() As Boolean

        iniSettingsOK = False

        Try
            _fenrobexGeneral.LogEntryAdd(vbTab & "Checking cs5.ini file.")

            ' Appending "" turns a Nothing result from the ini read into an empty string, so one
            ' "" test covers both a missing key and an empty key.
            Dim sData As String = IniSettingRead("v5", "SQLServerMachine", "cs5.ini") & ""
            If sData = "" Then
                _fenrobexGeneral.fenrobexMsgBox("The SQL Server machine name was not found in the config file." & vbCrLf & "[cs5.ini]", vbExclamation, "")
                _fenrobexGeneral.LogEntryAdd(vbTab & "The SQL Server machine name was not found in the config file." & vbCrLf & "[cs5.ini]")
            Else

                _fenrobexGeneral.LogEntryAdd(vbTab & "SQLServerMachine entry found.")

                ' The machine name check ignores case because both sides are upper-cased, so
                ' "server1" in the ini matches a computer named "SERVER1".
                If My.Computer.Name.ToUpper = sData.ToUpper Then
                    _fenrobexGeneral.LogEntryAdd(vbTab & "SQLServerMachine setting is ok.")

                    ' sData is reused here for the database name. Any non-empty value is accepted,
                    ' and the name is not checked against the server.
                    sData = IniSettingRead("v5", "SQLServerDBName", "cs5.ini") & ""
                    If Not sData = "" Then
                        _fenrobexGeneral.LogEntryAdd(vbTab & "SQLServerDBName setting is ok.")

                        _fenrobexGeneral.LogEntryAdd(vbTab & "Config file settings are ok")
                        iniSettingsOK = True
                    Else
                        ' This branch runs only when sData is empty, so the bracketed value in the
                        ' message is always blank.
                        _fenrobexGeneral.fenrobexMsgBox("The database name entry [SQLServerDBName=" & sData & "] is not set properly in the config file [cs5.ini]", vbExclamation, "")
                        _fenrobexGeneral.LogEntryAdd(vbTab & "The database name entry [SQLServerDBName=" & sData & "] is not set properly in the config file [cs5.ini]")
                    End If
                Else
                    _fenrobexGeneral.fenrobexMsgBox("You can only run the backup from the machine that SQL Server is installed on which is [" & sData & "].", vbExclamation, "")
                    _fenrobexGeneral.LogEntryAdd(vbTab & "Backup attempted on the incorrect machine, the backup needs to be performed on the machine [" & sData & "]")
                End If
            End If

        Catch ex As Exception
            iniSettingsOK = False
            ' Any exception during the checks is reported and logged, and the result stays False.
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd(vbTab & "An error occurred verifying the ini settings.", ex)
        Finally
            ' The Finally block writes the separator line on every path, including success,
            ' failure and exception.
            _fenrobexGeneral.LogEntryAdd(vbTab & StrDup(80, "-"))
        End Try

    End Function



    ''' <summary>
    ''' Copies the run's encrypted ".cs5" files into up to two user-chosen folders. Returns True
    ''' when no copy raised an error, and also when neither folder is enabled or exists, since there
    ''' is then nothing to do. Returns False when the backup file itself is missing or when any
    ''' exception is caught.
    ''' </summary>
    Private Function CopyToUserBackupFolders(ByVal sBackupPathFileName As String, ByVal sTimeStamp As String) As Boolean

        Dim bCopyToDataPath1Exists As Boolean
        Dim bCopyToDataPath2Exists As Boolean

        CopyToUserBackupFolders = False

        Dim bError = False
        Dim sData1, sData2 As String

        Try

            sData1 = dbBackupConfig.DataPath1
            ' A folder is used only if its option is on and the directory exists at this moment.
            ' An enabled folder that has been removed is skipped without a log entry.
            If dbBackupConfig.CopyToDataPath1YN Then
                If (Directory.Exists(sData1)) Then
                    bCopyToDataPath1Exists = True
                End If
            End If

            sData2 = dbBackupConfig.DataPath2
            If dbBackupConfig.CopyToDataPath2YN Then
                If (Directory.Exists(sData2)) Then
                    bCopyToDataPath2Exists = True
                End If
            End If

            If bCopyToDataPath1Exists Or bCopyToDataPath2Exists Then

                _fenrobexGeneral.LogEntryAdd(vbTab & "Copying backup file(s) to the user defined backup folders:")
                ' The file passed in only has to exist. The files actually copied are found by
                ' searching its directory for the timestamp.
                If File.Exists(sBackupPathFileName) Then
                    Try
                        ' The search covers every file in the backup directory whose name contains
                        ' the timestamp. The test below keeps only those with the ".cs5"
                        ' extension, so zip or raw backup files with the same stamp are not
                        ' copied.
                        For Each inFileName In Directory.EnumerateFiles(Path.GetDirectoryName(sBackupPathFileName), "*" & sTimeStamp & "*")
                            If (InStr(inFileName, sTimeStamp) > 0) And (Path.GetExtension(inFileName) = ".cs5") Then
                                If bCopyToDataPath1Exists Then
                                    ' The destination is built by plain concatenation; the
                                    ' stored folder always ends with "\". An existing
                                    ' file of that name is skipped rather than replaced, so a
                                    ' rerun with the same stamp keeps the first copy.
                                    If Not File.Exists(sData1 & Path.GetFileName(inFileName)) Then
                                        File.Copy(inFileName, sData1 & Path.GetFileName(inFileName), True)
                                        _fenrobexGeneral.LogEntryAdd(vbTab & "Copied [" & inFileName & "] to [" & sData1 & "].")
                                    Else
                                        _fenrobexGeneral.LogEntryAdd(vbTab & "File already exists in local backup folder 1.")
                                    End If
                                End If
                                If bCopyToDataPath2Exists Then
                                    If Not File.Exists(sData2 & Path.GetFileName(inFileName)) Then
                                        File.Copy(inFileName, sData2 & Path.GetFileName(inFileName), True)
                                        _fenrobexGeneral.LogEntryAdd(vbTab & "Copied [" & inFileName & "] to [" & sData2 & "].")
                                    Else
                                        _fenrobexGeneral.LogEntryAdd(vbTab & "File already exists in local backup folder 2.")
                                    End If
                                End If
                            End If
                        Next
                    Catch ex As UnauthorizedAccessException
                        _fenrobexGeneral.LogEntryAdd(vbTab & "Insufficient permissions to copy files to the Backup Folders.")
                        bError = True
                    Catch ex As PathTooLongException
                        _fenrobexGeneral.LogEntryAdd(vbTab & "Path or file name is too long.")
                        bError = True
                    Catch ex As DirectoryNotFoundException
                        _fenrobexGeneral.LogEntryAdd(vbTab & "The Backup Folder could not be found.")
                        bError = True
                    Catch ex As FileNotFoundException
                        _fenrobexGeneral.LogEntryAdd(vbTab & "The backup file could not be found.")
                        bError = True
                    Catch ex As IOException
                        _fenrobexGeneral.LogEntryAdd(vbTab & "An I/O error has occurred.")
                        bError = True
                    Catch ex As NotSupportedException
                        _fenrobexGeneral.LogEntryAdd(vbTab & "The backup file or backup folder name is in an invalid format.")
                        bError = True
                    Catch ex As Exception
                        _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
                        _fenrobexGeneral.LogEntryAdd("An unexpected error occurred copying the backup to the Backup folder.", ex)
                        bError = True
                    End Try
                    ' This line is logged even when one of the catches above has set bError.
                    _fenrobexGeneral.LogEntryAdd(vbTab & "Copied the files to the user specified backup locations.")
                    CopyToUserBackupFolders = Not bError
                Else
                    _fenrobexGeneral.LogEntryAdd(vbTab & "Encrypted backup file could not be located at [" & sBackupPathFileName & "]")
                End If
            Else
                CopyToUserBackupFolders = Not bError
            End If

        Catch ex As Exception
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd(vbTab & "An error occurred copying the database backup to the user defined path.")
        Finally
            _fenrobexGeneral.LogEntryAdd(vbTab & StrDup(80, "-"))
        End Try

    End Function

#End Region

#Region " Main Form Items "

    ''' <summary>
    ''' Runs the startup gates in order: ini settings, database availability, table presence,
    ''' CopyIniToDB, then LoadConfigSettings. Each later step depends on the earlier ones, so the
    ''' first failure logs why and closes the form. On success, it fills the last-backup labels and
    ''' the logged-in list, refreshes keys, and chooses between the automatic countdown and
    ''' interactive use.
    ''' </summary>
    Private Sub frmToolbox_Shown(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Shown
        '* Purpose: Populate the form and start the appropriate timers
        Call _fenrobexGeneral.fenrobexBusy(True, False)

        ' The logged-in list and its refresh button start hidden, with the picture shown in their
        ' place. Only the manual path with logged-in users reveals them.
        lblLoggedIn.Visible = False
        lstLoggedIn.Visible = False
        cmdRefreshLoggedIn.Visible = False
        picJalneDex.Visible = True

        Try
            If CheckIniSettings() Then
                If _fenrobexSQL.DBIsAvailable = True Then
                    If _fenrobexSQL.DBTablesArePresent Then
                        If CopyIniToDB() Then
                            lblDataBackupLast.Text = GetLastDataBackupInfo()
                            lblFileBackupLast.Text = GetLastFileBackupInfo()

                            If LoadConfigSettings() Then

                                Call GetLoggedIn()

                                ' The online backup option is switched off on every start before
                                ' the mode is chosen.
                                ToggleOnlineBackup(False)

                                Dim CSRegEmail As String = IniSettingRead("v5", "CSRegEmail", "cs5.ini")
                                Dim CSRegPwd As String = IniSettingRead("v5", "CSRegPwd", "cs5.ini")

                                ' A failed key update is only logged; startup goes on regardless.
                                If Not UpdateKeys(CSRegEmail, CSRegPwd, False) Then _fenrobexGeneral.LogEntryAdd("Update Keys failed.")

                                ' Automatic mode applies when either the saved backup option or
                                ' the command-line flag asks for it. Logged-in users are then only
                                ' notified, and the one-second TimerStart begins the backup
                                ' whatever the list holds.
                                If (grpBackupType.Tag = BackupOption.bkAutomatic) _
                                    Or bCmdLineAuto Then
                                    If lstLoggedIn.Items.Count > 0 Then
                                        Call LoggedInEmailNotify()
                                    End If

                                    SetFormState(FormState.fsStarting)

                                    TimerStart.Interval = 1000 'start the automatic backup
                                    TimerStart.Start()

                                    _fenrobexGeneral.LogEntryAdd("Opened to automatically backup.")
                                    _fenrobexGeneral.LogEntryAdd(StrDup(80, "-"))
                                Else

                                    ' In manual mode, logged-in users stop the backup from
                                    ' starting by itself. The list is shown, the form goes idle,
                                    ' the countdown is zeroed and TimerStart is stopped. With
                                    ' nobody logged in, manual mode starts the same countdown as
                                    ' automatic.
                                    If lstLoggedIn.Items.Count > 0 Then
                                        lblLoggedIn.Visible = True
                                        lstLoggedIn.Visible = True
                                        cmdRefreshLoggedIn.Visible = True

                                        picJalneDex.Visible = False
                                        Call LoggedInEmailNotify()
                                        SetFormState(FormState.fsIdle)
                                        lStartCountDown = 0
                                        TimerStart.Stop()
                                    Else
                                        SetFormState(FormState.fsStarting)

                                        TimerStart.Interval = 1000 'start the automatic backup
                                        TimerStart.Start()
                                    End If

                                    ' Marks the run as interactive for both manual outcomes. The
                                    ' automatic path never sets this flag here.
                                    bInteractive = True
                                    _fenrobexGeneral.LogEntryAdd("Opened to manually backup.")
                                    _fenrobexGeneral.LogEntryAdd(StrDup(80, "-"))

                                End If
                            Else
                                _fenrobexGeneral.LogEntryAdd("Exiting - Could not copy the initial configuration settings.")
                                Call Me.Close()
                            End If
                        Else
                            _fenrobexGeneral.LogEntryAdd("Exiting - Could not load the configuration settings.")
                            Call Me.Close()
                        End If
                    Else
                        _fenrobexGeneral.LogEntryAdd("Exiting - The necessary database tables are not present.")
                        Call Me.Close()
                    End If
                Else
                    _fenrobexGeneral.LogEntryAdd("Exiting - Could not connect to the database, see previous log entries.")
                    Call Me.Close()
                End If
            Else
                _fenrobexGeneral.LogEntryAdd("Exiting - Config file error, see previous log entries.")
                Call Me.Close()
            End If
        Catch ex As Exception
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("Error opening the screen: ", ex)
            _fenrobexGeneral.LogEntryAdd("Exiting - Error during startup, see previous log entries.")
            Me.Close()
        Finally
            Call _fenrobexGeneral.fenrobexBusy(False, False)
            ' bLoaded is set even when startup failed and Close was called. The CheckedChanged
            ' handlers below test this flag, so control changes made during startup do not write
            ' back to dbBackupConfig.
            bLoaded = True
        End Try
    End Sub

    Private Sub TimerClose_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TimerClose.Tick
        Try
            ' The label shows the count before it is decremented, and the form closes on the tick
            ' where it is 0. Starting at 5, it shows 5 down to 0 and closes on the 6th tick.
            cmdCancel.Text = "&Close" & " [" & lCountDown & "]"

            If lCountDown = 0 Then
                ' Saves the configuration before closing. frmToolbox_FormClosing saves it again if
                ' the object is present.
                dbBackupConfig.Save()
                _fenrobexGeneral.LogEntryAdd("Exiting via close timer.")
                Me.Close()
            End If

            ' The decrement also runs on the tick that calls Close, leaving lCountDown at -1.
            lCountDown -= 1

        Catch ex As Exception
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("An error occurred while counting down to close.", ex)
        End Try
    End Sub

#End Region

#Region " First and Second Pass Functions "

    ''' <summary>
    ''' Handler for SMO backup PercentComplete events, which SecondPass wires in directly. It puts
    ''' the percentage in the status label and the progress bar. The Refresh calls repaint the
    ''' controls while the backup is still blocking the UI thread. A WinForms ProgressBar rejects a
    ''' Value outside its Minimum..Maximum range, so the bar's range must cover 0 to 100.
    ''' </summary>
    Public Sub BackupProgress(sender As Object, e As PercentCompleteEventArgs)
        lblStatus.Text = "Backup " & e.Percent & "% complete."
        lblStatus.Refresh()
        pbrStatus.Value = e.Percent
        pbrStatus.Refresh()
    End Sub

    ''' <summary>
    ''' Handler for the SMO backup Complete event. It only updates the status label and the bar's
    ''' Maximum, and leaves the bar's Value alone.
    ''' </summary>
    Public Sub BackupComplete(sender As Object, e As ServerMessageEventArgs)
        lblStatus.Text = "Backup complete."
        lblStatus.Refresh()
        pbrStatus.Maximum = 100
        pbrStatus.Refresh()
    End Sub

    ''' <summary>
    ''' Shows the server message for the Information event using the event args' ToString text.
    ''' </summary>
    Public Sub BackupInfo(sender As Object, e As ServerMessageEventArgs)
        lblStatus.Text = e.ToString
        lblStatus.Refresh()
    End Sub


    ''' <summary>
    ''' Makes the first backup of a run from a timestamp supplied by the caller. The steps are: SMO
    ''' backup, zip, encrypt to ".cs5", record the file name and size against gBackupLogId, then
    ''' copy to the document-root backup. It returns the ".cs5" path only when every step succeeds,
    ''' and "" otherwise. The event handlers come from the caller, unlike SecondPass, which uses
    ''' this form's handlers.
    ''' </summary>
    Private Function FirstPass(ByVal sDBName As String, ByVal ZipEventHandler As ZipEvents, ByVal ProgressHandler As PercentCompleteEventHandler, ByVal CompleteHandler As ServerMessageEventHandler, ByVal InformationHandler As ServerMessageEventHandler, ByVal sTimeStamp As String) As String
        Dim sZippedFileName As String = ""
        Dim sBackupFileName As String = ""
        Dim oInfo As FileInfo = Nothing

        FirstPass = ""

        Try
            _fenrobexGeneral.LogEntryAdd(vbTab & "First pass starting.")
            '1)	Back up the SQL database to a local backup/temp folder

            _fenrobexGeneral.LogEntryAdd(vbTab & "Backing up database start (1st pass).")
            If Not sDBName = "" Then
                ' backupDatabaseSMO returns the path of the backup file it wrote. The next step
                ' checks that this file exists rather than trusting the return value.
                sBackupFileName = backupDatabaseSMO(sDBName, ProgressHandler, CompleteHandler, InformationHandler, sTimeStamp)

                If File.Exists(sBackupFileName) Then
                    ' The second argument is passed as False here, while SecondPass passes
                    ' dbBackupConfig.DataOnlineYN in the same position.
                    sZippedFileName = ZipDataFile(sBackupFileName, False, True, ZipEventHandler, sTimeStamp)

                    If File.Exists(sZippedFileName) Then
                        ' EncDataFile reports success as a Boolean. The encrypted output is then
                        ' looked for at the zip path with ".cs5" appended, and its existence is
                        ' checked separately below.
                        If EncDataFile(sZippedFileName, True, "cs5") Then

                            sZippedFileName += ".cs5"

                            If File.Exists(sZippedFileName) Then
                                ' The backup log row is updated only after the encrypted file is
                                ' confirmed on disk. A failed pass therefore leaves the file name
                                ' and size columns untouched.
                                LogBackupUpdate(gBackupLogId, "DataZipFileName", Path.GetFileName(sZippedFileName))
                                oInfo = New FileInfo(sZippedFileName)
                                ' The size is stored in megabytes, so 5,242,880 bytes gives 5 and
                                ' 1,572,864 gives 1.5.
                                LogBackupUpdate(gBackupLogId, "DataZipFileSize", (oInfo.Length / 1024 / 1024).ToString)

                                _fenrobexGeneral.LogEntryAdd(vbTab & "First pass file compression and encryption completed to [" & sZippedFileName & "]")
                                ' A failed copy to the document-root backup makes the whole first
                                ' pass fail, even though the encrypted file already exists
                                ' locally.
                                If CopyToDocRootBackup(sZippedFileName) Then
                                    FirstPass = sZippedFileName
                                    _fenrobexGeneral.LogEntryAdd(vbTab & "First pass completed, no errors.")
                                Else
                                    FirstPass = ""
                                    _fenrobexGeneral.fenrobexMsgBox("The first pass did not complete, see the log file for further error explanation.", vbExclamation, "")
                                    _fenrobexGeneral.LogEntryAdd(vbTab & "First pass not completed.")
                                End If
                            Else
                                _fenrobexGeneral.fenrobexMsgBox("An error occured encrypting the file [" & sZippedFileName & "].", vbExclamation, "")
                                _fenrobexGeneral.LogEntryAdd(vbTab & "An error occured encrypting the file [" & sZippedFileName & "].")
                            End If
                        Else
                            _fenrobexGeneral.fenrobexMsgBox("The encrypted file [" & sZippedFileName & "] could not be located or is otherwise not accessible.", vbExclamation, "")
                            _fenrobexGeneral.LogEntryAdd(vbTab & "The encrypted file [" & sZippedFileName & "] could not be located or is otherwise not accessible.")
                        End If
                    Else
                        _fenrobexGeneral.fenrobexMsgBox("The backup zip file [" & sZippedFileName & "] could not be located or is otherwise not accessible.", vbExclamation, "")
                        _fenrobexGeneral.LogEntryAdd(vbTab & "The backup zip file [" & sZippedFileName & "] could not be located or is otherwise not accessible.")
                    End If
                Else
                    _fenrobexGeneral.fenrobexMsgBox("The backup did not complete successfully. The backup file was not created or could not be located or is otherwise not accessible.", vbExclamation, "")
                    _fenrobexGeneral.LogEntryAdd(vbTab & "The backup did not complete successfully. The backup file was not created or could not be located or is otherwise not accessible.")
                End If
            Else
                _fenrobexGeneral.fenrobexMsgBox("The database name to back up was not specified.", vbExclamation, "")
                _fenrobexGeneral.LogEntryAdd(vbTab & "The database name to back up was not specified.")
            End If

        Catch ex As Exception
            FirstPass = ""
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd(vbTab & "First pass completed, with errors.", ex)
        Finally
            ' Cleanup runs whenever a backup path was returned, including after failures and
            ' exceptions. Every file in that directory whose name contains the timestamp and whose
            ' extension is not ".cs5" is deleted. For example, "<stamp>.bak" and "<stamp>.zip" are
            ' removed, while "<stamp>.zip.cs5" stays. An exception thrown by a delete here escapes
            ' the method.
            If Not (sBackupFileName & "" = "") Then
                For Each inFileName In Directory.EnumerateFiles(Path.GetDirectoryName(sBackupFileName), "*" & sTimeStamp & "*")
                    If (InStr(inFileName, sTimeStamp) > 0) And (Path.GetExtension(inFileName) <> ".cs5") Then
                        File.Delete(inFileName)
                    End If
                Next
            End If
            If (Not oInfo Is Nothing) Then
                oInfo = Nothing
            End If
            _fenrobexGeneral.LogEntryAdd(vbTab & StrDup(80, "-"))
        End Try

    End Function


    ''' <summary>
    ''' Makes a second, independent backup of the database and returns the encrypted ".cs5" path, or
    ''' "" on failure. Problems are written only to the log, never to a message box. It does not
    ''' update the backup log row or copy to the document root as FirstPass does. The bOnline
    ''' parameter is not read; the zip step takes the online flag from dbBackupConfig instead.
    ''' </summary>
    Private Function SecondPass(ByVal sDBName As String, ByVal bOnline As Boolean, ByVal ZipEventHandler As ZipEvents) As String
        Dim sZippedFileName As String = ""
        Dim sBackupFileName As String = ""

        SecondPass = ""

        ' The run's stamp, "yyyyMMdd.HHmmss"; the cleanup in Finally deletes its files.
        Dim sTimeStamp As String = Format(Now, "yyyyMMdd.HHmmss")

        Try
            _fenrobexGeneral.LogEntryAdd("Second pass starting.")
            _fenrobexGeneral.LogEntryAdd(vbTab & "Backing up database start (2nd pass).")
            If Not sDBName = "" Then
                ' The handlers are built from this form's progress, completion and information
                ' methods, so SMO progress for this pass always goes to lblStatus and pbrStatus.
                sBackupFileName = backupDatabaseSMO(sDBName, New PercentCompleteEventHandler(AddressOf BackupProgress), New ServerMessageEventHandler(AddressOf BackupComplete), New ServerMessageEventHandler(AddressOf BackupInfo), sTimeStamp)

                If File.Exists(sBackupFileName) Then
                    sZippedFileName = ZipDataFile(sBackupFileName, dbBackupConfig.DataOnlineYN, True, ZipEventHandler, sTimeStamp)

                    If File.Exists(sZippedFileName) Then
                        If EncDataFile(sZippedFileName, True, "cs5") Then

                            sZippedFileName += ".cs5"

                            If File.Exists(sZippedFileName) Then
                                SecondPass = sZippedFileName
                                _fenrobexGeneral.LogEntryAdd(vbTab & "Second pass completed, no errors.")
                                lblStatus.Text = "Second pass complete..."
                                lblStatus.Refresh()
                            Else
                                _fenrobexGeneral.LogEntryAdd("The second pass backup file [" & sZippedFileName & "] was not created or could not be located or is otherwise not accessible.")
                            End If
                        Else
                            _fenrobexGeneral.LogEntryAdd("An error occurred encrypting the second pass backup file [" & sZippedFileName & "].")
                        End If
                    Else
                        _fenrobexGeneral.LogEntryAdd("The second pass encrypted file [" & sZippedFileName & "] could not be located or is otherwise not accessible.")
                    End If
                Else
                    _fenrobexGeneral.LogEntryAdd("The second pass backup did not complete successfully. The backup file [" & sBackupFileName & "] was not created or could not be located or is otherwise not accessible.")
                End If
            Else
                _fenrobexGeneral.LogEntryAdd("The second pass database name to back up was not specified.")
            End If
        Catch ex As Exception
            SecondPass = ""
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("Second pass completed, with errors.", ex)
        Finally
            ' Same cleanup rule as FirstPass: files that carry this pass's stamp and do not have
            ' the ".cs5" extension are deleted, so only the encrypted result remains.
            If Not (sBackupFileName & "" = "") Then
                For Each inFileName In Directory.EnumerateFiles(Path.GetDirectoryName(sBackupFileName), "*" & sTimeStamp & "*")
                    If (InStr(inFileName, sTimeStamp) > 0) And (Path.GetExtension(inFileName) <> ".cs5") Then
                        File.Delete(inFileName)
                    End If
                Next
            End If

            _fenrobexGeneral.LogEntryAdd(vbTab & "----------------------------------------------------------------------------")
        End Try

    End Function
#End Region

#Region " User Interface Functions "

    ''' <summary>
    ''' Writes the local backup choice to the configuration and enables or disables all eight folder
    ''' controls to match. Checking the box enables both folder rows whatever their own checkbox
    ''' states are.
    ''' </summary>
    Private Sub chkDataBackupLocal_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDataBackupLocal.CheckedChanged
        Try
            If bLoaded Then
                dbBackupConfig.DataLocalYN = chkDataBackupLocal.Checked
                chkDataFolder1.Enabled = chkDataBackupLocal.Checked
                chkDataFolder2.Enabled = chkDataBackupLocal.Checked
                cmdDataFolder1.Enabled = chkDataBackupLocal.Checked
                cmdDataFolder2.Enabled = chkDataBackupLocal.Checked
                txtDataFolder1.Enabled = chkDataBackupLocal.Checked
                txtDataFolder2.Enabled = chkDataBackupLocal.Checked
                cmdDataFolder1Clear.Enabled = chkDataBackupLocal.Checked
                cmdDataFolder2Clear.Enabled = chkDataBackupLocal.Checked
            End If

        Catch ex As Exception
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("An error occurred toggling the local backup.")
        End Try
    End Sub

    Private Sub chkOnline_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDataBackupOnline.CheckedChanged
        If bLoaded Then
            dbBackupConfig.DataOnlineYN = chkDataBackupOnline.Checked
        End If
    End Sub


    ''' <summary>
    ''' Stores whether folder 1 receives copies. With local backup on, checking the box while the
    ''' path is blank clicks the browse button so a folder gets chosen. With local backup off, the
    ''' folder 1 controls are disabled.
    ''' </summary>
    Private Sub chkDataFolder1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDataFolder1.CheckedChanged
        Try
            If bLoaded Then
                dbBackupConfig.CopyToDataPath1YN = chkDataFolder1.Checked

                If dbBackupConfig.DataLocalYN Then
                    If String.IsNullOrWhiteSpace(txtDataFolder1.Text) And dbBackupConfig.CopyToDataPath1YN Then
                        Call cmdDataFolder1.PerformClick()
                    End If
                Else
                    chkDataFolder1.Enabled = dbBackupConfig.DataLocalYN
                    cmdDataFolder1.Enabled = dbBackupConfig.DataLocalYN
                    txtDataFolder1.Enabled = dbBackupConfig.DataLocalYN
                    cmdDataFolder1Clear.Enabled = dbBackupConfig.DataLocalYN
                End If
            End If

        Catch ex As Exception
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("An error occurred toggling the first data backup folder.")
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors chkDataFolder1_CheckedChanged for the second folder, with the same browse prompt
    ''' when the path is blank.
    ''' </summary>
    Private Sub chkDataFolder2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkDataFolder2.CheckedChanged
        If bLoaded Then
            dbBackupConfig.CopyToDataPath2YN = chkDataFolder2.Checked

            If dbBackupConfig.DataLocalYN Then
                If String.IsNullOrWhiteSpace(txtDataFolder2.Text) And dbBackupConfig.CopyToDataPath2YN Then
                    Call cmdDataFolder2.PerformClick()
                End If
            Else
                chkDataFolder2.Enabled = dbBackupConfig.DataLocalYN
                cmdDataFolder2.Enabled = dbBackupConfig.DataLocalYN
                txtDataFolder2.Enabled = dbBackupConfig.DataLocalYN
                cmdDataFolder2Clear.Enabled = dbBackupConfig.DataLocalYN
            End If
        End If

    End Sub

    ''' <summary>
    ''' Also runs when startup calls Close before the configuration was loaded, which is why
    ''' dbBackupConfig is tested for Nothing before Save. Temporary backup folders are removed on
    ''' every close, and the closing time is logged.
    ''' </summary>
    Private Sub frmToolbox_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            'save config
            If Not dbBackupConfig Is Nothing Then
                dbBackupConfig.Save()
            End If

            'remove any temp folders
            DataBackupRemove()
            FileBackupRemove()

            _fenrobexGeneral.LogEntryAdd("Toolbox closed: " & Format(Now, "ddd MMM dd, yyyy HH:mm:ss tt"))

        Catch ex As Exception
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("An error occurred closing the program.", ex)
        Finally
            _fenrobexGeneral.LogEntryAdd(StrDup(80, "-"))
        End Try
    End Sub

    Private Sub cmdTaskCreate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTaskCreate.Click
        Call _fenrobexGeneral.fenrobexBusy(True, False)
        Try
            ' The credentials are checked against this machine before any task is created. Bad
            ' credentials show a message, and nothing is stored.
            If SchdTask.ValidateWinCredentials(txtUserId.Text, txtUserPwd.Text, Environment.MachineName) Then
                ' The nightly task runs at the time in BackupTime. The credentials are saved to
                ' the configuration, and the Create and Delete buttons swap only after the task is
                ' created. A False result leaves the form unchanged without a message.
                If SchdTask.CreateNightlyBackupTask(BackupTime.Value, txtUserId.Text, txtUserPwd.Text) Then
                    If Not dbBackupConfig Is Nothing Then
                        dbBackupConfig.UserName = txtUserId.Text
                        dbBackupConfig.UserPwd = txtUserPwd.Text
                    End If
                    cmdTaskDelete.Visible = True
                    cmdTaskCreate.Visible = False
                End If
            Else
                _fenrobexGeneral.fenrobexMsgBox("Invalid user id or password.", vbExclamation, "")
            End If

        Catch ex As Exception
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("An error occurred creating a new scheduled task.", ex)
        Finally
            _fenrobexGeneral.fenrobexBusy(False, False)
        End Try
    End Sub

    Private Sub cmdTaskDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTaskDelete.Click
        Call _fenrobexGeneral.fenrobexBusy(True, False)
        Try
            ' The stored and displayed credentials are cleared and the buttons swapped only when
            ' the task is deleted. The credentials are left alone when there is no configuration
            ' object.
            If SchdTask.DeleteNightlyBackupTask() Then
                If Not dbBackupConfig Is Nothing Then
                    dbBackupConfig.UserName = ""
                    txtUserId.Text = ""
                    dbBackupConfig.UserPwd = ""
                    txtUserPwd.Text = ""
                End If
                cmdTaskDelete.Visible = False
                cmdTaskCreate.Visible = True
            End If

        Catch ex As Exception
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("An error occurred deleting a scheduled task.", ex)
        Finally
            _fenrobexGeneral.fenrobexBusy(False, False)
        End Try

    End Sub

    ''' <summary>
    ''' CheckedChanged fires when the manual option is both selected and deselected. The mode is
    ''' written only on selection, while the task controls are enabled on every change whenever the
    ''' automatic option is checked. Selecting automatic therefore enables them through this handler
    ''' too. grpBackupType.Tag set here is what frmToolbox_Shown reads on the next start.
    ''' </summary>
    Private Sub optBackupManually_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optBackupManually.CheckedChanged
        If bLoaded Then
            Try
                If optBackupManually.Checked Then
                    grpBackupType.Tag = BackupOption.bkManual
                    dbBackupConfig.ManualYN = True
                    dbBackupConfig.AutomaticYN = False
                End If
                txtUserId.Enabled = optBackupAutomatic.Checked
                txtUserPwd.Enabled = optBackupAutomatic.Checked
                BackupTime.Enabled = optBackupAutomatic.Checked
                cmdTaskCreate.Enabled = optBackupAutomatic.Checked
                cmdTaskDelete.Enabled = optBackupAutomatic.Checked

            Catch ex As Exception
                _fenrobexGeneral.LogEntryAdd("An error occurred changing the backup type to manual.", ex)
            End Try
        End If
    End Sub


#End Region


End Class
