Imports System.Collections.Generic
Imports System.Linq
Imports System.Diagnostics
Imports System.Reflection
Imports System.Windows.Forms
Imports SyneTec

' Restore (issue 7): backups made by the program's own zip and encrypt steps come back through
' frmDecrypt, and the two access checks refuse a wrong password. The tests start behind the
' support password: the decrypt path runs with the controls enabled as a right password leaves
' them. No database is needed; the lookups that try it only log their error.
Public Class ZipRestoreTests
    Implements IDisposable
    Const Stamp As String = "20261215.104512"

    Public Sub Dispose() Implements IDisposable.Dispose
        TestData.DeleteFolders()
    End Sub

    ' A data backup: the .bak and .log are zipped (ZipDataFile) and encrypted to .cs5
    ' (EncDataFile); cmdDecrypt decrypts it and unzips the .bak back beside the .cs5.
    <Fact>
    Public Sub DataBackupDecryptsAndUnzipsToTheOriginal()
        Dim sDir = TestData.NewFolder()
        Dim sBak = sDir & "\cs5." & Stamp & ".bak"
        Dim bak = TestData.WriteRandom(sBak, 1500000)
        File.WriteAllText(sDir & "\cs5." & Stamp & ".log", "backup log")

        Dim sZip = modDataBackup.ZipDataFile(sBak, False, True, New Xceed.Zip.ZipEvents, Stamp)
        Assert.EndsWith("." & Stamp & ".z01", sZip)
        Assert.True(modDataBackup.EncDataFile(sZip, True, "cs5"))
        Assert.False(File.Exists(sBak))
        Assert.False(File.Exists(sZip))

        Dim percents As New List(Of Integer)
        Using frm = TestData.DecryptFormBehindPassword()
            AddHandler frm._ZipEvents.ByteProgression, Sub(s, e) percents.Add(e.AllFilesBytes.Percent)
            TestData.Decrypt(frm, sZip & ".cs5")
        End Using
        Assert.Equal(bak, File.ReadAllBytes(sBak))
        Assert.Equal("backup log", File.ReadAllText(sDir & "\cs5." & Stamp & ".log"))
        Assert.Equal(100, percents.Last())
    End Sub

    ' A file backup: two folders zipped (ZipDataFolders, thumbs.db left out) and encrypted;
    ' cmdDecrypt decrypts it and UnzipFiles puts the folders' files under cs5Files<stamp>.
    <Fact>
    Public Sub FileBackupDecryptsAndUnzipsToTheOriginalFolders()
        Dim sRoot = TestData.NewFolder()
        Directory.CreateDirectory(sRoot & "\Backups")
        Dim sZip = sRoot & "\Backups\" & "1001.Clinic." & Stamp & ".zip"
        Dim img As Byte()

        ' The folder list holds paths below PathRoot, which comes from the database: "" without
        ' one, else a Windows path such as "C:\csv5data\", relative here, so both are taken from
        ' the current folder. (Under Mono, Directory.Exists takes a relative "C:\csv5data\Images"
        ' as one literal name while file streams map its "\"; the folders are made for both.)
        Dim sCurrent = Environment.CurrentDirectory
        Try
            Environment.CurrentDirectory = sRoot
            Dim sPathRoot = modSystemPath.GetSystemPath("PathRoot")
            Dim sImages = Path.GetFullPath(sPathRoot & "Images"), sLetters = Path.GetFullPath(sPathRoot & "Letters")
            img = TestData.WriteRandom(sImages & "\P1\scan.jpg", 300000)
            File.WriteAllText(sImages & "\thumbs.db", "thumbs")
            Directory.CreateDirectory(sLetters)
            File.WriteAllText(sLetters & "\note.txt", "a letter")
            Directory.CreateDirectory(sPathRoot & "Images")
            Directory.CreateDirectory(sPathRoot & "Letters")
            Assert.True(modFileBackup.ZipDataFolders(New List(Of String) From {"Images", "Letters"}, #1/1/1990#, sZip, New Xceed.Zip.ZipEvents, False, Stamp, 0))
        Finally
            Environment.CurrentDirectory = sCurrent
        End Try
        Dim sZ01 = Path.ChangeExtension(sZip, "z01")
        Assert.True(modDataBackup.EncDataFile(sZ01, False, "cf5"))

        Using frm = TestData.DecryptFormBehindPassword()
            TestData.Decrypt(frm, sZ01 & ".cf5")
        End Using
        Dim sOut = sRoot & "\Backups\cs5Files" & Stamp
        Assert.Equal(img, File.ReadAllBytes(sOut & "\Images\P1\scan.jpg"))
        Assert.Equal("a letter", File.ReadAllText(sOut & "\Letters\note.txt"))
        Assert.False(File.Exists(sOut & "\Images\thumbs.db"))
    End Sub

    ' A split data backup (the online one) is a numbered set .z01, .z02, ... of parts of cs5.ini's
    ' FTPUploadSize megabytes once ZipDataFile has renamed its .zip, and UnzipDataFile reads the
    ' set back.
    <Fact>
    Public Sub SplitDataBackupIsANumberedSetThatUnzips()
        Dim sDir = TestData.NewFolder()
        Dim sBak = sDir & "\cs5." & Stamp & ".bak"
        Dim bak = TestData.WriteRandom(sBak, 2800000)
        modINI.IniSettingWrite("tb5", "FTPUploadSize", "1")
        Dim sZip As String
        Try
            sZip = modDataBackup.ZipDataFile(sBak, True, True, New Xceed.Zip.ZipEvents, Stamp)
        Finally
            modINI.IniSettingDelete("tb5", "FTPUploadSize")
        End Try
        Dim sSet = Path.GetFileNameWithoutExtension(sZip)
        Assert.Equal({sSet & ".z01", sSet & ".z02", sSet & ".z03"}, Directory.GetFiles(sDir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
        Assert.All(Directory.GetFiles(sDir), Sub(f) Assert.True(New FileInfo(f).Length <= 1048576))

        Using frm = TestData.DecryptFormBehindPassword()
            Assert.Equal(bak, File.ReadAllBytes(frm.UnzipDataFile(sZip, sDir & "\", frm._ZipEvents)))
        End Using
    End Sub

    ' A zip whose name no longer carries the stamp it was made with gets the wrong password from
    ' UnzipDataFile, which refuses it with its own message.
    <Fact>
    Public Sub WrongZipPasswordIsRefused()
        Dim sDir = TestData.NewFolder()
        Dim sBak = sDir & "\cs5." & Stamp & ".bak"
        TestData.WriteRandom(sBak, 20000)
        Dim sZip = modDataBackup.ZipDataFile(sBak, False, True, New Xceed.Zip.ZipEvents, Stamp)
        Dim sOther = sZip.Replace(Stamp, "20261215.000000")
        File.Move(sZip, sOther)

        Using frm = TestData.DecryptFormBehindPassword()
            Dim sLog = TestData.LogOf(Sub() Assert.Equal("", frm.UnzipDataFile(sOther, sDir & "\", frm._ZipEvents)))
            Assert.Contains("Invalid Zip file password.", sLog)
        End Using
        Assert.False(File.Exists(sBak))
    End Sub

    ' The two access checks, driven as a user would with a wrong entry.
    <Fact>
    Public Sub WrongSupportAndDatePasswordsAreRefused()
        modGlobal.bInteractive = False
        Using frm As New frmDecrypt()
            frm.Show()
            frm.txtPwd.Text = "not the password"
            Dim sLog = TestData.LogOf(Sub() frm.cmdPassword.PerformClick())
            Assert.Contains("Invalid decryption password.", sLog)
            Assert.False(frm.cmdDecrypt.Enabled)
            Assert.False(frm.cmdOpenBackupFile.Enabled)
            Assert.False(frm.txtEncPathFileName.Enabled)
            Assert.True(frm.txtPwd.Enabled)
        End Using

        Using tb As New frmToolbox()
            tb.chkDataBackupLocal.Enabled = False
            tb.chkDataBackupOnline.Enabled = False
            ' The date password is asked in an InputBox: type a wrong one and press OK.
            Dim bAnswered = False
            Using tmr As New Timer With {.Interval = 200}
                AddHandler tmr.Tick, Sub()
                                         For Each f In Application.OpenForms.Cast(Of Form)().Where(Function(x) x IsNot tb AndAlso x.Modal).ToList()
                                             Dim txt = TestData.Controls(f).OfType(Of TextBox)().FirstOrDefault()
                                             Dim ok = If(TryCast(f.AcceptButton, Button), TestData.Controls(f).OfType(Of Button)().FirstOrDefault(Function(b) b.Text.Replace("&", "") = "OK"))
                                             If txt IsNot Nothing AndAlso ok IsNot Nothing Then
                                                 txt.Text = "wrong" : bAnswered = True : ok.PerformClick()
                                             End If
                                         Next
                                     End Sub
                tmr.Start()
                GetType(Control).GetMethod("OnDoubleClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(tb.Label5, {EventArgs.Empty})
            End Using
            Assert.True(bAnswered)
            Assert.False(tb.chkDataBackupLocal.Enabled)
            Assert.False(tb.chkDataBackupOnline.Enabled)
        End Using
    End Sub
End Class

' Test data and the steps the tests share.
Friend Module TestData
    Private ReadOnly m_folders As New List(Of String)

    ' A new empty folder under the temp folder; DeleteFolders removes it after the test.
    Function NewFolder() As String
        modGlobal.bInteractive = False
        ' The INI stand-in looks for a bare "cs5.ini" in WINDIR, else in the current folder.
        If String.IsNullOrEmpty(Environment.GetEnvironmentVariable("WINDIR")) Then Environment.SetEnvironmentVariable("WINDIR", My.Application.Info.DirectoryPath)
        Dim sDir = Path.Combine(Path.GetTempPath(), "ZipRestoreTests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sDir)
        m_folders.Add(sDir)
        Return sDir
    End Function

    ' Best effort. Under Mono with MONO_IOMAP a folder made with a literal "\" in its name can't
    ' be reached by a full path, so rm does it there.
    Sub DeleteFolders()
        For Each sDir In m_folders
            Try
                If Path.DirectorySeparatorChar = "/"c Then
                    System.Diagnostics.Process.Start(New ProcessStartInfo("rm", "-rf """ & sDir & """") With {.UseShellExecute = False}).WaitForExit()
                Else
                    Directory.Delete(sDir, True)
                End If
            Catch
            End Try
        Next
        m_folders.Clear()
    End Sub

    Function WriteRandom(sFile As String, lLength As Integer) As Byte()
        Dim b(lLength - 1) As Byte
        Call New Random(lLength).NextBytes(b)
        For i = 0 To b.Length - 1 Step 3   ' partly compressible, like real data
            b(i) = 0
        Next
        Directory.CreateDirectory(Path.GetDirectoryName(sFile))
        File.WriteAllBytes(sFile, b)
        Return b
    End Function

    ' frmDecrypt shown, with its controls as the support password check leaves them when passed.
    Function DecryptFormBehindPassword() As frmDecrypt
        modGlobal.bInteractive = False
        Dim frm As New frmDecrypt()
        frm.Show()
        frm.txtEncPathFileName.Enabled = True
        frm.cmdOpenBackupFile.Enabled = True
        frm.cmdDecrypt.Enabled = True
        frm.txtPwd.Enabled = False
        frm.cmdPassword.Enabled = False
        Return frm
    End Function

    ' The backup file is picked and Decrypt pressed.
    Sub Decrypt(frm As frmDecrypt, sBackup As String)
        frm.txtEncPathFileName.Text = sBackup
        frm.cmdDecrypt.PerformClick()
    End Sub

    ' What the program logs while the action runs.
    Function LogOf(action As Action) As String
        LogEntryAdd("ZipRestoreTests")
        Dim lStart = New FileInfo(modGlobal.gLogFileName).Length
        action()
        Using fs As New FileStream(modGlobal.gLogFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            fs.Position = lStart
            Return New StreamReader(fs).ReadToEnd()
        End Using
    End Function

    Function Controls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(Controls(x)))
    End Function
End Module
