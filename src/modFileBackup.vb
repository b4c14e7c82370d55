Imports System.Data.SqlClient
Imports System.IO
Imports Xceed.FileSystem
Imports Xceed.Ftp
Imports Xceed.Zip

Module modFileBackup

    ''' <summary>
    ''' Builds a user-facing sentence from the first row of tblBackupDates. The sentence shows a
    ''' formatted date, or "Never" when the stored date is the 1/1/1900 placeholder, or "(unknown)"
    ''' when the column is NULL. An empty table gives a separate sentence. Any failure, including a
    ''' connection error, returns a fixed not-available message after the exception is reported and
    ''' logged.
    ''' </summary>
    Function GetLastFileBackupInfo() As String

        Dim sSQL As String
        Dim sInfo As String

        Try

            Using cn As New SqlConnection(fenrobexSQLODBC(""))
                cn.Open()
                Using cmSQL As SqlCommand = cn.CreateCommand

                    sSQL = "SELECT tblBackupDates.LastBackupDT "
                    sSQL += "FROM tblBackupDates "

                    cmSQL.CommandText = sSQL

                    Using drSQL As SqlDataReader = cmSQL.ExecuteReader

                        ' Only the first row is read, because the table is treated as holding a
                        ' single row of backup dates.
                        If drSQL.HasRows Then
                            drSQL.Read()

                            sInfo = "Your files were last backed up locally on: "

                            If drSQL("LastBackupDT") IsNot DBNull.Value Then
                                If drSQL("LastBackupDT") = "1/1/1900" Then
                                    sInfo += "Never"
                                Else
                                    sInfo += Format(drSQL("LastBackupDT"), "MMM dd, yyyy 'at' HH:mm tt")
                                End If
                            Else
                                sInfo += " (unknown)"
                            End If

                        Else
                            sInfo = "You have not previously backed up your files."
                        End If

                    End Using

                End Using
            End Using
            Return sInfo

        Catch ex As Exception
            ' Assigning the function name sets the return value, and execution then falls through
            ' to End Function after logging, so callers get this text instead of an exception.
            GetLastFileBackupInfo = "Last local file backup information is not available."
            fenrobexErr(Err.Number, ex.ToString, vbCritical, "", "")
            LogEntryAdd("Error looking up the last local file backup information", ex)
        End Try

    End Function


    '********************************************************************************

    Private Function GetFileBackupStartDate(ByVal bOnline As Boolean) As Date

        ' Returns the earliest file date this run includes. dtBackupMinDate means every file is
        ' taken (a full backup), and the previous backup date means only files changed since then.
        ' A forced-full flag in tblSystem overrides the schedule. For "day", every run is full.
        ' For "week", "mo", "bimo" and "qtr", the run becomes full once the days since the last
        ' full backup reach that BackupInterval value; otherwise it stays incremental. Any other
        ' code keeps the incremental date.
        Dim dtPreviousBackupDate As Date
        Dim dtPreviousFullBackupDate As Date

        Dim sIntervalTypeCode As String

        ' This is preset so that an exception thrown before the previous backup date is assigned
        ' still yields a full backup date.
        GetFileBackupStartDate = dtBackupMinDate

        Try

            LogEntryAdd(vbTab & "Calculating the file backup start date.")

            If GetForceBackup() Then
                LogEntryAdd("User requested a forced full backup.")
                GetFileBackupStartDate = dtBackupMinDate
                Exit Function
            End If

            dtPreviousFullBackupDate = GetPreviousFullBackupDate()
            dtPreviousBackupDate = GetPreviousBackupDate()

            ' The helper returns mixed-case codes such as "Week" or "Mo", so the code is lowered
            ' to match the Case labels below.
            sIntervalTypeCode = GetFileIntervalTypeCode(bOnline).ToLower

            GetFileBackupStartDate = dtPreviousBackupDate

            Select Case sIntervalTypeCode
                Case "day"
                    GetFileBackupStartDate = dtBackupMinDate
                Case "week"
                    ' DateDiff counts day boundaries from the last full backup to now. For
                    ' example, a full backup taken 10 days ago gives 10, which switches to a full
                    ' run whenever 10 is at least the Weekly value.
                    If DateDiff(DateInterval.Day, dtPreviousFullBackupDate, Now) >= BackupInterval.Weekly Then
                        'Back everything up once the last full backup is a week old.
                        GetFileBackupStartDate = dtBackupMinDate
                    End If
                Case "mo"
                    If DateDiff(DateInterval.Day, dtPreviousFullBackupDate, Now) >= BackupInterval.Monthly Then
                        GetFileBackupStartDate = dtBackupMinDate
                    End If
                Case "bimo"
                    If DateDiff(DateInterval.Day, dtPreviousFullBackupDate, Now) >= BackupInterval.BiMonthly Then
                        GetFileBackupStartDate = dtBackupMinDate
                    End If
                Case "qtr"
                    If DateDiff(DateInterval.Day, dtPreviousFullBackupDate, Now) >= BackupInterval.Quarterly Then
                        GetFileBackupStartDate = dtBackupMinDate
                    End If
            End Select


        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbCritical, "", "")
            LogEntryAdd("Error finding the date to start the file backup from: ", ex)

        Finally

            ' Finally runs on every exit path, including the early Exit Function for a forced
            ' backup, so the chosen date is always logged.
            LogEntryAdd(vbTab & "File Backup start date is " & Format$(GetFileBackupStartDate, "MMM dd, yyyy"))

        End Try

    End Function


    '********************************************************************************

    Private Function GetFileBackupIntervalExt(ByVal bOnline As Boolean) As String

        ' Chooses the interval code for this run, records it on the current tblBackupLog row, and
        ' returns the file extension stored for that code in tblTypeBackupInterval. When today is
        ' later than the last backup date, the code defaults to "Day". It is raised to the
        ' configured code when the last full backup is older than the configured interval, or when
        ' the days since the last backup are a whole multiple of that interval. When a backup
        ' already ran today, the lowered configured code is used unchanged and nothing is recorded
        ' in the log. An exception returns an empty extension.
        Dim sIntervalTypeCode As String
        Dim enBackupInterval As BackupInterval

        'Default extension for backup files.
        GetFileBackupIntervalExt = ""

        sIntervalTypeCode = GetFileIntervalTypeCode(bOnline).ToLower

        'Use a null string for the extension by default, in case it is not a scheduled day to back up.
        Dim sExt As String = ""

        Try

            LogEntryAdd(vbTab & "Determining the file backup interval type.")

            'Set the backup interval type.
            Select Case sIntervalTypeCode
                Case "day"
                    enBackupInterval = BackupInterval.Daily
                Case "week"
                    enBackupInterval = BackupInterval.Weekly
                Case "mo"
                    enBackupInterval = BackupInterval.Monthly
                Case "bimo"
                    enBackupInterval = BackupInterval.BiMonthly
                Case "qtr"
                    enBackupInterval = BackupInterval.Quarterly
                ' Unrecognised codes are treated as daily for the age comparisons below.
                Case Else
                    enBackupInterval = BackupInterval.Daily
            End Select

            'Do not use date time information for the comparison.
            'Get the previous backup date.
            Dim dtPreviousBackupDate As Date = GetPreviousBackupDate()
            'Get the previous full backup date.
            Dim dtPreviousFullBackupDate As Date = GetPreviousFullBackupDate()

            ' DateValue drops the time of day, so a backup made late yesterday still counts as
            ' exactly one day ago when compared with Date.Today.
            dtPreviousBackupDate = DateValue(dtPreviousBackupDate)
            dtPreviousFullBackupDate = DateValue(dtPreviousFullBackupDate)

            Dim dtCurrent As Date = Date.Today

            ' Equal dates mean a backup already ran today. In that case the block is skipped and
            ' sIntervalTypeCode keeps the lowered configured code from above.
            If dtCurrent > dtPreviousBackupDate Then

                sIntervalTypeCode = "Day"

                ' These are whole days since the last backup of any kind. For example, a last
                ' backup on the 3rd with today being the 17th gives 14.
                Dim lDiff As Long = DateDiff(DateInterval.Day, dtPreviousBackupDate, dtCurrent)

                'If the last full backup is older than the interval, back up everything.
                If DateDiff(DateInterval.Day, dtPreviousFullBackupDate, dtCurrent) > enBackupInterval Then
                    ' The configured code is recorded in its original case, as returned by
                    ' GetFileIntervalTypeCode.
                    sIntervalTypeCode = GetFileIntervalTypeCode(bOnline)
                Else
                    'If we are in the fourth quarter interval, back up this quarter's files.
                    If lDiff Mod BackupInterval.Quarterly = 0 AndAlso enBackupInterval = BackupInterval.Quarterly Then
                        ' This is reached only when lDiff is a whole multiple of the Quarterly
                        ' value and the configuration is quarterly. The three checks below follow
                        ' the same pattern, and because each also requires its own configured
                        ' interval, at most one of the four can change the code.
                        sIntervalTypeCode = "Qtr"
                    End If
                    'If we are in the second or fourth bi-monthly interval, back up this bi-month's files.
                    If lDiff Mod BackupInterval.BiMonthly = 0 AndAlso enBackupInterval = BackupInterval.BiMonthly Then
                        sIntervalTypeCode = "BiMo"
                    End If
                    'If we are in the last day of the month, back up this month's files.
                    If lDiff Mod BackupInterval.Monthly = 0 AndAlso enBackupInterval = BackupInterval.Monthly Then
                        sIntervalTypeCode = "Mo"
                    End If
                    'If we are in the last day of the week, back up this week's files.
                    If lDiff Mod BackupInterval.Weekly = 0 AndAlso enBackupInterval = BackupInterval.Weekly Then
                        sIntervalTypeCode = "Week"
                    End If
                End If

                ' The interval type is stored per run in tblBackupLog, and FileBackupRemove later
                ' groups archive files by this value when applying each type's retention count.
                LogBackupUpdate(gBackupLogId, "FileZipIntervalType", sIntervalTypeCode)

            End If

            Using cn As New SqlConnection(fenrobexSQLODBC(""))
                cn.Open()
                Using cmSQL As SqlCommand = cn.CreateCommand
                    cmSQL.CommandText = "SELECT tblTypeBackupInterval.BackupFileExt FROM tblTypeBackupInterval WHERE ((tblTypeBackupInterval.BackupIntervalTypeCode = @BackupIntervalTypeCode))"
                    ' VarChar(4) fits the longest codes set above, such as "BiMo" and "Week".
                    cmSQL.Parameters.Add("@BackupIntervalTypeCode", SqlDbType.VarChar, 4).Value = sIntervalTypeCode
                    ' When no row matches, ExecuteScalar returns Nothing, which Convert.ToString
                    ' turns into an empty extension.
                    sExt = Convert.ToString(cmSQL.ExecuteScalar)

                End Using
            End Using

            Return sExt

        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbCritical, "", "")
            LogEntryAdd(vbTab & "Error determining the file backup interval type.", ex)
        Finally
            ' This is logged on every path. After an exception, it shows the code reached so far,
            ' while the function returns its empty default.
            LogEntryAdd(vbTab & "File backup interval type [" & sIntervalTypeCode & "]")
        End Try

    End Function


    '********************************************************************************

    Private Function GetPreviousBackupDate() As Date

        ' Reads LastBackupDT from tblBackupDates, falling back to dtBackupMinDate. An empty table
        ' makes ExecuteScalar return Nothing, which Convert.ToDateTime turns into the minimum Date
        ' (midnight on 1/1/0001); the check below maps that to dtBackupMinDate. A NULL column
        ' value cannot be converted, so it takes the exception path, which also returns
        ' dtBackupMinDate.
        Dim dtBackupDate As Date = dtBackupMinDate
        Dim sSQL As String

        Try

            sSQL = "SELECT tblBackupDates.LastBackupDT "
            sSQL += "FROM tblBackupDates "

            Using cn As New SqlConnection(fenrobexSQLODBC(""))
                Using cmSQL As SqlCommand = cn.CreateCommand

                    cn.Open()

                    cmSQL.CommandText = sSQL

                    dtBackupDate = Convert.ToDateTime(cmSQL.ExecuteScalar)
                    If dtBackupDate = #12:00:00 AM# Then
                        dtBackupDate = dtBackupMinDate
                    End If

                End Using
            End Using

        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbCritical, "", "")
            LogEntryAdd("Error looking up the previous backup date: ", ex)
        Finally
            ' The result is assigned in Finally, so the preset or converted value is returned
            ' whether or not the query failed.
            GetPreviousBackupDate = dtBackupDate
        End Try

    End Function


    '********************************************************************************

    Private Function GetPreviousFullBackupDate() As Date

        ' Uses the same lookup and fallbacks as GetPreviousBackupDate, but for LastFullBackupDT,
        ' the time of the last run that took every file. GetFileBackupStartDate and
        ' GetFileBackupIntervalExt measure the schedule's age from this date.
        Dim dtBackupDate As Date = dtBackupMinDate
        Dim sSQL As String

        Try

            sSQL = "SELECT tblBackupDates.LastFullBackupDT "
            sSQL += "FROM tblBackupDates "

            Using cn As New SqlConnection(fenrobexSQLODBC(""))
                Using cmSQL As SqlCommand = cn.CreateCommand

                    cn.Open()

                    cmSQL.CommandText = sSQL

                    dtBackupDate = Convert.ToDateTime(cmSQL.ExecuteScalar)
                    If dtBackupDate = #12:00:00 AM# Then
                        dtBackupDate = dtBackupMinDate
                    End If

                End Using
            End Using
        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbCritical, "", "")
            LogEntryAdd(vbTab & "Error looking up the previous full backup date: ", ex)
        Finally
            GetPreviousFullBackupDate = dtBackupDate
        End Try

    End Function


    '********************************************************************************

    '''<summary>Returns a string indicating the interval in which to back up files.</summary>
    Private Function GetFileIntervalTypeCode(ByVal bOnline As Boolean) As String

        Dim sSQL As String
        ' This value is returned only when the query throws; an empty result is handled separately
        ' below with a default that depends on bOnline.
        Dim sIntervalType As String = "week"

        Try

            ' Local and online runs keep separate interval settings in two columns of
            ' tblBackupConfig, aliased here to one name.
            If bOnline = False Then
                sSQL = "SELECT tblBackupConfig.FileLocalIntervalType AS FileIntervalType "
            Else
                sSQL = "SELECT tblBackupConfig.FileOnlineIntervalType AS FileIntervalType "
            End If
            sSQL += "FROM tblBackupConfig "

            Using cn As New SqlConnection(fenrobexSQLODBC(""))
                Using cmSQL As SqlCommand = cn.CreateCommand
                    cmSQL.CommandText = sSQL
                    cn.Open()

                    sIntervalType = Convert.ToString(cmSQL.ExecuteScalar)
                    ' Convert.ToString gives an empty string both for no row and for a NULL
                    ' column, so either case picks the default: monthly for online and weekly for
                    ' local.
                    If sIntervalType = "" Then
                        If bOnline Then
                            sIntervalType = "Mo"
                        Else
                            sIntervalType = "Week"
                        End If
                    End If


                End Using
            End Using


        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbCritical, "", "")
            LogEntryAdd(vbTab & "Error looking up the file backup interval type: ", ex)
        Finally
            GetFileIntervalTypeCode = sIntervalType
        End Try

    End Function


    '********************************************************************************

    '''<summary>Create the list of folders to zip up.</summary>
    Function GetBackupFolderList(bOnline As Boolean) As List(Of String)

        ' Returns every FolderPath in tblBackupFolders and logs each one; ZipDataFolders later
        ' appends these paths to the PathRoot system path. On failure, the list holds whatever
        ' rows were added before the exception, possibly none, and FileBackupLocal treats an empty
        ' list as nothing to back up.
        Dim sFolderList As New List(Of String)
        Dim drFolder As DataRow

        Try

            Using cn As New SqlConnection(fenrobexSQLODBC(""))
                cn.Open()
                Using slDataAdapter As New SqlDataAdapter("SELECT * FROM tblBackupFolders", cn)
                    Using dsFolders As DataSet = New DataSet("Folders")
                        ' FillSchema gives the table its source column definitions before the rows
                        ' are loaded.
                        slDataAdapter.FillSchema(dsFolders, SchemaType.Source, "tblBackupFolders")
                        slDataAdapter.Fill(dsFolders, "tblBackupFolders")

                        sFolderList.Clear()

                        LogEntryAdd(vbTab & "The following folders will be backed up:")
                        For Each drFolder In dsFolders.Tables("tblBackupFolders").Rows
                            sFolderList.Add(drFolder("FolderPath").ToString)
                            LogEntryAdd(vbTab & "\" & drFolder("FolderPath").ToString)
                        Next drFolder
                        LogEntryAdd("")

                    End Using
                End Using
            End Using


            Return sFolderList

        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbCritical, "", "")
            LogEntryAdd("Error retrieving the folders to back up: ", ex)
            Return sFolderList
        End Try

    End Function


    '********************************************************************************

    Function ZipDataFolders(ByVal FolderList As List(Of String), ByVal dtStartFileDate As Date, ByVal sZipPathFileName As String, ByVal eZipEvents As ZipEvents, ByVal bOnline As Boolean, sTimeStamp As String, lFileSplitSizeB As Long) As Boolean

        ' Builds one zip archive at sZipPathFileName. For each listed folder that exists under
        ' PathRoot, it adds the files whose dates fall between dtStartFileDate and dtMaxDate,
        ' leaving out thumbs.db. It then renames the archive to the .z01 extension that
        ' FileBackupLocal and SendFileFTP look for. Online runs split the archive into pieces of
        ' lFileSplitSizeB bytes. The function returns True only when the archive file exists after
        ' zipping; any exception, or a file that could not be created, returns False.
        Dim oZf As ZipArchive = Nothing                 'The zip file object.
        Dim oDF As DiskFolder = Nothing                 'A folder in the file system to be broken out.
        Dim zipSubFolder As ZippedFolder = Nothing
        Dim fZipFile As DiskFile = Nothing
        Dim filter As Filter = Nothing
        Dim notFilter As Filter = Nothing
        Dim thumbsFilter As Filter = Nothing
        Dim sFolder As String
        Dim sPathFromRoot As String
        Dim sRegNum As String
        Dim fiZipped As FileInfo = Nothing
        Dim sMsg As String = "No files have changed since the last backup."
        Dim fNoChangeFile As Xceed.FileSystem.FileSystemItem = Nothing

        LogEntryAdd(vbTab & StrDup(80, "-"))
        LogEntryAdd(vbTab & "Zipping file start.")

        Xceed.Zip.Licenser.LicenseKey = "YOUR-XCEED-ZIP-LICENSE-KEY"

        Try
            ZipDataFolders = False

            sRegNum = IniSettingRead("v5", "CSRegNum", "cs5.ini")

            fZipFile = New DiskFile(sZipPathFileName)
            ' If the file still does not exist after Create, the outer Else leaves with False and
            ' writes no log entry.
            If fZipFile.Exists = False Then fZipFile.Create()

            If fZipFile.Exists Then

                '********************************
                ' NOTE: Only a disk file is a valid parameter for the ZipArchive object.
                '--------------------------------
                oZf = New ZipArchive(fZipFile)
                '********************************

                oZf.DefaultCompressionMethod = Xceed.Compression.CompressionMethod.Deflated
                oZf.DefaultCompressionLevel = Xceed.Compression.CompressionLevel.Highest
                oZf.DefaultEncryptionMethod = EncryptionMethod.Compatible
                oZf.DefaultFolderPersistence = FolderPersistence.Persisted
                oZf.DefaultEncryptionPassword = Trim(sRegNum) & Right(sTimeStamp, 6) & "||" & Path.GetFileName(sZipPathFileName)       'Reg num & last 6 characters of the time stamp & file name.

                If bOnline Then
                    oZf.SplitSize = lFileSplitSizeB                         'Split the zip into chunks for FTP transfers.
                    oZf.SplitNameFormat = SplitNameFormat.XceedZipActiveX   'Format ".Z01" etc.
                End If

                ' When dtStartFileDate is dtBackupMinDate, this range takes every file, which is
                ' what makes the run a full backup.
                filter = New DateTimeFilter(dtStartFileDate, dtMaxDate)
                thumbsFilter = New NameFilter("thumbs.db")
                ' Wrapping the name filter in NotFilter turns it into an exclusion, so thumbs.db
                ' files are left out of each folder copy.
                notFilter = New NotFilter(thumbsFilter)

                sPathFromRoot = GetSystemPath("PathRoot")

                ' Folders that no longer exist on disk are skipped without a log entry, so a run
                ' can succeed with fewer folders than configured.
                For Each sFolder In FolderList

                    'Check to make sure the folder still exists.
                    If Directory.Exists(sPathFromRoot & sFolder) Then

                        'Make a disk folder object so we can access its files.
                        oDF = New DiskFolder(sPathFromRoot & sFolder)

                        'Add a sub folder for each system folder to be backed up.
                        zipSubFolder = DirectCast(oZf.CreateFolder(sFolder), ZippedFolder)

                        'zip up the data files.
                        Try
                            ' BeginUpdate batches the changes for one folder. EndUpdate sits in
                            ' Finally so that the batch is always closed, even when copying
                            ' throws.
                            oZf.BeginUpdate()
                            oDF.CopyItemsTo(eZipEvents, sFolder, zipSubFolder, True, True, filter, notFilter)
                        Finally
                            oZf.EndUpdate()
                        End Try

                    End If

                Next sFolder

                ' When the date filter matched no files, a small NoChanges.txt note is written
                ' beside the archive, copied into it, and then deleted from disk, so the archive
                ' is never left empty.
                If oZf.GetFiles(True).Count = 0 Then
                    File.AppendAllText(Path.GetDirectoryName(sZipPathFileName) & Path.DirectorySeparatorChar & "NoChanges.txt", sMsg)
                    fNoChangeFile = New DiskFile(Path.GetDirectoryName(sZipPathFileName) & Path.DirectorySeparatorChar & "NoChanges.txt")
                    fNoChangeFile.CopyTo(oZf, True)
                    fNoChangeFile.Delete()
                End If

                If File.Exists(sZipPathFileName) Then

                    ' RenameFile takes only the new file name, not a path. Callers rebuild the
                    ' renamed path themselves with Path.ChangeExtension(..., "z01").
                    My.Computer.FileSystem.RenameFile(sZipPathFileName, Path.GetFileName(Path.ChangeExtension(sZipPathFileName, "z01")))
                    sZipPathFileName = Path.ChangeExtension(sZipPathFileName, "z01")

                    frmToolbox.pbrStatus.Refresh()
                    frmToolbox.lblStatus.Text = "Zipping files complete..."
                    frmToolbox.lblStatus.Refresh()

                    LogEntryAdd(vbTab & "Created zip file. [" & sZipPathFileName & "]")
                    If bOnline Then
                        LogEntryAdd(vbTab & "End multi file zip.")
                    Else
                        LogEntryAdd(vbTab & "End single file zip.")
                    End If

                    LogBackupUpdate(gBackupLogId, "FileZipFileName", sZipPathFileName)
                    fiZipped = New FileInfo(sZipPathFileName)
                    ' The size is stored in whole megabytes by integer division. For example,
                    ' 5,500,000 bytes becomes 5371 KB, then 5 MB.
                    LogBackupUpdate(gBackupLogId, "FileZipFileSize", ((fiZipped.Length \ 1024) \ 1024).ToString)

                    ZipDataFolders = True
                Else
                    fenrobexMsgBox("Unable to find zipped file - please contact technical support - your files have NOT been backed up!!" & vbCrLf & "(ZipDataFile)", vbCritical, "")
                    LogEntryAdd(vbTab & "Unable to find zipped file" & vbCrLf & vbTab & "[" & sZipPathFileName & "]")
                    Exit Function
                End If

            Else
                Exit Function
            End If


        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbCritical, "", "")
            LogEntryAdd(vbTab & "Error zipping the data files: ", ex)
            ZipDataFolders = False
        Finally
            'Release objects.
            If fZipFile IsNot Nothing Then fZipFile = Nothing
            If oZf IsNot Nothing Then oZf = Nothing
            If oDF IsNot Nothing Then oDF = Nothing
            If zipSubFolder IsNot Nothing Then zipSubFolder = Nothing
            If filter IsNot Nothing Then filter = Nothing
            If notFilter IsNot Nothing Then notFilter = Nothing
            If thumbsFilter IsNot Nothing Then thumbsFilter = Nothing
            If fiZipped IsNot Nothing Then fiZipped = Nothing
            If fNoChangeFile IsNot Nothing Then fNoChangeFile = Nothing
            LogEntryAdd(vbTab & StrDup(80, "-"))
        End Try

    End Function


    ''' <summary>
    ''' Uploads a finished backup over FTP in passive binary mode, reporting progress through the
    ''' supplied handler and the toolbox status controls. A path containing "z01" is sent as a
    ''' wildcard set of split pieces, and any other path is sent as a single file with a .cf5
    ''' extension. The function returns True only when the client is still connected after the send,
    ''' and it records the upload time in seconds on the current backup log row. Each Xceed FTP
    ''' exception type gets its own log text, and a cancel shows an information message instead of
    ''' an error.
    ''' </summary>
    Function SendFileFTP(ByVal sFile As String, FTPEventHandler As FileTransferStatusEventHandler) As Boolean

        Dim ftpClient As FtpClient = Nothing
        Dim dtStart As Date

        LogEntryAdd(StrDup(80, "-"))
        LogEntryAdd("Starting file upload.")

        Xceed.Ftp.Licenser.LicenseKey = "YOUR-XCEED-FTP-LICENSE-KEY"

        Try

            ftpClient = New FtpClient
            ' The caller's handler is attached for progress events and detached again in Finally.
            AddHandler ftpClient.FileTransferStatus, FTPEventHandler
            SendFileFTP = False

            LogEntryAdd("Starting file send.")
            frmToolbox.pbrStatus.Value = 0
            frmToolbox.pbrStatus.Refresh()
            frmToolbox.lblStatus.Text = "Sending files..."
            frmToolbox.lblStatus.Refresh()

            'Track Completion duration.
            dtStart = Now

            ftpClient.Connect("files.backupservice.example", gFtpPort)

            ftpClient.Login("backupuser" & Format$(Now, "yyyyMM"), Format$(Now, "yyyy") & "*" & Format$(Now, "MM") & "&")

            ' Events are raised through frmToolbox, so the progress handler runs on the form's
            ' thread and can update its controls directly.
            ftpClient.SynchronizingObject = frmToolbox

            'Set up the FTP transfer type.
            ftpClient.PassiveTransfer = True
            ftpClient.RepresentationType = RepresentationType.Binary
            ftpClient.SendTypeCommand = True

            Dim sSimpleFileName As String

            'Send the file.
            If InStr(sFile, "z01") > 0 Then
                'Sending a set of chunk files.
                'Strip off the chunk extract and make sure any chunk extension is sent.
                sFile = Left(sFile, Len(sFile) - 7) & "*"
                LogEntryAdd("Sending multi file backup.")
                ' sFile now has its last seven characters replaced with "*" so that every piece
                ' sharing the base name matches. For example, "backup.z01.abc" becomes "backup.*".
                ftpClient.SendMultipleFiles(sFile, False, False)
            Else
                'Sending a single file.
                sSimpleFileName = "\" & Path.GetFileNameWithoutExtension(sFile) & ".cf5"
                LogEntryAdd("Sending single file backup.")
                ' The single-file name is rooted with "\" and takes the .cf5 extension in place of
                ' the given one.
                ftpClient.SendMultipleFiles(sSimpleFileName, False, False)
            End If

            ' Success requires the connection to have survived the send. Otherwise the function
            ' returns the False set earlier, with no message.
            If ftpClient.State = FtpClientState.Connected Then
                'Disconnect.
                ftpClient.Disconnect()
                frmToolbox.lblStatus.Text = "Files sent successfully."
                frmToolbox.lblStatus.Refresh()
                LogEntryAdd("File send complete.")
                LogBackupUpdate(gBackupLogId, "FileOnlineUploadDuration", DateDiff(DateInterval.Second, dtStart, Now).ToString)
                SendFileFTP = True
            End If

#Region "Error Handling"

        Catch ex As Xceed.Ftp.FtpAbortException
            ' Catch blocks are tried from top to bottom, so the specific Xceed types must stay
            ' above FtpException and Exception, which would otherwise catch them first. A cancel
            ' arrives here and is reported as an expected outcome, not as an error.
            fenrobexMsgBox("Send Data has been cancelled as requested.  Support does NOT have your data.", vbInformation, "")
            LogEntryAdd("FTP send cancelled.")
            SendFileFTP = False

        Catch ex As Xceed.Ftp.FtpInternalException
            fenrobexErr(0, ex.ToString, vbCritical, "", "")
            LogEntryAdd("FTP internal error.", ex)
            SendFileFTP = False

        Catch ex As Xceed.Ftp.FtpInvalidStateException
            fenrobexErr(0, ex.ToString, vbCritical, "", "")
            LogEntryAdd("FTP internal error", ex)
            SendFileFTP = False

        Catch ex As Xceed.Ftp.FtpReplyException
            fenrobexErr(0, ex.ToString, vbCritical, "", "")
            ' Reply errors add the server's reply text to the log entry.
            LogEntryAdd("FTP reply error: " & ex.Reply.ToString, ex)
            SendFileFTP = False

        Catch ex As Xceed.Ftp.FtpTimeoutException
            fenrobexErr(0, ex.ToString, vbCritical, "", "")
            LogEntryAdd("FTP timed out.", ex)
            SendFileFTP = False

        Catch ex As Xceed.Ftp.FtpException
            fenrobexErr(0, ex.ToString, vbCritical, "", "")
            LogEntryAdd("FTP error.", ex)
            SendFileFTP = False

        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbCritical, "", "")
            LogEntryAdd("Error.", ex)
            SendFileFTP = False
#End Region

        Finally
            RemoveHandler ftpClient.FileTransferStatus, FTPEventHandler
            If ftpClient IsNot Nothing Then
                ' The client is disconnected here only if the success path above did not already
                ' do so.
                If ftpClient.State = FtpClientState.Connected Then ftpClient.Disconnect()
                ftpClient = Nothing
            End If
            LogEntryAdd(StrDup(80, "-"))
        End Try

    End Function


    '********************************************************************************
    '--Backup the data files to a local drive.
    '--This is a file level backup and is intended to be a complete backup.
    '--Therefore, for this process, a full data file backup will always be preformed
    '--to clean up files and remove unused/missing files that should not exist.
    '--The last date that a full file backup was preformed is stored in the database.
    '--Once a week or as configured by a client, a full file backup will be performed.
    '--On other days, only files that have changed since that last backup will be compressed.
    '--------------------------------

    Function FileBackupLocal(ByVal zipEvents As ZipEvents, ByVal FTPEventHandler As FileTransferStatusEventHandler, ByVal sTimeStamp As String, ByVal bOnline As Boolean) As Boolean

        ' Returns True only after zipping, encryption and the configured copies all complete. The
        ' database dates are updated only when bOnline is False, so an online run leaves
        ' LastBackupDT, LastFullBackupDT and the forced-full flag untouched. The folder list is
        ' always read with False, while bOnline still chooses the interval settings and whether
        ' the archive is split.
        FileBackupLocal = False
        LogEntryAdd("Starting local file backup.")

        Try

            Dim sFolderList As List(Of String)
            sFolderList = GetBackupFolderList(False)
            If sFolderList.Count > 0 Then

                '********************************
                '--Zip up the data files.
                '================================
                'Get the date to start backing up files from.
                Dim dtStartFileDate As Date
                ' Both schedule helpers must run before tblBackupDates is updated below, so that
                ' they judge the schedule from the previous run's dates.
                dtStartFileDate = GetFileBackupStartDate(bOnline)

                '>> BACKUP file name.
                Dim sFileName As String
                Dim sIntervalExt As String
                ' This call also records the run's interval type on the backup log row, which
                ' FileBackupRemove uses later.
                sIntervalExt = GetFileBackupIntervalExt(bOnline)

                Dim sSQL As String
                Dim sRegNum As String = IniSettingRead("v5", "CSRegNum", "cs5.ini")
                ' The name joins the backup path, registration number, clinic name and time stamp
                ' with dots. For example, "123", "Main" and "T1" give ...123.Main.T1.zip.
                sFileName = GetBackupPath() & sRegNum & "." & GetClinicName() & "." & sTimeStamp & ".zip"

                If sFileName <> "" Then
                    If ZipDataFolders(sFolderList, dtStartFileDate, sFileName, zipEvents, bOnline, sTimeStamp, GetFileSplitSizeB()) Then

                        ' This mirrors the rename done inside ZipDataFolders, which does not hand
                        ' back its new path.
                        sFileName = Path.ChangeExtension(sFileName, "z01")

                        If EncDataFile(sFileName, False, sIntervalExt) Then

                            ' From here on, the name is the .z01 path plus "." and the interval
                            ' extension, e.g. ...123.Main.T1.z01.<ext>.
                            sFileName = sFileName & "." & sIntervalExt
                            ' This overwrites the full path that ZipDataFolders stored with just
                            ' the file name, which FileBackupRemove later joins to GetBackupPath.
                            LogBackupUpdate(gBackupLogId, "FileZipFileName", Path.GetFileName(sFileName))

                            LogEntryAdd(vbTab & "Local file backup completed successfully.")

                            Dim oBackupConfig As BackupConfig = BackupConfig.Instance(fenrobexSQLODBC("cs5"))

                            'At this point we can also copy the encrypted file to the user specified backup locations (maximum of 2)
                            If oBackupConfig.CopyToFilePath1YN = True Then

                                LogEntryAdd(vbTab & "Copying the folder backup to the user specified location 1 [" & oBackupConfig.FilePath1 & "]")

                                If Directory.Exists(oBackupConfig.FilePath1) Then

                                    'Ensure that the backup path has a trailing \.
                                    If Right(oBackupConfig.FilePath1, 1) <> "\" Then
                                        oBackupConfig.FilePath1 += Path.DirectorySeparatorChar
                                    End If

                                    ' A file of the same name already at the destination is left
                                    ' as it is and nothing is logged, so a rerun with the same
                                    ' time stamp copies nothing.
                                    If Not File.Exists(oBackupConfig.FilePath1 & Path.GetFileName(sFileName)) Then
                                        File.Copy(sFileName, oBackupConfig.FilePath1 & Path.GetFileName(sFileName), True)
                                        LogEntryAdd(vbTab & "Copied the folder backup [" & sFileName & "] to the user specified backup location 1 [" & oBackupConfig.FilePath1 & "].")
                                    End If

                                Else
                                    'The user specified folder could not be found.
                                    LogEntryAdd(vbTab & "The user specified backup location 1 [" & oBackupConfig.FilePath1 & "] does not exist.")
                                End If

                            End If

                            If oBackupConfig.CopyToFilePath2YN = True Then

                                LogEntryAdd(vbTab & "Copying the folder backup to the user specified location 2 [" & oBackupConfig.FilePath2 & "]")

                                ' Location 2 follows the same rules as location 1: a missing
                                ' folder is logged and skipped, and an existing copy is kept.
                                If Directory.Exists(oBackupConfig.FilePath2) Then

                                    'Ensure that the backup path has a trailing \.
                                    If Right(oBackupConfig.FilePath2, 1) <> "\" Then
                                        oBackupConfig.FilePath2 += Path.DirectorySeparatorChar
                                    End If

                                    If Not File.Exists(oBackupConfig.FilePath2 & Path.GetFileName(sFileName)) Then
                                        File.Copy(sFileName, oBackupConfig.FilePath2 & Path.GetFileName(sFileName), True)
                                        LogEntryAdd(vbTab & "Copied the folder backup [" & sFileName & "] to the user specified backup location 2 [" & oBackupConfig.FilePath2 & "].")
                                    End If

                                Else
                                    'The user specified folder could not be found.
                                    LogEntryAdd(vbTab & "The user specified backup location 2 [" & oBackupConfig.FilePath2 & "] does not exist.")
                                End If

                            End If

                            If bOnline = False Then
                                Using cn As New SqlConnection(fenrobexSQLODBC(""))
                                    cn.Open()
                                    Using cmSQL As SqlCommand = cn.CreateCommand

                                        'Record the last backup date.
                                        sSQL = "UPDATE tblBackupDates "
                                        ' With no WHERE clause, every row of tblBackupDates is
                                        ' updated, which matches the single-row reads elsewhere in
                                        ' this module. The time comes from the SQL Server clock,
                                        ' while the schedule helpers compare against the local Now
                                        ' and Date.Today.
                                        sSQL += "SET tblBackupDates.LastBackupDT = GETDATE(), "
                                        sSQL += "tblBackupDates.AuditUserId = 1, "
                                        sSQL += "tblBackupDates.AuditDT = GETDATE() "

                                        cmSQL.CommandText = sSQL
                                        cmSQL.ExecuteNonQuery()

                                        'If the backup date start was 1/1/1990, then entire DB file list is zipped.
                                        If dtStartFileDate = dtBackupMinDate Then
                                            'Record the last full backup date.
                                            sSQL = "UPDATE tblBackupDates "
                                            sSQL += "SET tblBackupDates.LastFullBackupDT = GETDATE(), "
                                            sSQL += "tblBackupDates.LastFullSize = @LastFullSize, "
                                            sSQL += "tblBackupDates.AuditUserId = 1, "
                                            sSQL += "tblBackupDates.AuditDT = GETDATE() "

                                            cmSQL.CommandText = sSQL
                                            ' LastFullSize stays -1 when the encrypted file cannot
                                            ' be found; otherwise it is the size in whole
                                            ' megabytes. GetFileSplitSizeB later uses this value
                                            ' to size the upload pieces.
                                            cmSQL.Parameters.Add("@LastFullSize", SqlDbType.Int).Value = -1
                                            If File.Exists(sFileName) Then cmSQL.Parameters("@LastFullSize").Value = (New FileInfo(sFileName).Length \ 1024) \ 1024
                                            cmSQL.ExecuteNonQuery()
                                        End If

                                        sSQL = "UPDATE tblSystem "
                                        ' The forced-full flag is cleared after every successful
                                        ' local run. A forced run always starts from
                                        ' dtBackupMinDate, so the request has been met.
                                        sSQL += "SET tblSystem.ForceFullBackupYN = 0 "

                                        cmSQL.CommandText = sSQL
                                        cmSQL.ExecuteNonQuery()


                                    End Using
                                End Using

                            End If

                            FileBackupLocal = True
                        Else

                            'Encrypting the zipped up data failed. Bail out.
                            LogEntryAdd(vbTab & "There was no encrypted backup file of the folder data created.")

                        End If

                    Else

                        'Zipping the data files up failed. Bail out.
                        LogEntryAdd(vbTab & "There was no zipped backup file of the folder data to encrypt.")
                        ' This leaves early, but Finally still writes the separator line and the
                        ' result stays False.
                        Exit Function

                    End If

                Else
                    LogEntryAdd(vbTab & "The backup file name was not generated correctly.")
                End If

            Else

                'No folders were found.
                LogEntryAdd(vbTab & "Configured to back up files locally, but no folders were selected.")

            End If

        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbCritical, "", "")
            LogEntryAdd(vbTab & "An error occurred backing up the file folders locally.", ex)
        Finally
            LogEntryAdd(vbTab & StrDup(80, "-"))
        End Try

    End Function


    '********************************************************************************

    Function FileBackupRemove() As Boolean

        ' For each row of tblTypeBackupInterval, keeps the newest FileRetentionNum tblBackupLog
        ' runs of that interval type, ranked by BackupLogId, and deletes the files named by all
        ' older runs from the backup folder. For example, a retention of 3 with log ids 10, 12, 15
        ' and 20 of type Week keeps 20, 15 and 12 and deletes the file recorded for 10. Log rows
        ' are not removed, so later calls find those names again and log them as not found.
        Dim sSQL As String
        Dim sBackupPath As String
        Dim bDeleted As Boolean = False

        FileBackupRemove = False

        Try

            LogEntryAdd("Removing old file backups.")

            sBackupPath = GetBackupPath()

            'Get the number of backup files to keep locally for the specified daily, weekly,
            'monthly and quarterly schedules.

            sSQL = "SELECT tblTypeBackupInterval.BackupIntervalTypeCode, tblTypeBackupInterval.FileRetentionNum "
            sSQL += "FROM tblTypeBackupInterval "

            Using cn As New SqlConnection(fenrobexSQLODBC(""))
                cn.Open()
                Using cmSQL As SqlCommand = cn.CreateCommand
                    cmSQL.CommandText = sSQL
                    Using drSQL As SqlDataReader = cmSQL.ExecuteReader
                        While drSQL.Read

                            'Get the oldest backup of each interval type that is to be kept.
                            Using cn1 As New SqlConnection(fenrobexSQLODBC(""))
                                cn1.Open()
                                Using cmSQL1 As SqlCommand = cn1.CreateCommand
                                    sSQL = "SELECT tblBackupLog.FileZipFileName "
                                    sSQL += "FROM tblBackupLog "
                                    sSQL += "WHERE ((tblBackupLog.FileZipIntervalType = @FileZipIntervalType) "
                                    ' TOP (@NumFilesToKeep) picks the newest ids of the type, and
                                    ' every other row of that type is returned for deletion. A
                                    ' retention of 0 returns all of them.
                                    sSQL += "AND (tblBackupLog.BackupLogId NOT IN (SELECT TOP (@NumFilesToKeep) tblBackupLog.BackupLogId FROM tblBackupLog WHERE ((tblBackupLog.FileZipIntervalType = @FileZipIntervalType)) ORDER BY tblBackupLog.BackupLogId DESC))) "

                                    cmSQL1.CommandText = sSQL
                                    cmSQL1.Parameters.Add("@FileZipIntervalType", SqlDbType.VarChar, 4).Value = drSQL.GetString(0)
                                    ' GetString and GetInt32 need non-null code and retention
                                    ' values. A NULL in either raises an exception that stops the
                                    ' whole cleanup and leaves the result False.
                                    cmSQL1.Parameters.Add("@NumFilesToKeep", SqlDbType.Int).Value = drSQL.GetInt32(1)

                                    Using drSQL1 As SqlDataReader = cmSQL1.ExecuteReader
                                        While drSQL1.Read

                                            ' Names are joined directly to sBackupPath, which
                                            ' matches the bare file names that FileBackupLocal
                                            ' stores.
                                            If File.Exists(sBackupPath & drSQL1.GetString(0)) Then
                                                File.Delete(sBackupPath & drSQL1.GetString(0))
                                                bDeleted = True
                                                LogEntryAdd("Deleted [" & sBackupPath & drSQL1.GetString(0) & "]")
                                            Else
                                                LogEntryAdd("The file [" & sBackupPath & drSQL1.GetString(0) & "] could not be found to delete.")
                                            End If

                                        End While
                                    End Using

                                End Using
                            End Using

                        End While

                        If bDeleted = True Then
                            LogEntryAdd("Removed old file backups.")
                        Else
                            LogEntryAdd("No old file backups to remove.")
                        End If
                        FileBackupRemove = True
                    End Using
                End Using
            End Using

        Catch ex As Exception
            fenrobexErr(0, ex.Message, vbCritical, "", "")
            LogEntryAdd("An error occured removing old file backups.")
        Finally
            LogEntryAdd(StrDup(80, "-"))
        End Try

    End Function


    '********************************************************************************

    Private Function GetFileSplitSizeB() As Long

        ' Returns the byte size of each piece of an online archive. It starts from the configured
        ' FTP chunk size in megabytes, using 5 when that setting is zero. When tblBackupDates
        ' holds a positive LastFullSize, it grows the piece size in 5 MB steps until the last full
        ' backup would need no more than 50 pieces. An exception returns 5 MB (5,242,880 bytes).
        Dim lSizeOfBackupInMb As Long = 0
        Dim lChunkSizeInMb As Long
        Dim lChunkSizeInB As Long

        lChunkSizeInMb = BackupConfig.Instance(fenrobexSQLODBC("cs5")).FileFTPFileChunkSize
        ' Comparing a Long with Nothing compares it with 0, so only a zero setting is replaced.
        If lChunkSizeInMb = Nothing Then lChunkSizeInMb = 5
        'Set the file split size in Bytes.
        lChunkSizeInB = lChunkSizeInMb * 1024 * 1024

        Try
            Using cn As New SqlConnection(fenrobexSQLODBC(""))
                cn.Open()
                Using cmSQL As SqlCommand = cn.CreateCommand
                    cmSQL.CommandText = "SELECT tblBackupDates.LastFullSize FROM tblBackupDates "
                    ' An empty table converts to 0, and -1 is stored when the size was unknown;
                    ' both skip the resizing. A NULL cannot be converted, so it takes the 5 MB
                    ' error default.
                    lSizeOfBackupInMb = Convert.ToInt64(cmSQL.ExecuteScalar)
                    'Determine the individual file sizes from the count and backup total file size.
                    'If we are generating more than 50 chunks, increase the chunk size and check again.
                    If lSizeOfBackupInMb > 0 Then
                        Dim lIncrement As Long = 5
                        ' The first pass always sets 5 MB, whatever was configured, and each later
                        ' pass adds 5 MB. For example, with 2 MB configured and a 400 MB full
                        ' backup, 2 MB needs 200 pieces, 5 MB needs 80, and 10 MB needs 40, which
                        ' stops the loop.
                        While (lSizeOfBackupInMb * 1024 * 1024) \ lChunkSizeInB > 50
                            lChunkSizeInB = lIncrement * 1024 * 1024
                            lIncrement += 5
                        End While
                    End If
                End Using
            End Using
        Catch ex As Exception
            lChunkSizeInB = 5242880
            fenrobexErr(0, ex.Message, vbCritical, "", "")
            LogEntryAdd(vbTab & "An error occurred backing up the file folders locally.", ex)
        Finally
            GetFileSplitSizeB = lChunkSizeInB
        End Try

    End Function


    '********************************************************************************

    Function GetForceBackup() As Boolean

        ' Reads the ForceFullBackupYN flag from tblSystem. An empty table converts to False, and
        ' any failure, including a NULL value that cannot be converted, is reported and also
        ' returns False. FileBackupLocal clears the flag after a successful local run.
        Dim sSQL As String

        Try

            Dim bForce As Boolean = False
            Using cn As New SqlConnection(fenrobexSQLODBC(""))
                cn.Open()
                Using cmSQL As SqlCommand = cn.CreateCommand

                    sSQL = "SELECT tblSystem.ForceFullBackupYN "
                    sSQL += "FROM tblSystem "
                    cmSQL.CommandText = sSQL
                    bForce = Convert.ToBoolean(cmSQL.ExecuteScalar)

                End Using
            End Using

            Return bForce

        Catch ex As Exception
            GetForceBackup = False
            fenrobexErr(Err.Number, ex.ToString, vbCritical, "", "")
            LogEntryAdd("Error looking up the force file backup setting.", ex)
        End Try

    End Function

End Module
