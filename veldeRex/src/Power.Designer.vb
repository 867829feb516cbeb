<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Power
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents lblScreenBrightness As System.Windows.Forms.Label
    Friend WithEvents TrackBar1 As System.Windows.Forms.TrackBar

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblScreenBrightness = New System.Windows.Forms.Label()
        Me.TrackBar1 = New System.Windows.Forms.TrackBar()
        Me.btnSave = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.timPoll = New System.Windows.Forms.Timer()
        Me.lblConsumption = New System.Windows.Forms.Label()
        Me.lblConsumptionValue = New System.Windows.Forms.Label()
        Me.prbCapacity = New System.Windows.Forms.ProgressBar()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblBackupStatus = New System.Windows.Forms.Label()
        Me.lblCapacity = New System.Windows.Forms.Label()
        Me.chkWireless = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'lblScreenBrightness
        '
        Me.lblScreenBrightness.Location = New System.Drawing.Point(8, 0)
        Me.lblScreenBrightness.Name = "lblScreenBrightness"
        Me.lblScreenBrightness.Size = New System.Drawing.Size(144, 20)
        Me.lblScreenBrightness.Text = "Screen Brightness"
        '
        'TrackBar1
        '
        Me.TrackBar1.Location = New System.Drawing.Point(8, 24)
        Me.TrackBar1.Name = "TrackBar1"
        Me.TrackBar1.Size = New System.Drawing.Size(176, 45)
        Me.TrackBar1.TabIndex = 10
        '
        'btnSave
        '
        Me.btnSave.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnSave.Location = New System.Drawing.Point(21, 240)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(88, 40)
        Me.btnSave.TabIndex = 9
        Me.btnSave.Text = "Save"
        '
        'btnCancel
        '
        Me.btnCancel.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnCancel.Location = New System.Drawing.Point(125, 240)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(88, 40)
        Me.btnCancel.TabIndex = 8
        Me.btnCancel.Text = "Cancel"
        '
        'timPoll
        '
        Me.timPoll.Interval = 2000
        '
        'lblConsumption
        '
        Me.lblConsumption.Location = New System.Drawing.Point(8, 144)
        Me.lblConsumption.Name = "lblConsumption"
        Me.lblConsumption.Size = New System.Drawing.Size(128, 16)
        Me.lblConsumption.Text = "Current Consumption"
        '
        'lblConsumptionValue
        '
        Me.lblConsumptionValue.Location = New System.Drawing.Point(136, 144)
        Me.lblConsumptionValue.Name = "lblConsumptionValue"
        Me.lblConsumptionValue.Size = New System.Drawing.Size(72, 20)
        '
        'prbCapacity
        '
        Me.prbCapacity.Location = New System.Drawing.Point(8, 120)
        Me.prbCapacity.Name = "prbCapacity"
        Me.prbCapacity.Size = New System.Drawing.Size(176, 20)
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(8, 96)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(100, 20)
        Me.Label1.Text = "Main Battery"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(8, 72)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(100, 20)
        Me.Label2.Text = "Backup Battery"
        '
        'lblBackupStatus
        '
        Me.lblBackupStatus.Location = New System.Drawing.Point(120, 72)
        Me.lblBackupStatus.Name = "lblBackupStatus"
        Me.lblBackupStatus.Size = New System.Drawing.Size(80, 20)
        '
        'lblCapacity
        '
        Me.lblCapacity.Location = New System.Drawing.Point(192, 120)
        Me.lblCapacity.Name = "lblCapacity"
        Me.lblCapacity.Size = New System.Drawing.Size(40, 20)
        '
        'chkWireless
        '
        Me.chkWireless.Location = New System.Drawing.Point(8, 208)
        Me.chkWireless.Name = "chkWireless"
        Me.chkWireless.Size = New System.Drawing.Size(216, 20)
        Me.chkWireless.TabIndex = 0
        Me.chkWireless.Text = "Disable wireless when not in use"
        '
        'Power
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(238, 295)
        Me.Controls.Add(Me.chkWireless)
        Me.Controls.Add(Me.lblCapacity)
        Me.Controls.Add(Me.lblBackupStatus)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.prbCapacity)
        Me.Controls.Add(Me.lblConsumptionValue)
        Me.Controls.Add(Me.lblConsumption)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.TrackBar1)
        Me.Controls.Add(Me.lblScreenBrightness)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "Power"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents timPoll As System.Windows.Forms.Timer
    Friend WithEvents lblConsumption As System.Windows.Forms.Label
    Friend WithEvents lblConsumptionValue As System.Windows.Forms.Label
    Friend WithEvents prbCapacity As System.Windows.Forms.ProgressBar
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents lblBackupStatus As System.Windows.Forms.Label
    Friend WithEvents lblCapacity As System.Windows.Forms.Label
    Friend WithEvents chkWireless As System.Windows.Forms.CheckBox
End Class
