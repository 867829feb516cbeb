Partial Class frmSelectSync
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    'Do not modify the following code using the code editor.
    Friend WithEvents btnFull As System.Windows.Forms.Button
    Friend WithEvents btnTransactions As System.Windows.Forms.Button
    Friend WithEvents timRelocate As System.Windows.Forms.Timer
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnCancel As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.btnFull = New System.Windows.Forms.Button
        Me.btnTransactions = New System.Windows.Forms.Button
        Me.Label1 = New System.Windows.Forms.Label
        Me.btnCancel = New System.Windows.Forms.Button
        Me.timRelocate = New System.Windows.Forms.Timer
        Me.SuspendLayout()
        '
        'btnFull
        '
        Me.btnFull.Font = New System.Drawing.Font("Tahoma", 11.25!, System.Drawing.FontStyle.Regular)
        Me.btnFull.Location = New System.Drawing.Point(51, 80)
        Me.btnFull.Name = "btnFull"
        Me.btnFull.Size = New System.Drawing.Size(136, 40)
        Me.btnFull.TabIndex = 3
        Me.btnFull.Text = "Full"
        '
        'btnTransactions
        '
        Me.btnTransactions.Font = New System.Drawing.Font("Tahoma", 11.25!, System.Drawing.FontStyle.Regular)
        Me.btnTransactions.Location = New System.Drawing.Point(51, 144)
        Me.btnTransactions.Name = "btnTransactions"
        Me.btnTransactions.Size = New System.Drawing.Size(136, 40)
        Me.btnTransactions.TabIndex = 2
        Me.btnTransactions.Text = "Transactions"
        '
        'Label1
        '
        Me.Label1.Font = New System.Drawing.Font("Tahoma", 11.0!, System.Drawing.FontStyle.Regular)
        Me.Label1.Location = New System.Drawing.Point(23, 16)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(192, 40)
        Me.Label1.Text = "Select sync type"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'btnCancel
        '
        Me.btnCancel.Font = New System.Drawing.Font("Tahoma", 11.25!, System.Drawing.FontStyle.Regular)
        Me.btnCancel.Location = New System.Drawing.Point(75, 232)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(88, 40)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Cancel"
        '
        'timRelocate
        '
        Me.timRelocate.Enabled = True
        '
        'frmSelectSync
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(238, 279)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnTransactions)
        Me.Controls.Add(Me.btnFull)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmSelectSync"
        Me.ResumeLayout(False)

    End Sub
End Class
