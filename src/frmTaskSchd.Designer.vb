<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmTaskSchd
	Inherits System.Windows.Forms.Form

	'Form overrides dispose to clean up the component list.
	<System.Diagnostics.DebuggerNonUserCode()> _
	Protected Overrides Sub Dispose(ByVal disposing As Boolean)
		Try
			If disposing AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing)
		End Try
	End Sub

	'Required by the Windows Form Designer
	Private components As System.ComponentModel.IContainer

	'NOTE: The following procedure is required by the Windows Form Designer
	'It can be modified using the Windows Form Designer.  
	'Do not modify it using the code editor.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()
		Me.Label14 = New System.Windows.Forms.Label()
		Me.Label13 = New System.Windows.Forms.Label()
		Me.Label12 = New System.Windows.Forms.Label()
		Me.Label11 = New System.Windows.Forms.Label()
		Me.Label10 = New System.Windows.Forms.Label()
		Me.txtUserPwd = New System.Windows.Forms.TextBox()
		Me.txtUserId = New System.Windows.Forms.TextBox()
		Me.cmdTaskDelete = New System.Windows.Forms.Button()
		Me.cmdTaskCreate = New System.Windows.Forms.Button()
		Me.backupTime = New System.Windows.Forms.DateTimePicker()
		Me.SuspendLayout()
		'
		'Label14
		'
		Me.Label14.Font = New System.Drawing.Font("Tahoma", 7.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label14.Location = New System.Drawing.Point(215, 78)
		Me.Label14.Name = "Label14"
		Me.Label14.Size = New System.Drawing.Size(128, 37)
		Me.Label14.TabIndex = 39
		Me.Label14.Text = "Times near 12:00am MST may not complete correctly."
		Me.Label14.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'Label13
		'
		Me.Label13.Location = New System.Drawing.Point(214, 31)
		Me.Label13.Name = "Label13"
		Me.Label13.Size = New System.Drawing.Size(43, 18)
		Me.Label13.TabIndex = 37
		Me.Label13.Text = "Time:"
		Me.Label13.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'Label12
		'
		Me.Label12.Location = New System.Drawing.Point(12, 31)
		Me.Label12.Name = "Label12"
		Me.Label12.Size = New System.Drawing.Size(77, 18)
		Me.Label12.TabIndex = 32
		Me.Label12.Text = "Run As User:"
		Me.Label12.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
		'
		'Label11
		'
		Me.Label11.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label11.Location = New System.Drawing.Point(15, 52)
		Me.Label11.Name = "Label11"
		Me.Label11.Size = New System.Drawing.Size(63, 20)
		Me.Label11.TabIndex = 33
		Me.Label11.Text = "User ID:"
		Me.Label11.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'Label10
		'
		Me.Label10.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.Label10.Location = New System.Drawing.Point(15, 78)
		Me.Label10.Name = "Label10"
		Me.Label10.Size = New System.Drawing.Size(63, 20)
		Me.Label10.TabIndex = 35
		Me.Label10.Text = "Password:"
		Me.Label10.TextAlign = System.Drawing.ContentAlignment.MiddleRight
		'
		'txtUserPwd
		'
		Me.txtUserPwd.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtUserPwd.Location = New System.Drawing.Point(84, 78)
		Me.txtUserPwd.Name = "txtUserPwd"
		Me.txtUserPwd.Size = New System.Drawing.Size(124, 21)
		Me.txtUserPwd.TabIndex = 36
		Me.txtUserPwd.UseSystemPasswordChar = True
		'
		'txtUserId
		'
		Me.txtUserId.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.txtUserId.Location = New System.Drawing.Point(84, 52)
		Me.txtUserId.Name = "txtUserId"
		Me.txtUserId.Size = New System.Drawing.Size(124, 21)
		Me.txtUserId.TabIndex = 34
		'
		'cmdTaskDelete
		'
		Me.cmdTaskDelete.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdTaskDelete.Location = New System.Drawing.Point(457, 52)
		Me.cmdTaskDelete.Name = "cmdTaskDelete"
		Me.cmdTaskDelete.Size = New System.Drawing.Size(102, 34)
		Me.cmdTaskDelete.TabIndex = 41
		Me.cmdTaskDelete.Text = "Remove Windows Task Schedule"
		Me.cmdTaskDelete.UseVisualStyleBackColor = True
		'
		'cmdTaskCreate
		'
		Me.cmdTaskCreate.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.cmdTaskCreate.Location = New System.Drawing.Point(349, 52)
		Me.cmdTaskCreate.Name = "cmdTaskCreate"
		Me.cmdTaskCreate.Size = New System.Drawing.Size(102, 34)
		Me.cmdTaskCreate.TabIndex = 40
		Me.cmdTaskCreate.Text = "Create Windows Task Schedule"
		Me.cmdTaskCreate.UseVisualStyleBackColor = True
		'
		'backupTime
		'
		Me.backupTime.CalendarFont = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.backupTime.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
		Me.backupTime.Format = System.Windows.Forms.DateTimePickerFormat.Time
		Me.backupTime.Location = New System.Drawing.Point(214, 52)
		Me.backupTime.Name = "backupTime"
		Me.backupTime.ShowUpDown = True
		Me.backupTime.Size = New System.Drawing.Size(90, 21)
		Me.backupTime.TabIndex = 38
		Me.backupTime.Value = New Date(2013, 1, 1, 20, 0, 0, 0)
		'
		'frmTaskSchd
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
		Me.ClientSize = New System.Drawing.Size(794, 261)
		Me.Controls.Add(Me.Label14)
		Me.Controls.Add(Me.Label13)
		Me.Controls.Add(Me.Label12)
		Me.Controls.Add(Me.Label11)
		Me.Controls.Add(Me.Label10)
		Me.Controls.Add(Me.txtUserPwd)
		Me.Controls.Add(Me.txtUserId)
		Me.Controls.Add(Me.cmdTaskDelete)
		Me.Controls.Add(Me.cmdTaskCreate)
		Me.Controls.Add(Me.backupTime)
		Me.Name = "frmTaskSchd"
		Me.Text = "frmTaskSchd"
		Me.ResumeLayout(False)
		Me.PerformLayout()

	End Sub
	Friend WithEvents Label14 As System.Windows.Forms.Label
	Friend WithEvents Label13 As System.Windows.Forms.Label
	Friend WithEvents Label12 As System.Windows.Forms.Label
	Friend WithEvents Label11 As System.Windows.Forms.Label
	Friend WithEvents Label10 As System.Windows.Forms.Label
	Friend WithEvents txtUserPwd As System.Windows.Forms.TextBox
	Friend WithEvents txtUserId As System.Windows.Forms.TextBox
	Friend WithEvents cmdTaskDelete As System.Windows.Forms.Button
	Friend WithEvents cmdTaskCreate As System.Windows.Forms.Button
	Private WithEvents backupTime As System.Windows.Forms.DateTimePicker
End Class
