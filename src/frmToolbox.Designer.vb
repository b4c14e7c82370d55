Partial Class frmToolbox
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmToolbox))
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.pbrStatus = New System.Windows.Forms.ProgressBar()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.picJalneDex = New System.Windows.Forms.PictureBox()
        Me.TimerStart = New System.Windows.Forms.Timer(Me.components)
        Me.TimerClose = New System.Windows.Forms.Timer(Me.components)
        Me.lblStart = New System.Windows.Forms.Label()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.grpBackupType = New System.Windows.Forms.GroupBox()
        Me.cmdWinSchdTaskAdd = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.cmdTaskSchd = New System.Windows.Forms.Button()
        Me.cmdTaskDelete = New System.Windows.Forms.Button()
        Me.cmdTaskCreate = New System.Windows.Forms.Button()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.BackupTime = New System.Windows.Forms.DateTimePicker()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtUserPwd = New System.Windows.Forms.TextBox()
        Me.txtUserId = New System.Windows.Forms.TextBox()
        Me.optBackupAutomatic = New System.Windows.Forms.RadioButton()
        Me.optBackupManually = New System.Windows.Forms.RadioButton()
        Me.pnlData = New System.Windows.Forms.Panel()
        Me.cmdDataFolder2Clear = New System.Windows.Forms.Button()
        Me.cmdDataFolder1Clear = New System.Windows.Forms.Button()
        Me.chkDataFolder2 = New System.Windows.Forms.CheckBox()
        Me.chkDataFolder1 = New System.Windows.Forms.CheckBox()
        Me.lblDataBackupLast = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label16 = New System.Windows.Forms.Label()
        Me.chkDataBackupOnline = New System.Windows.Forms.CheckBox()
        Me.chkDataBackupLocal = New System.Windows.Forms.CheckBox()
        Me.cmdDataFolder2 = New System.Windows.Forms.Button()
        Me.cmdDataFolder1 = New System.Windows.Forms.Button()
        Me.txtDataFolder2 = New System.Windows.Forms.TextBox()
        Me.txtDataFolder1 = New System.Windows.Forms.TextBox()
        Me.pnlFile = New System.Windows.Forms.Panel()
        Me.cmdFileFolder2Clear = New System.Windows.Forms.Button()
        Me.cmdFileFolder1Clear = New System.Windows.Forms.Button()
        Me.chkFileFolder2 = New System.Windows.Forms.CheckBox()
        Me.chkFileFolder1 = New System.Windows.Forms.CheckBox()
        Me.cmdFileFolder2 = New System.Windows.Forms.Button()
        Me.cmdFileFolder1 = New System.Windows.Forms.Button()
        Me.txtFileFolder2 = New System.Windows.Forms.TextBox()
        Me.txtFileFolder1 = New System.Windows.Forms.TextBox()
        Me.cmbLocalFileBackupInterval = New System.Windows.Forms.ComboBox()
        Me.cmbOnlineFileBackupInterval = New System.Windows.Forms.ComboBox()
        Me.chkFileBackupOnline = New System.Windows.Forms.CheckBox()
        Me.chkFileBackupLocal = New System.Windows.Forms.CheckBox()
        Me.lblFileBackupLast = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lstLoggedIn = New System.Windows.Forms.ListBox()
        Me.lblLoggedIn = New System.Windows.Forms.Label()
        Me.cmdRefreshLoggedIn = New System.Windows.Forms.Button()
        Me.cmdHotFix = New System.Windows.Forms.Button()
        CType(Me.picJalneDex, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.grpBackupType.SuspendLayout()
        Me.pnlData.SuspendLayout()
        Me.pnlFile.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdCancel
        '
        Me.cmdCancel.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdCancel.Location = New System.Drawing.Point(547, 100)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 27)
        Me.cmdCancel.TabIndex = 1
        Me.cmdCancel.Text = "&Start"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'pbrStatus
        '
        Me.pbrStatus.Location = New System.Drawing.Point(8, 640)
        Me.pbrStatus.Name = "pbrStatus"
        Me.pbrStatus.Size = New System.Drawing.Size(616, 27)
        Me.pbrStatus.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.pbrStatus.TabIndex = 35
        '
        'lblStatus
        '
        Me.lblStatus.AutoSize = True
        Me.lblStatus.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStatus.Location = New System.Drawing.Point(8, 623)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(38, 13)
        Me.lblStatus.TabIndex = 33
        Me.lblStatus.Text = "Status"
        '
        'picJalneDex
        '
        Me.picJalneDex.Image = CType(resources.GetObject("picJalneDex.Image"), System.Drawing.Image)
        Me.picJalneDex.InitialImage = CType(resources.GetObject("picJalneDex.InitialImage"), System.Drawing.Image)
        Me.picJalneDex.Location = New System.Drawing.Point(8, 8)
        Me.picJalneDex.Name = "picJalneDex"
        Me.picJalneDex.Size = New System.Drawing.Size(614, 92)
        Me.picJalneDex.TabIndex = 0
        Me.picJalneDex.TabStop = False
        '
        'TimerClose
        '
        Me.TimerClose.Interval = 1000
        '
        'lblStart
        '
        Me.lblStart.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblStart.Location = New System.Drawing.Point(465, 100)
        Me.lblStart.Name = "lblStart"
        Me.lblStart.Size = New System.Drawing.Size(73, 27)
        Me.lblStart.TabIndex = 38
        Me.lblStart.Text = "Start in [10] s"
        Me.lblStart.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblVersion
        '
        Me.lblVersion.AutoSize = True
        Me.lblVersion.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVersion.ForeColor = System.Drawing.SystemColors.HotTrack
        Me.lblVersion.Location = New System.Drawing.Point(8, 104)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(63, 13)
        Me.lblVersion.TabIndex = 43
        Me.lblVersion.Text = "v5.16.0301"
        '
        'grpBackupType
        '
        Me.grpBackupType.Controls.Add(Me.cmdWinSchdTaskAdd)
        Me.grpBackupType.Controls.Add(Me.Label3)
        Me.grpBackupType.Controls.Add(Me.cmdTaskSchd)
        Me.grpBackupType.Controls.Add(Me.cmdTaskDelete)
        Me.grpBackupType.Controls.Add(Me.cmdTaskCreate)
        Me.grpBackupType.Controls.Add(Me.Label13)
        Me.grpBackupType.Controls.Add(Me.BackupTime)
        Me.grpBackupType.Controls.Add(Me.Label12)
        Me.grpBackupType.Controls.Add(Me.Label9)
        Me.grpBackupType.Controls.Add(Me.txtUserPwd)
        Me.grpBackupType.Controls.Add(Me.txtUserId)
        Me.grpBackupType.Controls.Add(Me.optBackupAutomatic)
        Me.grpBackupType.Controls.Add(Me.optBackupManually)
        Me.grpBackupType.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.grpBackupType.Location = New System.Drawing.Point(8, 134)
        Me.grpBackupType.Name = "grpBackupType"
        Me.grpBackupType.Size = New System.Drawing.Size(616, 122)
        Me.grpBackupType.TabIndex = 2
        Me.grpBackupType.TabStop = False
        Me.grpBackupType.Tag = ""
        '
        'cmdWinSchdTaskAdd
        '
        Me.cmdWinSchdTaskAdd.ForeColor = System.Drawing.Color.RoyalBlue
        Me.cmdWinSchdTaskAdd.Location = New System.Drawing.Point(432, 32)
        Me.cmdWinSchdTaskAdd.Name = "cmdWinSchdTaskAdd"
        Me.cmdWinSchdTaskAdd.Size = New System.Drawing.Size(177, 23)
        Me.cmdWinSchdTaskAdd.TabIndex = 67
        Me.cmdWinSchdTaskAdd.Text = "Create Schedule (System Acct)"
        Me.cmdWinSchdTaskAdd.UseVisualStyleBackColor = True
        '
        'Label3
        '
        Me.Label3.BackColor = System.Drawing.Color.LawnGreen
        Me.Label3.ForeColor = System.Drawing.SystemColors.ControlText
        Me.Label3.Location = New System.Drawing.Point(129, 104)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(480, 16)
        Me.Label3.TabIndex = 66
        Me.Label3.Text = "*When windows password changes, you must update this information"
        '
        'cmdTaskSchd
        '
        Me.cmdTaskSchd.Location = New System.Drawing.Point(285, 80)
        Me.cmdTaskSchd.Name = "cmdTaskSchd"
        Me.cmdTaskSchd.Size = New System.Drawing.Size(141, 23)
        Me.cmdTaskSchd.TabIndex = 65
        Me.cmdTaskSchd.Text = "Open Task Scheduler"
        Me.cmdTaskSchd.UseVisualStyleBackColor = True
        Me.cmdTaskSchd.Visible = False
        '
        'cmdTaskDelete
        '
        Me.cmdTaskDelete.Location = New System.Drawing.Point(432, 80)
        Me.cmdTaskDelete.Name = "cmdTaskDelete"
        Me.cmdTaskDelete.Size = New System.Drawing.Size(177, 23)
        Me.cmdTaskDelete.TabIndex = 6
        Me.cmdTaskDelete.Text = "Remove Windows Task Schedule"
        Me.cmdTaskDelete.UseVisualStyleBackColor = True
        '
        'cmdTaskCreate
        '
        Me.cmdTaskCreate.Location = New System.Drawing.Point(432, 56)
        Me.cmdTaskCreate.Name = "cmdTaskCreate"
        Me.cmdTaskCreate.Size = New System.Drawing.Size(177, 23)
        Me.cmdTaskCreate.TabIndex = 5
        Me.cmdTaskCreate.Text = "Create Windows Task Schedule"
        Me.cmdTaskCreate.UseVisualStyleBackColor = True
        '
        'Label13
        '
        Me.Label13.AutoSize = True
        Me.Label13.Location = New System.Drawing.Point(284, 61)
        Me.Label13.Name = "Label13"
        Me.Label13.Size = New System.Drawing.Size(33, 13)
        Me.Label13.TabIndex = 64
        Me.Label13.Text = "Time:"
        '
        'BackupTime
        '
        Me.BackupTime.CustomFormat = ""
        Me.BackupTime.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.BackupTime.Location = New System.Drawing.Point(321, 56)
        Me.BackupTime.MinDate = New Date(1900, 1, 1, 0, 0, 0, 0)
        Me.BackupTime.Name = "BackupTime"
        Me.BackupTime.ShowUpDown = True
        Me.BackupTime.Size = New System.Drawing.Size(101, 21)
        Me.BackupTime.TabIndex = 4
        Me.BackupTime.Value = New Date(2014, 1, 1, 0, 0, 0, 0)
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Location = New System.Drawing.Point(22, 83)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(57, 13)
        Me.Label12.TabIndex = 62
        Me.Label12.Text = "Password:"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(22, 59)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(105, 13)
        Me.Label9.TabIndex = 61
        Me.Label9.Text = "Windows Username:"
        '
        'txtUserPwd
        '
        Me.txtUserPwd.Location = New System.Drawing.Point(128, 80)
        Me.txtUserPwd.Name = "txtUserPwd"
        Me.txtUserPwd.Size = New System.Drawing.Size(148, 21)
        Me.txtUserPwd.TabIndex = 3
        Me.txtUserPwd.UseSystemPasswordChar = True
        '
        'txtUserId
        '
        Me.txtUserId.Location = New System.Drawing.Point(128, 56)
        Me.txtUserId.Name = "txtUserId"
        Me.txtUserId.Size = New System.Drawing.Size(148, 21)
        Me.txtUserId.TabIndex = 2
        '
        'optBackupAutomatic
        '
        Me.optBackupAutomatic.AutoSize = True
        Me.optBackupAutomatic.Location = New System.Drawing.Point(13, 35)
        Me.optBackupAutomatic.Name = "optBackupAutomatic"
        Me.optBackupAutomatic.Size = New System.Drawing.Size(332, 17)
        Me.optBackupAutomatic.TabIndex = 1
        Me.optBackupAutomatic.Text = "Backup Nightly (this is recommended so backups are not missed)"
        Me.optBackupAutomatic.UseVisualStyleBackColor = True
        '
        'optBackupManually
        '
        Me.optBackupManually.AutoSize = True
        Me.optBackupManually.Checked = True
        Me.optBackupManually.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.optBackupManually.Location = New System.Drawing.Point(13, 12)
        Me.optBackupManually.Name = "optBackupManually"
        Me.optBackupManually.Size = New System.Drawing.Size(329, 17)
        Me.optBackupManually.TabIndex = 0
        Me.optBackupManually.TabStop = True
        Me.optBackupManually.Text = "Backup Now (this is ideal if you turn your computer off at night)"
        Me.optBackupManually.UseVisualStyleBackColor = True
        '
        'pnlData
        '
        Me.pnlData.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlData.Controls.Add(Me.cmdDataFolder2Clear)
        Me.pnlData.Controls.Add(Me.cmdDataFolder1Clear)
        Me.pnlData.Controls.Add(Me.chkDataFolder2)
        Me.pnlData.Controls.Add(Me.chkDataFolder1)
        Me.pnlData.Controls.Add(Me.lblDataBackupLast)
        Me.pnlData.Controls.Add(Me.Label5)
        Me.pnlData.Controls.Add(Me.Label16)
        Me.pnlData.Controls.Add(Me.chkDataBackupOnline)
        Me.pnlData.Controls.Add(Me.chkDataBackupLocal)
        Me.pnlData.Controls.Add(Me.cmdDataFolder2)
        Me.pnlData.Controls.Add(Me.cmdDataFolder1)
        Me.pnlData.Controls.Add(Me.txtDataFolder2)
        Me.pnlData.Controls.Add(Me.txtDataFolder1)
        Me.pnlData.Location = New System.Drawing.Point(8, 263)
        Me.pnlData.Name = "pnlData"
        Me.pnlData.Size = New System.Drawing.Size(616, 144)
        Me.pnlData.TabIndex = 3
        '
        'cmdDataFolder2Clear
        '
        Me.cmdDataFolder2Clear.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDataFolder2Clear.Image = CType(resources.GetObject("cmdDataFolder2Clear.Image"), System.Drawing.Image)
        Me.cmdDataFolder2Clear.Location = New System.Drawing.Point(578, 95)
        Me.cmdDataFolder2Clear.Name = "cmdDataFolder2Clear"
        Me.cmdDataFolder2Clear.Size = New System.Drawing.Size(26, 23)
        Me.cmdDataFolder2Clear.TabIndex = 77
        Me.cmdDataFolder2Clear.Text = "..."
        Me.cmdDataFolder2Clear.UseVisualStyleBackColor = True
        '
        'cmdDataFolder1Clear
        '
        Me.cmdDataFolder1Clear.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDataFolder1Clear.Image = CType(resources.GetObject("cmdDataFolder1Clear.Image"), System.Drawing.Image)
        Me.cmdDataFolder1Clear.Location = New System.Drawing.Point(578, 71)
        Me.cmdDataFolder1Clear.Name = "cmdDataFolder1Clear"
        Me.cmdDataFolder1Clear.Size = New System.Drawing.Size(26, 23)
        Me.cmdDataFolder1Clear.TabIndex = 76
        Me.cmdDataFolder1Clear.Text = "..."
        Me.cmdDataFolder1Clear.UseVisualStyleBackColor = True
        '
        'chkDataFolder2
        '
        Me.chkDataFolder2.AutoSize = True
        Me.chkDataFolder2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDataFolder2.Location = New System.Drawing.Point(24, 96)
        Me.chkDataFolder2.Name = "chkDataFolder2"
        Me.chkDataFolder2.Size = New System.Drawing.Size(66, 17)
        Me.chkDataFolder2.TabIndex = 4
        Me.chkDataFolder2.Text = "Copy To"
        Me.chkDataFolder2.UseVisualStyleBackColor = True
        '
        'chkDataFolder1
        '
        Me.chkDataFolder1.AutoSize = True
        Me.chkDataFolder1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDataFolder1.Location = New System.Drawing.Point(24, 72)
        Me.chkDataFolder1.Name = "chkDataFolder1"
        Me.chkDataFolder1.Size = New System.Drawing.Size(66, 17)
        Me.chkDataFolder1.TabIndex = 2
        Me.chkDataFolder1.Text = "Copy To"
        Me.chkDataFolder1.UseVisualStyleBackColor = True
        '
        'lblDataBackupLast
        '
        Me.lblDataBackupLast.AutoSize = True
        Me.lblDataBackupLast.Location = New System.Drawing.Point(128, 48)
        Me.lblDataBackupLast.Name = "lblDataBackupLast"
        Me.lblDataBackupLast.Size = New System.Drawing.Size(359, 13)
        Me.lblDataBackupLast.TabIndex = 75
        Me.lblDataBackupLast.Text = "Your data was last backed up on: Jan 1, 2014 12:00 AM and was 1.0 MB."
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(3, 0)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(83, 16)
        Me.Label5.TabIndex = 72
        Me.Label5.Text = "Data Backup:"
        '
        'Label16
        '
        Me.Label16.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label16.Location = New System.Drawing.Point(9, 18)
        Me.Label16.Name = "Label16"
        Me.Label16.Size = New System.Drawing.Size(596, 26)
        Me.Label16.TabIndex = 71
        '
        'chkDataBackupOnline
        '
        Me.chkDataBackupOnline.AutoSize = True
        Me.chkDataBackupOnline.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDataBackupOnline.Location = New System.Drawing.Point(8, 120)
        Me.chkDataBackupOnline.Name = "chkDataBackupOnline"
        Me.chkDataBackupOnline.Size = New System.Drawing.Size(93, 17)
        Me.chkDataBackupOnline.TabIndex = 6
        Me.chkDataBackupOnline.Text = "Backup Online"
        Me.chkDataBackupOnline.UseVisualStyleBackColor = True
        '
        'chkDataBackupLocal
        '
        Me.chkDataBackupLocal.AutoSize = True
        Me.chkDataBackupLocal.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkDataBackupLocal.Location = New System.Drawing.Point(8, 48)
        Me.chkDataBackupLocal.Name = "chkDataBackupLocal"
        Me.chkDataBackupLocal.Size = New System.Drawing.Size(95, 17)
        Me.chkDataBackupLocal.TabIndex = 0
        Me.chkDataBackupLocal.Text = "Backup Locally"
        Me.chkDataBackupLocal.UseVisualStyleBackColor = True
        '
        'cmdDataFolder2
        '
        Me.cmdDataFolder2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDataFolder2.Image = CType(resources.GetObject("cmdDataFolder2.Image"), System.Drawing.Image)
        Me.cmdDataFolder2.Location = New System.Drawing.Point(96, 95)
        Me.cmdDataFolder2.Name = "cmdDataFolder2"
        Me.cmdDataFolder2.Size = New System.Drawing.Size(26, 24)
        Me.cmdDataFolder2.TabIndex = 5
        Me.cmdDataFolder2.Text = "..."
        Me.cmdDataFolder2.UseVisualStyleBackColor = True
        '
        'cmdDataFolder1
        '
        Me.cmdDataFolder1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDataFolder1.Image = CType(resources.GetObject("cmdDataFolder1.Image"), System.Drawing.Image)
        Me.cmdDataFolder1.Location = New System.Drawing.Point(96, 71)
        Me.cmdDataFolder1.Name = "cmdDataFolder1"
        Me.cmdDataFolder1.Size = New System.Drawing.Size(26, 24)
        Me.cmdDataFolder1.TabIndex = 3
        Me.cmdDataFolder1.Text = "..."
        Me.cmdDataFolder1.UseVisualStyleBackColor = True
        '
        'txtDataFolder2
        '
        Me.txtDataFolder2.BackColor = System.Drawing.SystemColors.ControlLight
        Me.txtDataFolder2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDataFolder2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDataFolder2.Location = New System.Drawing.Point(128, 96)
        Me.txtDataFolder2.Name = "txtDataFolder2"
        Me.txtDataFolder2.Size = New System.Drawing.Size(450, 21)
        Me.txtDataFolder2.TabIndex = 63
        Me.txtDataFolder2.TabStop = False
        '
        'txtDataFolder1
        '
        Me.txtDataFolder1.BackColor = System.Drawing.SystemColors.ControlLight
        Me.txtDataFolder1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtDataFolder1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtDataFolder1.Location = New System.Drawing.Point(128, 72)
        Me.txtDataFolder1.Name = "txtDataFolder1"
        Me.txtDataFolder1.Size = New System.Drawing.Size(450, 21)
        Me.txtDataFolder1.TabIndex = 58
        Me.txtDataFolder1.TabStop = False
        '
        'pnlFile
        '
        Me.pnlFile.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlFile.Controls.Add(Me.cmdFileFolder2Clear)
        Me.pnlFile.Controls.Add(Me.cmdFileFolder1Clear)
        Me.pnlFile.Controls.Add(Me.chkFileFolder2)
        Me.pnlFile.Controls.Add(Me.chkFileFolder1)
        Me.pnlFile.Controls.Add(Me.cmdFileFolder2)
        Me.pnlFile.Controls.Add(Me.cmdFileFolder1)
        Me.pnlFile.Controls.Add(Me.txtFileFolder2)
        Me.pnlFile.Controls.Add(Me.txtFileFolder1)
        Me.pnlFile.Controls.Add(Me.cmbLocalFileBackupInterval)
        Me.pnlFile.Controls.Add(Me.cmbOnlineFileBackupInterval)
        Me.pnlFile.Controls.Add(Me.chkFileBackupOnline)
        Me.pnlFile.Controls.Add(Me.chkFileBackupLocal)
        Me.pnlFile.Controls.Add(Me.lblFileBackupLast)
        Me.pnlFile.Controls.Add(Me.Label2)
        Me.pnlFile.Controls.Add(Me.Label1)
        Me.pnlFile.Location = New System.Drawing.Point(8, 415)
        Me.pnlFile.Name = "pnlFile"
        Me.pnlFile.Size = New System.Drawing.Size(616, 200)
        Me.pnlFile.TabIndex = 4
        '
        'cmdFileFolder2Clear
        '
        Me.cmdFileFolder2Clear.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdFileFolder2Clear.Image = CType(resources.GetObject("cmdFileFolder2Clear.Image"), System.Drawing.Image)
        Me.cmdFileFolder2Clear.Location = New System.Drawing.Point(578, 143)
        Me.cmdFileFolder2Clear.Name = "cmdFileFolder2Clear"
        Me.cmdFileFolder2Clear.Size = New System.Drawing.Size(26, 23)
        Me.cmdFileFolder2Clear.TabIndex = 90
        Me.cmdFileFolder2Clear.Text = "..."
        Me.cmdFileFolder2Clear.UseVisualStyleBackColor = True
        '
        'cmdFileFolder1Clear
        '
        Me.cmdFileFolder1Clear.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdFileFolder1Clear.Image = CType(resources.GetObject("cmdFileFolder1Clear.Image"), System.Drawing.Image)
        Me.cmdFileFolder1Clear.Location = New System.Drawing.Point(578, 119)
        Me.cmdFileFolder1Clear.Name = "cmdFileFolder1Clear"
        Me.cmdFileFolder1Clear.Size = New System.Drawing.Size(26, 23)
        Me.cmdFileFolder1Clear.TabIndex = 89
        Me.cmdFileFolder1Clear.Text = "..."
        Me.cmdFileFolder1Clear.UseVisualStyleBackColor = True
        '
        'chkFileFolder2
        '
        Me.chkFileFolder2.AutoSize = True
        Me.chkFileFolder2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkFileFolder2.Location = New System.Drawing.Point(24, 144)
        Me.chkFileFolder2.Name = "chkFileFolder2"
        Me.chkFileFolder2.Size = New System.Drawing.Size(66, 17)
        Me.chkFileFolder2.TabIndex = 5
        Me.chkFileFolder2.Text = "Copy To"
        Me.chkFileFolder2.UseVisualStyleBackColor = True
        '
        'chkFileFolder1
        '
        Me.chkFileFolder1.AutoSize = True
        Me.chkFileFolder1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkFileFolder1.Location = New System.Drawing.Point(24, 120)
        Me.chkFileFolder1.Name = "chkFileFolder1"
        Me.chkFileFolder1.Size = New System.Drawing.Size(66, 17)
        Me.chkFileFolder1.TabIndex = 3
        Me.chkFileFolder1.Text = "Copy To"
        Me.chkFileFolder1.UseVisualStyleBackColor = True
        '
        'cmdFileFolder2
        '
        Me.cmdFileFolder2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdFileFolder2.Image = CType(resources.GetObject("cmdFileFolder2.Image"), System.Drawing.Image)
        Me.cmdFileFolder2.Location = New System.Drawing.Point(96, 143)
        Me.cmdFileFolder2.Name = "cmdFileFolder2"
        Me.cmdFileFolder2.Size = New System.Drawing.Size(26, 24)
        Me.cmdFileFolder2.TabIndex = 6
        Me.cmdFileFolder2.Text = "..."
        Me.cmdFileFolder2.UseVisualStyleBackColor = True
        '
        'cmdFileFolder1
        '
        Me.cmdFileFolder1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdFileFolder1.Image = CType(resources.GetObject("cmdFileFolder1.Image"), System.Drawing.Image)
        Me.cmdFileFolder1.Location = New System.Drawing.Point(96, 119)
        Me.cmdFileFolder1.Name = "cmdFileFolder1"
        Me.cmdFileFolder1.Size = New System.Drawing.Size(26, 24)
        Me.cmdFileFolder1.TabIndex = 4
        Me.cmdFileFolder1.Text = "..."
        Me.cmdFileFolder1.UseVisualStyleBackColor = True
        '
        'txtFileFolder2
        '
        Me.txtFileFolder2.BackColor = System.Drawing.SystemColors.ControlLight
        Me.txtFileFolder2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtFileFolder2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFileFolder2.Location = New System.Drawing.Point(128, 144)
        Me.txtFileFolder2.Name = "txtFileFolder2"
        Me.txtFileFolder2.Size = New System.Drawing.Size(449, 21)
        Me.txtFileFolder2.TabIndex = 88
        Me.txtFileFolder2.TabStop = False
        '
        'txtFileFolder1
        '
        Me.txtFileFolder1.BackColor = System.Drawing.SystemColors.ControlLight
        Me.txtFileFolder1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtFileFolder1.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtFileFolder1.Location = New System.Drawing.Point(128, 120)
        Me.txtFileFolder1.Name = "txtFileFolder1"
        Me.txtFileFolder1.Size = New System.Drawing.Size(449, 21)
        Me.txtFileFolder1.TabIndex = 86
        Me.txtFileFolder1.TabStop = False
        '
        'cmbLocalFileBackupInterval
        '
        Me.cmbLocalFileBackupInterval.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLocalFileBackupInterval.FormattingEnabled = True
        Me.cmbLocalFileBackupInterval.Location = New System.Drawing.Point(128, 96)
        Me.cmbLocalFileBackupInterval.Name = "cmbLocalFileBackupInterval"
        Me.cmbLocalFileBackupInterval.Size = New System.Drawing.Size(320, 21)
        Me.cmbLocalFileBackupInterval.TabIndex = 1
        '
        'cmbOnlineFileBackupInterval
        '
        Me.cmbOnlineFileBackupInterval.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOnlineFileBackupInterval.FormattingEnabled = True
        Me.cmbOnlineFileBackupInterval.Location = New System.Drawing.Point(128, 168)
        Me.cmbOnlineFileBackupInterval.Name = "cmbOnlineFileBackupInterval"
        Me.cmbOnlineFileBackupInterval.Size = New System.Drawing.Size(320, 21)
        Me.cmbOnlineFileBackupInterval.TabIndex = 8
        Me.cmbOnlineFileBackupInterval.Visible = False
        '
        'chkFileBackupOnline
        '
        Me.chkFileBackupOnline.AutoSize = True
        Me.chkFileBackupOnline.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkFileBackupOnline.Location = New System.Drawing.Point(8, 168)
        Me.chkFileBackupOnline.Name = "chkFileBackupOnline"
        Me.chkFileBackupOnline.Size = New System.Drawing.Size(93, 17)
        Me.chkFileBackupOnline.TabIndex = 7
        Me.chkFileBackupOnline.Text = "Backup Online"
        Me.chkFileBackupOnline.UseVisualStyleBackColor = True
        Me.chkFileBackupOnline.Visible = False
        '
        'chkFileBackupLocal
        '
        Me.chkFileBackupLocal.AutoSize = True
        Me.chkFileBackupLocal.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.chkFileBackupLocal.Location = New System.Drawing.Point(8, 96)
        Me.chkFileBackupLocal.Name = "chkFileBackupLocal"
        Me.chkFileBackupLocal.Size = New System.Drawing.Size(95, 17)
        Me.chkFileBackupLocal.TabIndex = 0
        Me.chkFileBackupLocal.Text = "Backup Locally"
        Me.chkFileBackupLocal.UseVisualStyleBackColor = True
        '
        'lblFileBackupLast
        '
        Me.lblFileBackupLast.AutoSize = True
        Me.lblFileBackupLast.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFileBackupLast.Location = New System.Drawing.Point(9, 78)
        Me.lblFileBackupLast.Name = "lblFileBackupLast"
        Me.lblFileBackupLast.Size = New System.Drawing.Size(366, 13)
        Me.lblFileBackupLast.TabIndex = 78
        Me.lblFileBackupLast.Text = "Your files were last backed up on: Jan 1, 2014 12:00 AM and were 1.0 MB."
        '
        'Label2
        '
        Me.Label2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(12, 16)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(592, 53)
        Me.Label2.TabIndex = 74
        Me.Label2.Text = resources.GetString("Label2.Text")
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(77, 16)
        Me.Label1.TabIndex = 73
        Me.Label1.Text = "File Backup:"
        '
        'lstLoggedIn
        '
        Me.lstLoggedIn.BackColor = System.Drawing.Color.OrangeRed
        Me.lstLoggedIn.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lstLoggedIn.FormattingEnabled = True
        Me.lstLoggedIn.ItemHeight = 14
        Me.lstLoggedIn.Location = New System.Drawing.Point(8, 12)
        Me.lstLoggedIn.MultiColumn = True
        Me.lstLoggedIn.Name = "lstLoggedIn"
        Me.lstLoggedIn.Size = New System.Drawing.Size(312, 88)
        Me.lstLoggedIn.TabIndex = 44
        '
        'lblLoggedIn
        '
        Me.lblLoggedIn.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLoggedIn.Location = New System.Drawing.Point(320, 13)
        Me.lblLoggedIn.Name = "lblLoggedIn"
        Me.lblLoggedIn.Size = New System.Drawing.Size(301, 86)
        Me.lblLoggedIn.TabIndex = 46
        Me.lblLoggedIn.Text = "The following users are still logged into JalneDex.  Please go to each computer" &
    " && completely exit them out of JalneDex, return here and click [Refresh]."
        '
        'cmdRefreshLoggedIn
        '
        Me.cmdRefreshLoggedIn.Location = New System.Drawing.Point(261, 100)
        Me.cmdRefreshLoggedIn.Name = "cmdRefreshLoggedIn"
        Me.cmdRefreshLoggedIn.Size = New System.Drawing.Size(59, 25)
        Me.cmdRefreshLoggedIn.TabIndex = 47
        Me.cmdRefreshLoggedIn.Text = "Refresh"
        Me.cmdRefreshLoggedIn.UseVisualStyleBackColor = True
        '
        'cmdHotFix
        '
        Me.cmdHotFix.Location = New System.Drawing.Point(560, 616)
        Me.cmdHotFix.Name = "cmdHotFix"
        Me.cmdHotFix.Size = New System.Drawing.Size(64, 24)
        Me.cmdHotFix.TabIndex = 48
        Me.cmdHotFix.Text = "HotFix"
        Me.cmdHotFix.UseVisualStyleBackColor = True
        '
        'frmToolbox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CausesValidation = False
        Me.ClientSize = New System.Drawing.Size(632, 677)
        Me.Controls.Add(Me.cmdHotFix)
        Me.Controls.Add(Me.cmdRefreshLoggedIn)
        Me.Controls.Add(Me.lblLoggedIn)
        Me.Controls.Add(Me.lstLoggedIn)
        Me.Controls.Add(Me.pnlFile)
        Me.Controls.Add(Me.pnlData)
        Me.Controls.Add(Me.grpBackupType)
        Me.Controls.Add(Me.lblVersion)
        Me.Controls.Add(Me.lblStart)
        Me.Controls.Add(Me.picJalneDex)
        Me.Controls.Add(Me.lblStatus)
        Me.Controls.Add(Me.pbrStatus)
        Me.Controls.Add(Me.cmdCancel)
        Me.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmToolbox"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "SyneTec"
        CType(Me.picJalneDex, System.ComponentModel.ISupportInitialize).EndInit()
        Me.grpBackupType.ResumeLayout(False)
        Me.grpBackupType.PerformLayout()
        Me.pnlData.ResumeLayout(False)
        Me.pnlData.PerformLayout()
        Me.pnlFile.ResumeLayout(False)
        Me.pnlFile.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
