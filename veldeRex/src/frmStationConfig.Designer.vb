<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmStationConfig
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mainMenu1 = New System.Windows.Forms.MainMenu
        Me.txtSQLPassword = New System.Windows.Forms.TextBox
        Me.lblSQLServerName = New System.Windows.Forms.Label
        Me.btnSave = New System.Windows.Forms.Button
        Me.cmdDefault = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'txtSQLPassword
        '
        Me.txtSQLPassword.Location = New System.Drawing.Point(13, 44)
        Me.txtSQLPassword.Name = "txtSQLPassword"
        Me.txtSQLPassword.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtSQLPassword.Size = New System.Drawing.Size(178, 23)
        Me.txtSQLPassword.TabIndex = 0
        '
        'lblSQLServerName
        '
        Me.lblSQLServerName.Location = New System.Drawing.Point(3, 17)
        Me.lblSQLServerName.Name = "lblSQLServerName"
        Me.lblSQLServerName.Size = New System.Drawing.Size(216, 24)
        Me.lblSQLServerName.Text = "SQL Password"
        '
        'btnSave
        '
        Me.btnSave.Location = New System.Drawing.Point(13, 246)
        Me.btnSave.Name = "btnSave"
        Me.btnSave.Size = New System.Drawing.Size(64, 32)
        Me.btnSave.TabIndex = 12
        Me.btnSave.Text = "Save"
        '
        'cmdDefault
        '
        Me.cmdDefault.Location = New System.Drawing.Point(127, 73)
        Me.cmdDefault.Name = "cmdDefault"
        Me.cmdDefault.Size = New System.Drawing.Size(64, 17)
        Me.cmdDefault.TabIndex = 13
        Me.cmdDefault.Text = "Default"
        '
        'frmStationConfig
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.AutoScroll = True
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(238, 295)
        Me.Controls.Add(Me.cmdDefault)
        Me.Controls.Add(Me.btnSave)
        Me.Controls.Add(Me.lblSQLServerName)
        Me.Controls.Add(Me.txtSQLPassword)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmStationConfig"
        Me.Text = "Station Config"
        Me.ResumeLayout(False)

    End Sub
    Private mainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents txtSQLPassword As System.Windows.Forms.TextBox
    Friend WithEvents lblSQLServerName As System.Windows.Forms.Label
    Friend WithEvents btnSave As System.Windows.Forms.Button
    Friend WithEvents cmdDefault As System.Windows.Forms.Button
End Class
