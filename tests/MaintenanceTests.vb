Imports SyneTec

' The upkeep that each backup run does besides the backups: the appointment archive, the
' year-end rollover and the log clean-up.
<Collection("Toolbox")>
Public Class MaintenanceTests
    Public Sub New()
        Servers.EnsureStarted()
    End Sub

    ' Appointments older than the given days move to tblApptArchive; newer ones stay.
    <Fact>
    Public Sub OldAppointmentsAreArchived()
        Servers.Sql("INSERT INTO tblAppt (CustId, PracId, ApptDT, Duration, Notes) VALUES (4, 2, @p0, 15, 'MaintenanceTests old')", Now.AddDays(-20))
        Servers.Sql("INSERT INTO tblAppt (CustId, PracId, ApptDT, Duration, Notes) VALUES (4, 2, @p0, 15, 'MaintenanceTests new')", Now.AddDays(-5))
        Try
            Assert.True(modDataBackup.ArchiveAppts(15))
            Assert.Equal(1, CInt(Servers.Sql("SELECT COUNT(*) FROM tblApptArchive WHERE Notes = 'MaintenanceTests old'")))
            Assert.Equal("MaintenanceTests new", Servers.Sql("SELECT Notes FROM tblAppt WHERE Notes LIKE 'MaintenanceTests%'"))
        Finally
            Servers.Sql("DELETE FROM tblAppt WHERE Notes LIKE 'MaintenanceTests%'")
            Servers.Sql("DELETE FROM tblApptArchive WHERE Notes LIKE 'MaintenanceTests%'")
        End Try
    End Sub

    ' The year-end rollover records the year that has ended and moves the current year on.
    <Fact>
    Public Sub YearEndRolloverRecordsTheEndedYear()
        Servers.Sql("DELETE FROM tblYERollover WHERE YearEnded >= @p0", Today.Year - 1)
        Servers.Sql("UPDATE tblSystem SET CurrentYear = @p0", Today.Year - 1)
        Assert.True(modYE.RolloverAuto())
        Assert.Equal(1, CInt(Servers.Sql("SELECT COUNT(*) FROM tblYERollover WHERE YearEnded = @p0 AND AutoYN = 1", Today.Year - 1)))
        Assert.Equal(Today.Year, CInt(Servers.Sql("SELECT CurrentYear FROM tblSystem")))
    End Sub

    ' The log clean-up zips the clinic program's logs and error reports into BackupPath and
    ' removes them from the clinic's data folder.
    <Fact>
    Public Sub LogCleanupArchivesAndRemovesTheClinicLogs()
        Dim sClinic = Path.Combine(My.Application.Info.DirectoryPath, "C:", "ProgramData", "JalneDex 5")
        Dim sBackups = Directory.CreateDirectory(modINI.IniSettingRead("tb5", "BackupPath")).FullName
        For Each sFile In {"Err1.log", "SyneTec20260101.log", "EmailLog1.txt", "tb5Dest.log"}
            File.WriteAllText(Path.Combine(sClinic, sFile), sFile)
        Next
        Dim dtStart = Now.AddSeconds(-1)
        modCleanup.LogFileCleanup()
        Assert.Empty(Directory.GetFiles(sClinic))
        Dim sZip = Directory.GetFiles(sBackups, "cs5.*Log.*.zip").Single(Function(f) File.GetLastWriteTime(f) >= dtStart)
        Using oZip = Ionic.Zip.ZipFile.Read(sZip)
            Assert.Equal({"EmailLog1.txt", "Err1.log", "SyneTec20260101.log", "tb5Dest.log"}, oZip.EntryFileNames.OrderBy(Function(s) s, StringComparer.Ordinal))
        End Using
        Assert.EndsWith("Archiving Log Files Completed Successfully!", File.ReadAllLines(modGlobal.gLogFileName).Last())
    End Sub
End Class
