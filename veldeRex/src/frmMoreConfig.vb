' A settings form that loads the sync and transaction-retention options into checkboxes and text
' boxes, lets each checkbox enable or disable its time box, and writes the values back to Options
' only when Save is pressed. Save checks the three numeric fields in a fixed order and stops at
' the first bad one with a message, leaving the form open. Two further buttons ask for
' confirmation before running database maintenance through Db.
Option Explicit On 

Public Class frmMoreConfig

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub frmMoreConfig_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetFullScreen(Me)
        ' CBool turns the stored flag into a Boolean, and each time box's enabled state is set to
        ' match its checkbox, so the form opens the same way the checkbox handlers would leave it.
        If Not CBool(Options.RequireSync) Then
            chkRequire.Checked = False
            txtRequire.Enabled = False
        Else
            chkRequire.Checked = True
            txtRequire.Enabled = True
        End If

        If Not CBool(Options.SuggestSync) Then
            chkSuggest.Checked = False
            txtSuggest.Enabled = False
        Else
            chkSuggest.Checked = True
            txtSuggest.Enabled = True
        End If
        ' Times fill in even when their box is disabled, so ticking the checkbox again shows the
        ' stored value.
        txtRequire.Text = Options.RequireSyncTime
        txtSuggest.Text = Options.SuggestSyncTime
        txtOldTransactions.Text = Options.TransactionKeepThreshold
    End Sub

    Private Sub chkRequire_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkRequire.CheckStateChanged, chkRequire.CheckedChanged
        ' CheckState converts to Boolean: Unchecked (0) disables the box, while Checked or
        ' Indeterminate enables it. Mono raises only CheckedChanged when the box is ticked.
        txtRequire.Enabled = chkRequire.CheckState
    End Sub

    Private Sub chkSuggest_CheckStateChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkSuggest.CheckStateChanged, chkSuggest.CheckedChanged
        txtSuggest.Enabled = chkSuggest.CheckState
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' Both flags are written before any validation, so they persist even when Save reports an
        ' error and the form stays open.
        Options.RequireSync = chkRequire.Checked
        Options.SuggestSync = chkSuggest.Checked
        Dim goodToGo As Boolean = False
        ' IsNumeric also accepts signed or decimal text such as "-2" or "1.5"; no range is checked
        ' here. A time is stored only while its box is ticked.
        If IsNumeric(txtSuggest.Text.Trim) Then
            If chkSuggest.Checked Then Options.SuggestSyncTime = txtSuggest.Text.Trim
            If IsNumeric(txtRequire.Text.Trim) Then
                ' Unlike the suggest time, the require time is stored untrimmed, so spaces that
                ' passed the trimmed check are kept.
                If chkRequire.Checked Then Options.RequireSyncTime = txtRequire.Text
                ' The keep threshold is checked and stored untrimmed and does not depend on any
                ' checkbox.
                If IsNumeric(txtOldTransactions.Text) Then
                    Options.TransactionKeepThreshold = txtOldTransactions.Text
                    goodToGo = True
                Else
                    MessageBox.Show("Transaction keep time must be a number", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
                End If
            Else
                MessageBox.Show("Require Time must be a number", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
            End If
        Else
            MessageBox.Show("Suggest Time must be a number", "", MessageBoxButtons.OK, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
        End If
        ' Values stored before a failed check stay stored: with suggest "5" and require "x",
        ' SuggestSyncTime becomes 5, the require message shows, and the form stays open.
        If goodToGo Then
            Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Cancel closes without writing anything back to Options.
        Me.Close()
    End Sub

    Private Sub btnCompact_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCompact.Click
        Const warning As String = "Are you sure? Compaction may cause corruption and should only be attempted when neccessary."
        ' Button2 is No, so pressing Enter declines the compaction.
        If (System.Windows.Forms.MessageBox.Show(warning, "Confirm Compact", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Exclamation, System.Windows.Forms.MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.Yes) Then
            Db.CompactDatabase()
        End If
    End Sub

#Region "tax fix"
    Private Sub btnFixTax_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFixTax.Click
        Const warning As String = "This will refresh all unsynced transactions' tax rates and taxable status to the current Lockdown settings.  This should only be used if instructed by customer support."
        ' Only Yes proceeds; No and Cancel both do nothing, and the default button is No.
        If (System.Windows.Forms.MessageBox.Show(warning, "Cart", System.Windows.Forms.MessageBoxButtons.YesNoCancel, System.Windows.Forms.MessageBoxIcon.Hand, System.Windows.Forms.MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.Yes) Then
            Try
                Db.ResetUnsyncedTaxRates()
            Catch ex As Exception
                ' The failure is shown to the user rather than raised, so the form stays open and
                ' usable.
                MessageBox.Show("Error: " & ex.Message)
            End Try
        End If
    End Sub
#End Region


End Class
