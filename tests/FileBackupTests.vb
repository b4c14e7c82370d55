Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports SyneTec

' File backup (issue 6): FileBackupLocal, as the toolbox's start timer runs it, zips the folders of
' tblBackupFolders below PathRoot, encrypts the zip to .cf5 in PathRoot's Backups folder, copies it
' to file backup folder 1 and records the run (tblBackupDates, tblBackupLog) for the next one.
' The tests point PathRoot at a folder of their own and put back every shared row they change.
Public Class FileBackupTests
    Implements IDisposable

    Private ReadOnly m_root As String = Path.Combine(Path.GetTempPath(), "FileBackupTests-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_restore As New List(Of Action)
    Private ReadOnly m_lLastLogId As Long

    Public Sub New()
        Servers.EnsureStarted()
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("WINDIR")) Then Environment.SetEnvironmentVariable("WINDIR", My.Application.Info.DirectoryPath)
        m_lLastLogId = CLng(Servers.Sql("SELECT ISNULL(MAX(BackupLogId), 0) FROM tblBackupLog"))
        Dim lLogId = modGlobal.gBackupLogId
        m_restore.Add(Sub() modGlobal.gBackupLogId = lLogId)
        m_restore.Add(Sub() Servers.Sql("DELETE FROM tblBackupLog WHERE BackupLogId > @p0", m_lLastLogId))

        ' The clinic's folders: two files in Docs, an image below Images (its thumbs.db is never
        ' backed up), all last written three days ago.
        File.WriteAllText(Folder("Docs") & "/Referral.txt", "referral")
        File.WriteAllText(Folder("Docs") & "/Consent.txt", "consent")
        File.WriteAllText(Folder("Images/P4") & "/Posture.jpg", "posture")
        File.WriteAllText(Folder("Images") & "/thumbs.db", "thumbs")
        For Each f In Directory.GetFiles(m_root, "*", SearchOption.AllDirectories)
            File.SetLastWriteTime(f, Now.AddDays(-3))
        Next
        Folder("Backups")

        SetRow("tblSystemPath", "SystemPath", m_root & "\", "PathKeyCode", "PathRoot")
        SetRow("tblBackupDates", "LastBackupDT", #1/1/1900#)
        SetRow("tblBackupDates", "LastFullBackupDT", #1/1/1900#)
        SetRow("tblBackupDates", "LastFullSize", 0)
        SetRow("tblSystem", "ForceFullBackupYN", False)
        SetRow("tblBackupConfig", "FileLocalIntervalType", "Week")
        ' .cf5, as seeded (a cs5 made from an older seed script may still hold other extensions).
        For Each sCode In {"Week", "Day"}
            SetRow("tblTypeBackupInterval", "BackupFileExt", "cf5", "BackupIntervalTypeCode", sCode)
        Next
        ' The copy to file backup folder 1 (the settings the program holds, as the toolbox saves them).
        Dim oConfig = BackupConfig.Instance(_fenrobexSQL.fenrobexSQLODBC("cs5"))
        Dim saved = (oConfig.CopyToFilePath1YN, oConfig.FilePath1, oConfig.CopyToFilePath2YN)
        m_restore.Add(Sub()
                          oConfig.CopyToFilePath1YN = saved.CopyToFilePath1YN : oConfig.FilePath1 = saved.FilePath1 : oConfig.CopyToFilePath2YN = saved.CopyToFilePath2YN
                      End Sub)
        oConfig.CopyToFilePath1YN = True : oConfig.FilePath1 = Folder("Copies") : oConfig.CopyToFilePath2YN = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each a In Enumerable.Reverse(m_restore)
            a()
        Next
        ' Under Mono with MONO_IOMAP, rm also removes names the program may have made with a "\".
        System.Diagnostics.Process.Start(New ProcessStartInfo("rm", "-rf """ & m_root & """") With {.UseShellExecute = False}).WaitForExit()
    End Sub

    ' The first run makes a full backup of every file, encrypted, copied and recorded; a folder row
    ' that points nowhere is listed in the log and skipped.
    <Fact>
    Public Sub FileBackupAsTheToolboxRunsItIsEncryptedCopiedAndRecorded()
        Dim lFolderId = CLng(Servers.Sql("INSERT INTO tblBackupFolders (FolderPath, AuditUserId, AuditDT) VALUES (@p0, 1, GETDATE()); SELECT SCOPE_IDENTITY()", "Letters"))
        m_restore.Add(Sub() Servers.Sql("DELETE FROM tblBackupFolders WHERE BackupFolderId = @p0", lFolderId))
        LogEntryAdd("FileBackupTests")
        Dim lLogStart = New FileInfo(modGlobal.gLogFileName).Length

        Dim sCf5 = RunFileBackup("20261215.101500")
        Assert.True(File.Exists(m_root & "/Copies/" & Path.GetFileName(sCf5)))
        Assert.Equal({"Docs/Consent.txt", "Docs/Referral.txt", "Images/P4/Posture.jpg"}, Restore(sCf5).Keys)
        Assert.Equal("Week", Servers.Sql("SELECT FileZipIntervalType FROM tblBackupLog WHERE BackupLogId = @p0", modGlobal.gBackupLogId))

        Dim dtLast = CDate(Servers.Sql("SELECT LastBackupDT FROM tblBackupDates"))
        Assert.InRange(dtLast, Now.AddMinutes(-1), Now)
        Assert.Equal(dtLast.ToString("yyyy-MM-dd HH:mm"), CDate(Servers.Sql("SELECT LastFullBackupDT FROM tblBackupDates")).ToString("yyyy-MM-dd HH:mm"))
        Assert.Equal("Your files were last backed up locally on: " & Format(dtLast, "MMM dd, yyyy 'at' HH:mm tt"), modFileBackup.GetLastFileBackupInfo())
        Using fs As New FileStream(modGlobal.gLogFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            fs.Position = lLogStart
            Assert.Contains(vbTab & "\Letters", New StreamReader(fs).ReadToEnd())
        End Using
    End Sub

    ' A day after the full backup only the file changed since holds (an interval backup), both
    ' backups are in the two folders, and a forced backup is a full one again.
    <Fact>
    Public Sub AfterAFullBackupOnlyTheFilesChangedSinceAreBackedUp()
        Dim sFull = RunFileBackup("20261215.101600")
        Dim dtFull = CDate(Servers.Sql("SELECT LastFullBackupDT FROM tblBackupDates")).AddDays(-1)
        ADayPasses()
        File.WriteAllText(m_root & "/Docs/Referral.txt", "referral, second visit")

        Dim sInterval = RunFileBackup("20261215.101700")
        Assert.Equal(New Dictionary(Of String, String) From {{"Docs/Referral.txt", "referral, second visit"}}, Restore(sInterval))
        Assert.Equal("Day", Servers.Sql("SELECT FileZipIntervalType FROM tblBackupLog WHERE BackupLogId = @p0", modGlobal.gBackupLogId))
        Assert.Equal(dtFull, CDate(Servers.Sql("SELECT LastFullBackupDT FROM tblBackupDates")))
        For Each sFolder In {"Backups", "Copies"}
            Assert.Equal({Path.GetFileName(sFull), Path.GetFileName(sInterval)}, Directory.GetFiles(m_root & "/" & sFolder).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Next

        Servers.Sql("UPDATE tblSystem SET ForceFullBackupYN = 1")
        Assert.Equal(3, Restore(RunFileBackup("20261215.101800")).Count)
        Assert.False(CBool(Servers.Sql("SELECT ForceFullBackupYN FROM tblSystem")))
        Assert.InRange(CDate(Servers.Sql("SELECT LastFullBackupDT FROM tblBackupDates")), Now.AddMinutes(-1), Now)
    End Sub

    ' With two daily backups kept, FileBackupRemove deletes the oldest of three from the backup
    ' folder; the weekly full backup and the copies stay.
    <Fact>
    Public Sub FileBackupRemoveKeepsTheNewestBackupsOfEachInterval()
        SetRow("tblTypeBackupInterval", "FileRetentionNum", 2, "BackupIntervalTypeCode", "Day")
        Dim sNames As New List(Of String) From {Path.GetFileName(RunFileBackup("20261215.102000"))}
        For i = 1 To 3
            ADayPasses()
            File.AppendAllText(m_root & "/Docs/Consent.txt", " day " & i)
            sNames.Add(Path.GetFileName(RunFileBackup("20261215.10200" & i)))
        Next

        modFileBackup.FileBackupRemove()
        Assert.Equal(sNames.Where(Function(s, i) i <> 1), Directory.GetFiles(m_root & "/Backups").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.Equal(4, Directory.GetFiles(m_root & "/Copies").Length)
    End Sub

    ' One run as TimerStart_Tick makes it: a new backup log row, then FileBackupLocal with the
    ' toolbox's own zip events. Returns the .cf5 the run recorded, in PathRoot's Backups folder.
    Private Function RunFileBackup(sStamp As String) As String
        Dim frm = SyneTec.My.MyProject.Forms.frmToolbox
        Dim zipEvents = GetType(frmToolbox).GetProperty("eZipEvents", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(frm)
        modGlobal.gBackupLogId = modDataBackup.LogBackupStart()
        Assert.True(modFileBackup.FileBackupLocal(zipEvents, AddressOf frm.FTPTransferProgression, sStamp, False))
        Dim sName = CStr(Servers.Sql("SELECT FileZipFileName FROM tblBackupLog WHERE BackupLogId = @p0", modGlobal.gBackupLogId))
        Assert.EndsWith("." & sStamp & ".z01.cf5", sName)
        Assert.True(File.Exists(m_root & "/Backups/" & sName))
        Return m_root & "/Backups/" & sName
    End Function

    ' The files a .cf5 holds (path below the archive: contents), restored by frmDecrypt's steps.
    Private Function Restore(sCf5 As String) As Dictionary(Of String, String)
        Dim sOut = m_root & "/Restored/cs5Files" & Right(Path.GetFileNameWithoutExtension(Path.GetFileNameWithoutExtension(sCf5)), 15)
        Using frm As New frmDecrypt()
            Dim sZip = frm.decryptDataFile(sCf5, Sub(iPercent, sText)
                                                 End Sub)
            Assert.True(frm.UnzipFiles(sZip, m_root & "/Restored/", frm._ZipEvents))
        End Using
        Return Directory.GetFiles(sOut, "*", SearchOption.AllDirectories).OrderBy(Function(f) f, StringComparer.Ordinal).ToDictionary(Function(f) f.Substring(sOut.Length + 1), Function(f) File.ReadAllText(f))
    End Function

    ' A day goes by: the dates the last run recorded and the files' times move back a day.
    Private Sub ADayPasses()
        Servers.Sql("UPDATE tblBackupDates SET LastBackupDT = DATEADD(day, -1, LastBackupDT), LastFullBackupDT = DATEADD(day, -1, LastFullBackupDT)")
        For Each f In Directory.GetFiles(m_root, "*", SearchOption.AllDirectories)
            File.SetLastWriteTime(f, File.GetLastWriteTime(f).AddDays(-1))
        Next
    End Sub

    ' Sets a column of a shared row (of the one row, without a key) and puts its value back after.
    Private Sub SetRow(sTable As String, sColumn As String, value As Object, Optional sKeyColumn As String = Nothing, Optional key As Object = Nothing)
        Dim sWhere = If(sKeyColumn Is Nothing, "", " WHERE " & sKeyColumn & " = @p1")
        Dim old = Servers.Sql("SELECT " & sColumn & " FROM " & sTable & If(sKeyColumn Is Nothing, "", " WHERE " & sKeyColumn & " = @p0"), If(key, ""))
        m_restore.Add(Sub() Servers.Sql("UPDATE " & sTable & " SET " & sColumn & " = @p0" & sWhere, old, If(key, "")))
        Servers.Sql("UPDATE " & sTable & " SET " & sColumn & " = @p0" & sWhere, value, If(key, ""))
    End Sub

    Private Function Folder(sPath As String) As String
        Dim sFolder = m_root & "/" & sPath
        Directory.CreateDirectory(sFolder)
        Return sFolder
    End Function
End Class
