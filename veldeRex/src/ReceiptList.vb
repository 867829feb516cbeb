Imports System.Data.SqlServerCe

Public Class ReceiptList
    Public Receipts As Hashtable = New Hashtable

    Public Sub GetReceipts(ByVal ID As String)
        ' Clearing first makes each call replace the previous cardholder's receipts rather than
        ' add to them.
        Receipts.Clear()
        Dim reader As SqlCeDataReader
        Dim receipt As Receipt
        Dim entityID As Integer = -1
        Dim receiptNum As Integer = -1
        Dim lastReceiptNum As Integer

        'Get the EntityID of the cardholder from the ID scanned
        'The EntityID is used because it may change if the owner of the card is changed 
        'while receipts remain tied to the user's entity ID
        entityID = Db.SQLScalar("SELECT EntityID From Entities WHERE SSNString = '" & Replace(ID, "'", "''") & "'")
        'Get transactions from database
        reader = Db.GetReader("SELECT * FROM Transactions WHERE EntityID = " & entityID & " ORDER BY ReceiptNumber")
        receiptNum = -1
        ' Starting at -1 makes the first row open a new receipt, as long as no stored
        ' ReceiptNumber is -1.
        lastReceiptNum = -1
        'Loop through the transactions and add them to the receipt list
        'Create a new receipt when a new receipt number is encountered
        If reader.Read Then
            ' Grouping only compares each row with the previous one, so rows must arrive sorted by
            ' ReceiptNumber. A number that reappeared later would be added to the Hashtable again,
            ' and Add throws on a duplicate key.
            Do
                receiptNum = reader.Item("ReceiptNumber")
                'Add transaction to receipt if receipt number matches
                If receiptNum = lastReceiptNum Then
                    receipt.AddTransaction(reader.Item("ResidentPrice"), _
                                           reader.Item("Qty"), _
                                           reader.Item("TaxRate"), _
                                           reader.Item("DateFinalized"))
                Else
                    'Create new receipt object
                    receipt = New Receipt()
                    ' Keys are boxed Integers, so PrintReceipt must look them up with an Integer,
                    ' not a String.
                    receipt.Number = reader.Item("ReceiptNumber")
                    'Add receipt 
                    Receipts.Add(receipt.Number, receipt)
                    receipt.AddTransaction(reader.Item("ResidentPrice"), _
                                                      reader.Item("Qty"), _
                                                      reader.Item("TaxRate"), _
                                                      reader.Item("DateFinalized"))
                End If
                lastReceiptNum = receiptNum
            Loop While reader.Read
        End If
        reader.Close()
    End Sub


    ''' <summary>
    ''' Does nothing for a number that the last GetReceipts call did not load.
    ''' </summary>
    Public Sub PrintReceipt(ByVal Number As Integer)
        ' Check key on hash table for receipt
        If Receipts.ContainsKey(Number) Then
            'load order receipt without info
            Dim ReceiptOrder As Order = New Order(-1, Number, False)
            ReceiptOrder.LoadNonFinalizedOrder("", Number, False)
            ReceiptOrder.PrintReceipt(Number)
        End If
    End Sub

End Class
