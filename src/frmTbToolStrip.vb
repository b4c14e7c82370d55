''' <summary>
''' The toolbox's backup options list; modGlobal.SaveLastSetting writes its check states to
''' cs5.ini [tb5] BackupChk0 to BackupChk5.
''' </summary>
Public Class frmTbToolStrip
	Inherits System.Windows.Forms.Form

	Friend WithEvents clbBackupOptions As System.Windows.Forms.CheckedListBox

	Public Sub New()
		Me.clbBackupOptions = New System.Windows.Forms.CheckedListBox()
		Me.clbBackupOptions.Dock = System.Windows.Forms.DockStyle.Fill
		Me.clbBackupOptions.Items.AddRange(New Object() {"Backup", "Remove old", "DB Check", "Update Stats", "DB Cleanup", "Archive Appts"})
		Me.Controls.Add(Me.clbBackupOptions)
		Me.Text = "Backup Options"
	End Sub
End Class
