''' <summary>
''' Stores a default password text on save whenever the password box was left empty, and the default
''' button restores it.
''' </summary>
Public Class frmStationConfig

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        If txtSQLPassword.Text.Length = 0 Then
            txtSQLPassword.Text = "<SQL_PASSWORD>"
        End If
        Me.Close()
    End Sub

    Private Sub cmdDefault_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDefault.Click
        txtSQLPassword.Text = "<SQL_PASSWORD>"
    End Sub
End Class
