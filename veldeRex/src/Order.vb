Public Class Order

    ''' <summary>
    ''' Line items keyed by UPC. ScanOrderArray holds the same items in the order they were added.
    ''' </summary>
    Public OrderHash As New Hashtable
    Public ScanOrderArray As New ArrayList
    Public Event Printing()
    Public Event PrintComplete()
    Public Event Finalizing()
    Public Enum OrderMessage
        Success
        InvalidBarcode
        FinalizeFailure
        ItemAddError
        RemoveModeActivated
        RemoveModeDeactivated
        OrderFinalized
        UnknownError
        OldOrderLoaded
        CancelFailure
        OrderCancelled
        PrintSuccess
        PrintError
        Restricted
        Removed
    End Enum
    Private _RemoveNextScan As Boolean = False
    ''' <summary>
    ''' Held in cents. All line totals are in cents too.
    ''' </summary>
    Private _CustomerBalance As Integer
    Private _LastAddError As String = ""

    Private _CustomerID As Integer

    Private _CustomerName As String
    Private _CustomerSSN As String
    Private _CustomerTotalOrders As Integer
    Private _UnsyncedOrdersTotal As Integer
    Private _DateFinalized As Date
    Private _PrintBalance As Boolean = True
    Private _Entity As Entity
    ''' <summary>
    ''' -1 until the constructor resolves a price list.
    ''' </summary>
    Private _PriceListID As Integer = -1
    Private _Printed As Boolean = False 'Debug variable because I'm too lazy to run the whole flow to test print

    ''' <summary>
    ''' The last error that occured with this order, resets on every scan.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LastError() As String
        Get
            Return _LastAddError
        End Get
    End Property

    ''' <summary>
    ''' Gets or Sets the active state of the order's Remove Mode
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property RemoveModeActive() As Boolean
        Get
            Return _RemoveNextScan
        End Get
        Set(ByVal Value As Boolean)
            _RemoveNextScan = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets the customer's balance
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CustomerBalance() As Single
        Get
            ' Example: 1250 cents returns 12.5.
            Return _CustomerBalance / 100
        End Get
    End Property

    ''' <summary>
    ''' New Constructor for the order
    ''' </summary>
    ''' <param name="CustomerID"></param>
    ''' <remarks></remarks>
    Public Sub New(Optional ByVal CustomerID As Integer = -1, Optional ByVal ReceiptNumber As Integer = -1, Optional ByVal UseBalance As Boolean = True)

        Dim Reader As SqlServerCe.SqlCeDataReader
        Dim i As Integer
        Try
            Dim sql As String
            'Load Customer info
            _CustomerID = CustomerID
            ' -1 means the open, unfinalized order. Otherwise the customer is taken from the first
            ' row of the given receipt.
            If ReceiptNumber = -1 Then
                sql = "SELECT * FROM Transactions WHERE DateFinalized IS NULL"
            Else
                sql = "SELECT * FROM Transactions WHERE ReceiptNumber = " & ReceiptNumber
                Reader = Db.GetReader(sql)
                If Reader.Read Then
                    _CustomerID = Reader("EntityID")
                End If
                Reader.Close()
            End If

            Reader = Db.GetReader("SELECT Name, Balance, SSNString, TotalOrders FROM Entities WHERE EntityID = " & _CustomerID)
            If Reader.Read Then
                _CustomerSSN = CStr(Reader!SSNString).Trim
                _CustomerName = CStr(Reader!Name).Trim
                _CustomerBalance = Reader!Balance
                _CustomerTotalOrders = Reader!TotalOrders
            Else
                ' An unknown customer aborts construction.
                Throw New Exception("Entity does not exist in database.")
            End If
            Reader.Close()

            'Load pending orders to subtract from balance
            ' Consider that the old order SHOULD ALWAYS be unsynced. We select where unsynced = true OR the receiptnumber = passed receiptnumber so the initial value is always correct.
            ' then, we add all "unsynced" items and subtract all other receipts but only if it is a receipt that has not been synced.
            ' i.e a synced receipt has already been accounted for in the balance.

            Dim LineTotal As Integer

            ' Without balance use the balance is set to 99999999 cents, so CheckBalance passes for
            ' any order below that, and no balance is printed.
            If UseBalance Then
                _PrintBalance = True
                sql = "SELECT Qty, ResidentPrice, TaxRate, IsSynced, ReceiptNumber FROM Transactions WHERE EntityID = " & _CustomerID & " AND (IsSynced=0 OR ReceiptNumber = " & ReceiptNumber & ") AND DateFinalized IS NOT NULL"
                Reader = Db.GetReader(sql)
                While Reader.Read
                    LineTotal = Reader!ResidentPrice * Reader!qty + Globals.CalculateTax(Reader!ResidentPrice, Reader!Qty, Reader!TaxRate)

                    ' A synced row of the receipt being reloaded is added back to the balance.
                    ' Rows of other unsynced receipts are subtracted. Unsynced rows of the
                    ' reloaded receipt change neither. Example: balance 5000 with another unsynced
                    ' line of 1200 gives 3800.
                    If Reader!ReceiptNumber = ReceiptNumber And Reader!IsSynced = True Then
                        'New total of new order. Previously synced so not in the balance. Takes precedence over the second If statement.
                        _CustomerBalance += LineTotal
                    ElseIf Reader!ReceiptNumber <> ReceiptNumber Then
                        'Remove unsynced orders totals from the (un)synced customer balance.
                        _CustomerBalance -= LineTotal
                    End If
                    ' Every unsynced row counts toward _UnsyncedOrdersTotal, including rows of the
                    ' reloaded receipt, and both limit checks subtract it.
                    If Not DirectCast(Reader!IsSynced, Boolean) Then
                        'Add up existing unsynced values to new receipt order's totals.
                        _UnsyncedOrdersTotal += LineTotal
                    End If
                End While
                Reader.Close()
            Else
                _PrintBalance = False
                _CustomerBalance = 99999999
            End If

            'Load the customer's entity record
            _Entity = New Entity
            ' This record drives the restriction and non-commissary checks. Its Balance is the raw
            ' database value, not the adjusted _CustomerBalance.
            Reader = Db.GetReader("SELECT * FROM Entities WHERE EntityID = " & _CustomerID)
            While Reader.Read
                _Entity.Name = DirectCast(Reader!Name, String)
                _Entity.SSN = DirectCast(Reader!SSN, Long)
                _Entity.SSNString = DirectCast(Reader!SSNString, String)
                _Entity.Location1 = DirectCast(Reader!Location1, String)
                _Entity.Location2 = DirectCast(Reader!Location2, String)
                _Entity.Location3 = DirectCast(Reader!Location3, String)
                _Entity.Location4 = DirectCast(Reader!Location4, String)
                _Entity.Birthday = DirectCast(Reader!Birthday, Date)
                _Entity.Gender = DirectCast(Reader!Gender, String)
                _Entity.PrivilegeLevel = DirectCast(Reader!PrivilegeLevel, Integer)
                _Entity.Balance = DirectCast(Reader!Balance, Integer)
                _Entity.EntityID = DirectCast(Reader!EntityID, Integer)
            End While

            'Load the restriction pricelist
            'Step 1: Check the Restrictions table to see if there are any rules with pricelists
            '          Fields we care about are IsAutoAssign and PriceListID
            '        NOTE: Since we won't be using reasons here, we will treat any rule with
            '              the need for approval as false.
            'Step 2: If there are... check the commodity ID. If the commodity ID is zero
            '        this is a master restriction. If the PriceListID is greater that zero
            '        it counts.
            '
            'Step 3: If we still haven't found a commodity, check the RestrictionCommodityAssignments
            '        table. This will give us a last list of commodity IDs associated to restriction IDs

            'Step 1:
            Dim dr As DataRow
            ' The first restriction with a nonzero PriceListID that matches this entity sets the
            ' price list.
            Dim AutoAssignPLs() As DataRow = DsRestrictions.Tables("Restrictions").Select("PriceListID <> 0")
            If Not AutoAssignPLs Is Nothing AndAlso AutoAssignPLs.Length > 0 Then
                For Each dr In AutoAssignPLs
                    If dr("IsAutoAssign") Then
                        ' AutoAssignPLs(i) refers to the same row as dr only because i is advanced
                        ' once per iteration. Only the first rule of the restriction is tested.
                        Dim CheckRules() As DataRow = DsRestrictions.Tables("RestrictionRules").Select("RestrictionID = " & AutoAssignPLs(i)("RestrictionID"))
                        If Not CheckRules Is Nothing AndAlso CheckRules.Length > 0 Then
                            If RestrictionCheck.RuleMatch(CheckRules(0), _Entity) Then
                                _PriceListID = CInt(AutoAssignPLs(i)("PriceListID"))
                                Exit For
                            End If
                        End If
                    Else
                        Dim CheckEntityAssignments() As DataRow = DsRestrictions.Tables("RestrictionAssignments").Select("EntityID = " & _Entity.EntityID)
                        Dim r As DataRow
                        For Each r In CheckEntityAssignments
                            If r("RestrictionID") = AutoAssignPLs(i)("RestrictionID") Then
                                _PriceListID = CInt(AutoAssignPLs(i)("PriceListID"))
                                Exit For
                            End If
                        Next
                        If _PriceListID <> -1 Then Exit For
                    End If
                    ' Must stay the last step of the loop so i keeps in step with dr.
                    i += 1
                Next
            End If
            ' Falls back to the onsite price list when no restriction applied.
            If _PriceListID = -1 Then _PriceListID = Globals.Options.OnsitePriceList


        Catch ex As Exception
            Throw
        Finally
            Reader.Close()
            Reader = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Adds an item to the order
    ''' </summary>
    ''' <param name="ItemToAdd">The product to add to the order</param>
    ''' <remarks></remarks>
    Public Function AddItem(ByVal ItemToAdd As Product, ByVal EntityID As Integer)
        ' One unit, with restriction checks.
        Return AddItem(ItemToAdd, EntityID, 1, True, True)
    End Function

    ''' <summary>
    ''' Adds an item to the order
    ''' </summary>
    ''' <param name="ItemToAdd">The product to add to the order</param>
    ''' <param name="EntityID">The ID of the customer who is purchasing the item.</param>
    ''' <param name="Qty">The number of items to add to the order.</param>
    ''' <remarks></remarks>
    Public Function AddItem(ByVal ItemTOAdd As Product, ByVal EntityID As Integer, ByVal Qty As Integer)
        Return AddItem(ItemTOAdd, EntityID, Qty, True, True)
    End Function


    ''' <summary>
    ''' Adds a single instance of a product to the order.
    ''' </summary>
    ''' <param name="ItemToAdd">The product to be added</param>
    ''' <param name="qty">Amount of product to add</param>
    ''' <param name="AddToDatabase">Whether or not the product should be 
    ''' added to the database as a pending transaction.</param>
    ''' <returns>A boolean value indicating the success of the add operation.</returns>
    ''' <remarks></remarks>
    Public Function AddItem(ByVal ItemToAdd As Product, ByVal EntityID As Integer, ByVal qty As Integer, ByVal AddToDatabase As Boolean, ByVal CheckRestrictions As Boolean) As OrderMessage

        Dim OrderItem As New OrderLineItem
        Dim Msg As OrderMessage = OrderMessage.ItemAddError
        Dim OrigQty As Integer = qty
        _LastAddError = ""

        ' An existing line is taken out of both lists first. The limit checks then count it once,
        ' through OrderItem, and AddItemToLists can add it again without a duplicate key.
        If OrderHash.Contains(ItemToAdd.Upc) Then
            OrderItem = CType(OrderHash(ItemToAdd.Upc), OrderLineItem)
            OrderItem.Qty += qty
            'Need to do this here so it is calculated correctly below.
            RemoveItemFromLists(OrderItem)
        Else
            'Populate the line item
            OrderItem.Product = ItemToAdd
            OrderItem.Qty = qty
            OrderItem.EntityID = EntityID
        End If

        ' From here qty holds the units accepted from this scan. Each check returns how many units
        ' it cut, and OrigQty - qty is the total cut.
        qty -= CheckSpendingLimit(OrderItem)
        If Globals.Options.NonCommissaryBalance > 0 AndAlso OrderItem.Qty > 0 AndAlso _Entity.PrivilegeLevel <= 5 Then qty -= CheckNonCommissaryLimit(OrderItem)
        Dim HaveLimit As Boolean
        ' Set before the restriction check so the message below can tell a spending limit from a
        ' restriction.
        If qty < OrigQty Then HaveLimit = True

        If OrderItem.Qty > 0 And CheckRestrictions Then
            qty -= (New RestrictionCheck(_Entity, ItemToAdd, OrderItem.Qty, OrderHash)).Check(OrderItem.Qty)
            CalculateLineItemTotals(OrderItem)
        End If


        If OrderItem.Qty > 0 Then
            AddItemToLists(OrderItem)
        End If

        ' On low balance the units accepted from this scan are taken back off the line, and a
        ' line with no other units is dropped entirely.
        If CheckBalance() Then
            Msg = OrderMessage.Success
        Else
            OrderItem = CType(OrderHash(OrderItem.Product.Upc), OrderLineItem)
            If OrderItem.qty > qty Then
                OrderItem.qty -= qty

                CalculateLineItemTotals(OrderItem)
            Else
                RemoveItemFromLists(OrderItem)
            End If
            Msg = OrderMessage.ItemAddError
            _LastAddError = "LOW BALANCE"
        End If
        'Set Restricted if restriction comes up
        If OrigQty > qty Then
            Msg = OrderMessage.Restricted
            If HaveLimit Then
                _LastAddError = "Spending Limit"
            Else
                _LastAddError = "Restricted"
            End If
        End If
        Return Msg
    End Function

    ''' <summary>
    ''' Removes a certain quantity of a certain product from the barcode. Will not remove any products if doing so would put
    ''' the customer's account into negative territory.
    ''' </summary>
    ''' <param name="ItemToRemove">The product to be removed. The database will look up the quantity of
    ''' that particular product from the ActiveOrder database and remove qty from it, if possible.</param>
    ''' <param name="Qty">The amount of the particular product that should be removed. Use 0 to remove 
    ''' all of the products from the order.</param>
    ''' <param name="RemoveFromDatabase">Whether or not the function should modify the ActiveOrderDB. True
    ''' is intended to modify the order database, aka remove items, while False will only return the status
    ''' of whether the item could be removed. This is used for modifications from form to form</param>
    ''' <returns>An OrderMessage which specifies the status of the removal.</returns>
    ''' <remarks></remarks>
    Public Function RemoveItem(ByVal ItemToRemove As Product, Optional ByVal Qty As Integer = 1, Optional ByVal RemoveFromDatabase As Boolean = True) As OrderMessage
        Dim OrderItem As New OrderLineItem
        _LastAddError = ""

        If OrderHash.Contains(ItemToRemove.Upc) Then
            OrderItem = CType(OrderHash(ItemToRemove.Upc), OrderLineItem)

            RemoveItemFromLists(OrderItem)
            ' Removal is capped at the quantity on the line. A Qty of 0 leaves the line unchanged.
            If Qty > OrderItem.Qty Then Qty = OrderItem.Qty
            OrderItem.Qty -= Qty


            CalculateLineItemTotals(OrderItem)

            ' The balance is checked against the remaining lines. The line goes back into the
            ' lists only if units remain.
            If CheckBalance() Then
                If OrderItem.Qty > 0 Then
                    AddItemToLists(OrderItem)
                End If
                Return OrderMessage.Removed
            Else
                ' The quantity, totals and line are restored after a failed balance check.
                OrderItem.Qty += Qty
                CalculateLineItemTotals(OrderItem)
                AddItemToLists(OrderItem)
                _LastAddError = "A Product Must Be Removed"
                Return OrderMessage.ItemAddError
            End If

        Else
            Return OrderMessage.InvalidBarcode
        End If
    End Function


    ''' <summary>
    ''' Archives the current order and marks it as finalized.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FinalizeOrder() As OrderMessage
        Dim Msg As OrderMessage = OrderMessage.FinalizeFailure
        Try
            ' Both databases change under their own transaction, so a failure on any line leaves
            ' neither with a partial order.
            Db.BeginTransaction()
            TxnBackupDb.BeginTransaction()

            Dim OrderItem As OrderLineItem
            Dim i As Integer
            For Each OrderItem In OrderHash.Values
                i += 1

                TxnBackupDb.IncrementTransactionQty(OrderItem.Product.ProductID, OrderItem.EntityID, OrderItem.Product.Price, OrderItem.Product.TaxRate, OrderItem.Qty)
                Db.IncrementTransactionQty(OrderItem.Product.ProductID, OrderItem.EntityID, OrderItem.Product.Price, OrderItem.Product.TaxRate, OrderItem.Qty)

                ' Collects memory every fifth line during finalize.
                If i Mod 5 = 0 Then 'Arbitrary number... This is to try and prevent Psion performance issues where tons of memory is being used for no apparent reason and gets eaten up.
                    GC.Collect()
                    Debug.WriteLine(GC.GetTotalMemory(False))
                End If
            Next

            _DateFinalized = Date.Now
            ' Every line of the order is stamped with the same finalize time in both databases.
            Db.FinalizeTransaction(_DateFinalized)
            TxnBackupDb.FinalizeTransaction(_DateFinalized)

            Db.CommitTransaction()
            TxnBackupDb.CommitTransaction()
            Msg = OrderMessage.OrderFinalized

        Catch ex As Exception
            ' Any exception rolls back both databases and returns FinalizeFailure.
            Db.RollbackTransaction()
            TxnBackupDb.RollbackTransaction()
            Msg = OrderMessage.FinalizeFailure
        End Try
        Return Msg
    End Function

    Private Sub CalculateLineItemTotals(ByRef aLineItem As OrderLineItem)
        aLineItem.SubTotal = aLineItem.Product.Price * aLineItem.Qty
        aLineItem.Tax = CalculateTax(aLineItem.Product.Price, aLineItem.Qty, aLineItem.Product.TaxRate)
        aLineItem.Total = aLineItem.SubTotal + aLineItem.Tax
    End Sub

    ''' <summary>
    ''' Calculates the two Order Total values.
    ''' </summary>
    ''' <param name="SubTotal">The Order Subtotal value</param>
    ''' <param name="Total">The Order Total value</param>
    ''' <remarks></remarks>
    Public Sub GetOrderTotals(ByRef SubTotal As Double, ByRef Total As Double, ByRef Tax As Double)
        Dim OrderItem As OrderLineItem
        For Each OrderItem In OrderHash.Values
            SubTotal += OrderItem.SubTotal
            Total += OrderItem.Total
            Tax += OrderItem.Tax
        Next
        ' Totals are summed in cents, rounded, then converted to currency units.
        SubTotal = MoneyRounding(SubTotal) / 100
        Total = MoneyRounding(Total) / 100
        Tax = MoneyRounding(Tax) / 100
    End Sub

    Private Function CheckBalance() As Boolean
        Dim withinBalance As Boolean = False
        Dim OrderItem As OrderLineItem
        Dim Total As Integer

        For Each OrderItem In OrderHash.Values
            Total += OrderItem.Total
        Next

        ' A total equal to the balance is allowed.
        If Total <= _CustomerBalance Then
            withinBalance = True
        ElseIf Total > _CustomerBalance Then
            withinBalance = False
        End If
        Return withinBalance
    End Function

    Public Function CheckNonCommissaryLimit(ByVal CurrentItem As OrderLineItem) As Integer
        Dim OrderItem As OrderLineItem
        Dim Total As Integer
        For Each OrderItem In OrderHash.Values
            Total += OrderItem.Total
        Next
        ' Spendable amount above the reserved NonCommissaryBalance. Example: 5000 - 1000 - 500 -
        ' 300 = 3200. A negative result is treated as 0.
        Dim NonCommissaryLimit As Integer = _Entity.Balance - Globals.Options.NonCommissaryBalance - _CustomerTotalOrders - _UnsyncedOrdersTotal
        Return CheckSpendingLimit(CurrentItem, Total, 0, IIf(NonCommissaryLimit >= 0, NonCommissaryLimit, 0))
    End Function

    Public Function CheckSpendingLimit(ByRef CurrentItem As OrderLineItem) As Integer
        Dim OrderItem As OrderLineItem
        Dim Total As Integer
        ' In AddItem the current line has already been taken out of OrderHash, so this total
        ' excludes it.
        For Each OrderItem In OrderHash.Values
            Total += OrderItem.Total
        Next
        ' Example: limit 10000, prior orders 4000, unsynced 1500 leave 4500. A negative result is
        ' treated as 0.
        Dim MaxTotal As Integer = Globals.Options.SpendingLimit - _CustomerTotalOrders - _UnsyncedOrdersTotal
        Return CheckSpendingLimit(CurrentItem, Total, 0, IIf(MaxTotal >= 0, MaxTotal, 0))
    End Function

    ''' <summary>
    ''' The ordinary spending limit functions just checks if the item's total in the current order is greater then the spending
    ''' It recursively checks to see how much of that item can be bought and reduces the quantity until it is. The same process
    ''' is done with non-commissary items.
    ''' </summary>
    ''' <param name="CurrentItem">The Current OrderLineItem that needs to be modified see if it passes the spending limit.</param>
    ''' <param name="ExistingTotal">The already existing total value of the order</param>
    ''' <param name="LastQty">This is the last quantity value that is recursively passed back into the function</param>
    ''' <param name="SpendingLimit">The actual spending limit that is passed to the function</param>
    ''' <returns>Integer of the difference between the new total and the old total</returns>
    ''' <remarks></remarks>
    Public Function CheckSpendingLimit(ByRef CurrentItem As OrderLineItem, ByVal ExistingTotal As Integer, ByVal LastQty As Integer, ByVal SpendingLimit As Integer) As Integer
        ' Narrows CurrentItem.Qty in place, halving until the line fits the limit and then probing
        ' one unit upward. The value returned by the outermost call is the number of units cut.
        ' Example: qty 5 at 1000 cents untaxed with a limit of 2500. 5000 is over, so qty becomes
        ' CInt(2.5) = 2 (CInt rounds halves to even). 2000 fits but 3000 does not, so qty stays 2
        ' and 3 is returned.
        Dim OldQty As Integer = CurrentItem.Qty
        CalculateLineItemTotals(CurrentItem)
        If CurrentItem.Total + ExistingTotal <= SpendingLimit Then
            ' A LastQty of 0 marks the first pass, so a line that already fits is left unchanged
            ' and 0 is returned.
            If LastQty Then
                CurrentItem.Qty += 1
                CalculateLineItemTotals(CurrentItem)
                If CurrentItem.Total + ExistingTotal <= SpendingLimit Then
                    CurrentItem.Qty -= 1
                    'this checks to make sure no more of an item can be bought and if so does it again but checks for wether the last quant was 1 off (the last equal spending limit qty)
                    CurrentItem.Qty = CInt((LastQty + CurrentItem.Qty) / 2)
                    If CurrentItem.Qty < LastQty Then
                        CheckSpendingLimit(CurrentItem, ExistingTotal, LastQty, SpendingLimit)
                    Else
                        CheckSpendingLimit(CurrentItem, ExistingTotal, OldQty, SpendingLimit)
                    End If
                Else
                    CurrentItem.Qty -= 1
                End If
            End If
        Else
            If LastQty < CurrentItem.Qty Then
                CurrentItem.Qty = CInt((CurrentItem.Qty + LastQty) / 2)
            Else
                CurrentItem.Qty = CInt(CurrentItem.Qty / 2)
            End If
            CheckSpendingLimit(CurrentItem, ExistingTotal, OldQty, SpendingLimit)
        End If
        Return OldQty - CurrentItem.Qty
    End Function

    Public Function ScanItem(ByVal UPCCode As String, ByVal Quantity As Integer) As OrderMessage
        Dim Item As Product
        Try
            ScanItem = OrderMessage.InvalidBarcode

            If ProductHash.Contains(UPCCode) Then
                Item = CType(ProductHash(UPCCode), Product)
                ' The price list's price and tax setting go on a copy, so the product held in
                ' ProductHash keeps its own tax rate for the next order.
                Item = New Product(Item.Name, 0, Item.Upc, Item.TaxRate, Item.ProductID)
                Item.Price = PriceListHash(_PriceListID)(Item.ProductID).ResidentPrice
                If Not PriceListHash(_PriceListID)(Item.ProductID).IsTaxable Then Item.TaxRate = 0
            End If

            ' Remove mode is tested before the control barcodes, so a control barcode scanned in
            ' remove mode is handled as an item to remove. The flag is cleared either way.
            If _RemoveNextScan Then
                'If theres a remove flag, remove the item and then reset the flag
                If Not Item Is Nothing Then
                    ScanItem = Me.RemoveItem(Item, Quantity)
                Else
                    ScanItem = OrderMessage.InvalidBarcode
                End If

                _RemoveNextScan = False

            ElseIf UPCCode = Options.RemoveBarcode Then
                'The remove code will set a _RemoveNextScan Flag to true
                _RemoveNextScan = Not _RemoveNextScan
                If _RemoveNextScan Then
                    ScanItem = OrderMessage.RemoveModeActivated
                Else
                    ScanItem = OrderMessage.RemoveModeDeactivated
                End If
                Return (ScanItem)

            ElseIf UPCCode = Options.PrintBarcode Then
                Return (PrintReceipt(Options.CurrentReceiptNumber))

            ElseIf UPCCode = Options.FinalizeBarcode Then
                RaiseEvent Finalizing()
                ScanItem = FinalizeOrder()
                If ScanItem = OrderMessage.OrderFinalized Then
                    ' Prints receipt number one below the current one, and only after a successful
                    ' finalize. A failed finalize returns FinalizeFailure without printing. The
                    ' finalized order is returned as such, so the order screen closes; a receipt
                    ' that did not print is reprinted from the main screen.
                    PrintReceipt(Options.CurrentReceiptNumber - 1)
                End If
            ElseIf UPCCode = Options.OrderCancelBarcode Then
                ScanItem = CancelOrder()
                Return (ScanItem)
            ElseIf Not Item Is Nothing Then
                ScanItem = AddItem(Item, _CustomerID, Quantity)
            End If

        Catch ex As Exception
            ' Any exception becomes UnknownError, and its message is exposed through LastError.
            ScanItem = OrderMessage.UnknownError
            _LastAddError = ex.Message
        End Try
    End Function


    'This loads a receipt that has been finalized. Add the products then to the active order. Total needs to be recalculated. We need the receipt number to group all transactions.
    ' We want to modify the old transactions when the user adds/subtracts items.
    Public Function LoadNonFinalizedOrder(ByRef Customername As String) As OrderMessage
        Return LoadNonFinalizedOrder(Customername, -1, True)
    End Function

    ''' <summary>
    ''' This will load a non-finalized order from the transaction table, just a failsafe in case the program dies, the
    ''' non-finalized orders stays untill the user to chooses to finalize/cancel the order.
    ''' </summary>
    ''' <returns>Whether or not the order was successful</returns>
    ''' <remarks></remarks>
    Public Function LoadNonFinalizedOrder(ByRef CustomerName As String, ByVal ReceiptNumber As Integer, ByVal CheckRestrictions As Boolean) As OrderMessage
        Dim Reader As SqlServerCe.SqlCeDataReader
        Dim Msg As OrderMessage = OrderMessage.Success
        Dim Sql As String

        If ReceiptNumber = -1 Then
            Sql = "DateFinalized IS NULL"
        Else
            Sql = "ReceiptNumber = " & ReceiptNumber
        End If

        ' With no matching rows the order is left as it is and Success is returned.
        If Db.SQLScalar("SELECT COUNT(*) FROM Transactions WHERE " & Sql) > 0 Then
            Try
                Reader = Db.GetReader("SELECT transactions.transactionid, products.tinydescription, products.ProductID, productUPCs.upc, transactions.qty, transactions.entityID, transactions.residentprice, transactions.taxrate, transactions.entityID, transactions.DateFinalized, entities.Name, entities.SSNString FROM products, productUPCs, Transactions, entities WHERE transactions." & Sql & " AND products.ProductID = productUPCs.ProductID AND products.ProductID=Transactions.productID AND Transactions.EntityID = Entities.EntityID")
                Dim AddedItems As Boolean = False
                Dim p As Product
                While Reader.Read
                    p = New Product
                    p.Name = Reader.Item("TinyDescription")
                    ' Uses the price stored on the transaction row, not the current price list.
                    p.Price = CType(Reader.Item("ResidentPrice"), Integer)
                    p.ProductID = CType(Reader.Item("ProductID"), Integer)
                    p.TaxRate = CType(Reader.Item("TaxRate"), Integer)
                    p.Upc = CType(Reader.Item("Upc"), String)

                    ' A product already in the order under any UPC is skipped. The join yields one
                    ' row per UPC, so a product with several UPCs is added only once.
                    If ProductHash.Contains(Reader.Item("UPC")) Then
                        Dim ExistingOrderItem As New OrderLineItem
                        For Each ExistingOrderItem In OrderHash.Values
                            If p.ProductID = ExistingOrderItem.Product.ProductID Then
                                AddedItems = True
                            End If
                        Next
                        ' AddToDatabase is False because these rows already exist in Transactions.
                        If Not AddedItems Then AddItem(p, _CustomerID, CInt(Reader.Item("qty")), False, CheckRestrictions)
                        AddedItems = False
                    End If

                    ' These are overwritten on every row, so the last row read wins.
                    CustomerName = CType(Reader.Item("Name"), String)
                    _CustomerName = CType(Reader.Item("Name"), String)
                    _CustomerID = CType(Reader.Item("EntityID"), Integer)
                    _CustomerSSN = CType(Reader.Item("SSNString"), String)
                    If Not IsDBNull(Reader.Item("DateFinalized")) Then _DateFinalized = CDate(Reader.Item("DateFinalized"))

                End While
                Msg = OrderMessage.OldOrderLoaded
            Finally
                Reader.Close()
            End Try
        End If
        Return Msg
    End Function

    ''' <summary>
    ''' This will delete all pending transactions in the order database. The idea is to clear the active order so the user can start fresh.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function CancelOrder() As OrderMessage
        Dim Msg As OrderMessage = OrderMessage.CancelFailure
        ' Deletes every unfinalized row, whatever customer it belongs to.
        Dim Sql As String = "DELETE FROM Transactions WHERE DateFinalized IS NULL"

        Db.BeginTransaction()
        TxnBackupDb.BeginTransaction()

        Try
            Db.SqlNonQuery(Sql)
            TxnBackupDb.SqlNonQuery(Sql)

            Db.CommitTransaction()
            TxnBackupDb.CommitTransaction()

            ' The in-memory order is cleared only after both deletes have committed.
            OrderHash.Clear()
            ScanOrderArray.Clear()
            Msg = OrderMessage.OrderCancelled
        Catch ex As Exception
            Db.RollbackTransaction()
            TxnBackupDb.RollbackTransaction()

            Msg = OrderMessage.CancelFailure
        End Try
        Return Msg
    End Function

    ''' <summary>
    ''' This will print a receipt of the active order. Shows all items in the active order and their total price, along with
    ''' the current date and time, customers name, SSN and User.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PrintReceipt(ByVal ReceiptNumber As Integer) As OrderMessage
        RaiseEvent Printing()

        Dim OrderItem As OrderLineItem
        Dim NewItem As ReceiptItem
        Dim Printer As New ReceiptPrinter
        ' An empty order gives a zero-length array.
        Dim OrderCollection(OrderHash.Count - 1) As ReceiptItem
        Dim i As Integer = 0
        Dim BeginningBalance, EndingBalance As Single
        Dim Total As Single
        Dim SubTotal, TaxRate As Single
        Dim PrintCheck As Boolean
        Dim Qty As Integer
        Dim Tax As Single
        BeginningBalance = _CustomerBalance
        EndingBalance = _CustomerBalance

        For Each OrderItem In OrderHash.Values
            NewItem = New ReceiptItem
            NewItem.ItemName = OrderItem.Product.Name
            NewItem.Price = OrderItem.Product.Price / 100
            NewItem.Qty = OrderItem.Qty

            Qty += OrderItem.qty
            Tax += OrderItem.Tax
            SubTotal += OrderItem.SubTotal
            Total += OrderItem.Total
            If OrderItem.Product.TaxRate > 0 Then
                NewItem.Taxable = True
                ' The receipt shows a single tax rate, taken from the last taxable line.
                TaxRate = OrderItem.Product.TaxRate
            Else
                NewItem.Taxable = False
            End If

            OrderCollection(i) = NewItem
            i += 1
        Next

        BeginningBalance /= 100
        ' Example: 5000 and a total of 1250 give 50.00 and 37.50.
        EndingBalance = (EndingBalance - Total) / 100

        Tax = Tax / 100
        SubTotal = SubTotal / 100
        Total = Total / 100
        ' The rate is held in thousandths of a percent, as CalculateTax takes it. Example: 7000
        ' becomes 0.07.
        TaxRate = TaxRate / 100000

        'Dont print the balance when loading a finalized order.
        If _PrintBalance Then
            'Just send in the customer name
            PrintCheck = Printer.PrintReceipt(Options.LockdownDBName, _DateFinalized, UserName, ReceiptNumber, Options.HandheldCode, OrderCollection, Qty, TaxRate, Tax, SubTotal, Total, _CustomerName, "", _CustomerSSN.Trim, BeginningBalance, EndingBalance, True)
        Else
            ' Same call as above except for the last argument, which suppresses the balance.
            PrintCheck = Printer.PrintReceipt(Options.LockdownDBName, _DateFinalized, UserName, ReceiptNumber, Options.HandheldCode, OrderCollection, Qty, TaxRate, Tax, SubTotal, Total, _CustomerName, "", _CustomerSSN.Trim, BeginningBalance, EndingBalance, False)
        End If

        If PrintCheck Then
            Return OrderMessage.PrintSuccess
        Else
            Return OrderMessage.PrintError
        End If
    End Function

    Private Sub AddItemToLists(ByVal LineItem As OrderLineItem)
        ' Hashtable.Add throws on a duplicate key, so a line must be removed before it is added
        ' again.
        OrderHash.Add(LineItem.Product.Upc, LineItem)
        ' A re-added line moves to the end of the scan order.
        ScanOrderArray.Add(LineItem)
    End Sub

    Private Sub RemoveItemFromLists(ByVal LineItem As OrderLineItem)
        OrderHash.Remove(LineItem.Product.Upc)
        ScanOrderArray.Remove(LineItem)
    End Sub

End Class
