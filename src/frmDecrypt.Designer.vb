<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDecrypt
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmDecrypt))
        Me.txtPwd = New System.Windows.Forms.TextBox()
        Me.cmdPassword = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmdDecrypt = New System.Windows.Forms.Button()
        Me.pbrDecrypt = New System.Windows.Forms.ProgressBar()
        Me.lblProgress = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdOpenBackupFile = New System.Windows.Forms.Button()
        Me.txtEncPathFileName = New System.Windows.Forms.TextBox()
        Me.SuspendLayout()
        '
        'txtPwd
        '
        Me.txtPwd.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtPwd.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtPwd.Location = New System.Drawing.Point(71, 30)
        Me.txtPwd.Name = "txtPwd"
        Me.txtPwd.Size = New System.Drawing.Size(161, 21)
        Me.txtPwd.TabIndex = 0
        Me.txtPwd.UseSystemPasswordChar = True
        '
        'cmdPassword
        '
        Me.cmdPassword.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdPassword.Location = New System.Drawing.Point(236, 30)
        Me.cmdPassword.Name = "cmdPassword"
        Me.cmdPassword.Size = New System.Drawing.Size(75, 21)
        Me.cmdPassword.TabIndex = 1
        Me.cmdPassword.Text = "&Continue"
        Me.cmdPassword.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(8, 32)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(57, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Password:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(8, 8)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(318, 13)
        Me.Label3.TabIndex = 6
        Me.Label3.Text = "Please enter the admin 'backdoor' password, then click Continue."
        '
        'cmdDecrypt
        '
        Me.cmdDecrypt.Location = New System.Drawing.Point(488, 119)
        Me.cmdDecrypt.Name = "cmdDecrypt"
        Me.cmdDecrypt.Size = New System.Drawing.Size(75, 25)
        Me.cmdDecrypt.TabIndex = 3
        Me.cmdDecrypt.Text = "&Decrypt"
        Me.cmdDecrypt.UseVisualStyleBackColor = True
        '
        'pbrDecrypt
        '
        Me.pbrDecrypt.Location = New System.Drawing.Point(8, 120)
        Me.pbrDecrypt.Name = "pbrDecrypt"
        Me.pbrDecrypt.Size = New System.Drawing.Size(480, 23)
        Me.pbrDecrypt.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pbrDecrypt.TabIndex = 8
        '
        'lblProgress
        '
        Me.lblProgress.AutoSize = True
        Me.lblProgress.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProgress.Location = New System.Drawing.Point(5, 104)
        Me.lblProgress.Name = "lblProgress"
        Me.lblProgress.Size = New System.Drawing.Size(49, 13)
        Me.lblProgress.TabIndex = 9
        Me.lblProgress.Text = "Progress"
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(8, 64)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(117, 13)
        Me.Label1.TabIndex = 11
        Me.Label1.Text = "JalneDex Backup File"
        '
        'cmdOpenBackupFile
        '
        Me.cmdOpenBackupFile.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdOpenBackupFile.Image = CType(resources.GetObject("cmdOpenBackupFile.Image"), System.Drawing.Image)
        Me.cmdOpenBackupFile.Location = New System.Drawing.Point(560, 79)
        Me.cmdOpenBackupFile.Name = "cmdOpenBackupFile"
        Me.cmdOpenBackupFile.Size = New System.Drawing.Size(20, 23)
        Me.cmdOpenBackupFile.TabIndex = 2
        Me.cmdOpenBackupFile.UseVisualStyleBackColor = True
        '
        'txtEncPathFileName
        '
        Me.txtEncPathFileName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtEncPathFileName.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtEncPathFileName.Location = New System.Drawing.Point(8, 80)
        Me.txtEncPathFileName.Name = "txtEncPathFileName"
        Me.txtEncPathFileName.ReadOnly = True
        Me.txtEncPathFileName.Size = New System.Drawing.Size(552, 21)
        Me.txtEncPathFileName.TabIndex = 12
        Me.txtEncPathFileName.TabStop = False
        '
        'frmDecrypt
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(582, 153)
        Me.Controls.Add(Me.cmdOpenBackupFile)
        Me.Controls.Add(Me.txtEncPathFileName)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lblProgress)
        Me.Controls.Add(Me.pbrDecrypt)
        Me.Controls.Add(Me.cmdDecrypt)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.cmdPassword)
        Me.Controls.Add(Me.txtPwd)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDecrypt"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Decrypt Backup File"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtPwd As System.Windows.Forms.TextBox
    Friend WithEvents cmdPassword As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmdDecrypt As System.Windows.Forms.Button
    Friend WithEvents pbrDecrypt As System.Windows.Forms.ProgressBar
    Friend WithEvents lblProgress As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdOpenBackupFile As System.Windows.Forms.Button
    Friend WithEvents txtEncPathFileName As System.Windows.Forms.TextBox
End Class
