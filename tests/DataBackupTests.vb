Imports SyneTec

' The data backup as the toolbox runs it, against the SQL Server stand-in, and the rules it rests on.
<Collection("Toolbox")>
Public Class DataBackupTests
    Implements IDisposable
    ReadOnly sDataFolder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "DataBackupTests-" & Guid.NewGuid().ToString("N"))).FullName

    Public Sub New()
        Servers.EnsureStarted()
        Servers.Sql("UPDATE tblBackupConfig SET DataLocalYN = 1, CopyToDataPath1YN = 1, DataPath1 = @p0, DataOnlineYN = 0, FileLocalYN = 0", sDataFolder & "/")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim frm = SyneTec.My.MyProject.Forms.frmToolbox
        If frm.Visible Then ToolboxTests.CloseToolbox(frm)
        Servers.Sql("UPDATE tblBackupConfig SET CopyToDataPath1YN = 0, DataPath1 = '', FileLocalYN = 1")
        Directory.Delete(sDataFolder, True)
    End Sub

    ' Start pressed: the database is backed up, zipped, encrypted and copied to the data folder,
    ' where the program's own decrypt gives the backup back; the log row says success.
    <Fact>
    Public Sub StartBacksUpToTheDataFolder()
        ' The SIMPLE recovery model is switched to FULL first.
        Servers.Sql("ALTER DATABASE cs5 SET RECOVERY SIMPLE")
        Dim frm = ToolboxTests.OpenToolbox()
        ToolboxTests.PressStartStop(frm)
        ' Typed in UNC form with no trailing "\": the copy still lands inside the folder.
        frm.txtDataFolder1.Text = "\\" & sDataFolder.TrimStart("/"c).Replace("/", "\")
        Assert.True(frm.ValidateChildren())
        ToolboxTests.PressStartStop(frm)
        Servers.WaitFor(Function() frm.TimerClose.Enabled, 180)
        Assert.Equal("Backup Completed Successfully!", frm.lblStatus.Text)
        Assert.True(CBool(Servers.Sql("SELECT CompletedYN FROM tblBackupLog WHERE BackupLogId = @p0", gBackupLogId)))
        Dim sBackup = Directory.GetFiles(sDataFolder, "*.cs5").Single()
        Assert.Equal(Path.GetFileName(sBackup), Servers.Sql("SELECT DataZipFileName FROM tblBackupLog WHERE BackupLogId = @p0", gBackupLogId))
        ToolboxTests.CloseToolbox(frm)

        Using frmRestore = TestData.DecryptFormBehindPassword()
            TestData.Decrypt(frmRestore, sBackup)
        End Using
        Dim sBak = Directory.GetFiles(sDataFolder, "*.bak").Single()
        Assert.Equal("SQLite format 3", Text.Encoding.ASCII.GetString(File.ReadAllBytes(sBak), 0, 15))
    End Sub

    ' -auto: the program starts the backup by itself, tells the logged-on users' contact first,
    ' archives the logs after the backup and closes when it ends.
    <Fact>
    Public Sub AutoBacksUpAndCloses()
        Dim lLastLog = CInt(Servers.Sql("SELECT MAX(BackupLogId) FROM tblBackupLog"))
        Dim sOut = My.Application.Info.DirectoryPath
        Dim info As New ProcessStartInfo("mono", "SyneTec.exe -auto") With {.UseShellExecute = False, .WorkingDirectory = sOut}
        Dim dtStart = Now
        Dim sLog = ""
        Using p = Diagnostics.Process.Start(info)
            ' Its own log says when it has closed (the test host under Mono misses its exit).
            Servers.WaitFor(Function()
                                Dim f = Directory.GetFiles(sOut, "SyneTec*.log").Where(Function(x) File.GetLastWriteTime(x) >= dtStart AndAlso Path.GetFileName(x) <> Path.GetFileName(gLogFileName)).OrderBy(Function(x) x).LastOrDefault()
                                sLog = If(f Is Nothing, "", File.ReadAllText(f))
                                Return sLog.Contains("Toolbox closed:")
                            End Function, 240)
            If Not p.WaitForExit(5000) Then p.Kill()
        End Using
        Assert.Contains("Sending Email Users still logged in at backup time", sLog)
        Assert.DoesNotContain("An error occurred in modEmail.EmailSend", sLog)
        Assert.True(sLog.IndexOf("Opened to automatically backup.") < sLog.IndexOf("Backup Completed."))
        Assert.Contains("Archiving Log Files Completed Successfully!", sLog)
        Assert.Contains("Exiting via close timer.", sLog)
        Assert.True(CBool(Servers.Sql("SELECT CompletedYN FROM tblBackupLog WHERE BackupLogId > @p0", lLastLog)))
    End Sub

    ' A backup that fails (the SQL backup folder can't be made) ends in the failure e-mail with
    ' the log attached, and the log row is not marked complete.
    <Fact>
    Public Sub FailedBackupSendsTheFailureEmail()
        Dim sSaved = Servers.Sql("SELECT SystemPath FROM tblSystemPath WHERE PathKeyCode = 'PathSQLBackup'")
        Servers.Sql("UPDATE tblSystemPath SET SystemPath = '/proc/synetec\' WHERE PathKeyCode = 'PathSQLBackup'")
        Try
            Dim frm = ToolboxTests.OpenToolbox()
            Dim sLog = TestData.LogOf(Sub()
                                          ToolboxTests.PressStartStop(frm)
                                          ToolboxTests.PressStartStop(frm)
                                          Servers.WaitFor(Function() frm.TimerClose.Enabled, 180)
                                      End Sub)
            Assert.Equal("Backup did not complete!", frm.lblStatus.Text)
            Assert.Contains("Sending Email " & File.ReadAllLines(Path.Combine(My.Application.Info.DirectoryPath, "SyneTecError.txt"))(1), sLog)
            Assert.DoesNotContain("An error occurred in modEmail.EmailSend", sLog)
            Assert.False(CBool(Servers.Sql("SELECT ISNULL(CompletedYN, 0) FROM tblBackupLog WHERE BackupLogId = @p0", gBackupLogId)))
        Finally
            Servers.Sql("UPDATE tblSystemPath SET SystemPath = @p0 WHERE PathKeyCode = 'PathSQLBackup'", sSaved)
        End Try
    End Sub

    ' Cancel pressed while an online backup runs its checks: the run stops before the upload, the
    ' form goes back to idle and the run is not recorded as complete.
    <Fact>
    Public Sub CancelStopsTheRunningBackup()
        Dim frm = ToolboxTests.OpenToolbox()
        ToolboxTests.PressStartStop(frm)
        BackupConfig.Instance("").DataOnlineYN = True
        AddHandler frm.lblStatus.TextChanged, Sub()
                                                  If frm.lblStatus.Text = "Running the database integrity checks..." Then frm.BeginInvoke(New Action(Sub() ToolboxTests.PressStartStop(frm)))
                                              End Sub
        ToolboxTests.PressStartStop(frm)
        Servers.WaitFor(Function() frm.lblStatus.Text = "Backup cancelled.", 180)
        Assert.Equal("&Start", frm.cmdCancel.Text)
        Assert.False(frm.TimerClose.Enabled)
        Assert.False(CBool(Servers.Sql("SELECT ISNULL(CompletedYN, 0) FROM tblBackupLog WHERE BackupLogId = @p0", gBackupLogId)))
        Assert.Equal(DBNull.Value, Servers.Sql("SELECT DataUploadDuration FROM tblBackupLog WHERE BackupLogId = @p0", gBackupLogId))
    End Sub

    ' The DB-checks file with the integrity check turned off: the statistics log alone is zipped,
    ' as in a new process, where no integrity check log was ever named.
    <Fact>
    Public Sub DBChecksAreZippedWithTheIntegrityCheckOff()
        Dim sSaved = modINI.IniSettingRead("tb5", "DBIntegrityCheck", "cs5.ini")
        modINI.IniSettingWrite("tb5", "DBIntegrityCheck", "No", "cs5.ini")
        GetType(modDataBackup).GetField("DBCheckLogFilename", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
        Try
            Assert.True(DBCheckIntegrity("cs5"))
            Assert.True(DBUpdateStatistics("cs5"))
            Dim sZip = ZipDBChecks(Format(Now, "yyyyMMdd.HHmmss"))
            Assert.True(File.Exists(sZip))
            File.Delete(sZip)
        Finally
            modINI.IniSettingWrite("tb5", "DBIntegrityCheck", If(sSaved = "", Nothing, sSaved), "cs5.ini")
        End Try
    End Sub

    ' Retention: DataBackupRemove keeps the newest DataRetentionNum backups and deletes the older files.
    <Fact>
    Public Sub RemoveKeepsTheNewestBackups()
        Dim sPath = GetBackupPath()
        Dim config = BackupConfig.Instance(_fenrobexSQL.fenrobexSQLODBC(""))
        Dim lKept = config.DataRetentionNum
        config.DataRetentionNum = 2
        Try
            For i = 1 To 4
                File.WriteAllText(sPath & "retention-" & i & ".cs5", "backup")
                Servers.Sql("INSERT INTO tblBackupLog (BackupDT, CompletedYN, DataZipFileName) VALUES (@p0, 1, @p1)", New Date(2090, 1, i), "retention-" & i & ".cs5")
            Next
            Assert.True(DataBackupRemove())
            Assert.Equal({False, False, True, True}, Enumerable.Range(1, 4).Select(Function(i) File.Exists(sPath & "retention-" & i & ".cs5")).ToArray())
        Finally
            config.DataRetentionNum = lKept
            Servers.Sql("DELETE FROM tblBackupLog WHERE DataZipFileName LIKE 'retention-%'")
            For i = 3 To 4
                File.Delete(sPath & "retention-" & i & ".cs5")
            Next
        End Try
    End Sub

    ' The second pass is needed when the log is more than a tenth of the data: not after a log
    ' backup and shrink of a database with some megabytes of data, but after enough writes.
    <Fact>
    Public Sub SecondPassFollowsTheLogToDataRatio()
        Dim secondPassNeeded = Function() CBool(GetType(frmToolbox).GetMethod("SecondPassNeeded", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(New frmToolbox(), Nothing))
        Dim sNotes = "SecondPassFollowsTheLogToDataRatio " & New String("x"c, 200)
        Servers.Sql("INSERT INTO tblAppt (CustId, ApptDT, Notes) VALUES (4, DATEADD(day, 30, GETDATE()), @p0)", sNotes)
        Try
            For i = 1 To 15
                Servers.Sql("INSERT INTO tblAppt (CustId, ApptDT, Notes) SELECT CustId, ApptDT, Notes FROM tblAppt WHERE Notes = @p0", sNotes)
            Next
            Servers.Sql("BACKUP LOG @p0 TO DISK = @p1 WITH STATS = 10", "cs5", Path.Combine(sDataFolder, "cs5.log"))
            Servers.Sql("DBCC SHRINKFILE (2, 1, TRUNCATEONLY)")
            Assert.False(secondPassNeeded())
            Servers.Sql("UPDATE tblAppt SET Duration = 45 WHERE Notes = @p0", sNotes)
            Assert.True(secondPassNeeded())
        Finally
            Servers.Sql("DELETE FROM tblAppt WHERE Notes = @p0", sNotes)
        End Try
    End Sub
End Class
