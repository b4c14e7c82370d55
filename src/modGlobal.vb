Option Compare Binary
Option Explicit On
Option Strict On

Partial Module modGlobal

    ''' <summary>
    ''' Id of the tblBackupLog row for the current run. backupDatabaseSMO and SendDataFileFTP pass
    ''' it to LogBackupUpdate when recording durations.
    ''' </summary>
    Public gBackupLogId As Long
    Public gDBBackupCompletedYN As Boolean

    ''' <summary>
    ''' Saves the check state of one option in clbBackupOptions to cs5.ini under tb5, as Yes or No.
    ''' Items 0 to 5 map to the keys BackupChk0 to BackupChk5. An intBackupItem outside 0 to 5
    ''' matches no Case, and nothing is written.
    ''' </summary>
    Public Sub SaveLastSetting(ByVal intBackupItem As Integer)
        Dim intCounter As Integer

        'NOTE: intBackupItems:
        '0 = Backup
        '1 = Remove old
        '2 = DB Check
        '3 = Update Stats
        '4 = DB Cleanup
        '5 = Archive Appts

        For intCounter = 0 To frmTbToolStrip.clbBackupOptions.Items.Count - 1
            Select Case intBackupItem
                Case 0
                    ' The CheckState's enum name is compared with "Checked", so Indeterminate is
                    ' saved as No. The comparison is exact because of Option Compare Binary.
                    modINI.IniSettingWrite("tb5", "BackupChk0", If(frmTbToolStrip.clbBackupOptions.GetItemCheckState(0).ToString = "Checked", "Yes", "No"), "cs5.ini")
                Case 1
                    modINI.IniSettingWrite("tb5", "BackupChk1", If(frmTbToolStrip.clbBackupOptions.GetItemCheckState(1).ToString = "Checked", "Yes", "No"), "cs5.ini")
                Case 2
                    modINI.IniSettingWrite("tb5", "BackupChk2", If(frmTbToolStrip.clbBackupOptions.GetItemCheckState(2).ToString = "Checked", "Yes", "No"), "cs5.ini")
                Case 3
                    modINI.IniSettingWrite("tb5", "BackupChk3", If(frmTbToolStrip.clbBackupOptions.GetItemCheckState(3).ToString = "Checked", "Yes", "No"), "cs5.ini")
                Case 4
                    modINI.IniSettingWrite("tb5", "BackupChk4", If(frmTbToolStrip.clbBackupOptions.GetItemCheckState(4).ToString = "Checked", "Yes", "No"), "cs5.ini")
                Case 5
                    modINI.IniSettingWrite("tb5", "BackupChk5", If(frmTbToolStrip.clbBackupOptions.GetItemCheckState(5).ToString = "Checked", "Yes", "No"), "cs5.ini")
            End Select
        Next intCounter

    End Sub

End Module
