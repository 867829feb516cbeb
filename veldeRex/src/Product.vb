''' <summary>
''' Describes one sellable product: its name, integer price, UPC text, integer tax rate and product
''' ID. An instance is filled either by the empty constructor and the property setters or by the
''' five-argument constructor, which writes the backing fields directly. The arguments come in the
''' order name, price, UPC, tax rate, ID.
''' </summary>
Public Class Product
    Private _Name As String
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Private _Price As Integer
    Public Property Price() As Integer
        Get
            Return _Price
        End Get
        Set(ByVal value As Integer)
            _Price = value
        End Set
    End Property

    Private _Upc As String
    Public Property Upc() As String
        Get
            Return _Upc
        End Get
        Set(ByVal value As String)
            _Upc = value
        End Set
    End Property

    Private _TaxRate As Integer
    Public Property TaxRate() As Integer
        Get
            Return _TaxRate
        End Get
        Set(ByVal value As Integer)
            _TaxRate = value
        End Set
    End Property

    Private _ID
    ''' <summary>
    ''' ProductID reads and writes the _ID field, which the five-argument constructor also fills
    ''' from its last argument.
    ''' </summary>
    Public Property ProductID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves every field at its default, so the strings are Nothing and Price, TaxRate and
    ''' ProductID read 0 until they are set.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal pName As String, _
                   ByVal pPrice As Integer, _
                   ByVal pUPC As String, _
                   ByVal pTaxRate As Integer, _
                   ByVal ProductID As Integer)
        _Name = pName
        _Price = pPrice
        _Upc = pUPC
        _TaxRate = pTaxRate
        _ID = ProductID
    End Sub
End Class
