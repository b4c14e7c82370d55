Imports System
Imports System.IO
Imports System.Data
Imports System.Security.Cryptography
Imports System.Text
Imports Xceed.Zip

Public Class frmDecrypt
    Public WithEvents _ZipEvents As New Xceed.Zip.ZipEvents

    Delegate Sub UpdateDecryptProgress(ByVal percentage As Integer, ByVal description As String)

    Private Function pwdIsValid(ByVal pwd As String) As Boolean
        Dim backdoorpwd As String
        backdoorpwd = Strings.Left(MonthName(Now.Month, False), 1) & Now.Month & _
            Strings.Left(WeekdayName(Weekday(Now, FirstDayOfWeek.Sunday), False, FirstDayOfWeek.System), 1) & _
            Now.Day & Strings.Right(Now.Year, 2) & Format(Now.Hour, "00")
        Return (pwd.ToLower = backdoorpwd.ToLower)
    End Function

    Private Sub cmdPassword_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPassword.Click
        Try
            If pwdIsValid(txtPwd.Text) Then
                txtEncPathFileName.Enabled = True
                cmdOpenBackupFile.Enabled = True
                cmdDecrypt.Enabled = True
                txtPwd.Enabled = False
                cmdPassword.Enabled = False
                cmdOpenBackupFile_Click(sender, New System.EventArgs)
            Else
                fenrobexMsgBox("Invalid password.", vbOKOnly + vbExclamation, "")
                txtEncPathFileName.Enabled = False
                cmdOpenBackupFile.Enabled = False
                cmdDecrypt.Enabled = False
                lblProgress.Visible = False
                pbrDecrypt.Visible = False
                LogEntryAdd("Invalid decryption password.")
            End If
        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbOKOnly + vbCritical, "", "")
            LogEntryAdd("An error occurred verifying the password.", ex)
        End Try
    End Sub

    Private Sub frmDecrypt_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            LogEntryAdd("Decryption form loaded.")

            ' Set defaults.
            txtEncPathFileName.Enabled = False
            cmdOpenBackupFile.Enabled = False
            pbrDecrypt.Visible = False
            lblProgress.Visible = False
            cmdDecrypt.Enabled = False

            txtPwd.Focus()
        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbOKOnly + vbCritical, "", "")
            LogEntryAdd("An error occurred loading the decryption screen.", ex)
        End Try
    End Sub

    Private Sub cmdDecrypt_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDecrypt.Click
        ' open a file backup zip, and continue the decyption process.
        Dim sPathFileNameToDecrypt As String = txtEncPathFileName.Text
        Try
            lblProgress.Visible = True
            pbrDecrypt.Visible = True
            pbrDecrypt.Focus()
            cmdDecrypt.Enabled = False
            cmdOpenBackupFile.Enabled = False

            If sPathFileNameToDecrypt <> "" Then
                If File.Exists(sPathFileNameToDecrypt) Then
                    If Path.GetExtension(sPathFileNameToDecrypt) = ".cs5" Then
                        ' Decrypting a database backup.
                        Dim sPathFileNameOfDecryptedBackup As String = DecryptData(sPathFileNameToDecrypt)
                        If File.Exists(sPathFileNameOfDecryptedBackup) Then
                            ' This will be decrypted to the same path of the zip file selected.
                            fenrobexMsgBox("Database Backup File successfully decrypted to [" _
                                               & sPathFileNameOfDecryptedBackup & "].", vbOKOnly + vbExclamation, "")
                            lblProgress.Visible = False
                            pbrDecrypt.Visible = False
                            cmdDecrypt.Enabled = True
                            cmdOpenBackupFile.Enabled = True
                            cmdOpenBackupFile.Focus()
                        Else
                            pbrDecrypt.Value = 0
                            lblProgress.Text = "Failed decrypting database backup file [" & sPathFileNameToDecrypt & "]"
                            lblProgress.Refresh()
                            pbrDecrypt.Refresh()
                            cmdDecrypt.Enabled = True
                            cmdOpenBackupFile.Enabled = True
                        End If
                    Else
                        If DecryptFiles(sPathFileNameToDecrypt) Then
                            fenrobexMsgBox("File Backup successfully decrypted to [" & GetBackupPath() & "].", vbOKOnly + vbExclamation, "")
                            lblProgress.Visible = False
                            pbrDecrypt.Visible = False
                            cmdDecrypt.Enabled = True
                            cmdOpenBackupFile.Enabled = True
                            cmdOpenBackupFile.Focus()
                        Else
                            pbrDecrypt.Value = 0
                            lblProgress.Text = "Failed decrypting file backup [" & sPathFileNameToDecrypt & "]"
                            lblProgress.Refresh()
                            pbrDecrypt.Refresh()
                            cmdDecrypt.Enabled = True
                            cmdOpenBackupFile.Enabled = True
                        End If
                    End If
                Else
                    MsgBox("The data file you selected [" & sPathFileNameToDecrypt & "] could not be found.", MsgBoxStyle.Exclamation)
                End If
            End If
        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbOKOnly + vbCritical, "", "")
            LogEntryAdd("An error occurred during decryption.", ex)
        Finally
            ' Cleanup the temp folder of any other of this backups files.
            If sPathFileNameToDecrypt <> "" Then
                Dim fList As String()
                fList = Directory.GetFiles(Path.GetTempPath, Path.GetFileNameWithoutExtension(Path.GetFileNameWithoutExtension(sPathFileNameToDecrypt)) & "*")
                For Each fDel As String In fList
                    File.Delete(fDel)
                Next
            End If
        End Try
    End Sub

    Private Sub updatePbr(ByVal percentage As Integer, ByVal description As String)
        pbrDecrypt.Value = percentage
        lblProgress.Text = description
        pbrDecrypt.Refresh()
        lblProgress.Refresh()
    End Sub

    Private Sub txtPwd_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtPwd.KeyDown
        If e.KeyCode = Keys.Enter Then
            cmdPassword_Click(sender, New System.EventArgs)
        End If
    End Sub

    Sub _ZipEvents_ByteProgression(ByVal sender As Object, ByVal e As Xceed.FileSystem.ByteProgressionEventArgs) Handles _ZipEvents.ByteProgression
        If Not (e.CurrentItem Is Nothing) And e.AllFilesBytes.Percent <= 100 Then
            pbrDecrypt.Value = e.AllFilesBytes.Percent
            lblProgress.Text = "Unzipping file " & e.CurrentItem.Name & " (" & e.AllFilesBytes.Percent & "%)"
            lblProgress.Refresh()
            pbrDecrypt.Refresh()
        End If
    End Sub

    Private Sub cmdOpenBackupFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOpenBackupFile.Click
        Try
            Using fDialog As New OpenFileDialog()
                fDialog.Title = "Select A File Backup To Decrypt"
                fDialog.InitialDirectory = GetSystemPath("PathRoot")   'Server root directory.
                fDialog.Filter = "JalneDex Backups (*.c?5)|*.c?5"
                fDialog.FilterIndex = 1
                fDialog.RestoreDirectory = True
                If fDialog.ShowDialog() = DialogResult.OK Then
                    txtEncPathFileName.Text = fDialog.FileName
                    cmdDecrypt.Focus()
                End If
            End Using
        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbOKOnly + vbCritical, "", "")
            LogEntryAdd("An error occurred selecting the File Backup to decrypt.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Database backup files should be zipped, and include a password.
    ''' </summary>
    Private Function DecryptData(ByVal sPathFileNameToDecrypt As String) As String
        Dim sPathFileNameOfDecryptedBackup As String = ""

        If File.Exists(sPathFileNameToDecrypt) Then
            Try
                ' We should have a file to decrypt now.
                Dim sPathFileNameOfZipToUnzip = decryptDataFile(sPathFileNameToDecrypt, AddressOf updatePbr)
                If File.Exists(sPathFileNameOfZipToUnzip) Then
                    'Unzip the database backup archive.
                    Dim sPathFileNameOfUnzippedFile As String = UnzipDataFile(sPathFileNameOfZipToUnzip, Path.GetDirectoryName(sPathFileNameToDecrypt) & "\", _ZipEvents)
                    If File.Exists(sPathFileNameOfUnzippedFile) Then
                        sPathFileNameOfDecryptedBackup = sPathFileNameOfUnzippedFile
                    End If
                End If
            Catch ex As Exception
                fenrobexErr(0, ex.Message, vbOKOnly + vbCritical, "", "")
                LogEntryAdd("An error occurred decrypting the database backup.", ex)
            End Try
        End If
        Return sPathFileNameOfDecryptedBackup
    End Function

    ''' <summary>
    ''' Decrypt a file backup archive.
    ''' </summary>
    Private Function DecryptFiles(ByVal sPathFileNameToDecrypt As String) As Boolean
        Dim bDecryptFilesComplete As Boolean = False

        If File.Exists(sPathFileNameToDecrypt) Then
            Try
                LogEntryAdd(StrDup(80, "-"))
                LogEntryAdd("Decrypting file [" & sPathFileNameToDecrypt & "].")

                Dim sPathFileNameOfZipToUnzip = decryptDataFile(sPathFileNameToDecrypt, AddressOf updatePbr)
                If File.Exists(sPathFileNameOfZipToUnzip) Then
                    'Unzip the file backup archive.
                    bDecryptFilesComplete = UnzipFiles(sPathFileNameOfZipToUnzip, Path.GetDirectoryName(sPathFileNameToDecrypt) & "\", _ZipEvents)
                End If
            Catch ex As Exception
                fenrobexErr(0, ex.Message, vbOKOnly + vbCritical, "", "")
                LogEntryAdd("An error occurred decrypting the file backup.", ex)
            Finally
                LogEntryAdd(StrDup(80, "-"))
            End Try
        End If
        Return bDecryptFilesComplete
    End Function

    Function decryptDataFile(ByVal sEncPathFileName As String, ByVal updateProgress As UpdateDecryptProgress) As String
        Dim sPathFileNameOfZipDecrypted As String
        Dim bufferpos As Long
        Dim bufferlength As Long
        Dim buffer(4096) As Byte
        Dim bytesRead As Integer
        Dim byteKey(15) As Byte   ' 128 bit key.
        Dim sSaltAndPathFileName As String
        Dim sPath As String
        Dim fsInput As FileStream = Nothing
        Dim fsOutput As FileStream = Nothing
        Dim encStream As CryptoStream = Nothing

        Try
            LogEntryAdd("Starting file decrypt.")

            sPathFileNameOfZipDecrypted = ""
            sPath = Path.GetTempPath

            updateProgress(0, "Decrypting files...")

            ' Validate the parameters.  Should be filename.########.######.z01.c?5
            If File.Exists(sEncPathFileName) Then
                If sEncPathFileName Like "*.########.######.z01.c?5" Then
                    ' Make sure there is someplace to write the decrypted file.
                    If Directory.Exists(sPath) Then
                        Dim regNum As String = IniSettingRead("v5", "CSRegNum", "cs5.ini")
                        If fenrobexNzLng(regNum, 0) > 0 Then
                            ' Try to create the file key. We will use the first 16 bytes of the hash of the reg num & file name combined.
                            Dim sFileNameWithoutExtension As String = Strings.Left(Path.GetFileName(sEncPathFileName), Len(Path.GetFileName(sEncPathFileName)) - 4)

                            updateProgress(0, "Decrypting file " & Path.GetFileName(sEncPathFileName))

                            Try
                                fsInput = New FileStream(sEncPathFileName, FileMode.Open, FileAccess.Read)
                                fsOutput = New FileStream(sPath & sFileNameWithoutExtension, FileMode.OpenOrCreate, FileAccess.Write)
                                fsOutput.SetLength(0)

                                Dim alg As New RijndaelManaged()
                                Using (alg)
                                    alg.Padding = PaddingMode.ISO10126
                                    alg.Mode = CipherMode.ECB
                                    sSaltAndPathFileName = Trim(regNum) & "seed||" & Path.GetFileName(sEncPathFileName)
                                    Using sha As SHA256 = SHA256.Create()
                                        sha.ComputeHash(Encoding.Default.GetBytes(sSaltAndPathFileName))
                                        Array.Copy(sha.Hash, 0, byteKey, 0, 16)
                                    End Using
                                    alg.Key = byteKey
                                    alg.IV = New Byte(alg.BlockSize / 8 - 1) {}
                                    encStream = New CryptoStream(fsOutput, alg.CreateDecryptor(), CryptoStreamMode.Write)

                                    bufferlength = fsInput.Length
                                    bufferpos = 0
                                    Do While bufferpos < bufferlength
                                        bytesRead = fsInput.Read(buffer, 0, 4096)
                                        encStream.Write(buffer, 0, bytesRead)
                                        updateProgress((bufferpos / bufferlength) * 100, "Decrypting file " & Path.GetFileName(sEncPathFileName))
                                        bufferpos += bytesRead
                                    Loop
                                    encStream.FlushFinalBlock()
                                End Using
                            Finally
                                If Not encStream Is Nothing Then
                                    encStream.Close()
                                    encStream = Nothing
                                ElseIf Not fsOutput Is Nothing Then
                                    fsOutput.Close()
                                    fsOutput = Nothing
                                End If
                                If Not fsInput Is Nothing Then
                                    fsInput.Close()
                                    fsInput = Nothing
                                End If
                            End Try
                            LogEntryAdd("Decrypted file [" & Path.GetFileName(sEncPathFileName) & "].")

                            If File.Exists(sPath & Path.GetFileNameWithoutExtension(sEncPathFileName)) Then
                                ' Store the unencrypted file path.
                                sPathFileNameOfZipDecrypted = sPath & Path.GetFileNameWithoutExtension(sEncPathFileName)
                                updateProgress(100, "Decrypting file complete.")
                                LogEntryAdd("Decrypting files complete.")
                            Else
                                updateProgress(0, "Failed - Decrypted file not found.")
                                fenrobexMsgBox("Decrypted file not found.", vbOKOnly + vbExclamation, "")
                                LogEntryAdd("Decrypted file not found.")
                            End If
                        Else
                            updateProgress(0, "Failed - Reg num was not found in the config file.")
                            fenrobexMsgBox("The regnum was not found in the config file.", vbOKOnly + vbExclamation, "")
                            LogEntryAdd("The regnum was not found in the config file.")
                        End If
                    Else
                        updateProgress(0, "Failed - Could not access the temp directory.")
                        fenrobexMsgBox("Could not access the temp directory.", vbOKOnly + vbExclamation, "")
                        LogEntryAdd("Could not access the temp directory")
                    End If
                Else
                    updateProgress(0, "Failed - File name was not in the expected format.")
                    fenrobexMsgBox("The file name was not in the expected format.", vbOKOnly + vbExclamation, "")
                    LogEntryAdd("The file name [" & Path.GetFileName(sEncPathFileName) & "] was not in the expected format.")
                End If
            Else
                updateProgress(0, "Failed - File not found.")
                fenrobexMsgBox("The encrypted file [" & sEncPathFileName & "] could not be found.", vbOKOnly + vbExclamation, "")
                LogEntryAdd("The encrypted file " & vbCrLf & vbTab & "[" & sEncPathFileName & vbCrLf & vbTab & "] could not be found.")
            End If
        Catch ex As Exception
            sPathFileNameOfZipDecrypted = ""
            fenrobexErr(0, ex.Message, vbOKOnly + vbCritical, "", "")
            updateProgress(0, "Failed - The file has NOT been decrypted")
            LogEntryAdd("FAILED - the file has NOT been decrypted.", ex)
        End Try
        Return sPathFileNameOfZipDecrypted
    End Function

    Function UnzipDataFile(ByVal sZipPathFileName As String, ByVal sDestPath As String, ByVal updateProgress As ZipEvents) As String
        'unzips the database backup file from the archive
        Dim fSysDestFolder As Xceed.FileSystem.DiskFolder = Nothing
        Dim sPathFileNameOfUnzippedFile As String
        Dim sPW As String
        Dim bIsBackupUnzipped As Boolean = False

        Licenser.LicenseKey = "XXXXX-XXXXX-XXXXX-XXXX"

        Try
            UnzipDataFile = ""

            LogEntryAdd("Starting file unzip.")

            If File.Exists(sZipPathFileName) Then
                Dim regNum As String = IniSettingRead("v5", "CSRegNum", "cs5.ini")
                If regNum <> "" Then
                    sPW = Trim(regNum) & Strings.Left(Strings.Right(sZipPathFileName, 10), 6) & "||" & Path.GetFileNameWithoutExtension(sZipPathFileName) & ".zip"

                    sPathFileNameOfUnzippedFile = ""

                    Try

                        fSysDestFolder = New Xceed.FileSystem.DiskFolder(sDestPath)

                        ' Open a zip file on disk.  Note that even if this file is called a zip file it
                        ' supports other compressed file formats as well (tar, gz etc... ).
                        Dim zipFromDisk As New ZipArchive(New Xceed.FileSystem.DiskFile(sZipPathFileName))

                        ' Specify a password so that any encrypted files we are extracting will succeed.
                        zipFromDisk.DefaultDecryptionPassword = sPW

                        zipFromDisk.BeginUpdate()
                        ' Copy everything from the archive to the destination folder.
                        zipFromDisk.CopyItemsTo(updateProgress, _
                                         Nothing, _
                                         fSysDestFolder, True, True, Nothing)
                        zipFromDisk.EndUpdate()
                        bIsBackupUnzipped = True

                        ' Return the sFilename of the extracted file.
                        Dim tempFiles() As Xceed.FileSystem.AbstractFile = zipFromDisk.GetFiles(False, "*.bak")
                        For Each tempFile As Xceed.FileSystem.AbstractFile In tempFiles
                            sPathFileNameOfUnzippedFile = sDestPath & Path.GetFileName(tempFile.FullName)
                        Next
                    Catch ex As Xceed.FileSystem.FileSystemInternalException
                        If ex.InnerException.Message = "Invalid decryption Password" Then
                            fenrobexMsgBox("The password used for the zip file was incorrect.", vbOKOnly + vbExclamation, "")
                            LogEntryAdd("Invalid Zip file password.")
                            UnzipDataFile = ""
                        Else
                            Throw
                        End If
                    Finally
                        fSysDestFolder = Nothing
                    End Try

                    If bIsBackupUnzipped Then
                        LogEntryAdd("Removing temporary files.")
                        ' The unzip finished ok, so we can remove the temp zip archive files.
                        For Each f As String In Directory.EnumerateFiles(Path.GetDirectoryName(sZipPathFileName), System.IO.Path.GetFileNameWithoutExtension(sZipPathFileName) & ".z??")
                            If File.Exists(f) Then File.Delete(f)
                        Next

                        If File.Exists(sPathFileNameOfUnzippedFile) Then
                            UnzipDataFile = If(sPathFileNameOfUnzippedFile Is Nothing, "", sPathFileNameOfUnzippedFile)
                            LogEntryAdd("Unzipped file. [" & sZipPathFileName & "]")
                        Else
                            fenrobexMsgBox("Unable to find unzipped .bak file.", vbOKOnly + vbCritical, "")
                            LogEntryAdd("Unable to find unzipped .bak file" & vbCrLf & vbTab & "[" & sPathFileNameOfUnzippedFile & "]")
                            Return ""
                        End If
                    End If
                Else
                    fenrobexMsgBox("CSRegNum is missing in the config file.", vbOKOnly + vbExclamation, "")
                    LogEntryAdd("CSRegNum is missing in the config file.")
                End If
            Else
                fenrobexMsgBox("Unable to locate the zip file " & vbCrLf & "[" & sZipPathFileName & "].", vbOKOnly + vbExclamation, "")
                LogEntryAdd("Unable to locate the zip file " & vbCrLf & vbTab & "[" & sZipPathFileName & "]")
            End If

        Catch ex As Reflection.TargetInvocationException
            LogEntryAdd("User cancelled the operation.")
            Return ""
        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbOKOnly + vbCritical, "", "")
            LogEntryAdd("Zipping error occurred." & vbCrLf & ex.ToString)
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Unzips any files in the archive to directory sDestPath\cs5Files followed by the last 15 characters of the archive name.
    ''' </summary>
    ''' <param name="sZipPathFileName">The path and file name of the backup archive file to unzip.</param>
    ''' <param name="sDestPath">The destination path to where a folder will be created and the unziped files copied.</param>
    Function UnzipFiles(ByVal sZipPathFileName As String, ByVal sDestPath As String, ByVal updateProgress As ZipEvents) As Boolean
        Dim fSysDestFolder As Xceed.FileSystem.DiskFolder = Nothing
        Dim bIsBackupUnzipped As Boolean = False
        Dim bLocationOK As Boolean

        Licenser.LicenseKey = "XXXXX-XXXXX-XXXXX-XXXX"

        Try
            LogEntryAdd("Starting file unzip.")

            ' Make sure we have a trailing \ on our dest path.
            If Strings.Right(sDestPath, 1) <> "\" Then sDestPath = sDestPath & "\"

            If File.Exists(sZipPathFileName) Then
                Dim regNum As String = IniSettingRead("v5", "CSRegNum", "cs5.ini")
                Dim sFileName As String = Strings.Right(Path.GetFileNameWithoutExtension(sZipPathFileName), 15)
                If regNum <> "" Then
                    Dim sPW As String = Trim(regNum) & Strings.Left(Strings.Right(sZipPathFileName, 10), 6) & "||" & Path.GetFileNameWithoutExtension(sZipPathFileName) & ".zip"

                    Try
                        bLocationOK = True
                        'Check to see if this restore folder exists already
                        If Directory.Exists(sDestPath & "cs5Files" & sFileName) Then
                            bLocationOK = (fenrobexMsgBox("This backup has already been restored, do you went to overwrite the existing files?", vbYesNo + vbExclamation, "") <> 0)
                        End If

                        If bLocationOK Then
                            fSysDestFolder = New Xceed.FileSystem.DiskFolder(sDestPath & "cs5Files" & sFileName)
                            fSysDestFolder.Create()

                            If fSysDestFolder.Exists Then

                                ' Open a zip file on disk.  Note that even if this file is called a zip file it
                                ' supports other compressed file formats as well (tar, gz etc... ).
                                Dim zipFromDisk As New ZipArchive(New Xceed.FileSystem.DiskFile(sZipPathFileName))

                                ' Specify a password so that any encrypted files we are extracting will succeed.
                                zipFromDisk.DefaultDecryptionPassword = sPW

                                zipFromDisk.CopyItemsTo(fSysDestFolder, True, True)

                                bIsBackupUnzipped = True
                                LogEntryAdd("Unzipped file. [" & sZipPathFileName & "]")
                            Else
                                LogEntryAdd("Could not unzip the files after decrypting.")
                            End If
                        End If
                    Catch ex As Xceed.FileSystem.FileSystemInternalException
                        If ex.InnerException.Message = "Invalid decryption Password" Then
                            fenrobexMsgBox("The password used for the zip file was incorrect.", vbOKOnly + vbExclamation, "")
                            LogEntryAdd("Invalid Zip file password.")
                            UnzipFiles = False
                        Else
                            Throw
                        End If
                    Catch ex As Exception
                        fenrobexErr(0, ex.Message, vbOKOnly + vbCritical, "", "")
                        LogEntryAdd("Unzipping error occurred." & vbCrLf & ex.ToString)
                        UnzipFiles = False
                    Finally
                        fSysDestFolder = Nothing
                    End Try

                    If bIsBackupUnzipped Then
                        ' The unzip finished ok, so we can remove the temp zip archive files.
                        For Each f As String In Directory.EnumerateFiles(Path.GetDirectoryName(sZipPathFileName), System.IO.Path.GetFileNameWithoutExtension(sZipPathFileName) & ".z??")
                            If File.Exists(f) Then File.Delete(f)
                        Next
                        UnzipFiles = True
                    End If
                Else
                    fenrobexMsgBox("CSRegNum is missing in the config file.", vbOKOnly + vbExclamation, "")
                    LogEntryAdd("CSRegNum is missing in the config file.")
                End If
            Else
                fenrobexMsgBox("Unable to locate the zip file " & vbCrLf & "[" & sZipPathFileName & "].", vbOKOnly + vbExclamation, "")
                LogEntryAdd("Unable to locate the zip file " & vbCrLf & vbTab & "[" & sZipPathFileName & "]")
            End If
        Catch ex As Reflection.TargetInvocationException
            LogEntryAdd("User cancelled the operation.")
            UnzipFiles = False
        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbOKOnly + vbCritical, "", "")
            LogEntryAdd("Zipping error occurred." & vbCrLf & ex.ToString)
            UnzipFiles = False
        End Try
    End Function

End Class
