Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Friend WithEvents btnLogout As System.Windows.Forms.Button
    Friend WithEvents btnPrinter As System.Windows.Forms.Button
    Friend WithEvents btnConfig As System.Windows.Forms.Button
    Friend WithEvents timOrderForm As System.Windows.Forms.Timer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lblNotify As System.Windows.Forms.Label
    Friend WithEvents timScanner As System.Windows.Forms.Timer
    Friend WithEvents btnPower As System.Windows.Forms.Button
    Friend WithEvents timRelocate As System.Windows.Forms.Timer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.btnPrinter = New System.Windows.Forms.Button
        Me.btnLogout = New System.Windows.Forms.Button
        Me.btnConfig = New System.Windows.Forms.Button
        Me.timOrderForm = New System.Windows.Forms.Timer
        Me.Label1 = New System.Windows.Forms.Label
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.lblNotify = New System.Windows.Forms.Label
        Me.timScanner = New System.Windows.Forms.Timer
        Me.btnPower = New System.Windows.Forms.Button
        Me.btnSync = New System.Windows.Forms.Button
        Me.btnReceipts = New System.Windows.Forms.Button
        Me.timRelocate = New System.Windows.Forms.Timer
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnPrinter
        '
        Me.btnPrinter.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnPrinter.Location = New System.Drawing.Point(11, 232)
        Me.btnPrinter.Name = "btnPrinter"
        Me.btnPrinter.Size = New System.Drawing.Size(96, 40)
        Me.btnPrinter.TabIndex = 7
        Me.btnPrinter.Text = "Printer"
        '
        'btnLogout
        '
        Me.btnLogout.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnLogout.Location = New System.Drawing.Point(131, 232)
        Me.btnLogout.Name = "btnLogout"
        Me.btnLogout.Size = New System.Drawing.Size(96, 40)
        Me.btnLogout.TabIndex = 6
        Me.btnLogout.Text = "Logout"
        '
        'btnConfig
        '
        Me.btnConfig.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnConfig.Location = New System.Drawing.Point(131, 120)
        Me.btnConfig.Name = "btnConfig"
        Me.btnConfig.Size = New System.Drawing.Size(96, 40)
        Me.btnConfig.TabIndex = 5
        Me.btnConfig.Text = "Configure"
        '
        'timOrderForm
        '
        Me.timOrderForm.Interval = 1
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 20.25!, System.Drawing.FontStyle.Regular)
        Me.Label1.Location = New System.Drawing.Point(8, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(224, 40)
        Me.Label1.Text = "Scan ID"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.Crimson
        Me.Panel1.Controls.Add(Me.lblNotify)
        Me.Panel1.Location = New System.Drawing.Point(0, 56)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(240, 48)
        Me.Panel1.Visible = False
        '
        'lblNotify
        '
        Me.lblNotify.Font = New System.Drawing.Font("Tahoma", 14.0!, System.Drawing.FontStyle.Regular)
        Me.lblNotify.ForeColor = System.Drawing.Color.White
        Me.lblNotify.Location = New System.Drawing.Point(0, 0)
        Me.lblNotify.Name = "lblNotify"
        Me.lblNotify.Size = New System.Drawing.Size(240, 48)
        Me.lblNotify.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'btnPower
        '
        Me.btnPower.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnPower.Location = New System.Drawing.Point(131, 176)
        Me.btnPower.Name = "btnPower"
        Me.btnPower.Size = New System.Drawing.Size(96, 40)
        Me.btnPower.TabIndex = 2
        Me.btnPower.Text = "Power"
        '
        'btnSync
        '
        Me.btnSync.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnSync.Location = New System.Drawing.Point(11, 120)
        Me.btnSync.Name = "btnSync"
        Me.btnSync.Size = New System.Drawing.Size(96, 40)
        Me.btnSync.TabIndex = 1
        Me.btnSync.Text = "Sync"
        '
        'btnReceipts
        '
        Me.btnReceipts.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnReceipts.Location = New System.Drawing.Point(11, 176)
        Me.btnReceipts.Name = "btnReceipts"
        Me.btnReceipts.Size = New System.Drawing.Size(96, 40)
        Me.btnReceipts.TabIndex = 0
        Me.btnReceipts.Text = "Receipts"
        '
        'timRelocate
        '
        Me.timRelocate.Enabled = True
        '
        'frmMain
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(238, 295)
        Me.Controls.Add(Me.btnReceipts)
        Me.Controls.Add(Me.btnSync)
        Me.Controls.Add(Me.btnPower)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnConfig)
        Me.Controls.Add(Me.btnLogout)
        Me.Controls.Add(Me.btnPrinter)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.Text = "Lockdown Cart System"
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btnSync As System.Windows.Forms.Button
    Friend WithEvents btnReceipts As System.Windows.Forms.Button

End Class
