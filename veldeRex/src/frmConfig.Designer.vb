Partial Class frmConfig

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Friend WithEvents txtSQLServerName As System.Windows.Forms.TextBox
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblMessage As System.Windows.Forms.Label
    Friend WithEvents lblHandheldCode As System.Windows.Forms.Label
    Friend WithEvents txtHandheldCode As System.Windows.Forms.TextBox

    Friend WithEvents txtWirelessWaitTime As System.Windows.Forms.TextBox
    Friend WithEvents btnMore As System.Windows.Forms.Button
    Friend WithEvents lblLockdownDB As System.Windows.Forms.Label
    Friend WithEvents txtLockdownDBName As System.Windows.Forms.TextBox
    Friend WithEvents btnChangeDB As System.Windows.Forms.Button
    Friend WithEvents lblWirelessWait As System.Windows.Forms.Label
    Friend WithEvents lblSeconds As System.Windows.Forms.Label
    Friend WithEvents chkUseTCP As System.Windows.Forms.CheckBox
    Friend WithEvents lblSQLServerName As System.Windows.Forms.Label

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblSQLServerName = New System.Windows.Forms.Label()
        Me.txtSQLServerName = New System.Windows.Forms.TextBox()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.lblHandheldCode = New System.Windows.Forms.Label()
        Me.txtHandheldCode = New System.Windows.Forms.TextBox()
        Me.lblWirelessWait = New System.Windows.Forms.Label()
        Me.txtWirelessWaitTime = New System.Windows.Forms.TextBox()
        Me.lblSeconds = New System.Windows.Forms.Label()
        Me.btnMore = New System.Windows.Forms.Button()
        Me.lblLockdownDB = New System.Windows.Forms.Label()
        Me.txtLockdownDBName = New System.Windows.Forms.TextBox()
        Me.btnChangeDB = New System.Windows.Forms.Button()
        Me.chkUseTCP = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'lblSQLServerName
        '
        Me.lblSQLServerName.Location = New System.Drawing.Point(16, 40)
        Me.lblSQLServerName.Name = "lblSQLServerName"
        Me.lblSQLServerName.Size = New System.Drawing.Size(216, 24)
        Me.lblSQLServerName.Text = "SQL Server Computer Name"
        '
        'txtSQLServerName
        '
        Me.txtSQLServerName.Location = New System.Drawing.Point(16, 64)
        Me.txtSQLServerName.Name = "txtSQLServerName"
        Me.txtSQLServerName.Size = New System.Drawing.Size(208, 23)
        Me.txtSQLServerName.TabIndex = 12
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(8, 240)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(64, 32)
        Me.btnSave.TabIndex = 11
        Me.btnSave.Text = "Save"
        '
        'btnCancel
        '
        Me.btnCancel.Location = New System.Drawing.Point(88, 240)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(64, 32)
        Me.btnCancel.TabIndex = 10
        Me.btnCancel.Text = "Cancel"
        '
        'lblMessage
        '
        Me.lblMessage.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lblMessage.ForeColor = System.Drawing.Color.Red
        Me.lblMessage.Location = New System.Drawing.Point(8, 8)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(216, 32)
        Me.lblMessage.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'lblHandheldCode
        '
        Me.lblHandheldCode.Location = New System.Drawing.Point(16, 136)
        Me.lblHandheldCode.Name = "lblHandheldCode"
        Me.lblHandheldCode.Size = New System.Drawing.Size(100, 20)
        Me.lblHandheldCode.Text = "Handheld Code"
        '
        'txtHandheldCode
        '
        Me.txtHandheldCode.Location = New System.Drawing.Point(16, 160)
        Me.txtHandheldCode.Name = "txtHandheldCode"
        Me.txtHandheldCode.Size = New System.Drawing.Size(88, 23)
        Me.txtHandheldCode.TabIndex = 7
        '
        'lblWirelessWait
        '
        Me.lblWirelessWait.Location = New System.Drawing.Point(16, 184)
        Me.lblWirelessWait.Name = "lblWirelessWait"
        Me.lblWirelessWait.Size = New System.Drawing.Size(128, 20)
        Me.lblWirelessWait.Text = "Wireless Enable Wait"
        '
        'txtWirelessWaitTime
        '
        Me.txtWirelessWaitTime.Location = New System.Drawing.Point(16, 208)
        Me.txtWirelessWaitTime.Name = "txtWirelessWaitTime"
        Me.txtWirelessWaitTime.Size = New System.Drawing.Size(64, 23)
        Me.txtWirelessWaitTime.TabIndex = 5
        '
        'lblSeconds
        '
        Me.lblSeconds.Location = New System.Drawing.Point(88, 208)
        Me.lblSeconds.Name = "lblSeconds"
        Me.lblSeconds.Size = New System.Drawing.Size(64, 16)
        Me.lblSeconds.Text = "Seconds"
        '
        'btnMore
        '
        Me.btnMore.Location = New System.Drawing.Point(168, 240)
        Me.btnMore.Name = "btnMore"
        Me.btnMore.Size = New System.Drawing.Size(64, 32)
        Me.btnMore.TabIndex = 3
        Me.btnMore.Text = "More..."
        '
        'lblLockdownDB
        '
        Me.lblLockdownDB.Location = New System.Drawing.Point(16, 88)
        Me.lblLockdownDB.Name = "lblLockdownDB"
        Me.lblLockdownDB.Size = New System.Drawing.Size(120, 20)
        Me.lblLockdownDB.Text = "Lockdown Database"
        '
        'txtLockdownDBName
        '
        Me.txtLockdownDBName.Location = New System.Drawing.Point(16, 112)
        Me.txtLockdownDBName.Name = "txtLockdownDBName"
        Me.txtLockdownDBName.ReadOnly = True
        Me.txtLockdownDBName.Size = New System.Drawing.Size(100, 23)
        Me.txtLockdownDBName.TabIndex = 1
        '
        'btnChangeDB
        '
        Me.btnChangeDB.Location = New System.Drawing.Point(136, 112)
        Me.btnChangeDB.Name = "btnChangeDB"
        Me.btnChangeDB.Size = New System.Drawing.Size(72, 20)
        Me.btnChangeDB.TabIndex = 0
        Me.btnChangeDB.Text = "Change..."
        '
        'chkUseTCP
        '
        Me.chkUseTCP.Location = New System.Drawing.Point(136, 88)
        Me.chkUseTCP.Name = "chkUseTCP"
        Me.chkUseTCP.Size = New System.Drawing.Size(100, 20)
        Me.chkUseTCP.TabIndex = 14
        Me.chkUseTCP.Text = "Use TCP"
        '
        'frmConfig
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(238, 295)
        Me.Controls.Add(Me.chkUseTCP)
        Me.Controls.Add(Me.btnChangeDB)
        Me.Controls.Add(Me.txtLockdownDBName)
        Me.Controls.Add(Me.lblLockdownDB)
        Me.Controls.Add(Me.btnMore)
        Me.Controls.Add(Me.lblSeconds)
        Me.Controls.Add(Me.txtWirelessWaitTime)
        Me.Controls.Add(Me.lblWirelessWait)
        Me.Controls.Add(Me.txtHandheldCode)
        Me.Controls.Add(Me.lblHandheldCode)
        Me.Controls.Add(Me.lblMessage)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.txtSQLServerName)
        Me.Controls.Add(Me.lblSQLServerName)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmConfig"
        Me.Text = "Configuration"
        Me.ResumeLayout(False)

    End Sub

End Class
