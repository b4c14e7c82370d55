Imports SyneTec

' The nightly backup task (issue 8) through the toolbox's buttons, with the Task Scheduler,
' cmd.exe/schtasks and LogonUser stand-ins.
<Collection("Toolbox")>
Public Class ScheduledTaskTests
    Implements IDisposable

    Private ReadOnly m_sTask As String = Path.Combine(My.Application.Info.DirectoryPath, "system32", "Tasks", "CS5NightlyBackup")

    Public Sub New()
        Servers.EnsureStarted()
        File.Delete(m_sTask)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim frm = SyneTec.My.MyProject.Forms.frmToolbox
        If frm.Visible Then ToolboxTests.CloseToolbox(frm)
        File.Delete(m_sTask)
    End Sub

    ' Create Schedule (System Acct) registers the task at BackupTime (local time, read back the same), running this program with
    ' -auto as SYSTEM; the next start finds it through schtasks and offers Remove, which deletes it.
    <Fact>
    Public Sub TaskIsCreatedFoundAtTheNextStartAndDeleted()
        Dim frm = ToolboxTests.OpenToolbox()
        ToolboxTests.PressStartStop(frm)
        Assert.True(frm.cmdTaskCreate.Visible)
        Assert.False(frm.cmdTaskDelete.Visible)
        frm.BackupTime.Value = #1/1/2013 11:30:00 PM#
        frm.cmdWinSchdTaskAdd.PerformClick()
        Dim xTask = XElement.Load(m_sTask)
        Assert.Equal("2013-01-01T23:30:00", xTask.<Triggers>.<CalendarTrigger>.<StartBoundary>.Value)
        Assert.Equal(New TimeSpan(23, 30, 0), SchdTask.GetNightlyBackupTaskTime().TimeOfDay)
        Assert.Equal(Windows.Forms.Application.ExecutablePath, xTask.<Actions>.<Exec>.<Command>.Value)
        Assert.Equal("-auto", xTask.<Actions>.<Exec>.<Arguments>.Value)
        Assert.Equal("SYSTEM", xTask.<Principals>.<Principal>.<UserId>.Value)

        ToolboxTests.CloseToolbox(frm)
        frm = ToolboxTests.OpenToolbox()
        ToolboxTests.PressStartStop(frm)
        Assert.True(frm.cmdTaskDelete.Visible)
        Assert.False(frm.cmdTaskCreate.Visible)
        frm.cmdTaskDelete.PerformClick()
        Assert.False(File.Exists(m_sTask))
        Assert.True(frm.cmdTaskCreate.Visible)
    End Sub

    ' Create Windows Task Schedule checks the account against this machine first: a wrong password
    ' is refused, and no task is made nor the account kept.
    <Fact>
    Public Sub WrongPasswordIsRefused()
        Dim frm = ToolboxTests.OpenToolbox()
        ToolboxTests.PressStartStop(frm)
        Dim sUserPwd = BackupConfig.Instance("").UserPwd
        frm.txtUserId.Text = Environment.UserName
        frm.txtUserPwd.Text = "not the password"
        frm.cmdTaskCreate.PerformClick()
        Assert.False(File.Exists(m_sTask))
        Assert.True(frm.cmdTaskCreate.Visible)
        Assert.Equal(sUserPwd, BackupConfig.Instance("").UserPwd)
    End Sub
End Class
