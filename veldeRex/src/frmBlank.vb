Partial Public Class frmBlank

    ''' <summary>
    ''' The designer settings open this form maximized on a white background, with no minimize or
    ''' maximize box.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

End Class
