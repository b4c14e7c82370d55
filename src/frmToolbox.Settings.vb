' Event handlers and helpers that load backup settings into the toolbox form and write user edits
' back. LoadConfigSettings fills the shared dbBackupConfig object from the database and copies its
' values into the option buttons, check boxes, combo boxes and folder fields. The change handlers
' push edits back into dbBackupConfig, but only once bLoaded is true, so control changes made
' before that are not written back. CopyIniToDB seeds tblBackupConfig and tblBackupLog from
' cs5.ini when those tables are empty. SetFormState and BackupLogStart support a backup run: one
' switches the controls between run states, the other writes the start row of tblBackupLog.
Imports SyneTec.modGlobal
Imports System.IO
Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports System.Drawing.Imaging
Imports Microsoft.SqlServer.Management.Smo
Imports System.Net.Mail

Partial Public Class frmToolbox
    Inherits Form

    ''' <summary>
    ''' Keeps dbBackupConfig and grpBackupType.Tag in step with the automatic option, then enables
    ''' the credential, time and task controls only while it is checked. The flags are written only
    ''' when the option becomes checked, so unchecking it here leaves ManualYN and AutomaticYN
    ''' unchanged.
    ''' </summary>
    Private Sub optBackupAutomatic_CheckedChanged(sender As Object, e As EventArgs) Handles optBackupAutomatic.CheckedChanged
        If bLoaded Then
            Try
                If optBackupAutomatic.Checked Then
                    grpBackupType.Tag = BackupOption.bkAutomatic
                    dbBackupConfig.ManualYN = False
                    dbBackupConfig.AutomaticYN = True
                End If

                ' These enable states repeat the ones set at the end of the backup-type part of
                ' LoadConfigSettings, so both places must change together.
                txtUserId.Enabled = optBackupAutomatic.Checked
                txtUserPwd.Enabled = optBackupAutomatic.Checked
                BackupTime.Enabled = optBackupAutomatic.Checked
                cmdTaskCreate.Enabled = optBackupAutomatic.Checked
                cmdTaskDelete.Enabled = optBackupAutomatic.Checked

            Catch ex As Exception
                _fenrobexGeneral.LogEntryAdd("An error occurred changing the backup type to automatic.", ex)
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Controls the state of the options screen for backing up the files.
    ''' </summary>
    ''' <param name="fsState"></param>
    ''' <returns>Boolean</returns>
    Private Function SetFormState(ByVal fsState As FormState) As Boolean

        ' Maps each FormState to the controls' enabled state and to the caption of cmdCancel,
        ' which serves as the Start, Stop, Cancel and Close button. A state that matches no branch
        ' changes nothing but the refreshes. It returns True on success; on an exception it shows
        ' and logs the error and returns the default False.
        Try

            ' Processing is the only state that sets the caption to "&Cancel", and
            ' lblVersion_MouseDown tests for that caption to block the decrypt screen during a
            ' run.
            If fsState = FormState.fsProcessing Then
                grpBackupType.Enabled = False
                pnlData.Enabled = False
                pnlFile.Enabled = False

                lblStart.Text = ""
                cmdCancel.Text = "&Cancel"

            ElseIf fsState = FormState.fsIdle Then
                grpBackupType.Enabled = True
                pnlData.Enabled = True
                pnlFile.Enabled = True

                lblStart.Text = ""
                cmdCancel.Text = "&Start"
                cmdCancel.Focus()

            ElseIf fsState = FormState.fsCompleted Then
                grpBackupType.Enabled = True
                pnlData.Enabled = True
                pnlFile.Enabled = True

                lblStart.Text = ""
                cmdCancel.Text = "&Close"
                cmdCancel.Focus()

            ElseIf fsState = FormState.fsCancelling Then
                ' Cancelling leaves the cmdCancel caption as it was and is the only state that
                ' writes a status message.
                lblStatus.Text = "Cancelling operation, please wait..."
                grpBackupType.Enabled = False
                pnlData.Enabled = False
                pnlFile.Enabled = False
                lblStart.Text = ""

            ElseIf fsState = FormState.fsStarting Then
                grpBackupType.Enabled = False
                pnlData.Enabled = False
                pnlFile.Enabled = False
                lblStart.Text = ""
                cmdCancel.Text = "&Stop"

            End If

            ' Refresh repaints the caption and labels straight away, so the change shows even if
            ' the UI thread stays busy afterwards.
            cmdCancel.Refresh()
            lblStatus.Refresh()
            lblStart.Refresh()

            Return True

        Catch ex As Exception
            _fenrobexError.fenrobexErr(0, ex.Message, MsgBoxStyle.Critical, "", "")
            _fenrobexGeneral.LogEntryAdd("An error occurred setting the screen state.", ex)
        Finally

            ' Runs on both success and failure, so cmdCancel always ends up with focus, including
            ' in the states that never set it.
            cmdCancel.Focus()

        End Try

    End Function

    ''' <summary>
    ''' Copies the previous ini configuration information to the database.
    ''' </summary>
    Private Function CopyIniToDB() As Boolean

        ' Runs a one-time migration. For each of tblBackupConfig and tblBackupLog, it copies
        ' values from cs5.ini only when the table has no rows, so running it again does nothing
        ' once both tables hold data. It returns True when both checks finish. On an exception it
        ' returns False, shows the error and logs it. The Finally block writes an 80-dash
        ' separator to the log either way.
        Try


            _fenrobexGeneral.LogEntryAdd("Checking to see if there is a backup configuation in the database.")
            Dim sbSQL As String
            Dim sBackupFolder1 As String
            Dim sBackupFolder2 As String
            Dim lFTPUploadSize As Long
            Dim sCS5V5MachineName As String
            Dim bDeleteOnFTPSuccess As Boolean
            Dim bLocalBackupYN As Boolean
            Dim bOnlineBackupYN As Boolean
            Dim dtLastBackup As DateTime
            Dim lLastBackupDuration As Long
            Dim sBackupPath As String


            Using dbConnection = New SqlConnection(_fenrobexSQL.fenrobexSQLODBC(""))

                dbConnection.Open()

                Using dbCmd As SqlClient.SqlCommand = dbConnection.CreateCommand

                    'tblBackupConfig

                    sbSQL = "SELECT * "
                    sbSQL &= "FROM tblBackupConfig "

                    dbCmd.CommandText = sbSQL

                    ' Here we use information from a sql reader to examine specific records before deciding to add them.
                    Using drReader As SqlDataReader = dbCmd.ExecuteReader

                        ' HasRows is read without calling Read, so the presence of any single row
                        ' is enough to skip the ini copy.
                        If Not drReader.HasRows Then

                            'No items in tblBackupConfig
                            _fenrobexGeneral.LogEntryAdd(vbTab & "No existing backup configuration in the database, copying from the ini file.")

                            'Load the data from the ini file.
                            _fenrobexGeneral.LogEntryAdd(vbTab & "Copying ini config values to the database.")

                            'Close the reader
                            drReader.Close()

                            'Data
                            bLocalBackupYN = (IniSettingRead("tb5", "LocalBackupYN", "cs5.ini").ToUpper() = "YES")
                            ' A flag is True only when the ini value equals "YES" in any letter
                            ' case. For example, "yes" and "Yes" give True, while "Y", "1" or an
                            ' empty value give False.
                            bOnlineBackupYN = (IniSettingRead("tb5", "OnlineBackupYN", "cs5.ini").ToUpper() = "YES")
                            sBackupFolder1 = IniSettingRead("tb5", "BackupFolder1", "cs5.ini")
                            sBackupFolder2 = IniSettingRead("tb5", "BackupFolder2", "cs5.ini")
                            ' A missing or non-numeric FTPUploadSize falls back to a chunk size of
                            ' 5.
                            If Not Integer.TryParse(IniSettingRead("tb5", "FTPUploadSize", "cs5.ini"), lFTPUploadSize) Then
                                lFTPUploadSize = 5
                            End If
                            bDeleteOnFTPSuccess = (IniSettingRead("tb5", "DeleteOnFTPSuccess", "cs5.ini").ToUpper() = "YES")

                            sBackupPath = IniSettingRead("tb5", "BackupPath", "cs5.ini")

                            ' The migrated row is fixed to automatic mode with a noon backup time
                            ' and with local and online file backup turned on. Audit and creator
                            ' user ids are hard-coded to 1. @DataFTPFileChunkSize appears twice in
                            ' VALUES, so the file chunk size receives the same value as the data
                            ' chunk size.
                            sbSQL = "INSERT INTO tblBackupConfig (ManualYN, AutomaticYN, BackupTime, DataLocalYN, DataPath1, DataPath2, DataOnlineYN, DataFTPFileChunkSize, DataDeleteOnSuccessYN, FileLocalYN, FileOnlineYN, FilePath1, FileLocalIntervalType, FileOnlineIntervalType, FileFTPFileChunkSize, AuditUserId, AuditDT, CreatedUserId, CreatedDT) "
                            sbSQL &= "VALUES (0, 1, '1899-12-30 12:00:00', @DataLocalYN, @DataPath1, @DataPath2, @DataOnlineYN, @DataFTPFileChunkSize, @DataDeleteOnSuccessYN, 1, 1, @FilePath1, @FileLocalIntervalType, @FileOnlineIntervalType, @DataFTPFileChunkSize, 1, GETDATE(), 1, GETDATE()) "

                            ' Here we reuse the same SqlConnection for a new command instance.
                            Using dbInsCmd As SqlCommand = dbConnection.CreateCommand
                                dbInsCmd.CommandText = sbSQL

                                dbInsCmd.Parameters.Add("@DataLocalYN", SqlDbType.Bit).Value = bLocalBackupYN
                                dbInsCmd.Parameters.Add("@DataPath1", SqlDbType.VarChar, 255).Value = sBackupFolder1
                                dbInsCmd.Parameters.Add("@DataPath2", SqlDbType.VarChar, 255).Value = sBackupFolder2
                                dbInsCmd.Parameters.Add("@DataOnlineYN", SqlDbType.Bit).Value = bOnlineBackupYN
                                dbInsCmd.Parameters.Add("@DataFTPFileChunkSize", SqlDbType.Int).Value = lFTPUploadSize
                                dbInsCmd.Parameters.Add("@DataDeleteOnSuccessYN", SqlDbType.Int).Value = bDeleteOnFTPSuccess
                                ' "Week" and "Mo" become the starting interval codes. Each fits
                                ' the VarChar(4) parameter and must exist as a
                                ' BackupIntervalTypeCode for the combo boxes to select it later.
                                dbInsCmd.Parameters.Add("@FileLocalIntervalType", SqlDbType.VarChar, 4).Value = "Week"
                                dbInsCmd.Parameters.Add("@FileOnlineIntervalType", SqlDbType.VarChar, 4).Value = "Mo"
                                dbInsCmd.Parameters.Add("@FilePath1", SqlDbType.VarChar, 255).Value = sBackupPath
                                dbInsCmd.ExecuteNonQuery()

                                _fenrobexGeneral.LogEntryAdd(vbTab & "Copied previous ini config values to the database.")

                            End Using
                        Else

                            'Items in tblBackupConfig
                            _fenrobexGeneral.LogEntryAdd(vbTab & "An existing backup configuration was found in the database, the ini file values will not be copied to the database.")
                        End If

                    End Using


                    'tblBackupLog

                    sbSQL = "SELECT * "
                    sbSQL &= "FROM tblBackupLog "

                    ' The same command object is reused here. This works only because the first
                    ' reader's Using block has already closed that reader: a connection allows one
                    ' open reader at a time unless multiple active result sets are enabled.
                    dbCmd.CommandText = sbSQL

                    ' Here we use information from a sql reader to examine specific records before deciding to add them.
                    _fenrobexGeneral.LogEntryAdd(vbTab & "Checking to see if an existing backup log exists in the database.")

                    ' This check works like the one for tblBackupConfig: one existing log row is
                    ' enough to skip copying the last backup details.
                    Using drReader As SqlDataReader = dbCmd.ExecuteReader

                        If Not drReader.HasRows Then

                            'No items in tblBackupLog
                            drReader.Close()
                            _fenrobexGeneral.LogEntryAdd(vbTab & "No existing backup log in the database, copying from the ini file.")

                            'Load the data from the ini file.
                            _fenrobexGeneral.LogEntryAdd(vbTab & "Copying previous backup information to the database.")

                            'Last Backup date
                            If Not DateTime.TryParse(IniSettingRead("tb5", "LastBackupDT", "cs5.ini"), dtLastBackup) Then
                                ' A missing or unparsable LastBackupDT falls back to
                                ' dtBackupMinDate, so the seeded log row always has a date.
                                dtLastBackup = dtBackupMinDate
                            End If

                            'Size
                            If Not Integer.TryParse(IniSettingRead("tb5", "LastBackupDuration", "cs5.ini"), lLastBackupDuration) Then
                                lLastBackupDuration = 0
                            End If

                            ' The machine name comes from the v5 section of the ini file, not from
                            ' the current computer, unlike BackupLogStart.
                            sCS5V5MachineName = IniSettingRead("v5", "SQLServerMachine", "cs5.ini")

                            ' The seeded row is recorded as a completed backup by 'Admin', so the
                            ' previous backup history carries over as one finished entry.
                            sbSQL = "INSERT INTO tblBackupLog (UserName, BackupDT, MachineName, TotalBackupDuration, CompletedYN, AuditUserId, AuditDT, CreatedUserId, CreatedDT) "
                            sbSQL &= "VALUES ('Admin', @BackupDT, @MachineName, @TotalBackupDuration, 1, 1, GETDATE(), 1, GETDATE()) "

                            'Here we reuse the same sql connection for a new command instance
                            Using dbInsCmd As SqlCommand = dbConnection.CreateCommand
                                dbInsCmd.CommandText = sbSQL

                                dbInsCmd.Parameters.Add("@BackupDT", SqlDbType.DateTime).Value = dtLastBackup
                                dbInsCmd.Parameters.Add("@MachineName", SqlDbType.VarChar, 255).Value = sCS5V5MachineName
                                dbInsCmd.Parameters.Add("@TotalBackupDuration", SqlDbType.Int).Value = lLastBackupDuration
                                dbInsCmd.ExecuteNonQuery()
                            End Using

                            _fenrobexGeneral.LogEntryAdd(vbTab & "Copied previous backup information to the database.")
                        Else

                            'Items in tblBackupLog
                            _fenrobexGeneral.LogEntryAdd(vbTab & "An existing backup log was found in the database, the ini file values will not be copied to the database.")
                        End If

                    End Using

                End Using
            End Using

            ' This line is reached only after both tables have been checked and any needed inserts
            ' have run.
            Return True

        Catch ex As Exception

            CopyIniToDB = False
            _fenrobexError.fenrobexErr(0, ex.Message, MsgBoxStyle.Critical, "", "")
            _fenrobexGeneral.LogEntryAdd("Error copying the ini file information to the database:", ex)
        Finally

            _fenrobexGeneral.LogEntryAdd(StrDup(80, "-"))

        End Try

    End Function

    ''' <summary>
    ''' Opens the Windows Task Scheduler console when the version label is clicked. A launch failure
    ''' is logged and nothing is shown to the user.
    ''' </summary>
    Private Sub lblVersion_Click(sender As Object, e As EventArgs) Handles lblVersion.Click

        Const sTaskSchdFile As String = "Taskschd.msc"
        Dim schedule As New Process

        Try

            schedule.StartInfo.FileName = sTaskSchdFile
            schedule.Start()

        Catch ex As Exception

            _fenrobexGeneral.LogEntryAdd("An error occurred opening the Windows Task Scheduler.", ex)

        Finally
            ' Disposing the Process object releases only this form's handle and does not close the
            ' console that was started.
            schedule.Dispose()

        End Try

    End Sub

    ''' <summary>
    ''' Load Config information
    ''' </summary>
    Private Function LoadConfigSettings() As Boolean

        ' Builds the settings screen from the database. It gets the BackupConfig instance, binds
        ' the interval lists, then copies each stored value into its control, logging each
        ' section. Folder paths that are set but do not exist are only logged, never rejected. It
        ' returns True after the last section. On an exception it shows and logs the error and
        ' returns False, and sections not yet reached keep their previous control values.
        Try

            _fenrobexGeneral.LogEntryAdd("Loading backup config information from tblBackupConfig.")

            dbBackupConfig = BackupConfig.Instance(_fenrobexSQL.fenrobexSQLODBC("cs5"))

            Dim lsIntervals As List(Of BackupIntervalItem)

            ' False loads every interval, while the online list below is limited to rows with
            ' OnlineYN = 1. Both lists are bound by BackupIntervalTypeCode, so SelectedValue takes
            ' the stored code.
            lsIntervals = GetBackupIntervals(False)

            cmbLocalFileBackupInterval.DataSource = lsIntervals
            cmbLocalFileBackupInterval.DisplayMember = "BackupIntervalType"
            cmbLocalFileBackupInterval.ValueMember = "BackupIntervalTypeCode"

            lsIntervals = GetBackupIntervals(True)

            cmbOnlineFileBackupInterval.DataSource = lsIntervals
            cmbOnlineFileBackupInterval.DisplayMember = "BackupIntervalType"
            cmbOnlineFileBackupInterval.ValueMember = "BackupIntervalTypeCode"

            ' If a stored code is not in a list, the combo box keeps whatever selection the
            ' binding gave it.
            cmbLocalFileBackupInterval.SelectedValue = dbBackupConfig.FileLocalIntervalType
            cmbOnlineFileBackupInterval.SelectedValue = dbBackupConfig.FileOnlineIntervalType

            'Ensure that the manual option is set as the option is always manual when the screen is first displayed.
            optBackupManually.Checked = True
            grpBackupType.Tag = BackupOption.bkManual

            'Now load the data from the database
            optBackupManually.Checked = dbBackupConfig.ManualYN
            optBackupAutomatic.Checked = dbBackupConfig.AutomaticYN

            If optBackupManually.Checked Then
                grpBackupType.Tag = BackupOption.bkManual
                bInteractive = True
            Else
                grpBackupType.Tag = BackupOption.bkAutomatic
                bInteractive = False
            End If

            txtUserId.Enabled = optBackupAutomatic.Checked
            txtUserPwd.Enabled = optBackupAutomatic.Checked
            BackupTime.Enabled = optBackupAutomatic.Checked
            cmdTaskCreate.Enabled = optBackupAutomatic.Checked
            cmdTaskDelete.Enabled = optBackupAutomatic.Checked

            txtUserId.Text = dbBackupConfig.UserName
            txtUserPwd.Text = dbBackupConfig.UserPwd

            BackupTime.Value = dbBackupConfig.BackupTime

            _fenrobexGeneral.LogEntryAdd(vbTab & "Backup type (Manual/Automatic) loaded.")

            'Data
            chkDataBackupLocal.Checked = False
            chkDataBackupLocal.Checked = dbBackupConfig.DataLocalYN

            chkDataFolder1.Checked = False
            chkDataFolder1.Checked = dbBackupConfig.CopyToDataPath1YN
            txtDataFolder1.Text = dbBackupConfig.DataPath1

            ' An empty path logs "not set". A non-empty path is checked on disk only for the log
            ' message, and the text stays in the box either way.
            If txtDataFolder1.Text <> "" Then
                If Directory.Exists(txtDataFolder1.Text) Then
                    _fenrobexGeneral.LogEntryAdd(vbTab & "Data backup folder 1 [" & txtDataFolder1.Text & "] loaded.")
                Else
                    _fenrobexGeneral.LogEntryAdd(vbTab & "Data backup folder 1 [" & txtDataFolder1.Text & "] is invalid or not present.")
                End If
            Else
                _fenrobexGeneral.LogEntryAdd(vbTab & "Data backup folder 1 was not set.")
            End If

            chkDataFolder2.Checked = False
            chkDataFolder2.Checked = dbBackupConfig.CopyToDataPath2YN
            txtDataFolder2.Text = dbBackupConfig.DataPath2


            ' Appending "" turns a Nothing value into an empty string before the comparison.
            If txtDataFolder2.Text & "" <> "" Then
                If Directory.Exists(txtDataFolder2.Text) Then
                    _fenrobexGeneral.LogEntryAdd(vbTab & "Data backup folder 2 [" & txtDataFolder2.Text & "] loaded.")
                Else
                    _fenrobexGeneral.LogEntryAdd(vbTab & "Data backup folder 2 [" & txtDataFolder2.Text & "] was not found.")
                End If
            Else
                _fenrobexGeneral.LogEntryAdd(vbTab & "Data backup folder 2 was not set.")

            End If

            ' The data-folder controls follow the local data check box, while the file-folder
            ' controls below follow dbBackupConfig.FileLocalYN directly.
            chkDataFolder1.Enabled = chkDataBackupLocal.Checked
            chkDataFolder2.Enabled = chkDataBackupLocal.Checked
            cmdDataFolder1.Enabled = chkDataBackupLocal.Checked
            cmdDataFolder2.Enabled = chkDataBackupLocal.Checked
            txtDataFolder1.Enabled = chkDataBackupLocal.Checked
            txtDataFolder2.Enabled = chkDataBackupLocal.Checked
            cmdDataFolder1Clear.Enabled = chkDataBackupLocal.Checked
            cmdDataFolder2Clear.Enabled = chkDataBackupLocal.Checked
            chkDataBackupOnline.Checked = dbBackupConfig.DataOnlineYN

            _fenrobexGeneral.LogEntryAdd(vbTab & "Data backup configuration loaded.")

            'File
            chkFileBackupLocal.Checked = dbBackupConfig.FileLocalYN
            cmbLocalFileBackupInterval.Enabled = dbBackupConfig.FileLocalYN
            chkFileFolder1.Enabled = dbBackupConfig.FileLocalYN
            chkFileFolder2.Enabled = dbBackupConfig.FileLocalYN
            cmdFileFolder1.Enabled = dbBackupConfig.FileLocalYN
            cmdFileFolder2.Enabled = dbBackupConfig.FileLocalYN
            txtFileFolder1.Enabled = dbBackupConfig.FileLocalYN
            txtFileFolder2.Enabled = dbBackupConfig.FileLocalYN
            cmdFileFolder1Clear.Enabled = dbBackupConfig.FileLocalYN
            cmdFileFolder2Clear.Enabled = dbBackupConfig.FileLocalYN

            ' This repeats the selection made before the backup-type section, now after the file
            ' controls have been enabled.
            cmbLocalFileBackupInterval.SelectedValue = dbBackupConfig.FileLocalIntervalType

            chkFileFolder1.Checked = dbBackupConfig.CopyToFilePath1YN

            ' Clearing first makes a stored path that matches the current text still raise
            ' TextChanged.
            txtFileFolder1.Text = ""
            txtFileFolder1.Text = dbBackupConfig.FilePath1


            If txtFileFolder1.Text & "" <> "" Then
                If Directory.Exists(txtFileFolder1.Text) Then
                    _fenrobexGeneral.LogEntryAdd(vbTab & "File backup folder 1 [" & txtFileFolder1.Text & "] loaded.")
                Else
                    _fenrobexGeneral.LogEntryAdd(vbTab & "File backup folder 1 [" & txtFileFolder1.Text & "] was not found.")

                End If
            Else
                _fenrobexGeneral.LogEntryAdd(vbTab & "File backup folder 1 was not set.")

            End If

            chkFileFolder2.Checked = dbBackupConfig.CopyToFilePath2YN
            txtFileFolder2.Text = dbBackupConfig.FilePath2


            If txtFileFolder2.Text & "" <> "" Then
                If Directory.Exists(txtFileFolder2.Text) Then
                    _fenrobexGeneral.LogEntryAdd(vbTab & "File backup folder 2 [" & txtFileFolder2.Text & "] loaded.")
                Else
                    _fenrobexGeneral.LogEntryAdd(vbTab & "File backup folder 2 [" & txtFileFolder2.Text & "] was not found.")
                End If
            Else
                _fenrobexGeneral.LogEntryAdd(vbTab & "File backup folder 2 was not set.")
            End If


            chkFileBackupOnline.Checked = dbBackupConfig.FileOnlineYN


            ' Re-applies the online interval after chkFileBackupOnline is set, in case that change
            ' moved the selection.
            cmbOnlineFileBackupInterval.SelectedValue = dbBackupConfig.FileOnlineIntervalType

            _fenrobexGeneral.LogEntryAdd(vbTab & "File backup configuration loaded.")

            'Finish
            LoadConfigSettings = True

            _fenrobexGeneral.LogEntryAdd("All backup configuration loaded.")

        Catch ex As Exception

            _fenrobexError.fenrobexErr(0, ex.Message, MsgBoxStyle.Critical, "", "")

            _fenrobexGeneral.LogEntryAdd("An error occurred trying to load the backup configuration.", ex)
            LoadConfigSettings = False

        Finally
            _fenrobexGeneral.LogEntryAdd(StrDup(80, "-"))

        End Try

    End Function

    ''' <summary>
    ''' Load the image for the current holiday if a holiday image exists for 
    ''' that day or revert to the standard image
    ''' </summary>
    Private Function LoadDailyPicture() As Boolean

        ' Loads the header picture named by GetDayPicture when that file exists and otherwise just
        ' logs that it is missing. It returns True whenever no exception occurs, including when
        ' the file is missing. When one of the catch blocks runs, it returns the default False.
        Try

            ' GetDayPicture is called three times, so each call must return the same path for the
            ' existence check, load and log message to agree.
            If File.Exists(_fenrobexGeneral.GetDayPicture()) Then

                picJalneDex.Load(_fenrobexGeneral.GetDayPicture())
                _fenrobexGeneral.LogEntryAdd("Header image [" & _fenrobexGeneral.GetDayPicture() & "] loaded ")
                _fenrobexGeneral.LogEntryAdd(StrDup(80, "-"))

            Else
                _fenrobexGeneral.LogEntryAdd("The header image file could not be found.")

            End If

            LoadDailyPicture = True


        Catch exFiNull As InvalidOperationException
            ' The specific exception types are caught before the general Exception so that each
            ' gets its own log message. If Exception came first, those handlers would never run.
            _fenrobexGeneral.LogEntryAdd("The header image file name was not specified.", exFiNull)

        Catch exArg As ArgumentException
            _fenrobexGeneral.LogEntryAdd("The header file name is not an image file.", exArg)

        Catch exFNF As FileNotFoundException
            _fenrobexGeneral.LogEntryAdd("The header image file could not be found.", exFNF)

        Catch exDNF As DirectoryNotFoundException
            _fenrobexGeneral.LogEntryAdd("The header image directory could not be found.", exDNF)

        Catch ex As Exception
            _fenrobexGeneral.LogEntryAdd("The header image file could not be loaded.", ex)

        End Try

    End Function

    ''' <summary>
    ''' Writes an identifier indicating the backup has started.
    ''' </summary>
    ''' <returns>Boolean</returns>
    Private Function BackupLogStart() As Boolean

        ' Inserts a new tblBackupLog row that marks a backup start. The row has user 1 and
        ' 'Admin', the server's current time and this computer's name. It returns True after the
        ' insert. A failure is only logged, with no message box, and the function returns the
        ' default False.
        Try


            Dim sbSQL As String

            sbSQL = "INSERT INTO tblBackupLog (UserId, UserName, BackupDT, MachineName, AuditUserId, AuditDT, CreatedUserId, CreatedDT) "
            sbSQL &= "VALUES (1, 'Admin', GETDATE() , @ComputerName, 1, GETDATE(), 1, GETDATE()) "

            Using dbConnection = New SqlConnection(_fenrobexSQL.fenrobexSQLODBC("cs5"))
                dbConnection.Open()

                ' Here we create a sql command from the connection
                Using dbCmd As SqlClient.SqlCommand = dbConnection.CreateCommand()
                    dbCmd.CommandText = sbSQL
                    ' The machine name is sent as a parameter, so names with quotes cannot break
                    ' the SQL text.
                    dbCmd.Parameters.Add("@ComputerName", SqlDbType.VarChar, 255).Value = My.Computer.Name
                    dbCmd.ExecuteNonQuery()

                    Return True
                End Using
            End Using

        Catch ex As Exception

            _fenrobexGeneral.LogEntryAdd("Cannot start the backup log.", ex)

        End Try

    End Function

    ''' <summary>
    ''' A right-click on the version label opens the decrypt dialog modally. This happens only while
    ''' cmdCancel's caption is not "Cancel" or "&amp;Cancel", so it is blocked during processing but
    ''' allowed in the starting ("&amp;Stop") state.
    ''' </summary>
    Private Sub lblVersion_MouseDown(sender As Object, e As MouseEventArgs) Handles lblVersion.MouseDown

        Try

            If e.Button = Windows.Forms.MouseButtons.Right Then

                If cmdCancel.Text <> "Cancel" And cmdCancel.Text <> "&Cancel" Then

                    ' Resets the screen to idle before the dialog opens, so the caption becomes
                    ' "&Start" and the panels are enabled again.
                    SetFormState(FormState.fsIdle)

                    Using fDecrypt As New frmDecrypt
                        fDecrypt.FormBorderStyle = FormBorderStyle.FixedDialog
                        fDecrypt.ShowDialog(Me)

                    End Using


                Else
                    _fenrobexGeneral.fenrobexMsgBox("Please cancel the backup or wait for it to complete before opening the decrypt screen.", MsgBoxStyle.Exclamation, "")
                End If

            End If

        Catch ex As Exception

            _fenrobexGeneral.LogEntryAdd("Error opening the decryption screen.", ex)

        End Try


    End Sub

    ''' <summary>
    ''' Copies the user name into dbBackupConfig when the box loses focus after validation. An empty
    ''' box is ignored, so clearing the text keeps the previously stored name.
    ''' </summary>
    Private Sub txtUserId_Validated(sender As Object, e As EventArgs) Handles txtUserId.Validated

        Try
            If txtUserId.Text <> "" Then

                dbBackupConfig.UserName = txtUserId.Text
            End If


        Catch ex As Exception

            _fenrobexError.fenrobexErr(0, ex.Message, MsgBoxStyle.Critical, "", "")
            _fenrobexGeneral.LogEntryAdd("Error saving the User Name: ", ex)

        End Try

    End Sub

    ''' <summary>
    ''' Updates the status label and progress bar from the zip component's byte progress events.
    ''' Events without a current item are skipped. VB's And evaluates both conditions, so
    ''' AllFilesBytes is read even when CurrentItem is Nothing.
    ''' </summary>
    Public Sub ZipProgression(ByVal sender As Object, ByVal e As Xceed.FileSystem.ByteProgressionEventArgs) Handles eZipEvents.ByteProgression

        ' For informations purposes, the type of event arguments
        ' FileSystemProgressionEventArgs has three properties.

        '  e.CurrentTotalItems -> Indicates the total number of folders and files being processed for the current operation.
        '  e.CurrentItem -> Indicates the current folder or file being processed. If null (Nothing in Visual Basic), then
        '                 the current operation applies to all items provided, for example when using wildcards.
        '  e.AllFilesBytes ->  Indicates the total number of bytes processed for all files being processed for the current operation.

        If (Not e.CurrentItem Is Nothing) And (e.AllFilesBytes.Percent <= 100) Then
            lblStatus.Text = "Zipping: " & e.CurrentItem.Name
            lblStatus.Refresh()
            ' The Percent <= 100 guard keeps the progress bar from receiving a value above 100.
            pbrStatus.Value = e.AllFilesBytes.Percent

            pbrStatus.Refresh()
        End If

    End Sub


    ''' <summary>
    ''' Returns the interval rows ordered by SortOrder. With bOnline True, only rows flagged
    ''' OnlineYN = 1 are included. The Finally block always returns the list, so after a query error
    ''' the caller gets the rows read so far, possibly none, and binds them without knowing a
    ''' failure occurred.
    ''' </summary>
    Private Function GetBackupIntervals(ByVal bOnline As Boolean) As List(Of BackupIntervalItem)

        Dim lsIntervals As New List(Of BackupIntervalItem)

        Try

            Dim sbsql As String
            Dim drReader As SqlDataReader

            Using dbConnection = New SqlConnection(_fenrobexSQL.fenrobexSQLODBC(""))

                dbConnection.Open()

                Using dbCmd As SqlClient.SqlCommand = dbConnection.CreateCommand

                    sbsql = "SELECT tblTypeBackupInterval.BackupIntervalTypeCode, tblTypeBackupInterval.BackupIntervalType, tblTypeBackupInterval.SortOrder, tblTypeBackupInterval.OnlineYN "
                    sbsql &= "FROM tblTypeBackupInterval "

                    If bOnline Then
                        sbsql &= "WHERE ((tblTypeBackupInterval.OnlineYN = 1)) "
                    End If

                    sbsql &= "ORDER BY tblTypeBackupInterval.SortOrder"
                    dbCmd.CommandText = sbsql
                    drReader = dbCmd.ExecuteReader

                    If drReader.HasRows Then
                        While drReader.Read()

                            ' CStr and CInt throw on a DBNull column, which ends the loop and
                            ' leaves the rows added so far in the list.
                            lsIntervals.Add(New BackupIntervalItem(CStr(drReader.Item("BackupIntervalTypeCode")), CStr(drReader.Item("BackupIntervalType")), CInt(drReader.Item("SortOrder"))))

                        End While
                    End If

                End Using

            End Using

        Catch ex As Exception

            _fenrobexGeneral.LogEntryAdd("Error loading the local backup intervals.", ex)

        Finally
            GetBackupIntervals = lsIntervals

        End Try

    End Function


    ''' <summary>
    ''' Stores the selected interval code once bLoaded is true. While it is false, selection changes
    ''' from data binding in LoadConfigSettings are not written back.
    ''' </summary>
    Private Sub cmbLocalFileBackupInterval_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbLocalFileBackupInterval.SelectedIndexChanged

        Try

            If bLoaded Then
                dbBackupConfig.FileLocalIntervalType = CStr(cmbLocalFileBackupInterval.SelectedValue)
            End If


        Catch ex As Exception

            _fenrobexError.fenrobexErr(Err.Number, ex.ToString, MsgBoxStyle.Critical, "", "")
            _fenrobexGeneral.LogEntryAdd("Error saving the local file backup interval", ex)

        End Try

    End Sub

    ''' <summary>
    ''' This works like the local interval handler but for the online list. SelectedValue holds
    ''' BackupIntervalTypeCode because of the ValueMember set during loading.
    ''' </summary>
    Private Sub cmbOnlineFileBackupInterval_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOnlineFileBackupInterval.SelectedIndexChanged

        Try

            If bLoaded Then
                dbBackupConfig.FileOnlineIntervalType = CStr(cmbOnlineFileBackupInterval.SelectedValue)
            End If

        Catch ex As Exception

            _fenrobexError.fenrobexErr(Err.Number, ex.ToString, MsgBoxStyle.Critical, "", "")
            _fenrobexGeneral.LogEntryAdd("Error saving the online file backup interval: ", ex)

        End Try

    End Sub

    ''' <summary>
    ''' Stores the folder 1 flag. When the box becomes checked, it also raises cmdFileFolder1's
    ''' Click through PerformClick. Unchecking only stores the flag.
    ''' </summary>
    Private Sub chkFileFolder1_CheckedChanged(sender As Object, e As EventArgs) Handles chkFileFolder1.CheckedChanged

        Try

            If bLoaded Then

                dbBackupConfig.CopyToFilePath1YN = chkFileFolder1.Checked
                If chkFileFolder1.Checked Then
                    cmdFileFolder1.PerformClick()
                End If
            End If

        Catch ex As Exception

            _fenrobexError.fenrobexErr(Err.Number, ex.ToString, MsgBoxStyle.Critical, "", "")
            _fenrobexGeneral.LogEntryAdd("Error saving the file folder 1 backup flag.", ex)

        End Try
    End Sub

    ''' <summary>
    ''' This handler repeats the folder 1 logic for folder 2, using cmdFileFolder2.
    ''' </summary>
    Private Sub chkFileFolder2_CheckedChanged(sender As Object, e As EventArgs) Handles chkFileFolder2.CheckedChanged

        Try

            If bLoaded Then
                dbBackupConfig.CopyToFilePath2YN = chkFileFolder2.Checked

                If chkFileFolder2.Checked Then

                    cmdFileFolder2.PerformClick()


                End If
            End If

        Catch ex As Exception

            _fenrobexError.fenrobexErr(Err.Number, ex.ToString, MsgBoxStyle.Critical, "", "")
            _fenrobexGeneral.LogEntryAdd("Error saving the file folder 2 backup flag.", ex)

        End Try
    End Sub

    ''' <summary>
    ''' Only the flag is stored; no controls change their enabled state here.
    ''' </summary>
    Private Sub chkFileBackupOnline_CheckedChanged(sender As Object, e As EventArgs) Handles chkFileBackupOnline.CheckedChanged

        Try
            If bLoaded Then

                dbBackupConfig.FileOnlineYN = chkFileBackupOnline.Checked
            End If


        Catch ex As Exception

            _fenrobexError.fenrobexErr(0, ex.Message, MsgBoxStyle.Critical, "", "")

            _fenrobexGeneral.LogEntryAdd("Error updating the online backup flag", ex)

        End Try

    End Sub

End Class
