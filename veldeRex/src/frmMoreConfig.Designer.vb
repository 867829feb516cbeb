Partial Class frmMoreConfig
    Inherits System.Windows.Forms.Form

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents chkSuggest As System.Windows.Forms.CheckBox
    Friend WithEvents txtSuggest As System.Windows.Forms.TextBox
    Friend WithEvents chkRequire As System.Windows.Forms.CheckBox
    Friend WithEvents txtRequire As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.chkSuggest = New System.Windows.Forms.CheckBox
        Me.txtSuggest = New System.Windows.Forms.TextBox
        Me.chkRequire = New System.Windows.Forms.CheckBox
        Me.txtRequire = New System.Windows.Forms.TextBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.btnSave = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtOldTransactions = New System.Windows.Forms.TextBox
        Me.Label4 = New System.Windows.Forms.Label
        Me.btnCompact = New System.Windows.Forms.Button
        Me.btnFixTax = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'chkSuggest
        '
        Me.chkSuggest.Location = New System.Drawing.Point(16, 16)
        Me.chkSuggest.Name = "chkSuggest"
        Me.chkSuggest.Size = New System.Drawing.Size(104, 20)
        Me.chkSuggest.TabIndex = 12
        Me.chkSuggest.Text = "Suggest Sync"
        '
        'txtSuggest
        '
        Me.txtSuggest.Location = New System.Drawing.Point(32, 48)
        Me.txtSuggest.Name = "txtSuggest"
        Me.txtSuggest.Size = New System.Drawing.Size(32, 23)
        Me.txtSuggest.TabIndex = 11
        '
        'chkRequire
        '
        Me.chkRequire.Location = New System.Drawing.Point(128, 16)
        Me.chkRequire.Name = "chkRequire"
        Me.chkRequire.Size = New System.Drawing.Size(100, 20)
        Me.chkRequire.TabIndex = 10
        Me.chkRequire.Text = "Require Sync"
        '
        'txtRequire
        '
        Me.txtRequire.Location = New System.Drawing.Point(136, 48)
        Me.txtRequire.Name = "txtRequire"
        Me.txtRequire.Size = New System.Drawing.Size(32, 23)
        Me.txtRequire.TabIndex = 9
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(72, 48)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(48, 20)
        Me.Label1.Text = "hours"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(176, 48)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(48, 20)
        Me.Label2.Text = "hours"
        '
        'btnSave
        '
        Me.btnSave.Font = New System.Drawing.Font("Tahoma", 11.25!, System.Drawing.FontStyle.Regular)
        Me.btnSave.Location = New System.Drawing.Point(20, 224)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(88, 40)
        Me.btnSave.TabIndex = 6
        Me.btnSave.Text = "Save"
        '
        'btnCancel
        '
        Me.btnCancel.Font = New System.Drawing.Font("Tahoma", 11.25!, System.Drawing.FontStyle.Regular)
        Me.btnCancel.Location = New System.Drawing.Point(131, 224)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(88, 40)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(8, 80)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(128, 20)
        Me.Label3.Text = "Keep old transactions"
        '
        'txtOldTransactions
        '
        Me.txtOldTransactions.Location = New System.Drawing.Point(136, 80)
        Me.txtOldTransactions.Name = "txtOldTransactions"
        Me.txtOldTransactions.Size = New System.Drawing.Size(32, 23)
        Me.txtOldTransactions.TabIndex = 3
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(176, 80)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(40, 20)
        Me.Label4.Text = "days"
        '
        'btnCompact
        '
        Me.btnCompact.Location = New System.Drawing.Point(51, 136)
        Me.btnCompact.Name = "btnCompact"
        Me.btnCompact.Size = New System.Drawing.Size(136, 24)
        Me.btnCompact.TabIndex = 1
        Me.btnCompact.Text = "Compact Databse"
        '
        'btnFixTax
        '
        Me.btnFixTax.Location = New System.Drawing.Point(51, 184)
        Me.btnFixTax.Name = "btnFixTax"
        Me.btnFixTax.Size = New System.Drawing.Size(136, 24)
        Me.btnFixTax.TabIndex = 0
        Me.btnFixTax.Text = "Fix Tax Rates"
        '
        'frmMoreConfig
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(238, 295)
        Me.Controls.Add(Me.btnFixTax)
        Me.Controls.Add(Me.btnCompact)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.txtOldTransactions)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtRequire)
        Me.Controls.Add(Me.chkRequire)
        Me.Controls.Add(Me.txtSuggest)
        Me.Controls.Add(Me.chkSuggest)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMoreConfig"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtOldTransactions As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents btnCompact As System.Windows.Forms.Button
    Friend WithEvents btnFixTax As System.Windows.Forms.Button
End Class
