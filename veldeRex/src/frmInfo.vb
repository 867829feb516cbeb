''' <summary>
''' Displays the text set through Message in its text box, and centers itself on screen when it
''' loads.
''' </summary>
Public Class frmInfo

    Public Property Message() As String
        Get
            Return Me.txtMessage.Text
        End Get
        Set(ByVal Value As String)
            Me.txtMessage.Text = Value
        End Set
    End Property

    Private Sub Info_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SystemHooks.CenterScreen(Me, Me.Width, Me.Height)
    End Sub

End Class
