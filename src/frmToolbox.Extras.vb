Imports System.Environment
Partial Public Class frmToolbox
    Inherits System.Windows.Forms.Form

    'the secret page
    'it won't been enabled until you double click the label5
    Private Sub Label5_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Label5.DoubleClick
        On Error Resume Next
        Dim strBackDoor As String
        ' The code is built from the local clock at the moment of the double-click: month initial,
        ' month number, weekday initial, day, two-digit year, 24-hour HHmm, then the weekday
        ' initial again.
        strBackDoor = Strings.Left(DateTime.Now.ToString("MMM"), 1) & DateAndTime.DatePart("m", DateTime.Now) & Strings.Left(DateTime.Now.ToString("ddd"), 1) & DateAndTime.DatePart("d", DateTime.Now) & Strings.Right(CStr(DateAndTime.DatePart("yyyy", DateTime.Now)), 2) & DateTime.Now.ToString("HHmm") & Strings.Left(DateTime.Now.ToString("ddd"), 1)

        Dim strPasswd As String = ""
        ' Cancelling the prompt returns an empty string, which cannot match the non-empty code.
        strPasswd = InputBox("Enter the backdookr password", "Password?")
        ' The match ignores case, and the code is fixed before the prompt opens, so an entry made
        ' after the minute rolls over fails.
        If strPasswd.ToUpper = strBackDoor.ToUpper Then
            chkDataBackupLocal.Enabled = True
            chkDataBackupOnline.Enabled = True
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        modCleanup.LogFileCleanup()
    End Sub

    Private Sub cmdWinSchdTaskAdd_Click(sender As Object, e As EventArgs) Handles cmdWinSchdTaskAdd.Click
        ' The picker value and both text boxes are passed as they stand, without checks here.
        SchdTask.WinSchdTaskAdd(BackupTime.Value, txtUserId.Text, txtUserPwd.Text)
    End Sub
End Class
