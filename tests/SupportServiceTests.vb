Imports SyneTec

' The support web service (issue 9) through clsws_wsSupport, with its stand-in: the hot fixes,
' the version check and the refused key update. Each test starts from the stand-in's shipped data.
<Collection("Toolbox")>
Public Class SupportServiceTests
    Private ReadOnly m_sData As String = Path.Combine(Servers.DataDir, "support.xml")

    Public Sub New()
        Servers.EnsureStarted()
        File.Copy(Path.Combine(Servers.Top, "stubs", "SupportService", "support.xml"), m_sData, True)
        Servers.Sql("UPDATE tblSystemPath SET Description = 'Patient images' WHERE PathKeyCode = 'PathImages'")
    End Sub

    Private Function SupportData() As XElement
        Return XElement.Load(m_sData)
    End Function

    ' Hot fixes: the served fix changes the database and is marked run; the failing one (not
    ' fail-on-error) is logged, reported by e-mail and marked with its error, and processing goes
    ' on; a second run finds nothing new.
    <Fact>
    Public Sub HotFixesAreAppliedReportedAndNotServedAgain()
        Dim sMail = Path.Combine(Servers.DataDir, "mail.log")
        Dim lMailLength = New FileInfo(sMail).Length
        Assert.True(modHotFix.Process())
        Assert.Equal("Patient images and x-rays", CStr(Servers.Sql("SELECT Description FROM tblSystemPath WHERE PathKeyCode = 'PathImages'")))
        Assert.Contains("An error occurred executing HotFixID  (102)", File.ReadAllText(modGlobal.gLogFileName))
        Assert.Contains("tblPatientRecall", SupportData().<hotfix>.Single(Function(x) x.@HotFixId = "102").@HotFixErrDesc)
        Assert.All(SupportData().<hotfix>, Sub(x) Assert.NotNull(x.@RanDT))
        Servers.WaitFor(Function() File.ReadAllText(sMail).Substring(CInt(lMailLength)).Contains("CS5 Backups Errored during HotFix processing!"))

        Assert.True(modHotFix.Process())
        Assert.EndsWith("No HotFix to process", File.ReadAllLines(modGlobal.gLogFileName).Reverse().Skip(1).First())
    End Sub

    ' A failing fix that is to fail on error stops the run: the fixes after it are left unrun.
    <Fact>
    Public Sub FailOnErrorStopsTheRun()
        Dim xData = SupportData()
        xData.<hotfix>.Single(Function(x) x.@HotFixId = "101").@ProcOrder = "3"
        xData.<hotfix>.Single(Function(x) x.@HotFixId = "102").@FailOnErrorYN = "True"
        xData.Save(m_sData)
        Assert.False(modHotFix.Process())
        Assert.Equal("Patient images", CStr(Servers.Sql("SELECT Description FROM tblSystemPath WHERE PathKeyCode = 'PathImages'")))
        Assert.Null(SupportData().<hotfix>.Single(Function(x) x.@HotFixId = "101").@RanDT)
    End Sub

    ' The version check: the current version passes; an older one passes until the required
    ' version's date and is locked out after it.
    <Theory>
    <InlineData("current", 1, True)>
    <InlineData("9.9.9", 30, True)>
    <InlineData("9.9.9", -1, False)>
    Public Sub VersionCheck(sCurVer As String, iReqDays As Integer, bValid As Boolean)
        Dim xData = SupportData()
        xData.<version>.@CurVerNum = If(sCurVer = "current", fenrobexProjectVerOnly("", True), sCurVer)
        xData.<version>.@ReqVerNum = sCurVer
        xData.<version>.@ReqVerDT = Today.AddDays(iReqDays).ToString("yyyy-MM-dd")
        xData.Save(m_sData)
        Assert.Equal(bValid, modKeys.VerifyProjectVer())
    End Sub

    ' The key update asks the registration server, which finds no registration: UpdateKeys fails
    ' by its own path, and no key or clinic detail is written.
    <Fact>
    Public Sub KeyUpdateIsRefused()
        Dim sIni = File.ReadAllText(Path.Combine(My.Application.Info.DirectoryPath, "cs5.ini"))
        modGlobal.bKeyUpdateOk = False
        Assert.False(modKeys.UpdateKeys(modINI.IniSettingRead("v5", "CSRegEmail"), modINI.IniSettingRead("v5", "CSRegPwd")))
        Assert.False(modGlobal.bKeyUpdateOk)
        Assert.Contains("Update Keys failed: Invalid Email/Password", File.ReadAllText(modGlobal.gLogFileName))
        Assert.Equal(sIni, File.ReadAllText(Path.Combine(My.Application.Info.DirectoryPath, "cs5.ini")))
        Assert.Contains(vbTab & "CustDemo" & vbTab, File.ReadAllText(Path.Combine(Servers.DataDir, "support.log")))
    End Sub
End Class
