''' <summary>
''' Holds one product's price within one price list: product ID, price list ID, resident price, a
''' taxable flag and an integer tax rate. Its only constructor takes all five values, so every
''' instance starts fully populated; the setters allow later changes.
''' </summary>
Public Class ProductPrice

    Private _TaxRate As Integer
    Public Property TaxRate() As Integer
        Get
            Return _TaxRate
        End Get
        Set(ByVal value As Integer)
            _TaxRate = value
        End Set
    End Property

    Private _ResidentPrice As Integer
    Public Property ResidentPrice() As Integer
        Get
            Return _ResidentPrice
        End Get
        Set(ByVal value As Integer)
            _ResidentPrice = value
        End Set
    End Property

    Private _PriceListID As Integer
    Public Property PriceListID() As Integer
        Get
            Return _PriceListID
        End Get
        Set(ByVal value As Integer)
            _PriceListID = value
        End Set
    End Property

    Private _ProductID As Integer
    Public Property ProductID() As Integer
        Get
            Return _ProductID
        End Get
        Set(ByVal value As Integer)
            _ProductID = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as a Boolean even though the constructor receives it as an Integer.
    ''' </summary>
    Private _IsTaxable As Boolean
    Public Property IsTaxable() As Boolean
        Get
            Return _IsTaxable
        End Get
        Set(ByVal value As Boolean)
            _IsTaxable = value
        End Set
    End Property


    ''' <summary>
    ''' The argument order is ProductID, PriceListID, ResidentPrice, IsTaxable, TaxRate. IsTaxable
    ''' arrives as an Integer, and CBool turns 0 into False and any other value into True, so a
    ''' stored flag of 1 or -1 reads as taxable.
    ''' </summary>
    Public Sub New(ByVal ProductID As Integer, ByVal PriceListID As Integer, ByVal ResidentPrice As Integer, ByVal IsTaxable As Integer, ByVal TaxRate As Integer)
        _ProductID = ProductID
        _PriceListID = PriceListID
        _ResidentPrice = ResidentPrice
        _IsTaxable = CBool(IsTaxable)
        _TaxRate = TaxRate
    End Sub

End Class
