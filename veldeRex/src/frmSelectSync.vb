''' <summary>
''' A dialog that records the user's sync choice in the public SyncDialogResult field and then
''' closes itself, so the caller reads that field after the form closes. A timer keeps it at the
''' screen origin until closing stops it.
''' </summary>
Public Class frmSelectSync

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    ''' <summary>
    ''' An enum field starts at its first member, so closing without any button leaves it as Cancel.
    ''' </summary>
    Public SyncDialogResult As SyncType
    Public Enum SyncType
        Cancel
        Full
        TransactionsOnly
    End Enum

    Private Sub btnFull_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFull.Click
        Me.SyncDialogResult = SyncType.Full
        Me.Close()
    End Sub

    Private Sub btnTransactions_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTransactions.Click
        Me.SyncDialogResult = SyncType.TransactionsOnly
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.SyncDialogResult = SyncType.Cancel
        Me.Close()
    End Sub

    Private Sub timRelocate_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timRelocate.Tick
        If Me.Location.X <> 0 Or Me.Location.Y <> 0 Then
            Me.Location = New Point(0, 0)
        End If
    End Sub

    Private Sub frmSelectSync_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        timRelocate.Enabled = False
    End Sub
End Class
