Imports System.Windows.Forms
Imports SyneTec

' The toolbox against the SQL Server stand-in: the start, the settings and the logged-in users.
<Collection("Toolbox")>
Public Class ToolboxTests
    Implements IDisposable

    Public Sub New()
        Servers.EnsureStarted()
    End Sub

    ' The toolbox as the program opens it (its default instance, which the modules use too), with
    ' no BackupConfig cached by an earlier test, as in a new process, once its start-up checks have
    ' run and the start countdown is on.
    Friend Shared Function OpenToolbox() As frmToolbox
        Servers.EnsureStarted()
        ForgetBackupConfig()
        Dim frm = SyneTec.My.MyProject.Forms.frmToolbox
        frm.Show()
        Dim fLoaded = GetType(frmToolbox).GetField("bLoaded", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Servers.WaitFor(Function() CBool(fLoaded.GetValue(frm)))
        Return frm
    End Function

    ' The Start/Stop/Cancel button; a click makes the program interactive, which tests keep off so
    ' that no message box waits for an answer.
    Friend Shared Sub PressStartStop(frm As frmToolbox)
        frm.cmdCancel.PerformClick()
        modGlobal.bInteractive = False
    End Sub

    ' The toolbox closes (saving its settings), and BackupConfig's cache goes, as in a new process.
    Friend Shared Sub CloseToolbox(frm As frmToolbox)
        If frm.TimerStart.Enabled Then PressStartStop(frm)
        frm.Close()
        SyneTec.My.MyProject.Forms.frmToolbox = Nothing
        ForgetBackupConfig()
    End Sub

    Private Shared Sub ForgetBackupConfig()
        GetType(BackupConfig).GetField("_BackupConfig", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim frm = SyneTec.My.MyProject.Forms.frmToolbox
        If frm.Visible Then CloseToolbox(frm)
    End Sub

    ' Start: the cs5.ini checks pass, the database and its tables are found, the ini is copied
    ' to the database, the last backups, the settings and the logged-in users are shown, and
    ' the countdown runs (the seed's configuration is automatic).
    <Fact>
    Public Sub StartShowsSettingsUsersAndCountsDown()
        Dim frm = OpenToolbox()
        Assert.True(frm.TimerStart.Enabled)
        Assert.Equal("&Stop", frm.cmdCancel.Text)
        Assert.True(CInt(Servers.Sql("SELECT COUNT(*) FROM tblBackupLog")) > 0)
        Assert.Equal(GetLastDataBackupInfo(), frm.lblDataBackupLast.Text)
        Assert.Equal(GetLastFileBackupInfo(), frm.lblFileBackupLast.Text)
        Assert.Equal(CBool(Servers.Sql("SELECT DataLocalYN FROM tblBackupConfig")), frm.chkDataBackupLocal.Checked)
        Assert.Equal(CStr(Servers.Sql("SELECT FileLocalIntervalType FROM tblBackupConfig")), CStr(frm.cmbLocalFileBackupInterval.SelectedValue))
        Assert.Equal(CInt(Servers.Sql("SELECT COUNT(*) FROM tblCust_User WHERE LogonStatus IS NOT NULL")), frm.lstLoggedIn.Items.Count)
        PressStartStop(frm)
        Assert.False(frm.TimerStart.Enabled)
        Assert.Equal("&Start", frm.cmdCancel.Text)
    End Sub

    ' Logged-in users: the list shows those whose LogonStatus is set; Refresh (cmdRefreshLoggedIn,
    ' shown in manual mode) reloads it after the table changes and starts the countdown again.
    <Fact>
    Public Sub RefreshReloadsTheLoggedInUsers()
        Dim frm = OpenToolbox()
        Dim iUserId = CInt(Servers.Sql("SELECT TOP 1 UserId FROM tblCust_User WHERE LogonStatus IS NULL"))
        Try
            PressStartStop(frm)
            Dim iBefore = frm.lstLoggedIn.Items.Count
            Servers.Sql("UPDATE tblCust_User SET LogonStatus = 'In', LoggedInOn = 'FRONTDESK2' WHERE UserId = @p0", iUserId)
            GetType(frmToolbox).GetMethod("cmdRefreshLoggedIn_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(frm, {frm.cmdRefreshLoggedIn, EventArgs.Empty})
            Assert.Equal(iBefore + 1, frm.lstLoggedIn.Items.Count)
            Assert.Contains(frm.lstLoggedIn.Items.Cast(Of String)(), Function(s) s.EndsWith("| FRONTDESK2"))
            Assert.True(frm.TimerStart.Enabled)
        Finally
            Servers.Sql("UPDATE tblCust_User SET LogonStatus = NULL, LoggedInOn = NULL WHERE UserId = @p0", iUserId)
        End Try
    End Sub

    ' Settings: a typed folder on another machine, a picked folder, a cleared folder, the intervals and the backup
    ' time are saved to tblBackupConfig on close and shown again at the next start; a typed
    ' folder that does not exist or lies on this machine, and a local file interval longer than
    ' the online one, are refused.
    <Fact>
    Public Sub SettingsAreSavedAndShownAfterARestart()
        Dim sShare = "/synetec-nas/backups"
        Directory.CreateDirectory(sShare)
        Directory.CreateDirectory("/synetec-nas/old")
        Dim sPicked = "\\synetec-nas\old"
        Dim saved = {"DataPath1", "DataPath2", "FileLocalIntervalType", "FileOnlineIntervalType", "BackupTime", "FilePath1", "CopyToFilePath1YN", "CopyToDataPath2YN", "FileOnlineYN"}.Select(Function(c) Servers.Sql("SELECT " & c & " FROM tblBackupConfig")).ToArray()
        Try
            Servers.Sql("UPDATE tblBackupConfig SET FilePath1 = @p0, CopyToFilePath1YN = 1, FileOnlineYN = 1", "\\synetec-nas\old\")
            Dim frm = OpenToolbox()
            Assert.True(frm.chkFileBackupOnline.Checked)
            PressStartStop(frm)
            frm.txtDataFolder1.Text = "\\synetec-nas\backups"
            frm.ValidateChildren()
            frm.cmdFileFolder1Clear.PerformClick()
            ' With no last folder stored (NULL), the picker would open on the Desktop.
            Servers.Sql("UPDATE tblCust_User SET LastDocOpenedPath = NULL WHERE UserId = 1")
            Assert.Equal(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), LastDocOpenedPathGet(1))
            ' Picked: the folder picker opens on the user's last folder, and OK takes it.
            Servers.Sql("UPDATE tblCust_User SET LastDocOpenedPath = @p0 WHERE UserId = 1", sPicked)
            Using New DialogAnswerer()
                frm.cmdDataFolder2.PerformClick()
            End Using
            frm.cmbOnlineFileBackupInterval.SelectedValue = "Qtr"
            frm.cmbLocalFileBackupInterval.SelectedValue = "Mo"
            frm.BackupTime.Value = Today.AddHours(23).AddMinutes(15)
            CloseToolbox(frm)
            Assert.Equal("\\synetec-nas\backups\", Servers.Sql("SELECT DataPath1 FROM tblBackupConfig"))
            Assert.Equal(sPicked & "\", Servers.Sql("SELECT DataPath2 FROM tblBackupConfig"))
            Assert.Equal("", Servers.Sql("SELECT FilePath1 FROM tblBackupConfig"))

            frm = OpenToolbox()
            Assert.Equal("\\synetec-nas\backups\", frm.txtDataFolder1.Text)
            Assert.Equal(sPicked & "\", frm.txtDataFolder2.Text)
            Assert.True(frm.chkDataFolder2.Checked)
            Assert.Equal("", frm.txtFileFolder1.Text)
            Assert.False(frm.chkFileFolder1.Checked)
            Assert.Equal("Mo", frm.cmbLocalFileBackupInterval.SelectedValue)
            Assert.Equal("Qtr", frm.cmbOnlineFileBackupInterval.SelectedValue)
            Assert.Equal(New TimeSpan(23, 15, 0), frm.BackupTime.Value.TimeOfDay)

            ' Refused: a folder that does not exist, and one on this machine.
            PressStartStop(frm)
            For Each sFolder In {"\\synetec-nas\missing", Path.GetTempPath()}
                frm.txtDataFolder1.Text = sFolder
                Assert.False(frm.ValidateChildren())
            Next
            frm.txtDataFolder1.Text = "\\synetec-nas\backups\"
            ' Refused: a local file interval longer than the online one.
            frm.cmbOnlineFileBackupInterval.SelectedValue = "Mo"
            frm.cmbLocalFileBackupInterval.SelectedValue = "Qtr"
            Assert.False(frm.ValidateChildren())
            frm.cmbLocalFileBackupInterval.SelectedValue = "Week"
            Assert.True(frm.ValidateChildren())
            CloseToolbox(frm)
            Assert.Equal("\\synetec-nas\backups\", Servers.Sql("SELECT DataPath1 FROM tblBackupConfig"))
        Finally
            Servers.Sql("UPDATE tblBackupConfig SET DataPath1 = @p0, DataPath2 = @p1, FileLocalIntervalType = @p2, FileOnlineIntervalType = @p3, BackupTime = @p4, FilePath1 = @p5, CopyToFilePath1YN = @p6, CopyToDataPath2YN = @p7, FileOnlineYN = @p8", saved)
            Servers.Sql("UPDATE tblCust_User SET LastDocOpenedPath = NULL WHERE UserId = 1")
            Directory.Delete("/synetec-nas", True)
        End Try
    End Sub
End Class
