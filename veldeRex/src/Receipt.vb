Public Class Receipt

    Private ReceiptHash As Hashtable = New Hashtable

    Private _Number As Integer
    Public Property Number() As Integer
        Get
            Return _Number
        End Get
        Set(ByVal value As Integer)
            _Number = value
        End Set
    End Property

    Private _Total As Integer
    Public ReadOnly Property Total() As Single
        Get
            ' The total is stored in hundredths, so 1234 is returned as 12.34.
            Return _Total / 100.0F
        End Get
        'Receipt total not to be modified outside receipt
    End Property

    Private _Date As Date
    Public ReadOnly Property ReceiptDate() As Date
        Get
            Return _Date
        End Get
    End Property


    Public Sub AddTransaction(ByVal Price As Integer, ByVal Qty As Integer, ByVal TaxRate As Integer, ByVal ReceiptDate As Date)
        'Add to total for every transaction
        'NOTE: TaxRate is distict for each transaction
        _Total = _Total + ((Price * Qty) + CalculateTax(Price, Qty, TaxRate))
        ' Each call overwrites the date, so the receipt keeps the date of the last transaction
        ' added.
        _Date = ReceiptDate
    End Sub

End Class
