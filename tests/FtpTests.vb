Imports System.Net
Imports System.Net.Sockets
Imports SyneTec

' A local FTP server for one test: Debian's pyftpdlib on 127.0.0.1 at a free port, writable, for
' one user, serving a temp home folder; cs5.ini [csbu] points at it while the test runs.
Public NotInheritable Class LocalFtpServer
    Implements IDisposable
    Public Const User As String = "synetec-test", Password As String = "pw-synetec-test"
    Public ReadOnly Port As Integer, Home As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ftphome-" & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly _server As System.Diagnostics.Process, _saved As New Dictionary(Of String, String)

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start() : Port = CType(probe.LocalEndpoint, IPEndPoint).Port : probe.Stop()
        Dim python = If(File.Exists("/usr/bin/python3"), "/usr/bin/python3", "python3")
        _server = System.Diagnostics.Process.Start(New ProcessStartInfo(python, $"-m pyftpdlib -i 127.0.0.1 -p {Port} -w -u {User} -P {Password} -d ""{Home}""") With {.UseShellExecute = False, .RedirectStandardError = True})
        _server.BeginErrorReadLine()
        For i = 1 To 100
            Try
                Using c As New TcpClient("127.0.0.1", Port) : Exit For : End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
        For Each kv In {"ftpHostName=localhost", $"ftpPort={Port}", $"ftpUserName={User}", $"ftpPwd={Password}", "ftpDirPrefix="}
            Dim k = kv.Split("="c)
            _saved(k(0)) = modINI.IniSettingRead("csbu", k(0), "cs5.ini")
            modINI.IniSettingWrite("csbu", k(0), k(1), "cs5.ini")
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each kv In _saved
            modINI.IniSettingWrite("csbu", kv.Key, If(kv.Value = "", Nothing, kv.Value), "cs5.ini") ' Nothing: no key
        Next
        If Not _server.HasExited Then _server.Kill()
        _server.WaitForExit(5000)
        Directory.Delete(Home, True)
    End Sub
End Class

Public Class FtpTests
    ' The online data backup as the toolbox sends it once the gate is open: the split set's
    ' encrypted parts of one stamp (not an older stamp's) and the DB-checks file under
    ' ftpDirPrefix arrive byte for byte, with the progress bar driven to 100.
    <Fact>
    Public Sub SplitSetAndDBChecksFileLandOnTheFtpServer()
        modGlobal.bInteractive = False
        Dim sLocal = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "ftplocal-" & Guid.NewGuid().ToString("N"))).FullName
        Try
            Using server As New LocalFtpServer()
                Dim rnd As New Random(5)
                Dim parts = {".z01.cs5", ".z02.cs5", ".z03.cs5"}.Select(Function(x) Path.Combine(sLocal, "1234.Clinic.20240101.120000" & x)).ToArray()
                For Each f In parts.Concat({Path.Combine(sLocal, "1234.Clinic.20240101.110000.z01.cs5"), Path.Combine(sLocal, "dbchecks.zip.chk")})
                    Dim data(rnd.Next(100000, 400000)) As Byte : rnd.NextBytes(data) : File.WriteAllBytes(f, data)
                Next
                Directory.CreateDirectory(Path.Combine(server.Home, "checks"))
                modINI.IniSettingWrite("csbu", "ftpDirPrefix", "checks/", "cs5.ini")

                Assert.True(modDataBackup.SendDataFileFTP(parts(0), AddressOf SyneTec.My.MyProject.Forms.frmToolbox.FTPTransferProgression))
                Assert.True(modDataBackup.SendDBChecksFileFTP(Path.Combine(sLocal, "dbchecks.zip.chk")))

                For Each f In parts
                    Assert.Equal(File.ReadAllBytes(f), File.ReadAllBytes(Path.Combine(server.Home, Path.GetFileName(f))))
                Next
                Assert.False(File.Exists(Path.Combine(server.Home, "1234.Clinic.20240101.110000.z01.cs5")))
                Assert.Equal(File.ReadAllBytes(Path.Combine(sLocal, "dbchecks.zip.chk")), File.ReadAllBytes(Path.Combine(server.Home, "checks", "dbchecks.zip.chk")))
                Assert.Equal(100, SyneTec.My.MyProject.Forms.frmToolbox.pbrStatus.Value)
            End Using
        Finally
            Directory.Delete(sLocal, True)
        End Try
    End Sub

    ' A wrong FTP password: the server's 530 ends in the code's own reply-error path and log entry.
    <Fact>
    Public Sub WrongPasswordEndsInTheReplyErrorPath()
        modGlobal.bInteractive = False
        Dim sFile = Path.GetTempFileName()
        Try
            Using server As New LocalFtpServer()
                modINI.IniSettingWrite("csbu", "ftpPwd", "wrong", "cs5.ini")
                Assert.False(modDataBackup.SendDBChecksFileFTP(sFile))
                Assert.Contains("FTP reply error: 530", File.ReadAllText(modGlobal.gLogFileName))
                Assert.Empty(Directory.GetFiles(server.Home))
            End Using
        Finally
            File.Delete(sFile)
        End Try
    End Sub
End Class
