Partial Public Class frmLogin

#Region " Windows Form Designer generated code "

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)

    End Sub

    Friend WithEvents lblUsername As System.Windows.Forms.Label
    Friend WithEvents txtUsername As System.Windows.Forms.TextBox
    Friend WithEvents lblpass As System.Windows.Forms.Label
    Friend WithEvents txtPass As System.Windows.Forms.TextBox
    Friend WithEvents btnLogin As System.Windows.Forms.Button
    Friend WithEvents lblBadUser As System.Windows.Forms.Label
    Friend WithEvents timBadUser As System.Windows.Forms.Timer
    Friend WithEvents timRelocate As System.Windows.Forms.Timer
    Friend WithEvents chkSync As System.Windows.Forms.CheckBox

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.lblUsername = New System.Windows.Forms.Label
        Me.txtUsername = New System.Windows.Forms.TextBox
        Me.lblpass = New System.Windows.Forms.Label
        Me.txtPass = New System.Windows.Forms.TextBox
        Me.btnLogin = New System.Windows.Forms.Button
        Me.lblBadUser = New System.Windows.Forms.Label
        Me.timBadUser = New System.Windows.Forms.Timer
        Me.chkSync = New System.Windows.Forms.CheckBox
        Me.timRelocate = New System.Windows.Forms.Timer
        Me.SuspendLayout()
        '
        'lblUsername
        '
        Me.lblUsername.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular)
        Me.lblUsername.Location = New System.Drawing.Point(46, 32)
        Me.lblUsername.Name = "lblUsername"
        Me.lblUsername.Size = New System.Drawing.Size(147, 24)
        Me.lblUsername.Text = "User:"
        Me.lblUsername.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'txtUsername
        '
        Me.txtUsername.Location = New System.Drawing.Point(46, 56)
        Me.txtUsername.Name = "txtUsername"
        Me.txtUsername.Size = New System.Drawing.Size(144, 23)
        Me.txtUsername.TabIndex = 5
        '
        'lblpass
        '
        Me.lblpass.Font = New System.Drawing.Font("Tahoma", 14.25!, System.Drawing.FontStyle.Regular)
        Me.lblpass.Location = New System.Drawing.Point(46, 104)
        Me.lblpass.Name = "lblpass"
        Me.lblpass.Size = New System.Drawing.Size(147, 24)
        Me.lblpass.Text = "Password:"
        Me.lblpass.TextAlign = System.Drawing.ContentAlignment.TopCenter
        '
        'txtPass
        '
        Me.txtPass.Location = New System.Drawing.Point(46, 128)
        Me.txtPass.Name = "txtPass"
        Me.txtPass.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPass.Size = New System.Drawing.Size(144, 23)
        Me.txtPass.TabIndex = 3
        '
        'btnLogin
        '
        Me.btnLogin.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.btnLogin.Location = New System.Drawing.Point(70, 200)
        Me.btnLogin.Name = "btnLogin"
        Me.btnLogin.Size = New System.Drawing.Size(96, 40)
        Me.btnLogin.TabIndex = 2
        Me.btnLogin.Text = "Login"
        '
        'lblBadUser
        '
        Me.lblBadUser.Font = New System.Drawing.Font("Tahoma", 12.0!, System.Drawing.FontStyle.Regular)
        Me.lblBadUser.ForeColor = System.Drawing.Color.Red
        Me.lblBadUser.Location = New System.Drawing.Point(14, 168)
        Me.lblBadUser.Name = "lblBadUser"
        Me.lblBadUser.Size = New System.Drawing.Size(208, 20)
        Me.lblBadUser.Text = "BAD USER OR PASSWORD"
        Me.lblBadUser.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblBadUser.Visible = False
        '
        'timBadUser
        '
        Me.timBadUser.Interval = 200
        '
        'chkSync
        '
        Me.chkSync.Location = New System.Drawing.Point(54, 256)
        Me.chkSync.Name = "chkSync"
        Me.chkSync.Size = New System.Drawing.Size(139, 20)
        Me.chkSync.TabIndex = 0
        Me.chkSync.Text = "Sync before login"
        '
        'timRelocate
        '
        Me.timRelocate.Enabled = True
        '
        'frmLogin
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(238, 295)
        Me.Controls.Add(Me.chkSync)
        Me.Controls.Add(Me.lblBadUser)
        Me.Controls.Add(Me.btnLogin)
        Me.Controls.Add(Me.txtPass)
        Me.Controls.Add(Me.lblpass)
        Me.Controls.Add(Me.txtUsername)
        Me.Controls.Add(Me.lblUsername)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmLogin"
        Me.Text = "Lockdown Cart System"
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
