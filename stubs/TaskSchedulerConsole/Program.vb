' Stand-in for the Windows Task Scheduler console (taskschd.msc, started by
' stubs/windows/system32/taskschd.msc): a window that lists the tasks the Task Scheduler stand-in
' (stubs/TaskScheduler.vb) keeps in %windir%\system32\Tasks, with their trigger, action and account.
Module Program
    Sub Main()
        Dim sTasks = IO.Path.Combine(If(Environment.GetEnvironmentVariable("windir"), ""), "system32", "Tasks")
        Dim lvwTasks As New ListView With {.Dock = DockStyle.Fill, .View = View.Details, .FullRowSelect = True}
        For Each sColumn In {"Name", "Status", "Triggers", "Action", "Run As", "Author"}
            lvwTasks.Columns.Add(sColumn, 150)
        Next
        If IO.Directory.Exists(sTasks) Then
            For Each sFile In IO.Directory.GetFiles(sTasks)
                Dim xTask = XElement.Load(sFile)
                ' Only the first CalendarTrigger is shown, while the Windows console describes
                ' every trigger of a task.
                Dim xTrigger = xTask.<Triggers>.<CalendarTrigger>.FirstOrDefault()
                lvwTasks.Items.Add(New ListViewItem({
                    IO.Path.GetFileName(sFile),
                    If(xTask.<Settings>.<Enabled>.Value = "false", "Disabled", "Ready"),
                    If(xTrigger Is Nothing, "", "At " & xTrigger.<StartBoundary>.Value.Substring(11, 5) & " every " & xTrigger...<DaysInterval>.Value & " day(s)"),
                    (xTask.<Actions>.<Exec>.<Command>.Value & " " & xTask.<Actions>.<Exec>.<Arguments>.Value).Trim(),
                    xTask.<Principals>.<Principal>.<UserId>.Value,
                    xTask.<RegistrationInfo>.<Author>.Value}))
            Next
        End If
        Dim frmConsole As New Form With {.Text = "Task Scheduler (Local) - Task Scheduler Library", .Width = 960, .Height = 360}
        frmConsole.Controls.Add(lvwTasks)
        Application.Run(frmConsole)
    End Sub
End Module
