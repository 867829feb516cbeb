''' <summary>
''' Carries one printed receipt line (quantity, item name, unit price as a Single, taxable flag),
''' which ReceiptPrinter.PrintItem formats.
''' </summary>
Public Class ReceiptItem
    Private _qty As Integer
    Public Property Qty() As Integer
        Get
            Return _qty
        End Get
        Set(ByVal value As Integer)
            _qty = value
        End Set
    End Property

    Private _item As String
    Public Property ItemName() As String
        Get
            Return _item
        End Get
        Set(ByVal value As String)
            _item = value
        End Set
    End Property

    Private _price As Single
    Public Property Price() As Single
        Get
            Return _price
        End Get
        Set(ByVal value As Single)
            _price = value
        End Set
    End Property

    Private _taxable As Boolean
    Public Property Taxable() As Boolean
        Get
            Return _taxable
        End Get
        Set(ByVal value As Boolean)
            _taxable = value
        End Set
    End Property

    ''' <summary>
    ''' Quantity and price start at -1 and the name at the text "null", not 0 and Nothing; Taxable
    ''' stays False.
    ''' </summary>
    Public Sub New()
        _qty = -1
        _item = "null"
        _price = -1
    End Sub

End Class
