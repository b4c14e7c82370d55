Imports SyneTec

Public Class StartTests
    ' The start: the main form is made from its designer and resources, and the cs5.ini check passes
    ' on the shipped settings file, with its findings logged.
    <Fact>
    Public Sub MainFormOpensAndIniCheckPasses()
        Dim sIni = Path.Combine(My.Application.Info.DirectoryPath, "cs5.ini")
        File.WriteAllText(sIni, File.ReadAllText(sIni).Replace("SQLServerMachine=vm", "SQLServerMachine=" & Environment.MachineName))
        Using frm As New frmToolbox()
            Assert.NotNull(frm.Icon)
        End Using
        Assert.True(modINI.CheckIniSettings())
        Assert.Contains("cs5.ini check complete.", File.ReadAllText(modGlobal.gLogFileName))
    End Sub

    ' The cs5.ini check refuses a settings file made for another machine or missing the support
    ' password, and fills in the entries that have a default.
    <Fact>
    Public Sub IniCheckRefusesAnotherMachineAndFillsDefaults()
        Dim sIni = Path.Combine(My.Application.Info.DirectoryPath, "cs5.ini")
        Dim sKept = File.ReadAllText(sIni)
        Try
            modINI.IniSettingWrite("v5", "SQLServerMachine", "FRONTDESK2")
            modINI.IniSettingDelete("v5", "CSRegPwd")
            modINI.IniSettingDelete("v5", "SQLServerInstance")
            modINI.IniSettingDelete("v5", "CommandTimeout")
            Assert.False(modINI.CheckIniSettings())
            Assert.Contains("missing: " & vbCrLf & vbTab & "SQLServerMachine, v5 -> CSRegPwd" & vbCrLf, File.ReadAllText(modGlobal.gLogFileName))
            Assert.Equal("cs5express", modINI.IniSettingRead("v5", "SQLServerInstance"))
            Assert.Equal("600", modINI.IniSettingRead("v5", "CommandTimeout"))
        Finally
            File.WriteAllText(sIni, sKept)
        End Try
    End Sub
End Class
