''' <summary>
''' Holds one order line as plain get/set properties: an entity ID, the Product bought, a quantity,
''' and integer tax, subtotal and total amounts. No setter computes or checks anything, so Tax,
''' SubTotal and Total keep whatever the caller assigns and do not follow changes to Qty or Product.
''' </summary>
Public Class OrderLineItem
    Private _EntityID As Integer

    Public Property EntityID() As Integer
        Get
            Return _EntityID
        End Get
        Set(ByVal value As Integer)
            _EntityID = value
        End Set
    End Property

    Private _Product As Product
    ''' <summary>
    ''' Holds a reference to a Product object and is Nothing until a caller assigns one.
    ''' </summary>
    Public Property Product() As Product
        Get
            Return _Product
        End Get
        Set(ByVal value As Product)
            _Product = value
        End Set
    End Property

    Private _Qty As Integer
    Public Property Qty() As Integer
        Get
            Return _Qty
        End Get
        Set(ByVal value As Integer)
            _Qty = value
        End Set
    End Property


    ''' <summary>
    ''' Tax, SubTotal and Total are Integers, so any fractional amount a caller computes must be
    ''' rounded or truncated before it is assigned.
    ''' </summary>
    Private _Tax As Integer
    Public Property Tax() As Integer
        Get
            Return _Tax
        End Get
        Set(ByVal value As Integer)
            _Tax = value
        End Set
    End Property

    Private _SubTotal As Integer
    Public Property SubTotal() As Integer
        Get
            Return _SubTotal
        End Get
        Set(ByVal value As Integer)
            _SubTotal = value
        End Set
    End Property


    Private _Total As Integer
    Public Property Total() As Integer
        Get
            Return _Total
        End Get
        Set(ByVal value As Integer)
            _Total = value
        End Set
    End Property


End Class
