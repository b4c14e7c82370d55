' Manages the backup settings on the toolbox form, copying each accepted control value into the
' shared dbBackupConfig object. Folder picker buttons reopen a FolderBrowserDialog in a loop until
' the user cancels or picks an existing folder, and add a trailing backslash to the path. The two
' data-folder pickers also ask for two confirmations when the folder is on the system drive. Each
' folder textbox has a Validating handler that cancels on a missing folder (and, for data folders,
' on a path naming this computer), followed by a Validated handler that saves the normalized path
' or clears it when the box is empty. Handlers guarded by bLoaded ignore changes made while it is
' False, and every handler except cmdHotFix_Click reports errors through fenrobexErr and
' LogEntryAdd.
Partial Public Class frmToolbox
    Inherits System.Windows.Forms.Form

#Region "Form Variables"
    'This is the current default time for the time countdown in seconds.
    'This variable is used to prevent the validate and change functions from occuring more than what is required by the form.
    'Holds the backup configuration data, used to determine the time that the backup should run.
#End Region

    ''' <summary>
    ''' Turns local file backup on or off: stores the checkbox in dbBackupConfig.FileLocalYN, then
    ''' enables or disables the interval combo and both file-folder rows to match.
    ''' </summary>
    Private Sub chkFileBackupLocal_CheckedChanged(sender As Object, e As EventArgs) Handles chkFileBackupLocal.CheckedChanged
        'Purpose: Used to change if local backup is enabled
        Try
            ' While bLoaded is False the checkbox can be set programmatically without writing back
            ' to the config or changing the related controls.
            If bLoaded Then
                dbBackupConfig.FileLocalYN = chkFileBackupLocal.Checked
                ' Each control reads the flag just stored rather than the checkbox, so the UI
                ' follows the saved value; turning it off disables the folder controls but leaves
                ' FilePath1 and FilePath2 as they were.
                cmbLocalFileBackupInterval.Enabled = dbBackupConfig.FileLocalYN
                chkFileFolder1.Enabled = dbBackupConfig.FileLocalYN
                chkFileFolder2.Enabled = dbBackupConfig.FileLocalYN
                cmdFileFolder1.Enabled = dbBackupConfig.FileLocalYN
                cmdFileFolder2.Enabled = dbBackupConfig.FileLocalYN
                txtFileFolder1.Enabled = dbBackupConfig.FileLocalYN
                txtFileFolder2.Enabled = dbBackupConfig.FileLocalYN
                cmdFileFolder1Clear.Enabled = dbBackupConfig.FileLocalYN
                cmdFileFolder2Clear.Enabled = dbBackupConfig.FileLocalYN
            End If
        Catch ex As Exception
            ' Passes Err.Number and the full ex.ToString, where most other handlers here pass
            ' Nothing and only ex.Message.
            fenrobexErr(Err.Number, ex.ToString, vbCritical, "", "")
            LogEntryAdd("Error unable to update the local backup flag.", ex)
        End Try
    End Sub

#Region "Folder Picker Button Code"
    ''' <summary>
    ''' Lets the user pick data backup folder 1; an accepted folder ends with a backslash, is stored
    ''' in dbBackupConfig.DataPath1, shown in txtDataFolder1 and ticked in chkDataFolder1. Cancel
    ''' leaves everything untouched.
    ''' </summary>
    Private Sub cmdDataFolder1_Click(sender As Object, e As EventArgs) Handles cmdDataFolder1.Click
        'Purpose: Provide the user with the ability to add custom backup paths
        Try
            'Declare Variables
            Dim bCorrect As Boolean = False
            ' Set True only when the chosen folder passes the drive check; it stays False if the
            ' user answers No to either system-drive warning, and the loop then reopens the
            ' dialog.
            Dim bFixed As Boolean = False
            Dim strFolder As String = ""
            'Begin specifying the users backup folder 1
            Using dlgFolder As New FolderBrowserDialog
                dlgFolder.Description = "Select the location to save JalneDex data backups to."
                ' Browsing starts at the path returned by LastDocOpenedPathGet(1); the second data
                ' picker starts from the same place.
                dlgFolder.SelectedPath = LastDocOpenedPathGet(1)
                dlgFolder.ShowNewFolderButton = True
                ' Loops until a folder is accepted; every rejection path leaves bCorrect False and
                ' shows the dialog again.
                While bCorrect = False
                    'Do Nothing if they press cancel
                    If Not (dlgFolder.ShowDialog = System.Windows.Forms.DialogResult.OK) Then
                        bCorrect = True
                        Exit Sub
                    End If
                    'Get file path
                    strFolder = dlgFolder.SelectedPath
                    ' add trailing backslash
                    If Not Strings.Right(strFolder, 1) = "\" Then
                        ' Normalizes "D:\Backups" to "D:\Backups\"; a drive root such as "D:\"
                        ' already ends in a backslash and is kept as is.
                        strFolder = strFolder & "\"
                    End If
                    'Check that its not pulling a non-existent folder
                    If IO.Directory.Exists(strFolder) Then
                        ' Traced: for "D:\Backups\" the root is "D:\"; if D: is fixed and
                        ' SystemDrive is "C:", "D:\" differs from "C:\" and the folder is accepted
                        ' at once. For "C:\Backups\" both warnings must be answered Yes. A drive
                        ' that is not fixed, such as a removable one, is accepted with no warning.
                        If IsFixedDriveYN(IO.Path.GetPathRoot(strFolder)) Then
                            ' SystemDrive holds only the letter and colon, so a backslash is
                            ' appended to compare it with GetPathRoot's "C:\" form.
                            If Not IO.Path.GetPathRoot(strFolder) = Environment.GetEnvironmentVariable("SystemDrive") & "\" Then
                                bFixed = True
                            ElseIf fenrobexMsgBox("The drive/folder [" & strFolder & "] resides on the same machine as your JalneDex data. It is recommended that your backup be placed in a different drive/folder." & vbCrLf & vbCrLf & "Click [YES] to continue with the current selection." & vbCrLf & vbCrLf & "Click [NO] to choose a different location.", vbYesNo + vbExclamation, "SyneTec") = vbYes Then
                                If fenrobexMsgBox("Pleaset note. That by choosing the same drive for your Backup, as your JalneDex data, there is potential for data loss in the event of a drive failure.  It is recommended that your backup be placed in a different drive/folder." & vbCrLf & vbCrLf & "Click [YES] to continue with the current selection." & vbCrLf & vbCrLf & "Click [NO] to choose a different location.", vbYesNo + vbExclamation, "SyneTec") = vbYes Then
                                    bFixed = True
                                End If
                            End If
                        Else
                            bFixed = True
                        End If
                        ' The path is written to the config before the textbox and checkbox, so
                        ' the UI reflects what was stored.
                        If bFixed Then
                            LogEntryAdd("Updating data backup folder 1 [" & strFolder & "]")
                            dbBackupConfig.DataPath1 = strFolder
                            txtDataFolder1.Text = strFolder
                            chkDataFolder1.Checked = True
                            LogEntryAdd("Updated data backup folder 1 [" & strFolder & "]")
                            bCorrect = True
                        End If
                    Else
                        ' Missing folder: after the message the textbox is emptied and the
                        ' checkbox unticked, and the dialog opens again.
                        fenrobexMsgBox("The folder [" & strFolder & "] could not be located.", vbExclamation, "")
                        txtDataFolder1.Text = ""
                        chkDataFolder1.Checked = False
                    End If

                End While
            End Using
        Catch ex As Exception
            ' The error is shown with ex.Message only, and the log entry carries the exception
            ' itself.
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("Error unable to set the shared backup folder.", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Finds the drive whose Name equals strDrive exactly, e.g. "D:\", and returns True only when
    ''' its DriveType is Fixed. A root that matches no drive keeps the initial True, so callers
    ''' treat it as fixed and go on to the system-drive comparison.
    ''' </summary>
    Private Function IsFixedDriveYN(ByVal strDrive As String) As Boolean
        'Purpose: Used to determine if pulled information is a fixed drive or not
        'We want 3, or a fixed drive...
        IsFixedDriveYN = True
        For Each d As IO.DriveInfo In IO.DriveInfo.GetDrives()
            If d.Name = strDrive Then
                Select Case d.DriveType
                    'Fixed drive...
                    Case IO.DriveType.Fixed
                        IsFixedDriveYN = True
                    Case Else
                        IsFixedDriveYN = False
                End Select
                ' Stops at the first drive whose name matches, so that drive's type alone decides
                ' the result.
                Exit For
            End If
        Next
        Return IsFixedDriveYN
    End Function
    ''' <summary>
    ''' Same flow as data folder 1, writing DataPath2, txtDataFolder2 and chkDataFolder2.
    ''' </summary>
    Private Sub cmdDataFolder2_Click(sender As Object, e As EventArgs) Handles cmdDataFolder2.Click
        Dim strFolder As String
        Dim bCorrect As Boolean
        ' Only the drive check sets this True, and the loop ends as soon as it is, so it never
        ' needs resetting between iterations.
        Dim bFixed As Boolean
        Try
            bCorrect = False
            strFolder = ""
            Using dlgFolder As New FolderBrowserDialog
                dlgFolder.Description = "Select the location to save JalneDex file backups to."
                dlgFolder.SelectedPath = LastDocOpenedPathGet(1)
                dlgFolder.ShowNewFolderButton = True
                While bCorrect = False
                    'Do Nothing if they press cancel
                    If Not (dlgFolder.ShowDialog = System.Windows.Forms.DialogResult.OK) Then
                        bCorrect = True
                        Exit Sub
                    End If
                    'Get file path
                    strFolder = dlgFolder.SelectedPath
                    ' add trailing backslash
                    If Not Strings.Right(strFolder, 1) = "\" Then
                        strFolder = strFolder & "\"
                    End If
                    'Check that its not pulling a non-existent folder
                    If IO.Directory.Exists(strFolder) Then
                        If IsFixedDriveYN(IO.Path.GetPathRoot(strFolder)) Then
                            If Not IO.Path.GetPathRoot(strFolder) = Environment.GetEnvironmentVariable("SystemDrive") & "\" Then
                                bFixed = True
                            ElseIf fenrobexMsgBox("The drive/folder [" & strFolder & "] resides on the same machine as your JalneDex data. It is recommended that your backup be placed in a different drive/folder." & vbCrLf & vbCrLf & "Click [YES] to continue with the current selection." & vbCrLf & vbCrLf & "Click [NO] to choose a different location.", vbYesNo + vbExclamation, "SyneTec") = vbYes Then
                                If fenrobexMsgBox("Pleaset note. That by choosing the same drive for your Backup, as your JalneDex data, there is potential for data loss in the event of a drive failure.  It is recommended that your backup be placed in a different drive/folder." & vbCrLf & vbCrLf & "Click [YES] to continue with the current selection." & vbCrLf & vbCrLf & "Click [NO] to choose a different location.", vbYesNo + vbExclamation, "SyneTec") = vbYes Then
                                    bFixed = True
                                End If
                            End If
                        Else
                            bFixed = True
                        End If
                        If bFixed Then
                            LogEntryAdd("Updating data backup folder 2 [" & strFolder & "]")
                            dbBackupConfig.DataPath2 = strFolder
                            ' The textbox is filled from the config property just set rather than
                            ' from strFolder; both hold the same backslash-terminated path.
                            txtDataFolder2.Text = dbBackupConfig.DataPath2
                            chkDataFolder2.Checked = True
                            LogEntryAdd("Updated data backup folder 2 [" & strFolder & "]")
                            bCorrect = True
                        End If
                    Else
                        fenrobexMsgBox("The folder [" & strFolder & "] could not be located.", vbExclamation, "")
                        txtDataFolder2.Text = ""
                        chkDataFolder2.Checked = False
                    End If

                End While
            End Using
        Catch ex As Exception
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("Unable to set the second user specified data backup folder.", ex)
        End Try

    End Sub
    ''' <summary>
    ''' Picks file backup folder 1. Unlike the data pickers, it does no drive-type or system-drive
    ''' check and does not touch chkFileFolder1; the folder only has to exist.
    ''' </summary>
    Private Sub cmdFileFolder1_Click(sender As Object, e As EventArgs) Handles cmdFileFolder1.Click
        Dim strFolder As String
        Dim bCorrect As Boolean

        ' Using wraps the Try, so the dialog is disposed whether the handler ends on Cancel, on
        ' success or through the catch.
        Using dlgFolder As New FolderBrowserDialog
            Try
                bCorrect = False
                strFolder = ""
                ' Starts at the "PathRoot" system path, falling back to the MyComputer special
                ' folder when that path does not exist.
                Dim strStartPath As String = modSystemPath.GetSystemPath("PathRoot")
                If Not IO.Directory.Exists(strStartPath) Then
                    strStartPath = Environment.GetFolderPath(Environment.SpecialFolder.MyComputer)
                End If

                dlgFolder.Description = "Select the location to save JalneDex file backups to."
                dlgFolder.SelectedPath = strStartPath
                dlgFolder.ShowNewFolderButton = True

                While bCorrect = False
                    'Do Nothing if they press cancel
                    If Not (dlgFolder.ShowDialog = System.Windows.Forms.DialogResult.OK) Then
                        bCorrect = True
                        Exit Sub
                    End If
                    'Get file path
                    strFolder = dlgFolder.SelectedPath
                    ' add trailing backslash
                    If Not Strings.Right(strFolder, 1) = "\" Then
                        strFolder = strFolder & "\"
                    End If
                    'Check that its not pulling a non-existent folder
                    If IO.Directory.Exists(strFolder) Then

                        ' Stored with its trailing backslash, the same form the Validated handlers
                        ' write.
                        dbBackupConfig.FilePath1 = strFolder
                        txtFileFolder1.Text = strFolder
                        bCorrect = True
                    Else
                        fenrobexMsgBox("The folder [" & strFolder & "] could not be located.", vbExclamation, "")
                        ' A missing folder empties the textbox and reopens the dialog; FilePath1
                        ' keeps its previous value.
                        txtFileFolder1.Text = ""
                    End If

                End While
            Catch ex As Exception
                fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
                LogEntryAdd("Unable to set the first user specified file backup folder.", ex)
            End Try
        End Using
    End Sub
    ''' <summary>
    ''' Same flow as file folder 1, storing dbBackupConfig.FilePath2 and txtFileFolder2, with its
    ''' own dialog description.
    ''' </summary>
    Private Sub cmdFileFolder2_Click(sender As Object, e As EventArgs) Handles cmdFileFolder2.Click
        Dim strFolder As String
        Dim bCorrect As Boolean
        Using dlgFolder As New FolderBrowserDialog
            Try
                bCorrect = False
                strFolder = ""
                Dim strStartPath As String = modSystemPath.GetSystemPath("PathRoot")
                If Not IO.Directory.Exists(strStartPath) Then
                    strStartPath = Environment.GetFolderPath(Environment.SpecialFolder.MyComputer) 'Make code more readable than simply passing 17
                End If


                dlgFolder.Description = "Select the secondary location to save JalneDex file backups to."
                dlgFolder.SelectedPath = strStartPath
                dlgFolder.ShowNewFolderButton = True

                While bCorrect = False
                    'Do Nothing if they press cancel
                    If Not (dlgFolder.ShowDialog = System.Windows.Forms.DialogResult.OK) Then
                        bCorrect = True
                        Exit Sub
                    End If
                    'Get file path
                    strFolder = dlgFolder.SelectedPath
                    ' add trailing backslash
                    If Not Strings.Right(strFolder, 1) = "\" Then
                        strFolder = strFolder & "\"
                    End If
                    'Check that its not pulling a non-existent folder
                    If IO.Directory.Exists(strFolder) Then

                        dbBackupConfig.FilePath2 = strFolder
                        txtFileFolder2.Text = strFolder
                        bCorrect = True
                    Else
                        fenrobexMsgBox("The folder [" & strFolder & "] could not be located.", vbExclamation, "")
                        txtFileFolder2.Text = ""
                    End If

                End While
            Catch ex As Exception
                fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
                LogEntryAdd("Unable to set the second user specified file backup folder.", ex)
            End Try
        End Using
    End Sub
#End Region

    ''' <summary>
    ''' Saves the picker's Value to dbBackupConfig.BackupTime once bLoaded is True. When the
    ''' control's Text is empty the old time stays in the config, although the log entry is still
    ''' written.
    ''' </summary>
    Private Sub BackupTime_ValueChanged(sender As Object, e As EventArgs) Handles BackupTime.ValueChanged
        'Purpose: To save the scheduled tasks backup time when it is changed
        Try
            If bLoaded Then
                LogEntryAdd("Saving the backup time change.")
                If Not BackupTime.Text = "" Then
                    dbBackupConfig.BackupTime = BackupTime.Value
                End If
            End If
        Catch ex As Exception
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("Error saving the scheduled task backup time: ", ex)
        End Try
    End Sub

#Region "TextBox Validation"
    ''' <summary>
    ''' Runs only if txtDataFolder1_Validating did not cancel. It saves the typed folder with a
    ''' trailing backslash when the folder exists; if it does not exist, nothing is stored.
    ''' </summary>
    Private Sub txtDataFolder1_Validated(sender As Object, e As EventArgs) Handles txtDataFolder1.Validated
        'Purpose: Save the data folder information from the #1 data folder
        Try
            Dim strNewPath As String = txtDataFolder1.Text
            ' Empty text takes the Else branch, which clears DataPath1 through
            ' BackupConfig.Instance(fenrobexSQLODBC("")) instead of through dbBackupConfig.
            If Not strNewPath = "" Then
                If Not Strings.Right(strNewPath, 1) = "\" Then
                    strNewPath = strNewPath & "\"
                End If
                If IO.Directory.Exists(strNewPath) Then
                    dbBackupConfig.DataPath1 = strNewPath
                End If

            Else
                BackupConfig.Instance(fenrobexSQLODBC("")).DataPath1 = ""
            End If
        Catch ex As Exception
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("Error updating the first data folder location", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Keeps focus in the box when the folder is missing or when GetSysNameFromPath returns this
    ''' computer's name. Empty text is accepted so the setting can be cleared. Skipped entirely
    ''' while bLoaded is False.
    ''' </summary>
    Private Sub txtDataFolder1_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtDataFolder1.Validating
        'Purpose: Validate that the data folder 1 is a valid save location
        Try
            If bLoaded Then
                Dim strNewPath As String = txtDataFolder1.Text
                ' Guards against Nothing before the empty-string test, so Strings.Right and
                ' Directory.Exists only see real text.
                If Not strNewPath Is Nothing AndAlso Not strNewPath = "" Then
                    If Not Strings.Right(strNewPath, 1) = "\" Then
                        strNewPath = strNewPath & "\"
                    End If
                    If IO.Directory.Exists(strNewPath) Then
                        Dim strServerPath As String = GetSysNameFromPath(strNewPath)
                        ' Both sides are upper-cased, so "server1" and "SERVER1" count as the same
                        ' machine and the folder is refused.
                        If My.Computer.Name.ToUpper = strServerPath.ToUpper Then
                            fenrobexMsgBox("The folder [" & strNewPath & "] resides on the same machine as the SQL server data, please choose a different location.", vbExclamation, "")
                            ' Cancelling keeps focus in the textbox and stops Validated from
                            ' running, so the rejected path is not saved.
                            e.Cancel = True
                        Else
                            'Good folder, valid save
                        End If
                    Else
                        fenrobexMsgBox("The folder [" & strNewPath & "] could not be located.", vbExclamation, "")
                        e.Cancel = True
                    End If
                Else
                    'updated with empty data folder, valid...
                End If
            End If
        Catch ex As Exception
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("Error validating the first data backup folder", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same save rules as data folder 1, for DataPath2: an existing folder is stored with a
    ''' trailing backslash, and empty text clears the setting.
    ''' </summary>
    Private Sub txtDataFolder2_Validated(sender As Object, e As EventArgs) Handles txtDataFolder2.Validated
        'Purpose: Save the data folder information from the #2 data folder
        Try
            Dim strNewPath As String = txtDataFolder2.Text
            If Not strNewPath = "" Then
                If Not Strings.Right(strNewPath, 1) = "\" Then
                    strNewPath = strNewPath & "\"
                End If
                If IO.Directory.Exists(strNewPath) Then
                    dbBackupConfig.DataPath2 = strNewPath
                End If

            Else
                BackupConfig.Instance(fenrobexSQLODBC("")).DataPath2 = ""
            End If
        Catch ex As Exception
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("Error updating the second data folder location.", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same checks as data folder 1, but it does not test bLoaded, so it also validates while the
    ''' form is loading.
    ''' </summary>
    Private Sub txtDataFolder2_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtDataFolder2.Validating
        'Purpose: Validate that the data folder 2 is a valid save location
        Try
            Dim strNewPath As String = txtDataFolder2.Text
            If Not strNewPath Is Nothing AndAlso Not strNewPath = "" Then
                If Not Strings.Right(strNewPath, 1) = "\" Then
                    strNewPath = strNewPath & "\"
                End If
                If IO.Directory.Exists(strNewPath) Then
                    Dim strServerPath As String = GetSysNameFromPath(strNewPath)
                    If My.Computer.Name.ToUpper = strServerPath.ToUpper Then
                        fenrobexMsgBox("The folder [" & strNewPath & "] resides on the same machine as the SQL server data, please choose a different location.", vbExclamation, "")
                        e.Cancel = True
                    Else
                        'Good folder, valid save
                    End If
                Else
                    fenrobexMsgBox("The folder [" & strNewPath & "] could not be located.", vbExclamation, "")
                    e.Cancel = True
                End If
            Else
                'updated with empty data folder, valid...
            End If
        Catch ex As Exception
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("Error validating the second data backup folder", ex)
        End Try
    End Sub
    ''' <summary>
    ''' Saves FilePath1 after validation passes; empty or Nothing text clears it through
    ''' BackupConfig.Instance.
    ''' </summary>
    Private Sub txtFileFolder1_Validated(sender As Object, e As EventArgs) Handles txtFileFolder1.Validated
        'Purpose: Save the File Folder information from the #1 File Folder
        Try
            Dim strNewPath As String = txtFileFolder1.Text
            ' The existence test below uses the textbox text as typed, while the value stored is
            ' the backslash-terminated form.
            If Not strNewPath Is Nothing AndAlso Not strNewPath = "" Then
                If Not Strings.Right(strNewPath, 1) = "\" Then
                    strNewPath = strNewPath & "\"
                End If
                'Valid folder...
                If IO.Directory.Exists(txtFileFolder1.Text) Then
                    dbBackupConfig.FilePath1 = strNewPath
                End If

            Else
                BackupConfig.Instance(fenrobexSQLODBC("")).FilePath1 = ""
            End If
        Catch ex As Exception
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("Error updating the first file folder location", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Only requires that the folder exists; file folders get no same-machine check. Empty text
    ''' passes.
    ''' </summary>
    Private Sub txtFileFolder1_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtFileFolder1.Validating
        'Purpose: Validate that the File Folder #1 is a valid save location
        Try
            Dim strNewPath As String = txtFileFolder1.Text
            If Not strNewPath Is Nothing AndAlso Not strNewPath = "" Then
                If Not Strings.Right(strNewPath, 1) = "\" Then
                    strNewPath = strNewPath & "\"
                End If
                If Not IO.Directory.Exists(strNewPath) Then
                    fenrobexMsgBox("The folder [" & strNewPath & "] could not be located.", vbExclamation, "")
                    e.Cancel = True
                Else
                    'Good folder, valid save
                End If

            Else
                'Empty file folder, valid
            End If
        Catch ex As Exception
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("Error validating the first file backup folder", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Stores the normalized path in FilePath2 without its own existence test; it depends on
    ''' txtFileFolder2_Validating having passed, since Validated is not raised after a cancel.
    ''' </summary>
    Private Sub txtFileFolder2_Validated(sender As Object, e As EventArgs) Handles txtFileFolder2.Validated
        Try

            Dim strNewPath As String = txtFileFolder2.Text
            If Not strNewPath Is Nothing AndAlso Not strNewPath = "" Then
                If Not Strings.Right(strNewPath, 1) = "\" Then
                    strNewPath = strNewPath & "\"
                End If
                dbBackupConfig.FilePath2 = strNewPath
            Else
                ' Empty text clears the stored second file path.
                BackupConfig.Instance(fenrobexSQLODBC("")).FilePath2 = ""
            End If
        Catch ex As Exception
            fenrobexErr(Err.Number, ex.ToString, vbCritical, "", "")
            LogEntryAdd("Error updating the second file folder location: ", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Cancels on a folder that does not exist, which keeps focus in the box and prevents the
    ''' Validated save.
    ''' </summary>
    Private Sub txtFileFolder2_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles txtFileFolder2.Validating
        'Purpose: Used to validate that the information entered on the second file folder is valid.
        Try
            Dim strNewPath As String = txtFileFolder2.Text
            If Not strNewPath Is Nothing AndAlso Not strNewPath = "" Then
                If Not Strings.Right(strNewPath, 1) = "\" Then
                    strNewPath = strNewPath & "\"
                End If
                If Not IO.Directory.Exists(strNewPath) Then
                    fenrobexMsgBox("The folder [" & strNewPath & "] could not be located.", vbExclamation, "")
                    e.Cancel = True
                Else
                    'Good folder, valid save
                End If
            Else
                'Empty folder, valid save
            End If
        Catch ex As Exception
            fenrobexErr(Err.Number, ex.ToString, vbCritical, "", "")
            LogEntryAdd("Error validating the second file backup folder: ", ex)
        End Try

    End Sub
#End Region

#Region "FTP Information Changer"
    ''' <summary>
    ''' Progress callback for an FTP transfer. It has no Handles clause, so it runs only where it is
    ''' subscribed or called. Byte counts are divided by 1024 twice and formatted "Fixed" to two
    ''' decimals, e.g. 5,242,880 of 20,971,520 bytes shows "Transferred: 5.00MB of 20.00MB (name)",
    ''' where GetFileName drops the folder part.
    ''' </summary>
    Public Sub FTPTransferProgression(ByVal sender As Object, ByVal e As Xceed.Ftp.FileTransferStatusEventArgs)
        'Purpose: To provide the information an FTP tranfer is transferring to allow the user to check on its status.

        lblStatus.Text = "Transferred: " & Format(e.AllBytesTransferred / 1024 / 1024, "Fixed") & "MB of " & Format(e.AllBytesTotal / 1024 / 1024, "Fixed") & "MB (" & IO.Path.GetFileName(e.LocalFilename) & ")"
        ' Refresh repaints straight away instead of waiting for the next paint message, so the
        ' label keeps up with each callback.
        lblStatus.Refresh()

        ' AllBytesPercent goes straight into Value, so it must fall within the bar's Minimum and
        ' Maximum or the assignment throws; there is no Try here, so such an exception goes back
        ' to the caller.
        pbrStatus.Value = e.AllBytesPercent
        pbrStatus.Refresh()

    End Sub
#End Region

    ''' <summary>
    ''' Refuses to leave the local interval combo when its BackupIntervalOrder is greater than the
    ''' online combo's; e.g. local 3 against online 2 is cancelled, while 2 against 3 or equal
    ''' orders pass.
    ''' </summary>
    Private Sub cmbLocalFileBackupInterval_Validating(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles cmbLocalFileBackupInterval.Validating
        'Purpose: used to validate that the local backup is the same size or smaller than the online backup if online backup is enabled
        Dim objLocalBackupInterval As BackupIntervalItem = Nothing
        Dim objOnlineBackupInterval As BackupIntervalItem = Nothing
        Try
            ' Cast the selected objects to type BackupIntervalItem
            objLocalBackupInterval = cmbLocalFileBackupInterval.SelectedItem
            ' SelectedItem is an Object converted implicitly to BackupIntervalItem. With no
            ' selection, reading BackupIntervalOrder throws, and the catch reports it without
            ' cancelling, so focus can still leave.
            objOnlineBackupInterval = cmbOnlineFileBackupInterval.SelectedItem
            'The local backup interval may not be bigger than the online backup interval!
            If objLocalBackupInterval.BackupIntervalOrder > objOnlineBackupInterval.BackupIntervalOrder Then
                fenrobexMsgBox("The local file backup interval must be the same size or smaller than the online file backup interval.", vbExclamation, "")
                ' Cancelling holds focus in the combo until an allowed interval is chosen.
                e.Cancel = True
            End If
        Catch ex As Exception
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("An error occured validating the local file interval length.")

        Finally
            ' Free object references
            objLocalBackupInterval = Nothing
            objOnlineBackupInterval = Nothing
        End Try
    End Sub

    'Double Click events
    Private Sub txtDataFolder1_DoubleClick(sender As Object, e As System.EventArgs) Handles txtDataFolder1.DoubleClick
        ' Double-clicking the box runs the data folder 1 picker through PerformClick, so the same
        ' dialog loop and drive checks apply.
        Try
            'Provide the user with the abilty to double click to modify the setting
            cmdDataFolder1.PerformClick()
        Catch ex As Exception
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("An error occurred selecting the first database backup folder.")
        End Try
    End Sub
    ''' <summary>
    ''' Double-clicking runs the data folder 2 picker with all of its checks.
    ''' </summary>
    Private Sub txtDataFolder2_DoubleClick(sender As Object, e As System.EventArgs) Handles txtDataFolder2.DoubleClick
        Try
            'Provide the user with the abilty to double click to modify the setting
            cmdDataFolder2.PerformClick()
        Catch ex As Exception
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("An error occurred selecting the second database backup folder.")
        End Try
    End Sub
    ''' <summary>
    ''' Double-clicking runs the file folder 1 picker, which only checks that the folder exists.
    ''' </summary>
    Private Sub txtFileFolder1_DoubleClick(sender As Object, e As System.EventArgs) Handles txtFileFolder1.DoubleClick
        Try
            'Provide the user with the abilty to double click to modify the setting
            cmdFileFolder1.PerformClick()
        Catch ex As Exception
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("An error occurred selecting the first file backup folder.")
        End Try
    End Sub

    ''' <summary>
    ''' Double-clicking runs the file folder 2 picker.
    ''' </summary>
    Private Sub txtFileFolder2_DoubleClick(sender As Object, e As System.EventArgs) Handles txtFileFolder2.DoubleClick
        Try
            'Provide the user with the abilty to double click to modify the setting
            cmdFileFolder2.PerformClick()
        Catch ex As Exception
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("An error occurred selecting the second file backup folder.")
        End Try
    End Sub

    ''' <summary>
    ''' Opens the Task Scheduler console from system32 under the windir environment folder, passing
    ''' "/s"; if the launch fails, only an error is reported.
    ''' </summary>
    Private Sub cmdTaskSchd_Click(sender As Object, e As EventArgs) Handles cmdTaskSchd.Click
        'Purpose: The basic open of the windows task scheduler for the JalneDex backup to be used
        Try
            'Open the task scheduler application
            System.Diagnostics.Process.Start(System.Environment.GetEnvironmentVariable("windir") & "\system32\taskschd.msc", "/s")
        Catch ex As Exception
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("An error occurred opening the task scheduler.")
        End Try
    End Sub

    ''' <summary>
    ''' Empties the textbox and unticks the checkbox first, then writes the now-empty text to
    ''' DataPath1. Setting Text in code raises no Validating event, so no folder checks apply.
    ''' </summary>
    Private Sub cmdDataFolder1Clear_Click(sender As Object, e As EventArgs) Handles cmdDataFolder1Clear.Click
        'Purpose: Used to clear and set the default value for the Enable/Disable check box to false.
        Try
            txtDataFolder1.Text = ""
            chkDataFolder1.Checked = False
            dbBackupConfig.DataPath1 = txtDataFolder1.Text
        Catch ex As Exception
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("An error occurred clearing the data folder 1 field.")
        End Try

    End Sub

    ''' <summary>
    ''' Same reset for data folder 2: empty text, unticked box, empty DataPath2.
    ''' </summary>
    Private Sub cmdDataFolder2Clear_Click(sender As Object, e As EventArgs) Handles cmdDataFolder2Clear.Click
        'Purpose: Used to clear and set the default value for the Enable/Disable check box to false.
        Try
            txtDataFolder2.Text = ""
            chkDataFolder2.Checked = False
            dbBackupConfig.DataPath2 = txtDataFolder2.Text
        Catch ex As Exception
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("An error occurred clearing the data folder 2 field.")
        End Try

    End Sub

    ''' <summary>
    ''' Resets file folder 1 and writes the empty text to FilePath1; the enabled state of the row is
    ''' left alone.
    ''' </summary>
    Private Sub cmdFileFolder1Clear_Click(sender As Object, e As EventArgs) Handles cmdFileFolder1Clear.Click
        'Purpose: Used to clear and set the default value for the Enable/Disable check box to false.
        Try
            txtFileFolder1.Text = ""
            chkFileFolder1.Checked = False
            dbBackupConfig.FilePath1 = txtFileFolder1.Text
        Catch ex As Exception
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("An error occurred clearing the file folder 1 field.")
        End Try
    End Sub

    ''' <summary>
    ''' Resets file folder 2 and writes the empty text to FilePath2.
    ''' </summary>
    Private Sub cmdFileFolder2Clear_Click(sender As Object, e As EventArgs) Handles cmdFileFolder2Clear.Click
        'Purpose: Used to clear and set the default value for the Enable/Disable check box to false.
        Try
            txtFileFolder2.Text = ""
            chkFileFolder2.Checked = False
            dbBackupConfig.FilePath2 = txtFileFolder2.Text
        Catch ex As Exception
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("An error occurred clearing the file folder 2 field.")
        End Try

    End Sub

    ''' <summary>
    ''' Reloads the logged-in user list, then clears bLoaded and sets lStartCountDown to 10 before
    ''' calling frmToolbox_Shown directly with this click's sender and args. While bLoaded is False,
    ''' the guarded handlers in this file ignore control changes.
    ''' </summary>
    Private Sub cmdRefreshLoggedIn_Click(sender As Object, e As EventArgs) Handles cmdRefreshLoggedIn.Click
        'Purpose: Manually refresh the LoggedIn Users listing box
        Try
            ' The list is refreshed before the reset so the Shown path that follows runs after the
            ' new data is fetched.
            modDataBackup.GetLoggedIn()
            LogEntryAdd("Restarting timer after UserLoggedIn Refresh.")
            bLoaded = False
            lStartCountDown = 10
            frmToolbox_Shown(sender, e)
        Catch ex As Exception
            fenrobexErr(Nothing, ex.Message, vbCritical, "", "")
            LogEntryAdd("An error occurred refreshing the Logged In User List")
        End Try
    End Sub

    ''' <summary>
    ''' Runs modHotFix.Process with no Try, so unlike the other handlers here, an exception from it
    ''' is not reported through fenrobexErr or logged.
    ''' </summary>
    Private Sub cmdHotFix_Click(sender As Object, e As EventArgs) Handles cmdHotFix.Click
        modHotFix.Process()
    End Sub
End Class
