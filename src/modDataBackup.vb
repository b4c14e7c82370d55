Option Compare Binary
Option Explicit On

Imports System.Security.Cryptography
Imports System.IO
Imports Xceed
Imports Xceed.Zip
Imports Xceed.FileSystem
Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.SqlServer.Management
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.SqlServer.Management.Common
Imports Xceed.Ftp


Module modDataBackup
    ''' <summary>
    ''' Full path of the integrity-check message log for the current run. DBCheckIntegrity sets it
    ''' before running the check, DBCheckIntegrityEventHandler appends to it, and ZipDBChecks moves
    ''' it into an archive and deletes it. It stays Nothing until DBCheckIntegrity runs with the
    ''' check enabled.
    ''' </summary>
    Private DBCheckLogFilename As String
    ''' <summary>
    ''' Counterpart of DBCheckLogFilename for the statistics update. DBUpdateStatistics sets it,
    ''' DBStatsUpdateMessageEventHandler writes to it, and ZipDBChecks archives it. Both paths live
    ''' at module level because the InfoMessage handlers get no file name of their own.
    ''' </summary>
    Private DBStatsUpdateLogFilename As String

    ''' <summary>
    ''' Runs a full backup and then a transaction log backup of DBname through SMO. Returns the .bak
    ''' path, or an empty string when any step fails or is skipped. The checks run in a fixed order:
    ''' the backup folder exists, the database is found, its status is Normal, its recovery model is
    ''' FULL, and a clinic name and regnum are present. Only after all of them pass are the two
    ''' files written side by side under one base name. The three handlers are passed straight
    ''' through, so the caller sees progress and server messages from both backups.
    ''' </summary>
    Public Function backupDatabaseSMO(ByVal DBname As String, ByVal ProgressHandler As Smo.PercentCompleteEventHandler, ByVal CompleteHandler As Common.ServerMessageEventHandler, ByVal InformationHandler As Common.ServerMessageEventHandler, ByVal sTimeStamp As String) As String

        '--------------------------------------------------------------------------------------
        ' Procedure : backupDatabaseSMO
        ' Purpose   : Backup the SQL Server database
        '--------------------------------------------------------------------------------------


        Dim objConnection As Common.ServerConnection = Nothing
        Dim objserver As Smo.Server = Nothing
        Dim cs5db As Smo.Database = Nothing
        Dim backupPathFileName As String = ""

        ' GetBackupPath returns its last computed path even when it could not create the folder.
        ' The Directory.Exists test below is what stops the backup in that case.
        Dim backupPath As String = GetBackupPath()
        Try
            If Directory.Exists(backupPath) Then
                'Verify connectivity to the database
                objConnection = New Common.ServerConnection()
                ' The connection is only described here, and SMO connects on demand rather than on
                ' this line. That is why the Finally block checks IsOpen before disconnecting.
                objConnection.ConnectionString = _fenrobexSQL.fenrobexSQLODBC("cs5")
                objserver = New Smo.Server(objConnection)
                _fenrobexGeneral.LogEntryAdd(vbTab & "Connecting to the SQL Server database... ")

                ' Get the database details
                cs5db = objserver.Databases(DBname)

                ' Make sure the database could be found
                If cs5db IsNot Nothing Then
                    ' Make sure the database is online
                    If DBOnline(objserver.Databases(DBname)) Then
                        ' Make sure the recovery model is full
                        If RecoveryModelFull(objserver.Databases(DBname)) Then
                            'Get the clinic name
                            Dim sClinicName As String
                            ' The clinic name becomes part of every file name. If it comes back
                            ' empty, the nested Ifs end with no message or log line and the
                            ' function returns an empty string.
                            sClinicName = GetClinicName()

                            If sClinicName & "" <> "" Then
                                'Add the Backup File name for the new backup.
                                Dim strRegNum As String
                                ' The regnum is read from the v5 section of cs5.ini. ZipDataFile,
                                ' EncDataFile and the integrity-check routines read the same key
                                ' again, so all their file names and keys share this value.
                                strRegNum = IniSettingRead("v5", "CSRegNum", "cs5.ini")
                                If strRegNum & "" <> "" Then
                                    ' Example: regnum 1234, clinic Clinic and timestamp TS give
                                    ' 1234.Clinic.TS.bak and 1234.Clinic.TS.log. No separator is
                                    ' added because GetBackupPath makes the folder end in a
                                    ' backslash.
                                    Dim bakFilename As String = backupPath & strRegNum & "." & sClinicName & "." & sTimeStamp & ".bak"
                                    Dim logFilename As String = backupPath & strRegNum & "." & sClinicName & "." & sTimeStamp & ".log"
                                    ' VB's And does not short-circuit, so DBLogBackup still runs
                                    ' when DBBackup fails. The duration is recorded and the path
                                    ' returned only when both return True. Taking the start time
                                    ' here makes DataBackupDuration cover both backups and the log
                                    ' shrink.
                                    Dim dtBackupTimeStart As DateTime = Now()
                                    'Create the database backup and the log backup
                                    If DBBackup(objserver, DBname, bakFilename, ProgressHandler, CompleteHandler, InformationHandler) And _
                                       DBLogBackup(objserver, DBname, logFilename, ProgressHandler, CompleteHandler, InformationHandler) Then
                                        ' Writes the elapsed seconds into the tblBackupLog row
                                        ' whose id is held in gBackupLogId. A failure there is
                                        ' handled inside LogBackupUpdate and does not stop the
                                        ' path from being returned.
                                        LogBackupUpdate(gBackupLogId, "DataBackupDuration", DateDiff(DateInterval.Second, dtBackupTimeStart, Now()).ToString)
                                        ' This is the only assignment of the return value, so
                                        ' every other path through the function yields an empty
                                        ' string.
                                        backupPathFileName = bakFilename
                                        _fenrobexGeneral.LogEntryAdd(vbTab & "Backup file written to [" & bakFilename & "].")
                                    End If
                                Else
                                    _fenrobexGeneral.LogEntryAdd(vbTab & "Could not retrieve the clinic name.")
                                End If
                            End If
                        End If
                    End If
                Else
                    ' Reached when the Databases indexer returns Nothing for DBname. The user gets
                    ' a message box, a log line is written, and the return stays empty.
                    _fenrobexGeneral.fenrobexMsgBox("The database [" & DBname & "] could not be found.", vbExclamation, "")
                    _fenrobexGeneral.LogEntryAdd(vbTab & "Could not connect to th database [" & DBname & "].")
                End If
            End If
        Catch ex As Exception
            ' Disply the error
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            ' Any exception from SMO or file access lands here. The message is shown and logged,
            ' and the function still returns the empty default.
            _fenrobexGeneral.LogEntryAdd(vbTab & "An error occurred getting the database backup path. " & ex.Message)
        Finally
            'Removed objects from memory
            If objConnection IsNot Nothing Then
                ' Only a connection that is actually open is disconnected, because an early
                ' failure can leave it never opened.
                If objConnection.IsOpen Then
                    objConnection.Disconnect()
                End If
                objConnection = Nothing
            End If
            If objserver IsNot Nothing Then
                objserver = Nothing
            End If
            If cs5db IsNot Nothing Then
                cs5db = Nothing
            End If
            ' A separator line is written on every exit path, so each backup attempt stands apart
            ' in the log.
            _fenrobexGeneral.LogEntryAdd(vbTab & StrDup(80, "-"))
        End Try

        'Return the string to the backupPathFileName value for the backup file name.
        Return backupPathFileName

    End Function

    ''' <summary>
    ''' Packs every .bak and .log file in the backup folder whose name ends in sTimeStamp into one
    ''' password-protected zip. When bSplit is set, the zip is divided into volumes of the
    ''' configured FTP upload size. The archive is then renamed to .z01 and that path is returned,
    ''' or an empty string on failure. With bDeleteOrigFiles the source backup files are removed
    ''' after zipping. EncDataFile uses the returned .z01 name to find the volumes, and
    ''' SendDataFileFTP uses it to choose multi-file sending. eZipEvents is handed to the Xceed copy
    ''' so the caller receives its events.
    ''' </summary>
    Public Function ZipDataFile(ByVal sBackupPathFileName As String, _
                                ByVal bSplit As Boolean, _
                                ByVal bDeleteOrigFiles As Boolean, _
                                ByVal eZipEvents As Zip.ZipEvents, _
                                ByVal sTimeStamp As String) As String

        '--------------------------------------------------------------------------------------
        ' Procedure : ZipDataFile
        ' Purpose   : Zip the database backup file
        '--------------------------------------------------------------------------------------

        Dim sZipFilename As String
        Dim sRegNum As String
        Dim oArchive As Zip.ZipArchive = Nothing
        Dim oFolder As Xceed.FileSystem.DiskFolder = Nothing
        Dim oFile As Xceed.FileSystem.DiskFile = Nothing
        Dim sFile As String

        ' Set the licence key
        Zip.Licenser.LicenseKey = "<XCEED-ZIP-LICENSE-KEY>"

        Try

            ' Default the return
            ZipDataFile = ""

            'ReParse out the zip function - multi volume vs single volume
            If bSplit Then
                _fenrobexGeneral.LogEntryAdd(vbTab & "Starting multi file zip.")
            Else
                _fenrobexGeneral.LogEntryAdd(vbTab & "Starting single file zip.")
            End If

            ' Refresh forces an immediate repaint, so the reset bar and new status text appear
            ' before the long zip step starts.
            frmToolbox.pbrStatus.Value = 0
            frmToolbox.pbrStatus.Refresh()
            frmToolbox.lblStatus.Text = "Zipping database backup files..."
            frmToolbox.lblStatus.Refresh()

            'Make sure the .bak file exists
            If File.Exists(sBackupPathFileName) Then


                ' Get the regnum to be used as the password
                sRegNum = IniSettingRead("v5", "CSRegNum", "cs5.ini")
                ' A blank or whitespace-only regnum ends the function with a message and an empty
                ' return. Otherwise the zip is named regnum.clinic.timestamp.zip in the same
                ' folder as the .bak file.
                If Not String.IsNullOrWhiteSpace(sRegNum) Then

                    ' Get the full path of the zip archive from the current backup file
                    sZipFilename = Path.GetDirectoryName(sBackupPathFileName) & "\" & sRegNum & "." & GetClinicName() & "." & sTimeStamp & ".zip"

                    ' Initialize the archive
                    oFile = New Xceed.FileSystem.DiskFile(sZipFilename)
                    ' The disk file is created first so that ZipArchive has a physical file to
                    ' open. An existing file of the same name is reused.
                    If Not oFile.Exists Then
                        oFile.Create()
                    End If
                    oArchive = New Xceed.Zip.ZipArchive(oFile)
                    oArchive.DefaultCompressionMethod = Xceed.Compression.CompressionMethod.Deflated
                    oArchive.DefaultCompressionLevel = Xceed.Compression.CompressionLevel.Normal
                    oArchive.DefaultEncryptionMethod = Xceed.Zip.EncryptionMethod.Compatible
                    ' The password is the trimmed regnum, the last six characters of the
                    ' timestamp, two pipe characters, and the zip file name with its .zip
                    ' extension. Example: regnum 1234 and timestamp X-998877 give
                    ' 1234998877||1234.Clinic.X-998877.zip. The .zip form is used although the
                    ' file is renamed to .z01 afterwards, so unzipping needs the password rebuilt
                    ' from the .zip name.
                    oArchive.DefaultEncryptionPassword = Trim(sRegNum) & Right(sTimeStamp, 6) & "||" & Path.GetFileName(sZipFilename)

                    ' In split mode the archive is broken into volumes of at most SplitSize bytes,
                    ' named in the Xceed ZIP ActiveX style.
                    If bSplit Then
                        oArchive.SplitNameFormat = SplitNameFormat.XceedZipActiveX

                        Dim size As Long
                        ' FTPUploadSize in the tb5 section is in megabytes, and "5" is passed to
                        ' fenrobexNzStr as the fallback. If the text does not parse as a Long,
                        ' size becomes 5, and the Else branch below still converts it to 5 MB.
                        If Not Long.TryParse(fenrobexNzStr(IniSettingRead("tb5", "FTPUploadSize", "cs5.ini"), "5"), size) Then
                            'It's not set, default to 5(MB)
                            size = 5
                        End If
                        ' An explicit 0 counts as unset and goes straight to 5242880 bytes. That
                        ' equals 5 * 1024 * 1024, the same size the parse-failure path ends up
                        ' with.
                        If size = 0 Then
                            'It's not set, default to 5(MB)
                            _fenrobexGeneral.LogEntryAdd(vbTab & "FTPUploadSize not specified, using default 5 MB split size.")
                            size = 5242880
                        Else
                            'Convert the number of MB's to bytes
                            _fenrobexGeneral.LogEntryAdd(vbTab & "Using config specified " & CStr(size) & "MB split size.")
                            ' Megabytes are converted to bytes. Example: a setting of 10 gives 10
                            ' * 1024 * 1024 = 10485760 bytes per volume.
                            size = size * 1024 * 1024
                        End If
                        oArchive.SplitSize = size
                    End If

                    ' The folder to archive
                    oFolder = New Xceed.FileSystem.DiskFolder(Path.GetDirectoryName(sZipFilename))

                    ' Zip all .bak and .log files (the backup and log files)
                    oArchive.BeginUpdate()
                    ' Copies from the zip's own folder, which is the folder of the .bak file. The
                    ' two masks, separated by |, pick only names ending in the timestamp followed
                    ' by .bak or .log, so backups from other runs in that folder are left out.
                    ' eZipEvents and the "Zipping" argument reach the caller's progress events
                    ' during the copy.
                    oFolder.CopyFilesTo(eZipEvents, "Zipping", oArchive, False, False, "*" & sTimeStamp & ".bak|*" & sTimeStamp & ".log")
                    ' EndUpdate commits everything added since BeginUpdate in one pass. The
                    ' archive is complete only after this call, which is why the deletes, the
                    ' existence check and the rename all come after it.
                    oArchive.EndUpdate()

                    'Remove the files 
                    If bDeleteOrigFiles Then
                        ' Source files are deleted only after the archive is committed. The
                        ' enumeration mask is broad, so each candidate is checked again: it must
                        ' contain the timestamp and have exactly .bak or .log as its extension.
                        ' That comparison is case-sensitive under Option Compare Binary.
                        For Each sFile In Directory.EnumerateFiles(Path.GetDirectoryName(sBackupPathFileName), "*" & sTimeStamp & "*")
                            If InStr(sFile, sTimeStamp, CompareMethod.Binary) > 0 And (Path.GetExtension(sFile) = ".bak" Or Path.GetExtension(sFile) = ".log") Then
                                File.Delete(sFile)
                            End If
                        Next
                    End If

                    ' Make sure the file exists
                    If File.Exists(sZipFilename) Then

                        ' Change the extension on the initial zipped file (eg. from .zip to .z01)
                        My.Computer.FileSystem.RenameFile(sZipFilename, Path.GetFileName(Path.ChangeExtension(sZipFilename, "z01")))
                        ' The archive is renamed from .zip to .z01 so that EncDataFile's .z?? mask
                        ' finds it along with any other volumes, and SendDataFileFTP finds z01 in
                        ' the name. Example: C:\b\1234.Clinic.TS.zip becomes
                        ' C:\b\1234.Clinic.TS.z01, and that path is returned.
                        sZipFilename = Path.ChangeExtension(sZipFilename, "z01")

                        ' This is the return value
                        ZipDataFile = sZipFilename & ""

                        ' Progress
                        frmToolbox.pbrStatus.Refresh()
                        frmToolbox.lblStatus.Text = "Zipping files complete..."
                        frmToolbox.lblStatus.Refresh()
                        _fenrobexGeneral.LogEntryAdd(vbTab & "Created zip file. [" & sZipFilename & "]")
                        If bSplit Then
                            _fenrobexGeneral.LogEntryAdd(vbTab & "End multi file zip.")
                        Else
                            _fenrobexGeneral.LogEntryAdd(vbTab & "End single file zip.")
                        End If

                    Else
                        ' The archive file is expected to exist after EndUpdate. If it is gone,
                        ' the user is told the data was not backed up and the return is cleared.
                        _fenrobexGeneral.fenrobexMsgBox("Unable to find zipped file - please contact technical" & _
                        " support - your data has NOT backed up!!" & vbCrLf & "(ZipDataFile)", vbCritical, "")
                        _fenrobexGeneral.LogEntryAdd(vbTab & "Unable to find zipped file" & vbCrLf & vbTab & "[" & sZipFilename & "]")
                        ZipDataFile = ""
                    End If

                Else
                    ' With no regnum, no archive is created and the return stays empty.
                    _fenrobexGeneral.fenrobexMsgBox("CSRegNum is missing in the config file.", vbExclamation, "")
                    _fenrobexGeneral.LogEntryAdd(vbTab & "CSRegNum is missing in the config file.")
                End If
            Else
                ' The given .bak path does not exist. This includes an empty path, such as
                ' backupDatabaseSMO returns when it fails.
                _fenrobexGeneral.fenrobexMsgBox("Unable to locate the backup file " & vbCrLf & "[" & sBackupPathFileName & "].", vbExclamation, "")
                _fenrobexGeneral.LogEntryAdd(vbTab & "Unable to locate the backup file " & vbCrLf & vbTab & "[" & sBackupPathFileName & "]")
            End If

        Catch ex As System.Reflection.TargetInvocationException
            'User cancelled action of this function
            _fenrobexGeneral.LogEntryAdd(vbTab & "User cancelled the operation.")
            ' A TargetInvocationException is treated as the user cancelling the zip. It is logged
            ' without a message box, and the return is empty.
            ZipDataFile = ""
        Catch ex As System.Exception
            ' Display the error
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd(vbTab & "Zipping error occurred.", ex)
            ZipDataFile = ""
        Finally
            ' Only references are cleared here; the archive itself was written by EndUpdate.
            If oFile IsNot Nothing Then
                oFile = Nothing
            End If
            If oFolder IsNot Nothing Then
                oFolder = Nothing
            End If
            If oArchive IsNot Nothing Then
                oArchive = Nothing
            End If
            _fenrobexGeneral.LogEntryAdd(vbTab & StrDup(80, "-"))
        End Try

    End Function

    ''' <summary>
    ''' Encrypts every volume of a zip set with 128-bit Rijndael and deletes each plain volume once
    ''' its encrypted copy is closed. sZipPathFileName is the .z01 path from ZipDataFile, and the
    ''' mask built from it finds that file and any other .z?? volumes beside it. Each output is
    ''' named after its volume with "." and sFileExt appended. The key comes from the regnum, the
    ''' .z01 name and sFileExt, so one key covers the whole set. Returns True when the loop
    ''' finishes, and False on a missing zip, a missing regnum or any exception.
    ''' </summary>
    Public Function EncDataFile(ByVal sZipPathFileName As String, ByVal bDBBackup As Boolean, ByVal sFileExt As String) As Boolean

        '--------------------------------------------------------------------------------------
        ' Procedure : EncDataFile
        ' Purpose   : Encrypt the zipped data file
        '--------------------------------------------------------------------------------------

        Dim sKey As String
        Dim sCSRegNum As String
        ' bFile(4096) declares 4097 bytes because VB array bounds are inclusive; each read uses
        ' only the first 4096.
        Dim bFile(4096) As Byte
        Dim NumBytesEncrypted As Long = 0
        Dim FileLength As Long
        Dim NumBytesRead As Integer
        Dim csEncrypted As CryptoStream = Nothing
        ' An upper bound of 15 gives 16 bytes, which is a 128-bit key taken from the first half of
        ' the SHA-256 hash.
        Dim hashBytes(15) As Byte
        Dim fsDataFile As FileStream = Nothing
        Dim fsEncDataFile As FileStream = Nothing
        Dim sFileMask As String
        Dim sZipPath As String
        Dim sFile As String

        ' Default the return values
        EncDataFile = False

        Try

            _fenrobexGeneral.LogEntryAdd(vbTab & "Starting file encrypt.")

            ' Setup the progress bar for some encrypting action
            frmToolbox.pbrStatus.Value = 0
            frmToolbox.lblStatus.Text = "Encrypting files..."
            frmToolbox.pbrStatus.Refresh()
            frmToolbox.lblStatus.Refresh()

            ' Make sure the zipped file is there
            If File.Exists(sZipPathFileName) Then

                ' Separate out the path, zip file name and the multi-volume file mask
                sZipPath = Path.GetDirectoryName(sZipPathFileName) & "\"
                ' Drops the four-character extension and appends .z??. Example: 1234.Clinic.TS.z01
                ' gives the mask 1234.Clinic.TS.z??, which matches .z01, .z02 and so on.
                sFileMask = Left(Path.GetFileName(sZipPathFileName), Len(Path.GetFileName(sZipPathFileName)) - 4) & ".z??"

                'Get data for encryption key
                sCSRegNum = IniSettingRead("v5", "CSRegNum", "cs5.ini")

                ' The regnum must come back from fenrobexNzLng as a number above zero. A blank or
                ' zero value ends the function with a message and a False return, before any file
                ' is touched.
                If fenrobexNzLng(sCSRegNum, 0) > 0 Then

                    ' EnumerateFiles is lazy: Count() walks the folder once to get the total shown
                    ' in the status text, and the For Each walks it again.
                    Dim files = Directory.EnumerateFiles(sZipPath, sFileMask)
                    Dim iLoopCounter As Long = 0
                    Dim lTotalFiles As Long = files.Count()

                    ' Process all of the files
                    For Each sFile In files
                        ' Names that already end in the extension are skipped, so an encrypted
                        ' file that the mask happens to match is not processed again. Only files
                        ' that pass this test are counted in iLoopCounter.
                        If Right(sFile, 3) <> sFileExt Then
                            iLoopCounter += 1
                            frmToolbox.lblStatus.Text = "Encrypting file (" & iLoopCounter.ToString & " of " & lTotalFiles & ") " & sFile
                            frmToolbox.lblStatus.Refresh()

                            Try
                                'Open the .zip (filestream) file to encrypt
                                fsDataFile = New FileStream(sFile, FileMode.Open, FileAccess.Read)
                                'Open the new encrypted file (filestream) to create
                                fsEncDataFile = New FileStream(sFile & "." & sFileExt, FileMode.OpenOrCreate, FileAccess.Write)
                                'Make sure it is empty
                                fsEncDataFile.SetLength(0)

                                Using encAlg As New RijndaelManaged

                                    ' ISO 10126 padding always adds 1 to 16 bytes, so the output
                                    ' is the input rounded up to the next multiple of 16. A
                                    ' 4096-byte volume encrypts to 4112 bytes, and so does a
                                    ' 4100-byte one. In ECB mode each 16-byte block is encrypted
                                    ' on its own, so the IV set below does not change the output.
                                    encAlg.Padding = PaddingMode.ISO10126
                                    encAlg.Mode = CipherMode.ECB

                                    ' The key text is the regnum, "seed", "||", the .z01 file
                                    ' name, a dot and sFileExt. Example: regnum 1234, file
                                    ' 1234.Clinic.TS.z01 and extension cs5 give
                                    ' 1234seed||1234.Clinic.TS.z01.cs5. The name comes from
                                    ' sZipPathFileName rather than sFile, so every volume of the
                                    ' set shares this key.
                                    sKey = Trim(sCSRegNum) & "seed" & "||" & Path.GetFileName(sZipPathFileName) & "." & sFileExt
                                    Using sha256Hash As SHA256 = SHA256.Create()

                                        ' Convert the input string to a byte array and compute the hash. 
                                        sha256Hash.ComputeHash(Encoding.Default.GetBytes(sKey))
                                        ' The string is turned into bytes with Encoding.Default,
                                        ' the system ANSI code page, so decryption must hash the
                                        ' same bytes. Only the first 16 of the 32 hash bytes are
                                        ' kept.
                                        Array.Copy(sha256Hash.Hash, 0, hashBytes, 0, 16)
                                    End Using

                                    encAlg.Key = hashBytes
                                    ' The IV array has BlockSize / 8 elements. With the default
                                    ' 128-bit block, the upper bound is 128 / 8 - 1 = 15, giving
                                    ' 16 bytes.
                                    encAlg.IV = New Byte(CInt(encAlg.BlockSize / 8 - 1)) {}
                                    csEncrypted = New CryptoStream(fsEncDataFile, encAlg.CreateEncryptor, CryptoStreamMode.Write)
                                End Using

                                'Get the length of the /b zipped file
                                FileLength = fsDataFile.Length
                                NumBytesEncrypted = 0

                                'Encrypt the zipped file 4096 bytes at a time
                                Do While NumBytesEncrypted < FileLength
                                    ' Each pass reads up to 4096 bytes and writes exactly the
                                    ' number read. The loop stops once the running count reaches
                                    ' the length taken before the loop, and FlushFinalBlock then
                                    ' pads and writes the last block.
                                    NumBytesRead = fsDataFile.Read(bFile, 0, 4096)
                                    csEncrypted.Write(bFile, 0, NumBytesRead)
                                    NumBytesEncrypted += NumBytesRead
                                Loop

                                'Tell the encrypter that it is the end of the file
                                csEncrypted.FlushFinalBlock()
                                ' Progress is counted by files with integer division. Example:
                                ' file 2 of 3 gives 2 * 100 \ 3 = 66.
                                frmToolbox.pbrStatus.Value = CInt(iLoopCounter * 100 \ lTotalFiles)
                                frmToolbox.pbrStatus.Refresh()
                                frmToolbox.lblStatus.Text = "Encrypted file " & sFile & " (" & iLoopCounter.ToString & " of " & lTotalFiles.ToString & ")"
                                frmToolbox.lblStatus.Refresh()

                            Finally
                                ' The CryptoStream wraps fsEncDataFile, so closing it also closes
                                ' the output file. The file is closed directly only when the
                                ' CryptoStream was never created.
                                If csEncrypted IsNot Nothing Then
                                    csEncrypted.Close()
                                Else
                                    If fsEncDataFile IsNot Nothing Then
                                        fsEncDataFile.Close()
                                    End If
                                End If

                                ' The plain volume is deleted only after both streams close. If
                                ' encryption throws, control jumps to the outer Catch before the
                                ' delete, and the unencrypted file stays on disk.
                                If fsDataFile IsNot Nothing Then fsDataFile.Close()
                            End Try
                            'Conservation of memory/disk space/removal of risk.
                            File.Delete(sFile)
                            _fenrobexGeneral.LogEntryAdd(vbTab & "Encrypted file [" & sFile & "].")
                        End If
                    Next

                    ' Done
                    EncDataFile = True
                    ' EncDataFile is set True once the loop ends, even when every enumerated name
                    ' was skipped.
                    frmToolbox.lblStatus.Text = "Encrypting files complete."
                    frmToolbox.lblStatus.Refresh()
                    frmToolbox.pbrStatus.Value = 0
                    frmToolbox.pbrStatus.Refresh()
                    _fenrobexGeneral.LogEntryAdd(vbTab & "Encrypting files complete.")

                Else
                    ' No regnum means no key can be built, so nothing is encrypted and the result
                    ' stays False.
                    _fenrobexGeneral.fenrobexMsgBox("The regnum was not found in the config file.", vbExclamation, "")
                    _fenrobexGeneral.LogEntryAdd(vbTab & "The regnum was not found in the config file.")
                End If
            Else
                _fenrobexGeneral.fenrobexMsgBox("The zip file [" & sZipPathFileName & "] could not be found.", vbExclamation, "")
                _fenrobexGeneral.LogEntryAdd(vbTab & "The zip file [" & sZipPathFileName & "] could not be found.")
            End If

        Catch ex As System.Exception
            ' Display the error
            EncDataFile = False
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            ' An exception on any volume stops the remaining volumes. The result is False, and the
            ' log notes that the data was zipped but not encrypted.
            _fenrobexGeneral.LogEntryAdd("FAILED - the file has zipped but NOT encrypted", ex)
        Finally
            _fenrobexGeneral.LogEntryAdd(vbTab & StrDup(80, "-"))
        End Try

    End Function

    ''' <summary>
    ''' Uploads the encrypted backup over FTP using the connection values from clsFTP.SetVars, then
    ''' records the upload time in the backup log. The order is fixed: connect, authenticate if a
    ''' method is configured, log in, apply transfer options, send, then disconnect. The result is
    ''' True only when the send finishes with the client still connected. Every exception type is
    ''' caught, shown and logged, and makes the result False. FTPEventHandler is attached for the
    ''' length of the call and removed in the Finally.
    ''' </summary>
    Public Function SendDataFileFTP(ByVal sFile As String, ByRef FTPEventHandler As FileTransferStatusEventHandler) As Boolean

        '--------------------------------------------------------------------------------------
        ' Procedure : SendDataFileFTP
        ' Purpose   : Send the backup file with FTP to Support
        '--------------------------------------------------------------------------------------
        Dim ftp As FtpClient = Nothing
        Xceed.Ftp.Licenser.LicenseKey = "<XCEED-FTP-LICENSE-KEY>"

        Try

            ftp = New FtpClient
            ' The handler is attached before any transfer starts, so the caller receives status
            ' for every file sent. The Finally detaches it again whatever the outcome.
            AddHandler ftp.FileTransferStatus, FTPEventHandler

            SendDataFileFTP = False
            _fenrobexGeneral.LogEntryAdd(vbTab & "Starting file send.")
            'Set up the progress bar for the file sending.
            frmToolbox.pbrStatus.Value = 0
            frmToolbox.pbrStatus.Refresh()
            frmToolbox.lblStatus.Text = "Sending files..."
            frmToolbox.lblStatus.Refresh()

            ' With SynchronizingObject set to the toolbox form, the client raises its events
            ' through that form, so FTPEventHandler can update controls directly.
            ftp.SynchronizingObject = frmToolbox

            Dim dtFTPTimeStart As DateTime = Now()


            Dim oCertificate As Xceed.Ftp.Certificate = Nothing

            Dim varFTP As New clsFTP
            Dim varFTPValues As New clsFTP.Vars

            ' SetVars supplies the host, port, credentials, certificate, authentication, passive
            ' and representation settings used below. Its result replaces the Vars instance
            ' created on the line above.
            varFTPValues = varFTP.SetVars()
            'Connect to the ftp site
            ftp.Connect(varFTPValues.ftpHostName, CInt(varFTPValues.ftpPort))
            ' The certificate is optional and stays Nothing when none is configured.
            If Not IsNothing(varFTPValues.ftpCertificate) Then oCertificate = varFTPValues.ftpCertificate
            'Changed to conform to FTP regulation that disallows SSL2/TLS1.0 and specific earlier SSL3.0 certs
            If varFTPValues.ftpAuthenticationMethod <> FtpCSFTPAuthType.auNone Then
                ' Authentication runs before Login so the credentials travel over the secured
                ' control channel. The configured enum is cast by value to Xceed's
                ' AuthenticationMethod, so the two enums must keep matching numeric values.
                ftp.Authenticate(CType(varFTPValues.ftpAuthenticationMethod, AuthenticationMethod), varFTPValues.ftpVerificationFlags, oCertificate, varFTPValues.ftpDataChannelProtection)
            End If
            ftp.Login(varFTPValues.ftpUserName, varFTPValues.ftpPwd)
            'User the users IP as opposed to the servers IP (required for 2 x NAT's)
            ftp.UseRemoteAddress = varFTPValues.ftpUseRemoteAddress
            'pasv file tranfers
            ftp.PassiveTransfer = varFTPValues.ftpPassiveTransfer
            'File transfer is binary
            ftp.RepresentationType = CType(varFTPValues.ftpRepresentationType, RepresentationType)
            ftp.SendTypeCommand = varFTPValues.ftpSendTypeCommand

            'Send the .bak/.cs5 and .z?? files
            If InStr(sFile, "z01", CompareMethod.Binary) > 0 Then
                'Multi volume file upload, keep the distribution points using the file mask
                sFile = Left(sFile, Len(sFile) - 7) & "*"
                ' For multiple volumes, the last seven characters of sFile are replaced with *.
                ' Example: 1234.Clinic.TS.z01.cs5 becomes 1234.Clinic.TS.*, so SendMultipleFiles
                ' sends every volume of the set.
                ftp.SendMultipleFiles(sFile, False, False)
                _fenrobexGeneral.LogEntryAdd(vbTab & "Sending multi file backup.")
            Else
                'Single volume file upload
                ftp.SendMultipleFiles("\" & Path.GetFileNameWithoutExtension(sFile) & ".cs5", False, False)
                ' For a single volume, the mask sent above is a backslash, the file name without
                ' its last extension, and .cs5. Example: 1234.Clinic.TS.bak gives
                ' \1234.Clinic.TS.cs5.
                _fenrobexGeneral.LogEntryAdd(vbTab & "Sending single file backup.")
            End If

            ' Success is judged by the client still being connected after the send. Only then is
            ' it disconnected, the elapsed seconds written as DataUploadDuration for gBackupLogId,
            ' and True returned.
            If ftp.State = FtpClientState.Connected Then
                ftp.Disconnect()
                frmToolbox.lblStatus.Text = "Files sent successfully."
                _fenrobexGeneral.LogEntryAdd(vbTab & "File send complete.")
                LogBackupUpdate(gBackupLogId, "DataUploadDuration", DateDiff(DateInterval.Second, dtFTPTimeStart, Now()).ToString)
                SendDataFileFTP = True
            End If


        Catch ex As FtpAbortException
            ' FtpAbortException means the transfer was aborted on request. The user is told
            ' support does not have the data, and the result is False.
            _fenrobexGeneral.fenrobexMsgBox("Send Data has been cancelled as requested.  Support does NOT have your data.", vbInformation, "")
            _fenrobexGeneral.LogEntryAdd("FTP send cancelled.")
            SendDataFileFTP = False
        Catch ex As Xceed.Ftp.FtpInternalException
            ' VB uses the first Catch whose type matches. The specific Xceed exceptions therefore
            ' stay above FtpException, and FtpException above System.Exception, so that each one's
            ' own log text is used.
            _fenrobexError.fenrobexErr(0, ex.ToString, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("FTP internal error: ", ex)
            SendDataFileFTP = False
        Catch ex As Xceed.Ftp.FtpInvalidStateException
            _fenrobexError.fenrobexErr(0, ex.ToString, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("FTP internal error: ", ex)
            SendDataFileFTP = False
        Catch ex As Xceed.Ftp.FtpReplyException
            _fenrobexError.fenrobexErr(0, ex.ToString, vbCritical, "", "")
            ' FtpReplyException carries the server's reply, which is added to the log line.
            _fenrobexGeneral.LogEntryAdd("FTP reply error: " & ex.Reply.ToString(), ex)
            SendDataFileFTP = False
        Catch ex As Xceed.Ftp.FtpTimeoutException
            _fenrobexError.fenrobexErr(0, ex.ToString, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("FTP timed out: ", ex)
            SendDataFileFTP = False
        Catch ex As Xceed.Ftp.FtpException
            _fenrobexError.fenrobexErr(0, ex.ToString, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("FTP error: ", ex)
            SendDataFileFTP = False
        Catch ex As System.Exception
            ' Display the error
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("Error: ", ex)
            SendDataFileFTP = False
        Finally
            ' Runs on every path: the handler is detached and a still-connected client is
            ' disconnected, so a failure after Connect does not leave the session open.
            If ftp IsNot Nothing Then
                RemoveHandler ftp.FileTransferStatus, FTPEventHandler
                If ftp.State = FtpClientState.Connected Then
                    ftp.Disconnect()
                End If
                ftp = Nothing
            End If
        End Try

    End Function


    ''' <summary>
    ''' Copies the encrypted .cs5 files of one backup set into the folder named by the tb5
    ''' BackupPath setting, skipping any file already there. The set is identified by a 15-character
    ''' slice of the given file name, taken after its first dot. Returns True unless an exception
    ''' occurs. A missing source file or an unusable backup folder produces only a message and a log
    ''' line.
    ''' </summary>
    Public Function CopyToDocRootBackup(ByVal sBackupPathFileName As String) As Boolean

        '--------------------------------------------------------------------------------------
        ' Procedure : CopyToDocRootBackup
        ' Purpose   : Copy the backup file to the \csv5document root, Backup folder
        '--------------------------------------------------------------------------------------

        Dim sBackupPath As String
        Dim sBuildRootFile As String
        Dim sFile As String

        Try

            'Default to false
            CopyToDocRootBackup = False

            If File.Exists(sBackupPathFileName) Then

                'Verify that the file copy setting is valid
                If BackupPathExists() Then

                    'Assign the copy to path
                    sBackupPath = IniSettingRead("tb5", "BackupPath", "cs5.ini")

                    ' Takes up to 15 characters after the first dot. Example: in
                    ' 7.Clinic.stamp1.z01.cs5 the first dot is at position 2, so Mid starts at 3
                    ' and returns Clinic.stamp1.z. That slice matches every volume of the set in
                    ' the mask below.
                    sBuildRootFile = Mid(Path.GetFileName(sBackupPathFileName), (InStr(Path.GetFileName(sBackupPathFileName), ".") + 1), 15)

                    'Copy the .cs5 files
                    For Each sFile In Directory.EnumerateFiles(Path.GetDirectoryName(sBackupPathFileName), "*" & sBuildRootFile & "*")
                        ' The InStr check repeats the mask's slice test. The extension must be
                        ' exactly .cs5, compared case-sensitively.
                        If InStr(sFile, sBuildRootFile, CompareMethod.Binary) > 0 And Path.GetExtension(sFile) = ".cs5" Then
                            'Copy to target with overwrite = True - 2 files with the same name can never be in the same backup.
                            If Not File.Exists(sBackupPath & Path.GetFileName(sFile)) Then
                                File.Copy(sFile, sBackupPath & Path.GetFileName(sFile), True)
                                _fenrobexGeneral.LogEntryAdd(vbTab & "The backup file [" & sFile & "] was copied to the \Backup folder [" & sBackupPath & "] successfully.")
                            Else
                                _fenrobexGeneral.LogEntryAdd(vbTab & "The backup file already exists in the \Backups folder [" & sFile & "], skipping the file copy to that location.")
                            End If
                        End If
                    Next

                Else
                    _fenrobexGeneral.fenrobexMsgBox("The JalneDex \csv5data\backups path could not be located or is otherwise inaccessbile.", vbExclamation, "")
                    _fenrobexGeneral.LogEntryAdd(vbTab & "The JalneDex \csv5data\backups path could not be located or is otherwise inaccessbile.")
                End If

            Else
                _fenrobexGeneral.fenrobexMsgBox("The backup file [" & sBackupPathFileName & "] was not present or was otherwise inaccessible.", vbExclamation, "")
                _fenrobexGeneral.LogEntryAdd(vbTab & "The backup file [" & sBackupPathFileName & "] was not present or was otherwise inaccessible.")
            End If

            'Default to true
            CopyToDocRootBackup = True

        Catch ex As System.Exception

            'OOOPS - some kind of error, return FALSE
            CopyToDocRootBackup = False

            ' Display the error
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd(vbTab & "An error occurred copying the data backup to the backup root folder.", ex)
        End Try

    End Function

    ''' <summary>
    ''' Reads the tb5 BackupPath setting and makes sure it names an existing folder, creating the
    ''' folder if needed. A path without a trailing backslash is fixed and written back to cs5.ini,
    ''' so CopyToDocRootBackup can append file names to the setting directly. An empty setting, a
    ''' failed create or any exception gives False.
    ''' </summary>
    Private Function BackupPathExists() As Boolean

        '--------------------------------------------------------------------------------------
        ' Procedure : BackupPathExists
        ' Purpose   : Test for the existence of the JalneDex Data Backups path
        '--------------------------------------------------------------------------------------

        Dim blnBackupPathExists As Boolean
        Dim sBackupPath As String

        'Default the return value
        blnBackupPathExists = False

        'Get the backup path - if it exists
        sBackupPath = IniSettingRead("tb5", "BackupPath", "cs5.ini")

        Try

            If sBackupPath <> "" Then

                ' Example: D:\Docs\Backup becomes D:\Docs\Backup\, both here and in the ini file.
                If Right(sBackupPath, 1) <> "\" Then
                    sBackupPath = sBackupPath & "\"
                    'Update the ini
                    IniSettingWrite("tb5", "BackupPath", sBackupPath, "cs5.ini")
                    _fenrobexGeneral.LogEntryAdd("Updated the user BackupPath setting in the config file to add the missing trailing '\'.")
                End If

                If Not Directory.Exists(sBackupPath) Then
                    _fenrobexGeneral.LogEntryAdd("The backup path [" & sBackupPath & "] was not present or was otherwise not accessible.")
                    ' CreateDirectory returns a DirectoryInfo for the path, and its Exists
                    ' confirms the folder is there after the call.
                    If Directory.CreateDirectory(sBackupPath).Exists Then
                        blnBackupPathExists = True
                        _fenrobexGeneral.LogEntryAdd("The backup path [" & sBackupPath & "] was created.")
                    Else
                        _fenrobexGeneral.LogEntryAdd("The backup path [" & sBackupPath & "] could not be created.")
                    End If
                Else
                    blnBackupPathExists = True
                End If

            Else
                _fenrobexGeneral.LogEntryAdd("The Backup path is not set in the ini file, skipping the copy of the file to \\DocRoot\Backups\ .")
            End If

        Catch ex As Exception
            blnBackupPathExists = False
            ' Inside a Catch, VB fills the Err object from the caught exception, so Err.Number and
            ' Err.Description describe ex.
            _fenrobexError.fenrobexErr(Err.Number, Err.Description, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("An error occured the backup path [" & sBackupPath & "] did not exist and could not be created.", ex)
        End Try

        Return blnBackupPathExists

    End Function

    ''' <summary>
    ''' Checks the backup key. A serial is rebuilt from fixed text, the clinic name, the clinic
    ''' address and the expiry date, all read from cs5.ini, and compared with the stored BackupKey.
    ''' The result is True only when the serial matches and the expiry date is later than today. A
    ''' failed check is logged but not shown, and the result is False.
    ''' </summary>
    Public Function BackupValid() As Boolean

        '--------------------------------------------------------------------------------------
        ' Procedure : BackupValid
        ' Purpose   : Verify that the backup key is valid
        '--------------------------------------------------------------------------------------

        Dim clsCSBackup As New ssiSecurity.clsSecurity
        Dim sBackupExpiresIni As String
        Dim sBackupKeyIni As String
        Dim sBackupSerial As String

        'Default the return to false
        BackupValid = False

        Try

            _fenrobexGeneral.LogEntryAdd(vbTab & "Checking the backup key.")


            'Get the expiry date and backup key from ini
            sBackupExpiresIni = IniSettingRead("v5", "BackupExp", "cs5.ini")
            sBackupKeyIni = IniSettingRead("v5", "BackupKey", "cs5.ini")

            'Set up the clsCSBackup properties in order to generate a key and compare to the
            'one stored in the ini
            clsCSBackup.AppCode = "JalneDex"
            clsCSBackup.Param1 = "Backup"
            clsCSBackup.Param2 = IniSettingRead("v5", "CSClinicName", "cs5.ini")
            clsCSBackup.Param3 = IniSettingRead("v5", "CSClinicAddr", "cs5.ini")
            ' Param4 holds the expiry as yyyyMMdd. It stays unset when the ini value is not a
            ' date, so the serial is generated without it, and the date check below fails anyway.
            If IsDate(sBackupExpiresIni) Then
                clsCSBackup.Param4 = Format(CDate(sBackupExpiresIni), "yyyyMMdd")
            End If

            'Compare the generated key to the one from the ini
            sBackupSerial = clsCSBackup.fenrobexSerialNum()
            ' This is plain string equality under Option Compare Binary, so the stored key must
            ' match the generated one exactly, including case.
            If sBackupKeyIni = sBackupSerial Then
                'First make sure that the backup expiry date is a valid date
                If IsDate(sBackupExpiresIni) Then
                    'Compare against today
                    If CDate(sBackupExpiresIni) > Date.Today Then
                        'Keys and expiry date match, set the return to true
                        BackupValid = True
                        ' The comparison above is strictly greater, so a key whose expiry date is
                        ' today is already reported as expired.
                        _fenrobexGeneral.LogEntryAdd(vbTab & "The backup key is valid.")
                    Else
                        _fenrobexGeneral.LogEntryAdd(vbTab & "The backup key expired on [" & Format(CDate(sBackupExpiresIni), "MMM dd, yyyy") & "].")
                    End If
                Else
                    _fenrobexGeneral.LogEntryAdd(vbTab & "The backup expiry date entry in the ini file [" & sBackupExpiresIni & "] is not a valid date.")
                End If

            Else
                _fenrobexGeneral.LogEntryAdd(vbTab & "The generated backup key [" & sBackupSerial & "] does not match the ini file backup key [" & sBackupKeyIni & "]")
            End If

        Catch ex As Exception
            ' Display the error
            _fenrobexError.fenrobexErr(Err.Number, Err.Description, vbCritical, "", "")
            BackupValid = False
        Finally

            clsCSBackup = Nothing
            _fenrobexGeneral.LogEntryAdd(vbTab & StrDup(80, "-"))

        End Try

    End Function

    ''' <summary>
    ''' Looks up the SQL backup folder in tblSystemPath under the key PathSQLBackup, falling back to
    ''' C:\csv5data\Backups\ when it is unset. It then adds a trailing backslash, resolves a full
    ''' path and creates the folder if missing. The Finally copies sTmp into the result on every
    ''' path, so the caller gets the last computed value even after a failed create or an exception,
    ''' and must check the folder itself. backupDatabaseSMO and DataBackupRemove both append file
    ''' names directly to this result.
    ''' </summary>
    Private Function GetBackupPath() As String

        '--------------------------------------------------------------------------------------
        ' Procedure : GetBackupPath
        ' Purpose   : Retrieve the backup path
        '--------------------------------------------------------------------------------------

        ' Return value
        Dim sBackupPath As String = ""
        Dim sTmp As String = ""
        Try

            _fenrobexGeneral.LogEntryAdd(vbTab & "Retrieving the database backup path from the database.")

            Using sql As New SqlConnection(_fenrobexSQL.fenrobexSQLODBC("cs5"))
                sql.Open()

                Using sqlCmd As SqlCommand = sql.CreateCommand
                    sqlCmd.CommandText = "SELECT tblSystemPath.SystemPath FROM tblSystemPath WHERE ((tblSystemPath.PathKeyCode = @PathSQLBackup))"
                    sqlCmd.Parameters.Add("@PathSQLBackup", SqlDbType.VarChar, 20).Value = "PathSQLBackup"

                    ' ExecuteScalar returns Nothing when no row matches. CStr(Nothing) is an empty
                    ' string, which leads to the default path below.
                    sTmp = CStr(sqlCmd.ExecuteScalar())
                End Using
            End Using

            If sTmp <> "" Then
                _fenrobexGeneral.LogEntryAdd(vbTab & "Retrieved the database backup path: [" & sTmp & "]")
            Else
                _fenrobexGeneral.LogEntryAdd(vbTab & "The database backup path was not set, defaulted to: [C:\csv5data\Backups\]")
                sTmp = "C:\csv5data\Backups\"
            End If

            'Make sure the trailing "\" is in the path - if it has to be updated
            If Right(sTmp, 1) <> "\" And sTmp & "" <> "" Then
                ' Example: D:\SQLBak becomes D:\SQLBak\, so file names can be appended without a
                ' separator.
                sTmp = sTmp & "\"
            End If

            ' Make sure the path is valid
            If sTmp & "" <> "" Then

                ' Translate a relative path to an absolute (physical) file path.
                sTmp = Path.GetFullPath(sTmp)

                ' Make sure the path exists
                If Not Directory.Exists(sTmp) Then
                    ' GetFullPath has already resolved a relative setting against the process's
                    ' current directory, so the folder checked and created here is absolute.
                    _fenrobexGeneral.LogEntryAdd(vbTab & "Database backup path [" & sTmp & "] not present, creating it...")
                    Directory.CreateDirectory(sTmp)
                    If Directory.Exists(sTmp) Then
                        _fenrobexGeneral.LogEntryAdd(vbTab & "Backup path [" & sTmp & "] created. ")
                    Else
                        _fenrobexGeneral.fenrobexMsgBox("An error occurred creating the [" & sTmp & "] backup path.", vbExclamation, "")
                        _fenrobexGeneral.LogEntryAdd(vbTab & "An error occurred creating the [" & sTmp & "] backup path.")
                    End If

                    ' Make sure the directory exists
                    If Directory.Exists(sTmp) Then
                        ' This second check runs only when the folder was missing at first. A
                        ' folder that already exists skips both blocks and is returned through the
                        ' Finally.
                        _fenrobexGeneral.LogEntryAdd(vbTab & "Backup path [" & sTmp & "] found.")
                        sBackupPath = sTmp
                    Else
                        _fenrobexGeneral.fenrobexMsgBox("Backup path [" & sTmp & "] could not be found and could not be created." & vbCrLf & _
                        "The SQL Server Backup Path path entry is set up in JalneDex under Utilities -> System -> System Path/File Setup....", vbCritical, "")
                        _fenrobexGeneral.LogEntryAdd(vbTab & "Backup path [" & sTmp & "] not found and could not be created. ")
                    End If
                End If

            Else
                _fenrobexGeneral.fenrobexMsgBox("The database backup path is not set.", vbExclamation, "")
                _fenrobexGeneral.LogEntryAdd(vbTab & "The database backup path is not set.")
            End If

        Catch ex As Exception
            ' Display the error
            _fenrobexError.fenrobexErr(Err.Number, Err.Description, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd(vbTab & "An error occurred getting the backup path.")
        Finally
            ' Return the path
            sBackupPath = sTmp
        End Try

        Return sBackupPath

    End Function


#Region "** SMO Database Backup (backupDatabaseSMO) Functions"

    ''' <summary>
    ''' Returns True only for status Normal. Offline, Shutdown and every other status show a
    ''' message, log the status and return False, which stops backupDatabaseSMO. A Nothing database
    ''' also gives False, with no message.
    ''' </summary>
    Private Function DBOnline(ByVal cs5db As Smo.Database) As Boolean

        '--------------------------------------------------------------------------------------
        ' Procedure : DBOnline
        ' Purpose   : Verities the database is available for database backup
        '--------------------------------------------------------------------------------------

        Dim bolDBOnline As Boolean = False

        If cs5db IsNot Nothing Then
            Select Case cs5db.Status
                Case Smo.DatabaseStatus.Normal
                    'Online, continue with the backup
                    bolDBOnline = True
                    _fenrobexGeneral.LogEntryAdd(vbTab & "Connected successfully. ")

                Case Smo.DatabaseStatus.Offline
                    'The database is detached or an invalid database name was specified
                    _fenrobexGeneral.fenrobexMsgBox("The cs5 database is currently offline.", vbExclamation, "")
                    _fenrobexGeneral.LogEntryAdd(vbTab & "Database is offline. ")

                Case Smo.DatabaseStatus.Shutdown
                    'The database is shut down because it is marked as corrupt
                    _fenrobexGeneral.fenrobexMsgBox("The cs5 database has been shut down.", vbExclamation, "")
                    _fenrobexGeneral.LogEntryAdd(vbTab & "Database is shut down. ")

                Case Else
                    'Any other uncaught status
                    _fenrobexGeneral.fenrobexMsgBox("The cs5 database is currently unavailable.", vbExclamation, "")
                    ' The numeric value of the status enum is logged, so unlisted or combined
                    ' states can still be identified.
                    _fenrobexGeneral.LogEntryAdd(vbTab & "Database is unavailable (" & CInt(cs5db.Status) & "). ")

            End Select
        End If

        Return bolDBOnline

    End Function
    ''' <summary>
    ''' A transaction log backup requires the FULL or bulk-logged recovery model, so any database
    ''' not in FULL is switched to FULL before DBLogBackup runs. The return value reads the property
    ''' again after the change.
    ''' </summary>
    Private Function RecoveryModelFull(ByVal cs5db As Smo.Database) As Boolean

        '--------------------------------------------------------------------------------------
        ' Procedure : RecoveryModelFull
        ' Purpose   : Verities the recovery model for the database is set to FULL
        '--------------------------------------------------------------------------------------

        Dim bolRecoveryModelFull As Boolean = False

        If cs5db IsNot Nothing Then
            If cs5db.RecoveryModel <> Smo.RecoveryModel.Full Then
                _fenrobexGeneral.LogEntryAdd(vbTab & "Recover mode was set to SIMPLE, switching to FULL.")
                'We want a full database backup, make sure it is set
                cs5db.DatabaseOptions.RecoveryModel = Smo.RecoveryModel.Full
                ' Alter sends the changed option to the server. Without it, the new recovery model
                ' would exist only in the SMO object.
                cs5db.Alter()
                _fenrobexGeneral.LogEntryAdd(vbTab & "Recover mode now FULL.")
            End If
            bolRecoveryModelFull = cs5db.RecoveryModel = Smo.RecoveryModel.Full
        End If

        Return bolRecoveryModelFull

    End Function

    ''' <summary>
    ''' Reads the LastName of customer 1 through the database function fenrobexStripSpecChars and
    ''' uses it as the clinic name in backup, zip and log file names. Convert.ToString turns both
    ''' Nothing (no row) and DBNull into an empty string. Any error also yields an empty string,
    ''' which backupDatabaseSMO treats as a reason to stop.
    ''' </summary>
    Public Function GetClinicName() As String

        '--------------------------------------------------------------------------------------
        ' Procedure : GetClinicName
        ' Purpose   : Get the clinic name from the database
        '--------------------------------------------------------------------------------------

        Dim sClinicName As String = ""

        Try

            Dim sCmd As String

            Using sql As New SqlConnection(_fenrobexSQL.fenrobexSQLODBC("cs5"))
                sql.Open()

                sCmd = "SELECT dbo.fenrobexStripSpecChars(tblCust.LastName) as LastName "
                sCmd = sCmd & "FROM tblCust "
                sCmd = sCmd & "WHERE ((tblCust.CustId = @CustId))"

                'Create the select command
                Using cmd As New SqlCommand(sCmd, sql)

                    'Add values to parameters and fields in the SELECT statement
                    cmd.Parameters.AddWithValue("@CustId", 1)

                    ' ExecuteScalar returns the first column of the first row, so only one
                    ' customer name is ever used.
                    sClinicName = Convert.ToString(cmd.ExecuteScalar())
                    _fenrobexGeneral.LogEntryAdd(vbTab & "Retrieved the clinic name.")

                End Using

            End Using

        Catch ex As Exception
            ' Display the error
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd(vbTab & "Error retrieving the clinic name: ", ex)
        End Try

        Return sClinicName

    End Function

    ''' <summary>
    ''' Writes a full database backup of DBName to BackupPathFileName through SMO. The caller's
    ''' three handlers are attached for the run and removed in the Finally. Returns True only when
    ''' SqlBackup completes without an exception.
    ''' </summary>
    Private Function DBBackup(ByVal SQLServer As Smo.Server, _
                              ByVal DBName As String, _
                              ByVal BackupPathFileName As String, _
                              ByVal ProgressHandler As Smo.PercentCompleteEventHandler, _
                              ByVal CompleteHandler As Common.ServerMessageEventHandler, _
                              ByVal InformationHandler As Common.ServerMessageEventHandler) As Boolean

        '--------------------------------------------------------------------------------------
        ' Procedure : DBBackup
        ' Purpose   : Backup the database
        '--------------------------------------------------------------------------------------

        Dim bdDatabase As Smo.Backup = Nothing
        Dim bDV As Smo.BackupDeviceItem = Nothing

        DBBackup = False

        Try
            'Set the SMO Backup object
            bdDatabase = New Smo.Backup
            _fenrobexGeneral.LogEntryAdd(vbTab & "Creating the database backup file.")

            'Set up the file location
            bDV = New Smo.BackupDeviceItem(BackupPathFileName, Smo.DeviceType.File)

            'Add the events from the calling routine
            AddHandler bdDatabase.Complete, CompleteHandler
            AddHandler bdDatabase.PercentComplete, ProgressHandler
            AddHandler bdDatabase.Information, InformationHandler

            'Set up for a full database backup
            With bdDatabase
                ' Action Database with Incremental False is a full backup rather than a
                ' differential. FormatMedia False appends to an existing file of that name instead
                ' of reformatting it.
                .Action = Smo.BackupActionType.Database
                .BackupSetDescription = "Full backup of " & DBName
                .BackupSetName = DBName & " Backup"
                .Database = DBName
                .FormatMedia = False
                .Incremental = False
                .Devices.Add(bDV)
                .Wait()
            End With

            'Use the backup SMO object to backup the database
            bdDatabase.SqlBackup(SQLServer)
            ' The file device is detached from the Backup object once the backup has finished.
            bdDatabase.Devices.Remove(bDV)
            _fenrobexGeneral.LogEntryAdd(vbTab & "Created the database backup file.")

            DBBackup = True

        Catch ex As System.Exception
            'OOOPS!!  Something went wrong with the backup.

            'Display the error message
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("An error occurred during the database backup.", ex)

        Finally
            'Remove all of the handlers
            RemoveHandler bdDatabase.Complete, CompleteHandler
            RemoveHandler bdDatabase.PercentComplete, ProgressHandler
            RemoveHandler bdDatabase.Information, InformationHandler

            'Cleanup the variables
            If bdDatabase IsNot Nothing Then bdDatabase = Nothing
            If bDV IsNot Nothing Then bDV = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Backs up the transaction log of DBName to LogPathFileName with truncation, then shrinks the
    ''' first log file. It depends on the FULL recovery model that RecoveryModelFull set beforehand.
    ''' Returns True only when both the backup and the shrink succeed. Handlers are attached and
    ''' removed as in DBBackup.
    ''' </summary>
    Private Function DBLogBackup(ByVal SQLServer As Smo.Server, _
                                 ByVal DBName As String, _
                                 ByVal LogPathFileName As String, _
                                 ByVal ProgressHandler As Smo.PercentCompleteEventHandler, _
                                 ByVal CompleteHandler As Common.ServerMessageEventHandler, _
                                 ByVal InformationHandler As Common.ServerMessageEventHandler) As Boolean

        Dim bdLog As Smo.Backup = Nothing
        Dim bDV As Smo.BackupDeviceItem = Nothing

        DBLogBackup = False

        Try

            'Set the SMO Backup object
            bdLog = New Smo.Backup
            _fenrobexGeneral.LogEntryAdd(vbTab & "Creating the log backup.")
            bDV = New Smo.BackupDeviceItem(LogPathFileName, Smo.DeviceType.File)

            'Add the events from the calling routine
            AddHandler bdLog.Complete, CompleteHandler
            AddHandler bdLog.PercentComplete, ProgressHandler
            AddHandler bdLog.Information, InformationHandler

            With bdLog
                .Action = Smo.BackupActionType.Log
                .BackupSetDescription = "Log backup of " & DBName
                .BackupSetName = DBName & " Log Backup"
                .Database = DBName
                .Devices.Add(bDV)
                .FormatMedia = False
                .Incremental = False
                ' Truncate marks the backed-up part of the log as reusable, which is what lets the
                ' shrink below release space.
                .LogTruncation = Smo.BackupTruncateLogType.Truncate
                ' SqlBackup is synchronous, so the backup is finished before Wait and the shrink
                ' are reached.
                .SqlBackup(SQLServer)
                .Wait()
            End With

            'This only shrinks the first log file, if the database has more than one you'll need to add more return before exit Try
            _fenrobexGeneral.LogEntryAdd(vbTab & "Shrinking log file...")
            ' Only the first log file is shrunk, to a target of 1 MB. TruncateOnly releases free
            ' space at the end of the file without moving data, so the file can stay above that
            ' target.
            SQLServer.Databases(DBName).LogFiles(0).Shrink(1, Smo.ShrinkMethod.TruncateOnly)

            bdLog.Devices.Remove(bDV)
            _fenrobexGeneral.LogEntryAdd(vbTab & "Created the log backup.")
            DBLogBackup = True

        Catch ex As System.Exception

            'Display the error message
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd(vbTab & "An error occurred during the log file backup", ex)

        Finally
            'Remove all of the handlers
            RemoveHandler bdLog.Complete, CompleteHandler
            RemoveHandler bdLog.PercentComplete, ProgressHandler
            RemoveHandler bdLog.Information, InformationHandler

            'Cleanup the variables
            If bDV IsNot Nothing Then bDV = Nothing
            If bdLog IsNot Nothing Then bdLog = Nothing

        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns the database file name from the database function fenrobexGetDBFileName. On failure
    ''' it returns the text "Error retrieving the file information." instead, so callers get
    ''' displayable text either way. An empty string means no row or a null value.
    ''' </summary>
    Public Function GetDBFileName(ByVal DBName As String) As String

        _fenrobexGeneral.LogEntryAdd("Retrieving the database file name. ")

        Dim filename As String = ""

        Try

            Using sql As New SqlConnection(_fenrobexSQL.fenrobexSQLODBC("cs5"))
                sql.Open()

                'Create the select command
                Using cmd As New SqlCommand("SELECT FileName FROM dbo.fenrobexGetDBFileName() ", sql)
                    filename = Convert.ToString(cmd.ExecuteScalar())
                End Using

            End Using

            _fenrobexGeneral.LogEntryAdd("Database file name is [" & filename & "]. ")

        Catch ex As Exception
            ' Display the error
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            filename = "Error retrieving the file information."
        End Try

        Return filename

    End Function

    ''' <summary>
    ''' Returns the seconds between start and finish of the most recent full backup of sDBName
    ''' recorded in msdb.dbo.backupset. Returns 0 when there is none or on error. DBCleanUpHistory
    ''' deletes that history up to the start of today, so after a cleanup only backups taken today
    ''' can be found.
    ''' </summary>
    Public Function GetLastBackupDuration(ByVal sDBName As String) As Long

        _fenrobexGeneral.LogEntryAdd("Retrieving the last backup duration. ")

        Dim lDuration As Long = 0

        Try

            Dim sCmd As String
            Dim lResult As Long

            Using sql As New SqlConnection(_fenrobexSQL.fenrobexSQLODBC("cs5"))
                sql.Open()

                sCmd = "SELECT TOP 1 DATEDIFF(S, msdb.dbo.backupset.backup_start_date, msdb.dbo.backupset.backup_finish_date) as Duration "
                sCmd += "FROM msdb.dbo.backupset "
                sCmd += "WHERE ((msdb.dbo.backupset.database_name = @DBName) "
                ' Type D limits the search to full database backups, so the log backups written by
                ' DBLogBackup are not counted.
                sCmd += "AND (msdb.dbo.backupset.Type = 'D')) "
                sCmd += "ORDER BY msdb.dbo.backupset.backup_finish_date DESC"

                Using cmd As New SqlCommand(sCmd, sql)

                    cmd.Parameters.Add("@DBName", SqlDbType.VarChar, 255).Value = sDBName

                    ' Convert.ToInt64 turns a missing row (Nothing) into 0.
                    lResult = Convert.ToInt64(cmd.ExecuteScalar())

                    ' Set the value
                    lDuration = lResult

                End Using

            End Using

            _fenrobexGeneral.LogEntryAdd("The last backup duration was " & lResult & " seconds. ")

        Catch ex As Exception
            ' Display the error
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")

            _fenrobexGeneral.LogEntryAdd("Error retrieving the last backup duration.")
        End Try

        Return lDuration

    End Function

    ''' <summary>
    ''' Builds a sentence from tblBackupLog about the latest completed backup that produced a zip
    ''' file: its date and time, zip size in MB, and duration. Parts whose column is null are left
    ''' out. With no qualifying row, or on error, a fixed sentence is returned instead.
    ''' </summary>
    Public Function GetLastDataBackupInfo() As String
        'select the most recent backup info for the clinic name selected.
        Dim lDurationMin As Long
        Dim lDurationSec As Long
        Try

            Using sql As New SqlConnection(_fenrobexSQL.fenrobexSQLODBC(""))
                Using sqlCmd As SqlCommand = sql.CreateCommand()
                    sql.Open()

                    Dim sCmd As String = "SELECT TOP (1) tblBackupLog.BackupDT, tblBackupLog.DataZipFileSize, tblBackupLog.DataBackupDuration " & _
                    "FROM tblBackupLog " & _
                    "WHERE ((tblBackupLog.CompletedYN = 1) " & _
                    "AND (ISNULL(tblBackupLog.DataZipFileName, '') <> '')) " & _
                    "ORDER BY tblBackupLog.BackupDT DESC"

                    sqlCmd.CommandText = sCmd

                    Using dr As SqlDataReader = sqlCmd.ExecuteReader()
                        If dr.HasRows Then
                            dr.Read()

                            ' Set the value
                            GetLastDataBackupInfo = "Your data was last backed up on: "
                            If dr("BackupDT") IsNot DBNull.Value Then
                                ' The pattern MMM dd, yyyy 'at' HH:mm tt prints the literal word
                                ' at between the date and the time.
                                GetLastDataBackupInfo = GetLastDataBackupInfo & Format(dr("BackupDT"), "MMM dd, yyyy 'at' HH:mm tt")
                            Else
                                GetLastDataBackupInfo = GetLastDataBackupInfo & " (unknown)"
                            End If
                            If dr("DataZipFileSize") IsNot DBNull.Value Then
                                GetLastDataBackupInfo = GetLastDataBackupInfo & " and was " & dr("DataZipFileSize") & " MB."
                            End If
                            If dr("DataBackupDuration") IsNot DBNull.Value Then
                                ' Seconds are split into minutes and seconds. Example: 125 gives
                                ' 125 \ 60 = 2 and 125 Mod 60 = 5, shown as 2m 5s.
                                lDurationMin = dr("DataBackupDuration") \ 60
                                lDurationSec = dr("DataBackupDuration") Mod 60
                                GetLastDataBackupInfo = GetLastDataBackupInfo & " and took " & lDurationMin & "m " & lDurationSec & "s."
                            End If
                        Else
                            ' No completed row with a zip name exists yet, so the backup history
                            ' is reported as empty.
                            GetLastDataBackupInfo = "You have not previously backed up your database."
                        End If
                    End Using

                End Using

            End Using

        Catch ex As Exception
            ' Display the error
            GetLastDataBackupInfo = "Last backup information is not available."
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")

            _fenrobexGeneral.LogEntryAdd("Error looking up the last data backup information.", ex)
        End Try

    End Function

#Region "** Archive Appts"

    Public Function ArchiveAppts(ByVal lDays As Long) As Boolean

        '--------------------------------------------------------------------------------------
        ' Procedure : ArchiveAppts
        ' Purpose:    Run the fenrobexApptArchive stored procedure
        '--------------------------------------------------------------------------------------

        Try

            'Add to the log
            _fenrobexGeneral.LogEntryAdd("Archiving appointments")

            'Create and open a sql connection
            Using sql As New SqlConnection(_fenrobexSQL.fenrobexSQLODBC(""))
                sql.Open()

                'Create and configure the stored procedure sql command
                Using sqlCmd As SqlCommand = sql.CreateCommand()
                    ' The named argument is bound to the @Days parameter, so the day count goes to
                    ' the server as an int rather than being spliced into the text.
                    sqlCmd.CommandText = "EXEC dbo.fenrobexApptArchive @ArchiveOlderThan = @Days"
                    sqlCmd.Parameters.Add("@Days", SqlDbType.Int).Value = lDays

                    'Run the archive
                    sqlCmd.ExecuteNonQuery()

                    ArchiveAppts = True
                    _fenrobexGeneral.LogEntryAdd("Appointments archived.")
                End Using

            End Using

        Catch ex As Exception
            'Return false if the routine failed
            ArchiveAppts = False

            _fenrobexError.fenrobexErr(Err.Number, ex.ToString, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("Error archiving appointments.", ex)
        Finally
            _fenrobexGeneral.LogEntryAdd(StrDup(80, "-"))
        End Try
    End Function

#End Region

#Region "** Backup Log"

    ''' <summary>
    ''' Inserts a new tblBackupLog row for this run and returns its identity, or 0 on failure. The
    ''' row records the machine name, the module version from tblCust_Comp, this program's version,
    ''' and the starting log and data sizes from two database functions. LogBackupUpdate needs the
    ''' returned id; backupDatabaseSMO and SendDataFileFTP pass it as gBackupLogId.
    ''' </summary>
    Public Function LogBackupStart() As Long

        _fenrobexGeneral.LogEntryAdd("Creating a new backup log record in the database.")

        'Return value
        Dim lBackupId As Long

        Try

            ' Build the insert statement
            Dim sBackupLogStart As String = "INSERT INTO tblBackupLog (BackupDT, UserName, MachineName, CSVersion, SyneTecVersion, LogSizeStart, DataSizeStart, AuditUserId, AuditDT, CreatedUserId, CreatedDT) "
            sBackupLogStart += "VALUES(GETDATE(), 'Admin', @ComputerName, " & _
                "(SELECT tblCust_Comp.VersionNum FROM tblCust_Comp WHERE ((tblCust_Comp.ModuleCode = 'Chir'))), " & _
                "@CSBackupVersion, " & _
                "(SELECT DBSize FROM dbo.fenrobexGetDBLogSizeMB ()), " & _
                "(SELECT DBSize FROM dbo.fenrobexGetDBSizeMB ()), " & _
                "1, GETDATE(), 1, GETDATE()); "
            ' SCOPE_IDENTITY returns the id generated by this INSERT in this batch, unaffected by
            ' identities that triggers create in other scopes. ExecuteScalar reads it, and CLng
            ' converts the numeric result.
            sBackupLogStart += "SELECT SCOPE_IDENTITY() "

            Using sql As New SqlConnection(_fenrobexSQL.fenrobexSQLODBC(""))
                sql.Open()

                ' Create and execute the sql command
                Using sqlCmd As SqlCommand = sql.CreateCommand()
                    sqlCmd.CommandText = sBackupLogStart

                    ' Add the parameters
                    'AddWithValue would derived wrong parameter type
                    sqlCmd.Parameters.Add("@ComputerName", SqlDbType.VarChar, 255).Value = My.Computer.Name
                    sqlCmd.Parameters.Add("@CSBackupVersion", SqlDbType.VarChar, 10).Value = Application.ProductVersion

                    'Return the inserted row identity value
                    lBackupId = CLng(sqlCmd.ExecuteScalar())
                End Using
            End Using
            _fenrobexGeneral.LogEntryAdd("Added a new backup log record. (Id - " & lBackupId.ToString() & ")")
        Catch ex As Exception
            'Display the error message
            lBackupId = 0
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("Error starting the backup log: ", ex)
        Finally
            _fenrobexGeneral.LogEntryAdd(StrDup(80, "-"))
        End Try

        ' A failed insert leaves 0 here, and LogBackupUpdate calls with id 0 then match no row.
        LogBackupStart = lBackupId

    End Function

    ''' <summary>
    ''' Sets one column of a tblBackupLog row, named by sFieldName, to sValue and stamps the audit
    ''' fields. A column name cannot be a SQL parameter, so it is spliced into the text inside
    ''' brackets, while the value and the row id stay parameters. Returns True on success and False
    ''' on any error.
    ''' </summary>
    Public Function LogBackupUpdate(ByVal lBackupLogId As Long, ByVal sFieldName As String, ByVal sValue As String) As Boolean

        'Routine to reset the backup log record and then update the 
        'last entered field.

        Try

            ' buildup the sql statement
            Dim sBackupLogUpdate As String
            sBackupLogUpdate = "UPDATE tblBackupLog "
            ' Any ] in the name is doubled so the bracketed identifier cannot be closed early.
            ' Example: DataBackupDuration gives tblBackupLog.[DataBackupDuration] = @value.
            sBackupLogUpdate = sBackupLogUpdate & "SET tblBackupLog.[" & sFieldName.Replace("]", "]]") & "] = @value, "
            sBackupLogUpdate = sBackupLogUpdate & "AuditUserId = 1, "
            sBackupLogUpdate = sBackupLogUpdate & "AuditDT = GETDATE() "
            sBackupLogUpdate = sBackupLogUpdate & "WHERE ((tblBackupLog.BackupLogId = @BackupLogId)) "

            ' Create the connection
            Using sql As New SqlConnection(_fenrobexSQL.fenrobexSQLODBC(""))

                Using sqlCmd As SqlCommand = sql.CreateCommand()

                    ' Open the connection
                    sql.Open()

                    ' Set the command text
                    sqlCmd.CommandText = sBackupLogUpdate

                    ' Add the parameters
                    sqlCmd.Parameters.AddWithValue("@BackupLogId", lBackupLogId)
                    ' AddWithValue with a String sends the value as text, and the server converts
                    ' it to the column's type. That is why callers pass numbers such as durations
                    ' as strings.
                    sqlCmd.Parameters.AddWithValue("@value", sValue)

                    ' Run the write command 
                    sqlCmd.ExecuteNonQuery()

                    ' Return
                    LogBackupUpdate = True

                End Using
            End Using

        Catch ex As Exception
            ' Display the error
            LogBackupUpdate = False
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("Error starting the backup log.", ex)
        End Try

    End Function

#End Region

#Region "** Remove Older Files"
    ''' <summary>
    ''' Deletes zip backup files beyond the retention count. The number to keep is
    ''' BackupConfig.Instance(...).DataRetentionNum. The query lists file names of completed backups
    ''' that are not among the newest rows of tblBackupLog, and each listed file in the backup
    ''' folder is deleted if present. Returns True when the query and loop finish, and False on any
    ''' error.
    ''' </summary>
    Public Function DataBackupRemove() As Boolean

        '--------------------------------------------------------------------------------------
        ' Procedure : DataBackupRemove
        ' Purpose   : Database backup remove - remove any files in the backup directory
        '             after the DataRetentionNum value
        '--------------------------------------------------------------------------------------

        'Return value
        DataBackupRemove = False

        Try

            _fenrobexGeneral.LogEntryAdd("Removing old database backups.")

            'Get the backup file retention number (the number of backup files to keep)
            Dim lFilesToKeep As Long = BackupConfig.Instance(_fenrobexSQL.fenrobexSQLODBC("")).DataRetentionNum

            ' Create the connection
            Using sql As New SqlConnection(_fenrobexSQL.fenrobexSQLODBC(""))
                Using sqlCmd As SqlCommand = sql.CreateCommand()

                    ' Open the connection
                    sql.Open()

                    'Get the names of the '.zip' and the '.cs5' files minus the most current
                    Dim sCmd As String
                    sCmd = "SELECT tblBackupLog.DataZipFileName "
                    sCmd += "FROM tblBackupLog "
                    sCmd += "WHERE ((tblBackupLog.CompletedYN = 1) "
                    sCmd += "AND (ISNULL(tblBackupLog.DataZipFileName, '') <> '') "
                    ' The inner TOP (@NumFilesToKeep) takes the newest rows by BackupDT across the
                    ' whole table, completed or not. Names are wrapped in ISNULL because a NULL in
                    ' a NOT IN list would make the test return no rows at all. Example: keeping 3,
                    ' with rows A (newest) through E, returns the names of D and E, provided they
                    ' are completed and named.
                    sCmd += "AND (tblBackupLog.DataZipFileName NOT IN (SELECT TOP (@NumFilesToKeep) ISNULL(tblBackupLog.DataZipFileName, '') FROM tblBackupLog ORDER BY tblBackupLog.BackupDT DESC))) "
                    sqlCmd.Parameters.Add("@NumFilesToKeep", SqlDbType.Int).Value = lFilesToKeep
                    sqlCmd.CommandText = sCmd

                    Using dr As SqlDataReader = sqlCmd.ExecuteReader

                        If dr.HasRows Then

                            Dim RemFile As String
                            Dim BackupPath As String

                            'Get the backup path
                            BackupPath = GetBackupPath()

                            ' Names come from the table without a path, so they are joined to
                            ' GetBackupPath's result, which ends in a backslash. Names already
                            ' gone from disk are passed over.
                            While dr.Read
                                'Make sure something was returned
                                If Not IsDBNull(dr(0)) Then
                                    'Buld the path\filename
                                    RemFile = BackupPath & dr(0)
                                    'Make sure the file exists, and if it does then remove it
                                    If File.Exists(RemFile) Then File.Delete(RemFile)
                                End If
                            End While

                            _fenrobexGeneral.LogEntryAdd("Removed old database backups.")
                        Else
                            _fenrobexGeneral.LogEntryAdd("There were no old database backups that needed to be removed.")
                        End If

                    End Using

                    DataBackupRemove = True

                End Using
            End Using

        Catch ex As Exception
            ' Display the error
            DataBackupRemove = False
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("Error removing the old database backup files.", ex)
        Finally
            _fenrobexGeneral.LogEntryAdd(StrDup(80, "-"))
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Runs DBCC CHECKDB on the cs5 database unless the tb5 DBIntegrityCheck setting turns it off.
    ''' Each server message is written to a .dbc file in the program folder, and that file's path is
    ''' kept in DBCheckLogFilename for ZipDBChecks. Returns True when the check runs or is turned
    ''' off. On an exception, an email with the error message is sent and the result is False.
    ''' </summary>
    Public Function DBCheckIntegrity(ByVal DBName As String) As Boolean

        '--------------------------------------------------------------------------------------
        ' Procedure : DBCheckIntegrity
        ' Purpose   : Run the DBCC CHECKDB command for a database
        '--------------------------------------------------------------------------------------


        Dim sqlConn As New SqlConnection(_fenrobexSQL.fenrobexSQLODBC(DBName))
        Dim sqlComm As New SqlCommand


        DBCheckIntegrity = False
        Try
            Dim strSQL As String
            Dim bolOK As Boolean

            ' A missing setting is written as Yes and the check runs. After that, only the exact,
            ' case-sensitive text Yes enables it, so No, yes or anything else skips the check.
            If IniSettingRead("tb5", "DBIntegrityCheck", "cs5.ini") = "" Then
                'The setting was not in place, add it it
                IniSettingWrite("tb5", "DBIntegrityCheck", "Yes", "cs5.ini")
                _fenrobexGeneral.LogEntryAdd(vbTab & "Added database integrity check setting.")
                bolOK = True
            Else
                ' Setting is in place, check if the function is supposed to be run
                If IniSettingRead("tb5", "DBIntegrityCheck", "cs5.ini") = "Yes" Then
                    bolOK = True
                Else
                    bolOK = False
                End If
            End If

            ' Make sure the function is supposed to be run
            If bolOK Then
                sqlConn = New SqlConnection(_fenrobexSQL.fenrobexSQLODBC(DBName))

                _fenrobexGeneral.LogEntryAdd(vbTab & "Checking the database integrity.")

                Dim sClinicName As String = GetClinicName()
                Dim sRegNum As String = IniSettingRead("v5", "CSRegNum", "cs5.ini")


                ' Example: clinic Clinic and regnum 1234 give
                ' Clinic.DBCheck.1234.<yyyyMMdd.HHmmss>.dbc in the program folder. The stamp to
                ' the second keeps repeated runs apart.
                DBCheckLogFilename = My.Application.Info.DirectoryPath & "\" & sClinicName & ".DBCheck." & sRegNum & "." & Format(Now, "yyyyMMdd.HHmmss") & ".dbc"


                'Handle the event to capture the database message.
                AddHandler sqlConn.InfoMessage, AddressOf DBCheckIntegrityEventHandler

                'Sql statement to run
                strSQL = "DBCC CHECKDB(cs5)"

                ' CHECKDB reports its results as informational messages, which SqlConnection
                ' raises through InfoMessage rather than returning rows. The handler added above
                ' is how that output gets captured.
                sqlComm.CommandText = strSQL
                sqlComm.CommandType = CommandType.Text
                sqlComm.Connection = sqlConn
                ' CommandTimeout is in seconds, and 10 * 60 = 600 is the fallback given to
                ' fenrobexNzInt, which allows ten minutes.
                sqlComm.CommandTimeout = fenrobexNzInt(gCommandTimeout, 10 * 60)

                'Run the check
                sqlConn.Open()
                sqlComm.ExecuteNonQuery()
                sqlConn.Close()

                _fenrobexGeneral.LogEntryAdd(vbTab & "Checked the database integrity.")
            Else
                'Not running
                _fenrobexGeneral.LogEntryAdd(vbTab & "Database integrity check turned off.")
            End If

            'Mark it as completed
            DBCheckIntegrity = True

        Catch ex As Exception
            ' The failure email carries the clinic name and regnum in its subject and the
            ' exception message as its body, with the BackupIssuesEmailAddrFrom setting as sender.
            ' No message box is shown on this path.
            EmailSend("dbcc@backupsupport.example", "SyneTec DBCheckIntegrity (dbcc checkdb) has encountered an error (" & IniSettingRead("v5", "CSClinicName", "cs5.ini") & " - " & IniSettingRead("v5", "CSRegNum", "cs5.ini") & ")", ex.Message, My.Settings("BackupIssuesEmailAddrFrom"), "", "", "")

            _fenrobexGeneral.LogEntryAdd("An error occurred during the database integrity check.", ex)
        Finally

            If sqlConn IsNot Nothing Then sqlConn.Dispose()
            If sqlConn IsNot Nothing Then sqlConn = Nothing

            If sqlComm IsNot Nothing Then sqlComm = Nothing

        End Try

    End Function


    ''' <summary>
    ''' Appends each server message with a timestamp to DBCheckLogFilename, and File.AppendAllText
    ''' creates the file on the first message. An error while writing is shown and logged but does
    ''' not stop the check.
    ''' </summary>
    Private Sub DBCheckIntegrityEventHandler(ByVal sender As Object, ByVal e As SqlInfoMessageEventArgs)

        Try

            ' Write out the text, captur the date and time and the text
            File.AppendAllText(DBCheckLogFilename, "[" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "]" & vbTab & e.Message & vbNewLine)

        Catch ex As Exception

            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("An error occurred during the database integrity check.", ex)

        End Try

    End Sub

    ''' <summary>
    ''' Rebuilds every index on every table when the tb5 DBIndexRebuild setting allows it, using the
    ''' same missing-means-Yes rule as DBCheckIntegrity. No message log is kept. Returns True when
    ''' the rebuild runs or is turned off. Returns False on an exception, which is only logged.
    ''' </summary>
    Public Function DBIndexRebuild(ByVal DBName As String) As Boolean

        '--------------------------------------------------------------------------------------
        ' Procedure : DBIndexRebuild
        ' Purpose   : Rebuild the indexes in the database
        '--------------------------------------------------------------------------------------
        Dim sqlConn As New SqlConnection(_fenrobexSQL.fenrobexSQLODBC(DBName))
        Dim sqlComm As New SqlCommand


        DBIndexRebuild = False

        Try

            Dim strSQL As String

            Dim bolOK As Boolean

            If IniSettingRead("tb5", "DBIndexRebuild", "cs5.ini") = "" Then
                'The setting was not in place, add it it
                IniSettingWrite("tb5", "DBIndexRebuild", "Yes", "cs5.ini")
                _fenrobexGeneral.LogEntryAdd(vbTab & "Added database index rebuild setting.")
                bolOK = True
            Else
                ' Setting is in place, check if the function is supposed to be run
                If IniSettingRead("tb5", "DBIndexRebuild", "cs5.ini") = "Yes" Then
                    bolOK = True
                Else
                    bolOK = False
                End If
            End If

            ' Make sure the function is supposed to be run
            If bolOK Then
                sqlConn = New SqlConnection(_fenrobexSQL.fenrobexSQLODBC(DBName))

                _fenrobexGeneral.LogEntryAdd(vbTab & "Rebuilding indexes.")

                Dim sClinicName As String = GetClinicName()
                Dim sRegNum As String = IniSettingRead("v5", "CSRegNum", "cs5.ini")


                'Sql statement to run
                strSQL = "EXEC sp_MSforeachtable 'SET QUOTED_IDENTIFIER ON; ALTER INDEX ALL ON ? REBUILD'"

                'Set up the commands
                sqlComm.CommandText = strSQL
                ' sp_MSforeachtable runs the quoted text once per user table, with ? replaced by
                ' the table name. QUOTED_IDENTIFIER is set ON in each batch because ALTER INDEX
                ' fails with it OFF on indexes over computed columns and on filtered indexes.
                sqlComm.CommandType = CommandType.Text
                sqlComm.Connection = sqlConn
                sqlComm.CommandTimeout = fenrobexNzInt(gCommandTimeout, 10 * 60)

                'Run the command
                sqlConn.Open()
                sqlComm.ExecuteNonQuery()
                sqlConn.Close()
                _fenrobexGeneral.LogEntryAdd(vbTab & "Rebuilding indexes complete.")

            End If

            ' Reached both after a rebuild and when the setting turned the rebuild off.
            DBIndexRebuild = True
        Catch ex As Exception

            _fenrobexGeneral.LogEntryAdd("An error occurred during the index rebuild.", ex)

        Finally

            If sqlConn IsNot Nothing Then sqlConn.Dispose()
            If sqlConn IsNot Nothing Then sqlConn = Nothing

            If sqlComm IsNot Nothing Then sqlComm = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Runs sp_updatestats on the database when the tb5 DBUpdateStats setting allows it. A missing
    ''' setting counts as Yes; after that, only the exact text Yes enables it. Each server message
    ''' goes to a .ust file in the program folder, whose path is kept in DBStatsUpdateLogFilename
    ''' for ZipDBChecks. Returns True when run or turned off, and False with a shown error
    ''' otherwise.
    ''' </summary>
    Public Function DBUpdateStatistics(ByVal DBName As String) As Boolean


        '--------------------------------------------------------------------------------------
        ' Procedure : DBUpdateStatistics
        ' Purpose   : Update the statistics in a database
        '--------------------------------------------------------------------------------------

        Dim sqlConn As New SqlConnection(_fenrobexSQL.fenrobexSQLODBC(DBName))
        Dim sqlComm As New SqlCommand

        DBUpdateStatistics = False

        Try

            Dim strSQL As String

            Dim bolOK As Boolean

            If IniSettingRead("tb5", "DBUpdateStats", "cs5.ini") = "" Then
                'The setting was not in place, add it it
                IniSettingWrite("tb5", "DBUpdateStats", "Yes", "cs5.ini")
                _fenrobexGeneral.LogEntryAdd(vbTab & "Added database stats setting.")
                bolOK = True
            Else
                ' Setting is in place, check if the function is supposed to be run
                If IniSettingRead("tb5", "DBUpdateStats", "cs5.ini") = "Yes" Then
                    bolOK = True
                Else
                    bolOK = False
                End If
            End If

            ' Make sure the function is supposed to be run
            If bolOK Then

                _fenrobexGeneral.LogEntryAdd(vbTab & "Updating statistics.")

                Dim sClinicName As String = GetClinicName()
                Dim sRegNum As String = IniSettingRead("v5", "CSRegNum", "cs5.ini")


                ' Example: clinic Clinic and regnum 1234 give
                ' Clinic.DBIndex.1234.<yyyyMMdd.HHmmss>.ust in the program folder.
                DBStatsUpdateLogFilename = My.Application.Info.DirectoryPath & "\" & sClinicName & ".DBIndex." & sRegNum & "." & Format(Now, "yyyyMMdd.HHmmss") & ".ust"

                'Handle the event to capture the database message.
                AddHandler sqlConn.InfoMessage, AddressOf DBStatsUpdateMessageEventHandler

                'Sql statement to run
                strSQL = "dbo.sp_updatestats"

                'Set up the commands
                sqlComm.CommandText = strSQL
                ' The StoredProcedure type lets the name be sent alone. sp_updatestats reports
                ' each table through informational messages, which the InfoMessage handler writes
                ' to the .ust file.
                sqlComm.CommandType = CommandType.StoredProcedure
                sqlComm.Connection = sqlConn
                sqlComm.CommandTimeout = fenrobexNzInt(gCommandTimeout, 10 * 60)

                'Run the statistics update
                sqlConn.Open()
                sqlComm.ExecuteNonQuery()
                sqlConn.Close()
                _fenrobexGeneral.LogEntryAdd(vbTab & "Updating statistics complete.")
            End If

            DBUpdateStatistics = True

        Catch ex As Exception
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("An error occurred during the statistics update.", ex)

        Finally

            If sqlConn IsNot Nothing Then sqlConn.Dispose()
            If sqlConn IsNot Nothing Then sqlConn = Nothing

            If sqlComm IsNot Nothing Then sqlComm = Nothing

        End Try

    End Function

    Private Sub DBStatsUpdateMessageEventHandler(ByVal sender As Object, ByVal e As Data.SqlClient.SqlInfoMessageEventArgs)

        Try

            ' Write out the text, 
            File.AppendAllText(DBStatsUpdateLogFilename, "[" & Format(Now, "yyyy-MM-dd HH:mm:ss") & "]" & vbTab & e.Message & vbNewLine)

        Catch ex As Exception

            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("An error occurred during the database integrity check.", ex)

        End Try

    End Sub

    ''' <summary>
    ''' Purges SQL Server Agent job history and backup history in msdb when the tb5 DBCleanup
    ''' setting allows it. A missing setting counts as Yes; after that, only the exact text Yes
    ''' enables it. Backup history from before the start of today is deleted, which limits what
    ''' GetLastBackupDuration can later find. Returns True when run or turned off, and False with a
    ''' shown error otherwise.
    ''' </summary>
    Public Function DBCleanUpHistory(ByVal DBName As String) As Boolean


        '--------------------------------------------------------------------------------------
        ' Procedure : DBCleanUpHistory
        ' Purpose   : Delete all but the last x number of days of job and backup history
        '             2 days each for .trn logs
        '             14 days for all other
        '--------------------------------------------------------------------------------------

        Dim sqlConn As New SqlConnection(_fenrobexSQL.fenrobexSQLODBC(DBName))
        Dim sqlComm As New SqlCommand

        DBCleanUpHistory = False

        Try

            Dim strSQL As String

            Dim bolOK As Boolean

            If IniSettingRead("tb5", "DBCleanup", "cs5.ini") = "" Then
                'The setting was not in place, add it it
                IniSettingWrite("tb5", "DBCleanup", "Yes", "cs5.ini")
                _fenrobexGeneral.LogEntryAdd(vbTab & "Added database cleanup setting.")
                bolOK = True
            Else
                ' Setting is in place, check if the function is supposed to be run
                If IniSettingRead("tb5", "DBCleanup", "cs5.ini") = "Yes" Then
                    bolOK = True
                Else
                    bolOK = False
                End If
            End If

            ' Make sure the function is supposed to be run
            If bolOK Then

                _fenrobexGeneral.LogEntryAdd(vbTab & "Cleaning up old history.")

                'Sql statement to run
                strSQL = "dbo.sp_purge_jobhistory"

                'Set up the commands
                sqlComm.CommandText = strSQL
                sqlComm.CommandType = CommandType.StoredProcedure
                sqlComm.Connection = sqlConn
                sqlComm.CommandTimeout = fenrobexNzInt(gCommandTimeout, 10 * 60)

                'Run the cleanups
                sqlConn.Open()
                ' Both procedures live in msdb, while the connection opens on the database chosen
                ' by DBName. The database is therefore switched after each Open, because a
                ' reopened connection starts again in the connection string's database.
                sqlConn.ChangeDatabase("msdb")
                ' sp_purge_jobhistory with no job or date arguments removes the history of all
                ' jobs.
                sqlComm.ExecuteNonQuery()
                sqlConn.Close()

                'Sql statement to run
                strSQL = "dbo.sp_delete_backuphistory"

                'Set up the commands
                sqlComm.CommandText = strSQL
                sqlComm.CommandType = CommandType.StoredProcedure
                ' oldest_date is midnight of today, and sp_delete_backuphistory removes backup and
                ' restore history recorded before that point.
                sqlComm.Parameters.Add("oldest_date", SqlDbType.DateTime)
                sqlComm.Parameters("oldest_date").Value = Date.Today

                sqlComm.Connection = sqlConn
                sqlComm.CommandTimeout = fenrobexNzInt(gCommandTimeout, 10 * 60)

                'Run the cleanups
                sqlConn.Open()
                ' The Close after the first procedure reset the database context, so msdb is
                ' selected again.
                sqlConn.ChangeDatabase("msdb")
                sqlComm.ExecuteNonQuery()

                _fenrobexGeneral.LogEntryAdd(vbTab & "History cleanup complete.")

            End If

            DBCleanUpHistory = True
        Catch ex As Exception
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("An error occurred during the history cleanup.", ex)

        Finally

            If sqlConn IsNot Nothing Then sqlConn.Dispose()
            If sqlConn IsNot Nothing Then sqlConn = Nothing

            If sqlComm IsNot Nothing Then sqlComm = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Packs the integrity-check and statistics message logs from this run into a plain zip in the
    ''' program folder and returns its path. The zip has no password and no split. Each log is moved
    ''' into the archive, and any copy still on disk is deleted afterwards. Returns an empty string
    ''' when neither log exists, the regnum is blank, or an error occurs. EncDBChecks takes a path
    ''' of this form as its input.
    ''' </summary>
    Public Function ZipDBChecks(ByVal sTimeStamp As String) As String

        '--------------------------------------------------------------------------------------
        ' Procedure : ZipDBChecks
        ' Purpose   : Zip the DBCheck logs
        '--------------------------------------------------------------------------------------

        Dim sZipFilename As String
        Dim sRegNum As String
        Dim oArchive As Zip.ZipArchive = Nothing
        Dim oFile As Xceed.FileSystem.DiskFile = Nothing
        Dim oDBCheckFile As Xceed.FileSystem.DiskFile = Nothing

        ' Set the licence key
        Zip.Licenser.LicenseKey = "<XCEED-ZIP-LICENSE-KEY>"

        ' The two log paths are Nothing unless the matching routine ran in this session.
        ' File.Exists returns False for Nothing, so a routine that did not run simply contributes
        ' no file.
        Try

            ' Default the return
            ZipDBChecks = ""

            'Make sure a log file exists
            If File.Exists(DBCheckLogFilename) Or File.Exists(DBStatsUpdateLogFilename) Then


                ' Get the regnum for the file name
                sRegNum = IniSettingRead("v5", "CSRegNum", "cs5.ini")
                If Not String.IsNullOrWhiteSpace(sRegNum) Then

                    Dim sClinicName As String = GetClinicName()

                    ' Get the full path of the zip archive
                    sZipFilename = My.Application.Info.DirectoryPath & "\" & sClinicName & ".DBChecks." & sRegNum & "." & Format(Now, "yyyyMMdd.HHmmss") & ".zip"

                    ' Initialize the archive
                    oFile = New Xceed.FileSystem.DiskFile(sZipFilename)
                    ' The zip is named clinic.DBChecks.regnum.<yyyyMMdd.HHmmss>.zip in the program
                    ' folder. It is created first so ZipArchive has a file to open.
                    If Not oFile.Exists Then
                        oFile.Create()
                    End If
                    oArchive = New Xceed.Zip.ZipArchive(oFile)
                    oArchive.DefaultCompressionMethod = Xceed.Compression.CompressionMethod.Deflated
                    oArchive.DefaultCompressionLevel = Xceed.Compression.CompressionLevel.Normal

                    'no password on these logs
                    ' nope no splits.  Plain old zips.

                    oArchive.BeginUpdate()

                    ' MoveTo places the log inside the archive and removes the original; True lets
                    ' it replace an entry of the same name. oDBCheckFile is reused for the second
                    ' log.
                    If File.Exists(DBCheckLogFilename) Then

                        'DB Checks
                        oDBCheckFile = New Xceed.FileSystem.DiskFile(DBCheckLogFilename)
                        'Add the file to the archive
                        oDBCheckFile.MoveTo(oArchive, True)
                    End If
                    If File.Exists(DBStatsUpdateLogFilename) Then
                        'Statistics update
                        oDBCheckFile = New Xceed.FileSystem.DiskFile(DBStatsUpdateLogFilename)
                        'Add the file to the archive
                        oDBCheckFile.MoveTo(oArchive, True)
                    End If

                    ' The archive is written when EndUpdate commits the batch begun above.
                    oArchive.EndUpdate()

                    ' Any log still on disk after the moves is deleted, so the next run's logs
                    ' start fresh.
                    If File.Exists(DBCheckLogFilename) Then File.Delete(DBCheckLogFilename)
                    If File.Exists(DBStatsUpdateLogFilename) Then File.Delete(DBStatsUpdateLogFilename)

                    ' Make sure the file exists
                    If File.Exists(sZipFilename) Then

                        ' This is the return value
                        ZipDBChecks = sZipFilename & ""

                        ' Progress
                        _fenrobexGeneral.LogEntryAdd(vbTab & "Created DB Check zip file. [" & sZipFilename & "]")

                    Else
                        _fenrobexGeneral.LogEntryAdd(vbTab & "Unable to find the DBCheck zip file" & vbCrLf & vbTab & "[" & sZipFilename & "]")
                        ZipDBChecks = ""
                    End If

                Else
                    _fenrobexGeneral.LogEntryAdd(vbTab & "CSRegNum is missing in the config file.")
                End If

            End If

        Catch ex As System.Reflection.TargetInvocationException
            'User cancelled action of this function
            _fenrobexGeneral.LogEntryAdd(vbTab & "User cancelled the operation.")
            ZipDBChecks = ""
        Catch ex As System.Exception
            ' Display the error
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd(vbTab & "Zipping error occurred.", ex)
            ZipDBChecks = ""
        Finally
            If oFile IsNot Nothing Then
                oFile = Nothing
            End If
            If oDBCheckFile IsNot Nothing Then
                oDBCheckFile = Nothing
            End If
            If oArchive IsNot Nothing Then
                oArchive = Nothing
            End If
            _fenrobexGeneral.LogEntryAdd(vbTab & StrDup(80, "-"))
        End Try

    End Function

    ''' <summary>
    ''' Encrypts the DBChecks zip with the same scheme as EncDataFile, writes it to the zip path
    ''' plus .chk, and deletes the zip afterwards. Returns the .chk path. Returns an empty string
    ''' when the zip is missing, the regnum is blank or zero, or encryption fails.
    ''' </summary>
    Public Function EncDBChecks(ByVal sZipPathFileName As String) As String

        '--------------------------------------------------------------------------------------
        ' Procedure : EncDBChecks
        ' Purpose   : Encrypt the DBChecks zip file
        '--------------------------------------------------------------------------------------

        Dim sKey As String
        Dim sCSRegNum As String
        Dim bFile(4096) As Byte
        Dim NumBytesEncrypted As Long = 0
        Dim FileLength As Long
        Dim NumBytesRead As Integer
        Dim csEncrypted As CryptoStream = Nothing
        Dim hashBytes(15) As Byte
        Dim fsDataFile As FileStream = Nothing
        Dim fsEncDataFile As FileStream = Nothing

        ' Default the return values
        EncDBChecks = ""

        Try

            _fenrobexGeneral.LogEntryAdd(vbTab & "Starting DB Check file encrypt.")

            ' Make sure the zipped file is there
            If File.Exists(sZipPathFileName) Then

                'Get data for encryption key
                sCSRegNum = IniSettingRead("v5", "CSRegNum", "cs5.ini")

                ' Same regnum rule as EncDataFile: it must come back from fenrobexNzLng above
                ' zero.
                If fenrobexNzLng(sCSRegNum, 0) > 0 Then

                    Try
                        ' Open the data file
                        fsDataFile = File.Open(sZipPathFileName, FileMode.Open)
                        ' Create an encrypted file stream
                        fsEncDataFile = New FileStream(sZipPathFileName & ".chk", FileMode.OpenOrCreate, FileAccess.Write)
                        ' Make sure the encrypted file is empty
                        fsEncDataFile.SetLength(0)

                        ' Setup the encryption
                        Using encAlg As New RijndaelManaged

                            encAlg.Padding = PaddingMode.ISO10126
                            encAlg.Mode = CipherMode.ECB

                            ' The key suffix is .edc while the output ends in .chk, so decryption
                            ' must use .edc. Example: regnum 1234 and file
                            ' Clinic.DBChecks.1234.S.zip give
                            ' 1234seed||Clinic.DBChecks.1234.S.zip.edc. This text is hashed with
                            ' SHA-256 and cut to 16 bytes, as in EncDataFile.
                            sKey = Trim(sCSRegNum) & "seed" & "||" & Path.GetFileName(sZipPathFileName) & ".edc"

                            Using sha256Hash As SHA256 = SHA256.Create()

                                ' Convert the input string to a byte array and compute the hash. 
                                sha256Hash.ComputeHash(Encoding.Default.GetBytes(sKey))

                                Array.Copy(sha256Hash.Hash, 0, hashBytes, 0, 16)
                            End Using

                            ' Selects the key
                            encAlg.Key = hashBytes

                            ' Sets the IV
                            encAlg.IV = New Byte(CInt(encAlg.BlockSize / 8 - 1)) {}

                            ' Set up the encrypted stream
                            csEncrypted = New CryptoStream(fsEncDataFile, encAlg.CreateEncryptor, CryptoStreamMode.Write)

                        End Using

                        'Get the length of the /b zipped file
                        FileLength = fsDataFile.Length
                        NumBytesEncrypted = 0

                        'Encrypt the zipped file 4096 bytes at a time
                        Do While NumBytesEncrypted < FileLength

                            ' Read data stream 
                            NumBytesRead = fsDataFile.Read(bFile, 0, 4096)

                            ' Encrypt data stream 
                            csEncrypted.Write(bFile, 0, NumBytesRead)

                            ' Increment stream position 
                            NumBytesEncrypted += NumBytesRead

                        Loop

                        'Tell the encrypter that it is the end of the file
                        csEncrypted.FlushFinalBlock()

                    Finally
                        ' Close the file streams
                        If csEncrypted IsNot Nothing Then
                            csEncrypted.Close()
                        Else
                            If fsEncDataFile IsNot Nothing Then
                                fsEncDataFile.Close()
                            End If
                        End If
                        If fsDataFile IsNot Nothing Then fsDataFile.Close()
                    End Try

                    File.Delete(sZipPathFileName)

                    ' The zip is deleted only after the Finally has closed both streams. An
                    ' exception during encryption skips the delete and the return.
                    EncDBChecks = sZipPathFileName & ".chk"

                    ' Done
                    _fenrobexGeneral.LogEntryAdd(vbTab & "Encrypting DBCheck files complete.")
                Else
                    _fenrobexGeneral.fenrobexMsgBox("The regnum was not found in the config file.", vbExclamation, "")
                    _fenrobexGeneral.LogEntryAdd(vbTab & "The regnum was not found in the config file.")
                End If
            Else
                _fenrobexGeneral.fenrobexMsgBox("The zip file [" & sZipPathFileName & "] could not be found.", vbExclamation, "")
                _fenrobexGeneral.LogEntryAdd(vbTab & "The zip file [" & sZipPathFileName & "] could not be found.")
            End If

        Catch ex As System.Exception
            ' Display the error
            EncDBChecks = ""
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("FAILED - the DB Checks file has zipped but NOT encrypted", ex)
        Finally
            _fenrobexGeneral.LogEntryAdd(vbTab & StrDup(80, "-"))
        End Try

    End Function

    ''' <summary>
    ''' Uploads one file with the same connection sequence as SendDataFileFTP, but without a
    ''' progress handler or duration logging. A missing local file returns True, so having no check
    ''' logs does not count as a failure. Exceptions give False, with the same catch order as
    ''' SendDataFileFTP.
    ''' </summary>
    Public Function SendDBChecksFileFTP(ByVal sFile As String) As Boolean

        Dim ftp As FtpClient = Nothing
        Xceed.Ftp.Licenser.LicenseKey = "<XCEED-FTP-LICENSE-KEY>"

        Try

            'Make sure the file exists before starting up
            If File.Exists(sFile) Then

                ftp = New FtpClient

                SendDBChecksFileFTP = False
                _fenrobexGeneral.LogEntryAdd(vbTab & "Starting DBCheck file send.")

                ftp.SynchronizingObject = frmToolbox

                Dim dtFTPTimeStart As DateTime = Now()


                Dim oCertificate As Xceed.Ftp.Certificate = Nothing

                Dim varFTP As New clsFTP
                Dim varFTPValues As New clsFTP.Vars

                varFTPValues = varFTP.SetVars()
                'Connect to the ftp site
                ftp.Connect(varFTPValues.ftpHostName, CInt(varFTPValues.ftpPort))
                If Not IsNothing(varFTPValues.ftpCertificate) Then oCertificate = varFTPValues.ftpCertificate
                'Changed to conform to FTP regulation that disallows SSL2/TLS1.0 and specific earlier SSL3.0 certs
                If varFTPValues.ftpAuthenticationMethod <> FtpCSFTPAuthType.auNone Then
                    ftp.Authenticate(CType(varFTPValues.ftpAuthenticationMethod, AuthenticationMethod), varFTPValues.ftpVerificationFlags, oCertificate, varFTPValues.ftpDataChannelProtection)
                End If
                ftp.Login(varFTPValues.ftpUserName, varFTPValues.ftpPwd)
                'User the users IP as opposed to the servers IP (required for 2 x NAT's)
                ftp.UseRemoteAddress = varFTPValues.ftpUseRemoteAddress
                'pasv file tranfers
                ftp.PassiveTransfer = varFTPValues.ftpPassiveTransfer
                'File transfer is binary
                ftp.RepresentationType = CType(varFTPValues.ftpRepresentationType, RepresentationType)
                ftp.SendTypeCommand = varFTPValues.ftpSendTypeCommand


                If varFTPValues.ftpDirPrefix <> "" Then
                    ' The prefix is joined to the name without a separator, so it must end with
                    ' one. Example: prefix /checks/ and local file Clinic.DBChecks.1234.S.zip.chk
                    ' are sent as /checks/Clinic.DBChecks.1234.S.zip.chk.
                    ftp.SendFile(sFile, varFTPValues.ftpDirPrefix & Path.GetFileName(sFile))
                Else
                    ftp.SendFile(sFile)
                End If


                ' True only when the client is still connected after the send.
                If ftp.State = FtpClientState.Connected Then
                    ftp.Disconnect()
                    _fenrobexGeneral.LogEntryAdd(vbTab & "File send complete.")
                    SendDBChecksFileFTP = True
                End If

            Else
                'Say "yes" for no file
                SendDBChecksFileFTP = True
            End If

        Catch ex As Xceed.Ftp.FtpInternalException
            _fenrobexError.fenrobexErr(0, ex.ToString, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("FTP internal error: ", ex)
            SendDBChecksFileFTP = False
        Catch ex As Xceed.Ftp.FtpInvalidStateException
            _fenrobexError.fenrobexErr(0, ex.ToString, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("FTP internal error: ", ex)
            SendDBChecksFileFTP = False
        Catch ex As Xceed.Ftp.FtpReplyException
            _fenrobexError.fenrobexErr(0, ex.ToString, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("FTP reply error: " & ex.Reply.ToString(), ex)
            SendDBChecksFileFTP = False
        Catch ex As Xceed.Ftp.FtpTimeoutException
            _fenrobexError.fenrobexErr(0, ex.ToString, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("FTP timed out: ", ex)
            SendDBChecksFileFTP = False
        Catch ex As Xceed.Ftp.FtpException
            _fenrobexError.fenrobexErr(0, ex.ToString, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("FTP error: ", ex)
            SendDBChecksFileFTP = False
        Catch ex As System.Exception
            ' Display the error
            _fenrobexError.fenrobexErr(0, ex.Message, vbCritical, "", "")
            _fenrobexGeneral.LogEntryAdd("Error: ", ex)
            SendDBChecksFileFTP = False
        Finally
            If ftp IsNot Nothing Then

                If ftp.State = FtpClientState.Connected Then
                    ftp.Disconnect()
                End If

                ftp = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Fills the toolbox list with one line per user whose LogonStatus is not null, formatted as
    ''' status | logon name | machine, after clearing it. LoggedInEmailNotify reads this list, so
    ''' this method must run first for that email to show current users. There is no Try here, so
    ''' database errors reach the caller.
    ''' </summary>
    Public Sub GetLoggedIn()

        ' Clear the box
        frmToolbox.lstLoggedIn.Items.Clear()

        'User logged in = means that they are logged in via the software,
        'This will get vaper lock and cancel these tasks

        ' Create what we would like to display
        Dim sSQL As String   'Full SQL Statement
        Dim sText As String  'Text to be displayed to the user

        ' Create the sql connection
        Using sql As New SqlConnection(_fenrobexSQL.fenrobexSQLODBC(""))
            Using sqlCmd As SqlCommand = sql.CreateCommand()
                sql.Open()

                ' Create the sql statement
                sSQL = "SELECT tblCust_User.UserId, tblCust_User.LogonStatus, tblCust_User.LogonName, tblCust_User.LoggedInAtDT, tblCust_User.LoggedInOn "
                sSQL = sSQL & "FROM tblCust_User "
                sSQL = sSQL & "WHERE ((tblCust_User.LogonStatus Is Not NULL)) "
                sqlCmd.CommandText = sSQL

                ' Get the information
                Using dr As SqlDataReader = sqlCmd.ExecuteReader()

                    If dr.HasRows Then

                        ' Null columns appear as empty text, because DBNull formats as an empty
                        ' string.
                        While dr.Read()

                            'logon status | name | logged in on
                            sText = String.Format("{0} | {1} | {2}", dr("LogonStatus"), dr("LogonName"), dr("LoggedInOn"))

                            'Add the data to the list/combo box
                            frmToolbox.lstLoggedIn.Items.Add(sText)

                        End While

                    End If

                End Using

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Emails the list of logged-in users. The addresses, subject and body text come from
    ''' BackupConfig.Instance for the cs5 connection, and the sender from application settings. The
    ''' current lstLoggedIn lines are appended to the body. Returns True once EmailSend returns, and
    ''' False on any exception.
    ''' </summary>
    Public Function LoggedInEmailNotify() As Boolean

        Dim sLogFileName As String = ""
        Dim BackupIssuesEmailAddrFrom As String = ""
        Dim LoggedInEmailAddrTo As String = ""
        Dim LoggedInEmailAddrCC As String = ""
        Dim LoggedInEmailAddrBCC As String = ""
        Dim LoggedInEmailSubject As String = ""
        Dim LoggedInEmailBody As String = ""
        Dim sLoggedInUsers As String = ""
        Dim dCounter As Integer = 0

        Try

            ' Get email meta data
            BackupIssuesEmailAddrFrom = My.Settings("BackupIssuesEmailAddrFrom")
            LoggedInEmailAddrTo = BackupConfig.Instance(_fenrobexSQL.fenrobexSQLODBC("cs5")).LoggedInEmailAddrTo.ToString()
            LoggedInEmailAddrCC = BackupConfig.Instance(_fenrobexSQL.fenrobexSQLODBC("cs5")).LoggedInEmailAddrCC.ToString()
            LoggedInEmailAddrBCC = BackupConfig.Instance(_fenrobexSQL.fenrobexSQLODBC("cs5")).LoggedInEmailAddrBCC.ToString()
            LoggedInEmailSubject = BackupConfig.Instance(_fenrobexSQL.fenrobexSQLODBC("cs5")).LoggedInEmailSubject.ToString()
            LoggedInEmailBody = BackupConfig.Instance(_fenrobexSQL.fenrobexSQLODBC("cs5")).LoggedInEmailBody.ToString()

            ' Adds one line per list entry, in list order. An empty list adds nothing beyond the
            ' blank line placed before it.
            For dCounter = 0 To frmToolbox.lstLoggedIn.Items.Count - 1

                sLoggedInUsers = sLoggedInUsers & frmToolbox.lstLoggedIn.Items.Item(dCounter).ToString & vbNewLine

            Next

            LoggedInEmailBody = LoggedInEmailBody & vbNewLine & sLoggedInUsers

            ' Send the email
            EmailSend(LoggedInEmailAddrTo, LoggedInEmailSubject, LoggedInEmailBody, BackupIssuesEmailAddrFrom, LoggedInEmailAddrCC, LoggedInEmailAddrBCC, "")

            Return True

        Catch ex As Exception
            _fenrobexGeneral.LogEntryAdd("An error occurred reading file " & sLogFileName, ex)
            Return False
        End Try
    End Function

    Public Function BackupFailureEmailNotify(ByVal sLogFileName As String) As Boolean

        '--------------------------------------------------------------------------------------
        ' Procedure : BackupFailureEmailNotify
        ' Purpose   : 8/1 EOM Backup failed due to logged on users.
        '--------------------------------------------------------------------------------------

        ' email variables
        Dim sTextLine As String = ""
        Dim UserCheckBackupFilePath As String = ""
        Dim lineCounter As Integer
        Dim sCSRegEmail As String
        Dim BackupIssuesEmailAddrFrom As String = ""
        Dim strSubject, strBody, strTo As String
        strTo = ""
        strSubject = ""
        strBody = ""

        Try

            'get the registered email address
            sCSRegEmail = IniSettingRead("v5", "CSRegEmail", "cs5.ini")

            'Get the name and path of the report file
            UserCheckBackupFilePath = My.Application.Info.DirectoryPath & "\SyneTecError.txt"

            ' Make sure the report file exists
            If File.Exists(UserCheckBackupFilePath) Then

                ' Open the report file in read mode
                lineCounter = 1
                Dim sr As StreamReader = New StreamReader(UserCheckBackupFilePath)
                ' Peek returns -1 at end of file. A blank first or second line leaves the address
                ' or the subject empty. Lines from the third onward are all kept, each preceded by
                ' a new line, so the body starts with a line break and blank report lines are
                ' preserved.
                While sr.Peek() <> -1
                    sTextLine = sr.ReadLine()

                    If lineCounter = 1 And sTextLine & "" <> "" Then
                        'Get the email TO address 
                        strTo = sTextLine
                    End If

                    If lineCounter = 2 And sTextLine & "" <> "" Then
                        'Get the email subject
                        strSubject = sTextLine
                    End If
                    If lineCounter >= 3 Then
                        ' get the email body 
                        If sTextLine & "" <> "" Then
                            strBody = strBody & vbNewLine & sTextLine
                        Else
                            strBody = strBody & vbNewLine
                        End If
                    End If
                    lineCounter = lineCounter + 1
                End While
                ' The reader is closed before sending, so the report file is not held open during
                ' EmailSend.
                sr.Close()

                ' Get email meta data
                BackupIssuesEmailAddrFrom = My.Settings("BackupIssuesEmailAddrFrom")

                ' Send email
                EmailSend(sCSRegEmail, strSubject, strBody, BackupIssuesEmailAddrFrom, strTo, "", sLogFileName)

            Else
                _fenrobexGeneral.LogEntryAdd("SyneTecUserCheck.txt file is missing")
            End If

            ' True is also returned when the report was missing, so only an exception gives False.
            Return True


        Catch ex As Exception
            Return False
        End Try

    End Function

End Module
