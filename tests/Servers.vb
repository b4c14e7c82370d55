Imports System.Data.SqlClient

' The stand-in servers for the tests that need them (stubs/servers.sh: SQL Server, FTP, SMTP and
' the support web service), started once per run, with cs5.ini beside the program pointed at this
' machine.
Friend Module Servers
    Private bStarted As Boolean

    ' The checkout's top folder (tests/bin/Debug/net48 lies four levels below it).
    ReadOnly Property Top As String
        Get
            Return Path.GetFullPath(Path.Combine(My.Application.Info.DirectoryPath, "..", "..", "..", ".."))
        End Get
    End Property

    ReadOnly Property DataDir As String
        Get
            Return Path.Combine(My.Application.Info.DirectoryPath, "servers")
        End Get
    End Property

    Sub EnsureStarted()
        modGlobal.bInteractive = False
        If bStarted Then Return
        Using p = Diagnostics.Process.Start(New ProcessStartInfo("bash", $"""{Top}/stubs/servers.sh"" ""{DataDir}""") With {.UseShellExecute = False})
            p.WaitForExit()
            Assert.Equal(0, p.ExitCode)
        End Using
        modINI.IniSettingWrite("v5", "SQLServerMachine", Environment.MachineName)
        modINI.IniSettingWrite("tb5", "BackupPath", Path.Combine(DataDir, "DocRoot", "Backups") & "/")
        ' The clinic program's data folder, whose logs the toolbox archives (C:\ProgramData\JalneDex 5).
        Directory.CreateDirectory(Path.Combine(My.Application.Info.DirectoryPath, "C:", "ProgramData", "JalneDex 5"))
        ' As start.sh: the program's folder stands for the Windows folder, and cmd.exe, schtasks and
        ' the Task Scheduler console stand-ins are on the PATH.
        Environment.SetEnvironmentVariable("windir", My.Application.Info.DirectoryPath)
        Environment.SetEnvironmentVariable("PATH", Path.Combine(Top, "stubs", "windows", "system32") & ":" & Environment.GetEnvironmentVariable("PATH"))
        ' The support web service's host is reached through the HTTP proxy, its stand-in (read at the
        ' first request).
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:42398")
        ' Tests run before this one may have found no server; the pools would repeat that error.
        SqlConnection.ClearAllPools()
        bStarted = True
    End Sub

    ' Runs SQL (values as @p0, @p1, ...) against cs5 and returns the first column of the first row.
    Function Sql(sSQL As String, ParamArray values As Object()) As Object
        Using cn As New SqlConnection(_fenrobexSQL.fenrobexSQLODBC("cs5")), cmd As New SqlCommand(sSQL, cn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' Pumps the form's messages until the condition holds, or fails after the given seconds.
    Sub WaitFor(condition As Func(Of Boolean), Optional seconds As Integer = 60)
        Dim dtEnd = Now.AddSeconds(seconds)
        While Not condition()
            Assert.True(Now < dtEnd, "timed out")
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub
End Module


' Answers OK in the dialogs the program opens (a folder picker keeps the folder it opened on), as
' a user would; the answer is posted, so that the dialog's own loop takes it.
Friend Class DialogAnswerer
    Implements IDisposable
    Private WithEvents oTimer As New Windows.Forms.Timer With {.Interval = 100, .Enabled = True}

    Private Sub oTimer_Tick(sender As Object, e As EventArgs) Handles oTimer.Tick
        For Each f In Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().Where(Function(x) x.Modal).ToList()
            f.BeginInvoke(New Action(Sub() f.DialogResult = Windows.Forms.DialogResult.OK))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oTimer.Dispose()
    End Sub
End Class
