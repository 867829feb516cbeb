''' <summary>
''' Creates one empty hashtable for each integer ID passed in, keyed by that ID; a duplicate ID
''' makes Add throw.
''' </summary>
Public Class PriceLists
    Private _PriceListHash As New Hashtable()

    Public Sub New(ByVal PriceLists As ArrayList)
        For Each p As Integer In PriceLists
            _PriceListHash.Add(p, New Hashtable())
        Next

    End Sub

End Class
