''' <summary>
''' Login screen for a full-screen handheld form: it checks the trimmed, upper-cased username and
''' password against the local users table and stores the user's id, name and admin flag in Globals.
''' A sync can run before the lookup when the sync box is checked. After a good login, a sync can
''' also run when the last sync is older than the configured limits. One shared Synchronizer raises
''' status, completion and failure events, which append to the info window, close the form once a
''' user is known, or offer a retry. _SyncRequired marks a sync that must succeed, so cancelling its
''' failure resets UserID to -1 and closes.
''' </summary>
Public Class frmLogin
    Inherits System.Windows.Forms.Form

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Dim _InfoWindow As New frmInfo
    WithEvents _Synchronizer As New Synchronizer
    ''' <summary>
    ''' Set only in the mandatory-sync branch and never cleared, so it decides whether a cancelled
    ''' failure ends the session.
    ''' </summary>
    Dim _SyncRequired As Boolean = False

    Private Sub AttemptLogin()
        Dim dr As System.Data.SqlServerCe.SqlCeDataReader = Nothing
        ' Syncing before the query lets a fresh install, whose empty Users table makes Load check
        ' this box, fetch users before they are looked up.
        If Me.chkSync.CheckState = CheckState.Checked Then
            _InfoWindow.Show()
            _Synchronizer.Synchronize()
            _InfoWindow.Hide()
        End If

        Dim OK As Boolean = False
        Dim sPassword, sSQL As String
        Dim sUsername As String = Me.txtUsername.Text.Trim.ToUpper()
        sPassword = Me.txtPass.Text.Trim.ToUpper()
        sSQL = "SELECT * FROM users WHERE HandheldUserName='" & EscapeQuotes(sUsername) & "' AND HandheldPassword='" & EscapeQuotes(sPassword) & "'"

        Try
            dr = Globals.Db.GetReader(sSQL)
            ' Any row matching both columns counts as a login, and only the first row read is
            ' used.
            If Not dr.Read Then
                ' Starting the timer makes timBadUser_Tick blink the warning label.
                Me.timBadUser.Enabled = True
                Globals.BadBeep()
            Else
                If dr.GetBoolean(dr.GetOrdinal("HandheldIsAdmin")) Then
                    Globals.IsAdmin = True
                Else
                    Globals.IsAdmin = False
                End If
                OK = True
                Globals.UserID = CInt(dr.Item("UserID"))
                Globals.UserName = CStr(dr.Item("HandheldUsername"))
            End If
        Catch ex As Exception
            Throw
        Finally
            If dr IsNot Nothing Then dr.Close()
        End Try

        If OK Then
            ' With no stored LastSync, the 1900 default makes the data look very old, so the age
            ' checks below fire. The text is read with Date.Parse, so it uses the current
            ' culture's date format.
            Dim LastSync As Date = Date.Parse(Globals.Reg.GetSettingDB("LastSync", "01/01/1900 1:00:00 AM", Globals.Db, True))

            ' Non-admins past RequireSyncTime must sync. Admins past that same limit fall to the
            ' prompt below, as does anyone past SuggestSyncTime when suggestions are on. Example:
            ' with a limit of 24 and a last sync 30 hours ago, a non-admin syncs at once, while an
            ' admin is asked "Your data is 30 hours old".
            If (Globals.Options.RequireSync AndAlso Date.Now.Subtract(LastSync) > TimeSpan.FromHours(CDbl(Globals.Options.RequireSyncTime))) And (Not Globals.IsAdmin) Then
                _InfoWindow.Show()
                _SyncRequired = True
                _Synchronizer.Synchronize()
                _InfoWindow.Hide()
            ElseIf (Globals.Options.SuggestSync AndAlso Date.Now.Subtract(LastSync) > TimeSpan.FromHours(CDbl(Globals.Options.SuggestSyncTime))) Or _
                (Globals.IsAdmin And Date.Now.Subtract(LastSync) > TimeSpan.FromHours(CDbl(Globals.Options.RequireSyncTime))) Then
                If MessageBox.Show("Your data is " & FormatNumber(Date.Now.Subtract(LastSync).TotalHours, 0) _
                    & " hours old.  Would you like to sync?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, _
                    MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                    _InfoWindow.Show()
                    _Synchronizer.Synchronize()
                    _InfoWindow.Hide()
                End If
            End If
            ' Reached after any sync has finished, since Synchronize is called and returns before
            ' this line.
            Me.Close()
        End If

    End Sub

    Private Sub btnLogin_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogin.Click
        Me.AttemptLogin()
    End Sub

    Private Sub Login_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Text = "Lockdown Cart " & Globals.GetCurrentVersion()

            IxroVex.Sound.Sound.PlayWaveSystem("Critical Stop")
            SystemHooks.SetFullScreen(Me)

            txtUsername.Focus()
            ' An empty Users table checks the sync box, so the first login attempt pulls users
            ' before checking them.
            If Globals.Db.SQLScalar("SELECT Count(*) FROM Users") = 0 Then
                Me.chkSync.CheckState = CheckState.Checked
            Else
                Me.chkSync.CheckState = CheckState.Unchecked
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        Finally
        End Try
    End Sub

    Private Sub Login_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        SystemHooks.UnsetFullScreen(Me)
        Me.timRelocate.Enabled = False
    End Sub

    Private Sub txtPass_KeyPress(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtPass.KeyPress
        If e.KeyChar = ControlChars.Cr Then
            AttemptLogin()
        End If
    End Sub

    Private Sub txtUsername_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles txtUsername.KeyPress
        If e.KeyChar = ControlChars.Cr Then
            Me.txtPass.Focus()
        End If
    End Sub

    Private Sub timBadUser_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timBadUser.Tick
        ' The static counter survives between ticks. Ticks 1 to 7 toggle the label, and tick 8
        ' stops the timer, leaves the label shown, and resets the count so a later failure blinks
        ' again.
        Static iterate As Integer

        iterate += 1
        If iterate < 8 Then
            Me.lblBadUser.Visible = Not Me.lblBadUser.Visible
        Else
            Me.timBadUser.Enabled = False
            Me.lblBadUser.Visible = True
            iterate = 0
        End If

    End Sub

    Private Sub Synchronizer_StatusChanged(ByVal Message As String) Handles _Synchronizer.StatusChanged
        _InfoWindow.Message &= Message & vbNewLine
        _InfoWindow.Refresh()
    End Sub

    Private Sub _Synchronizer_SyncComplete(ByVal Message As String) Handles _Synchronizer.SyncComplete
        ' A sync before the login leaves the screen open until the user is known.
        If Globals.UserID > 0 Then Me.Close()
    End Sub

    Private Sub _Synchronizer_SyncFailed(ByVal Message As String) Handles _Synchronizer.SyncFailed
        ' Cancel is the default button. Retry clears the info window's text and starts another
        ' sync, whose events return here again.
        If MessageBox.Show(Message, "", MessageBoxButtons.RetryCancel, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) _
            = DialogResult.Retry Then
            _InfoWindow.Message = ""
            _Synchronizer.Synchronize()
        Else
            ' Only a mandatory sync ends the session on cancel. Other failures leave the form and
            ' any logged-in user as they are.
            If _SyncRequired Then
                Globals.UserID = -1
                MessageBox.Show("Could not complete required sync.")
                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the form back to the top-left corner whenever it has moved. Login_Closing disables
    ''' this timer.
    ''' </summary>
    Private Sub timRelocate_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timRelocate.Tick
        If Me.Location.X <> 0 Or Me.Location.Y <> 0 Then
            Me.Location = New Point(0, 0)
        End If
    End Sub

End Class
