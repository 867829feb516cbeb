' A settings form that copies values from Options into its text boxes on load and writes edited
' values back on save. The form closes only after validation passes. Administrators can edit the
' handheld code, wireless wait time and TCP option. Other users can change only the server name.
' While the database options dialog is open, its DatabaseSaved event re-runs the load handler, so
' the fields refresh with the newly saved values.
Partial Public Class frmConfig
    Inherits System.Windows.Forms.Form

    Public WriteOnly Property Message() As String
        Set(ByVal Value As String)
            lblMessage.Text = Value
        End Set
    End Property

    Private _OldSQLServerName As String
    Private _OldLockdownDB As String
    ''' <summary>
    ''' Set to True only when a save branch passes all its checks; the save handler closes the form
    ''' only when this is True.
    ''' </summary>
    Private _Close As Boolean = False
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()


    End Sub

#Region " Event Handlers "
    Private Sub config_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SystemHooks.SetFullScreen(Me)
        txtSQLServerName.Text = Options.SQLServerName
        txtLockdownDBName.Text = Options.LockdownDBName
        txtHandheldCode.Text = Options.HandheldCode
        txtWirelessWaitTime.Text = Options.WirelessWaitTime
        ' Non-admins still see these values but cannot edit them, and the save handler does not
        ' read them for non-admins.
        If IsAdmin = False Then
            txtHandheldCode.ReadOnly = True
            txtWirelessWaitTime.ReadOnly = True
        End If

        chkUseTCP.Checked = Options.UseTCPConnection

    End Sub


    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()

    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        'Here I do not know why I handle several different cases.
        'I must be trying to really be explicit

        If IsAdmin = True Then
            ' Checks run in order: handheld code, then wait time, then server name. The first
            ' failure shows one message, and the later fields are not checked. For example, code
            ' "12a" fails IsNumeric, so the wait time is never examined.
            If IsNumeric(txtHandheldCode.Text.Trim) Then
                Options.HandheldCode = txtHandheldCode.Text.Trim
                If IsNumeric(txtWirelessWaitTime.Text.Trim) Then
                    Options.WirelessWaitTime = txtWirelessWaitTime.Text.Trim
                    ' The blank check uses the trimmed text, so "   " is rejected, but the value
                    ' stored is the untrimmed text.
                    If txtSQLServerName.Text.Trim <> "" Then
                        Options.SQLServerName = txtSQLServerName.Text
                        _Close = True
                    Else
                        MessageBox.Show("You must enter a server name", "", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                    End If
                Else
                    MessageBox.Show("Wireless wait time must be a number.", "", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                End If
            Else
                MessageBox.Show("Handheld Code must be a number.", "", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            End If

            ' This runs after the checks above whether or not they passed.
            Options.UseTCPConnection = chkUseTCP.Checked
        ElseIf IsAdmin = False Then
            If txtSQLServerName.Text.Trim <> "" Then
                Options.SQLServerName = txtSQLServerName.Text
                _Close = True
            Else
                MessageBox.Show("You must enter a server name", "", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            End If
        End If

        If _Close = True Then Me.Close()

    End Sub

#End Region

    Private Sub btnChangeDB_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnChangeDB.Click
        Dim frmDBOptions As New frmDatabaseOptions
        ' config_Load is reused as the event handler, so its signature must stay compatible with
        ' the DatabaseSaved event. The handler is removed once ShowDialog returns.
        AddHandler frmDBOptions.DatabaseSaved, AddressOf config_Load

        frmDBOptions.ShowDialog()
        RemoveHandler frmDBOptions.DatabaseSaved, AddressOf config_Load
    End Sub


    Private Sub btnMore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMore.Click
        Dim frmMore As New frmMoreConfig
        frmMore.ShowDialog()
    End Sub
End Class
