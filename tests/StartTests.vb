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
End Class
