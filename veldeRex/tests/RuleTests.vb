''' <summary>The rules the order jobs rest on.</summary>
Public Class RuleTests
    ''' <summary>
    ''' Same once-per-run setup as the other test classes.
    ''' </summary>
    Public Sub New()
        Handheld.Start()
    End Sub

    ''' <summary>A resident of the handheld alone, with $10.00 and no orders.</summary>
    Private Shared Function Newcomer() As Integer
        ' Deleting before inserting resets entity 3 on every call, whatever an earlier order
        ' spent.
        Db.SqlNonQuery("DELETE FROM Entities WHERE EntityID = 3")
        Db.SqlNonQuery("INSERT INTO Entities VALUES (3, 'POE, EDGAR', 111223333, '1003', 'A', '1', '2', '3', '1985-03-04', 'M', 1, 1000, 0)")
        Return 3
    End Function

    Private Shared Function Line(ByVal Price As Integer, ByVal TaxRate As Integer, ByVal Qty As Integer) As OrderLineItem
        ' A bare line item outside any order, so CheckSpendingLimit can be called without
        ' scanning.
        Return New OrderLineItem With {.Product = New Product With {.Name = "X", .Price = Price, .TaxRate = TaxRate, .Upc = "X", .ProductID = 1}, .Qty = Qty, .EntityID = Resident}
    End Function

    <Fact>
    Public Sub SpendingLimitNarrowsALineToTheMostThatFits()
        Dim o As New Order(Resident)
        Dim item As OrderLineItem = Line(1000, 0, 5)
        ' The return is the units cut, and item.Qty keeps what fits. 5 at 10.00 against 25.00
        ' keeps 2 and cuts 3. 10 at 1.00 against 5.50 keeps 5. 3 at 1.00 plus 7% (3.21), on top of
        ' 1.00 spent, stays under 5.00 and cuts none. A limit of 0 cuts all 4.
        Assert.Equal(3, o.CheckSpendingLimit(item, 0, 0, 2500))
        Assert.Equal(2, item.Qty)
        item = Line(100, 0, 10)
        Assert.Equal(5, o.CheckSpendingLimit(item, 0, 0, 550))
        Assert.Equal(5, item.Qty)
        item = Line(100, 7000, 3)
        Assert.Equal(0, o.CheckSpendingLimit(item, 100, 0, 500))
        Assert.Equal(3, item.Qty)
        item = Line(100, 0, 4)
        Assert.Equal(4, o.CheckSpendingLimit(item, 0, 0, 0))
        Assert.Equal(0, item.Qty)
    End Sub

    <Fact>
    Public Sub OrderRefusesWhatTheBalanceOrTheSpendingLimitCannotTakeAndCancels()
        ' SpendingLimit is shared by every test, so Finally puts it back.
        Dim limit As Integer = Options.SpendingLimit
        Try
            Options.SpendingLimit = 1000000
            Dim o As New Order(Newcomer())
            Assert.Equal(Order.OrderMessage.Success, o.ScanItem(Soap, 3))
            ' 99 soaps exceed the 10.00 balance, so the whole scan is refused and the line stays
            ' at 3.
            Assert.Equal(Order.OrderMessage.ItemAddError, o.ScanItem(Soap, 99))
            Assert.Equal("LOW BALANCE", o.LastError)
            Assert.Equal(3, CType(o.OrderHash(Soap), OrderLineItem).Qty)

            Options.SpendingLimit = 500
            ' Three soaps already come to 4.82 and a fourth would make 6.42, over 5.00, so none of
            ' the five is added.
            Assert.Equal(Order.OrderMessage.Restricted, o.ScanItem(Soap, 5))
            Assert.Equal("Spending Limit", o.LastError)
            Assert.Equal(3, CType(o.OrderHash(Soap), OrderLineItem).Qty)

            Assert.Equal(Order.OrderMessage.OrderCancelled, o.ScanItem(Options.OrderCancelBarcode, 1))
            Assert.Equal(0, o.OrderHash.Count)
            Assert.Equal(Order.OrderMessage.InvalidBarcode, o.ScanItem("NO SUCH UPC", 1))
        Finally
            Options.SpendingLimit = limit
        End Try
    End Sub

    ''' <summary>A restriction for everybody (auto-assigned, a rule that matches all) with one limit.</summary>
    Private Shared Sub Restrict(ByVal LimitType As RestrictionCheck.RestrictionLimitType, ByVal QtySingle As Integer, ByVal AmountSingle As Integer, Optional ByVal PriceListID As Integer = 0)
        ' The rows go straight into the loaded dsRestrictions. Each case clears them first, and
        ' the Finally's Sync reloads the synced ones.
        dsRestrictions.Tables("Restrictions").Rows.Add(50, "Everybody", True, False, False, True, False, 0, 0, PriceListID)
        dsRestrictions.Tables("RestrictionRules").Rows.Add(50, 50, True, "*", "*", "*", "*", "*", -1, -1, -1, -1, 0, -1, -1, 0)
        dsRestrictions.Tables("RestrictionLimits").Rows.Add(50, 50, CInt(LimitType), 1, 0, QtySingle, AmountSingle, -1, -1, 0)
    End Sub

    <Fact>
    Public Sub RestrictionLimitsCutTheQuantityAndARestrictionPriceListPricesTheOrder()
        Try
            Restrict(RestrictionCheck.RestrictionLimitType.SingleProduct, 2, -1)
            Dim o As New Order(Newcomer())
            ' Five soaps against a single-product limit of 2 are cut to 2.
            Assert.Equal(Order.OrderMessage.Restricted, o.ScanItem(Soap, 5))
            Assert.Equal("Restricted", o.LastError)
            Assert.Equal(2, CType(o.OrderHash(Soap), OrderLineItem).Qty)

            ' At most 4.00 for all products with tax: two soaps (3.21) fit, three (4.82) do not.
            dsRestrictions.Clear()
            Restrict(RestrictionCheck.RestrictionLimitType.TotalAllProducts, -1, 400)
            o = New Order(Newcomer())
            Assert.Equal(Order.OrderMessage.Restricted, o.ScanItem(Soap, 3))
            Assert.Equal(2, CType(o.OrderHash(Soap), OrderLineItem).Qty)

            ' The restriction's own price list prices the order.
            dsRestrictions.Clear()
            ' Product 1 gets 99 on price list 9, and 198 is 2 × 99 with no tax added. LoadPricing
            ' must run again for the row to count.
            Db.SqlNonQuery("INSERT INTO ProductPricing VALUES (90, 9, 1, 99, 0, 0)")
            LoadPricing()
            Restrict(RestrictionCheck.RestrictionLimitType.SingleProduct, -1, -1, 9)
            o = New Order(Newcomer())
            Assert.Equal(Order.OrderMessage.Success, o.ScanItem(Soap, 2))
            Assert.Equal(198, CType(o.OrderHash(Soap), OrderLineItem).Total)

            ' The next order, on the site's price list, taxes the product again.
            dsRestrictions.Clear()
            o = New Order(Newcomer())
            Assert.Equal(Order.OrderMessage.Success, o.ScanItem(Soap, 2))
            ' 321 is 2 × 1.50 plus 7% (0.21) on the site's list.
            Assert.Equal(321, CType(o.OrderHash(Soap), OrderLineItem).Total)

            ' Of two restrictions assigned to the resident, the first with a price list prices the order.
            Db.SqlNonQuery("INSERT INTO ProductPricing VALUES (91, 8, 1, 88, 0, 0)")
            LoadPricing()
            ' Restrictions 60 (list 8) and 61 (list 9) are both assigned to entity 3. 176 is 2 ×
            ' 88, from list 8 of the first one.
            For Each r As Integer() In {New Integer() {60, 8}, New Integer() {61, 9}}
                dsRestrictions.Tables("Restrictions").Rows.Add(r(0), "Assigned", True, False, False, False, True, 0, 0, r(1))
                dsRestrictions.Tables("RestrictionAssignments").Rows.Add(r(0), r(0), 3)
            Next
            o = New Order(Newcomer())
            o.ScanItem(Soap, 2)
            Assert.Equal(176, CType(o.OrderHash(Soap), OrderLineItem).Total)

            ' A limit on the total of the limited product leaves the rest of its group out.
            dsRestrictions.Clear()
            ' The comb shares group 1 with product 1, yet its three units don't count against the
            ' soap's limit of 3.
            Restrict(RestrictionCheck.RestrictionLimitType.TotalLimitedProducts, 3, -1)
            Db.SqlNonQuery("INSERT INTO Products (ProductID, GroupID, IsActive, TinyDescription) VALUES (2, 1, 1, 'COMB')")
            o = New Order(Newcomer())
            o.AddItem(New Product("COMB", 50, "COMB", 0, 2), 3, 2, False, False)
            Assert.Equal(Order.OrderMessage.Success, o.ScanItem(Soap, 3))
        Finally
            ' Removes the added rows, then Sync refills restrictions, products and pricing for
            ' later tests.
            Db.SqlNonQuery("DELETE FROM ProductPricing WHERE PricingID IN (90, 91)")
            Db.SqlNonQuery("DELETE FROM Products WHERE ProductID = 2")
            Handheld.Sync()
        End Try
    End Sub

    <Fact>
    Public Sub RulesMatchOnEveryCriterionAndExclusiveRulesInvert()
        ' Aged 40 by a day, with balance 2000 and privilege 2, so each rule below probes an edge.
        Dim e As New Entity With {.EntityID = 1, .Gender = "M", .Location1 = "A", .Location2 = "1", .Location3 = "2", .Location4 = "3",
                                  .Birthday = Date.Today.AddYears(-40).AddDays(-1), .PrivilegeLevel = 2, .Balance = 2000}
        Dim rules As DataTable = dsRestrictions.Tables("RestrictionRules")
        Dim everybody As Object() = {1, 1, True, "*", "*", "*", "*", "*", -1, -1, -1, -1, 0, -1, -1, 0}
        Dim rule As Func(Of String, Object, DataRow) =
            Function(column, value)
                Dim r As DataRow = rules.NewRow()
                ' NewRow gives a detached row, so these rules never enter the loaded table.
                r.ItemArray = everybody
                If column IsNot Nothing Then r(column) = value
                Return r
            End Function
        Assert.True(RestrictionCheck.RuleMatch(rule(Nothing, Nothing), e))
        ' Gender matches without case. Age max 40 and balance min 2000 equal the entity's values
        ' and still match, so those bounds include their ends.
        Assert.True(RestrictionCheck.RuleMatch(rule("Gender", "m"), e))
        Assert.True(RestrictionCheck.RuleMatch(rule("AgeMax", 40), e))
        Assert.False(RestrictionCheck.RuleMatch(rule("AgeMin", 41), e))
        Assert.False(RestrictionCheck.RuleMatch(rule("Gender", "F"), e))
        Assert.False(RestrictionCheck.RuleMatch(rule("Location2", "9"), e))
        Assert.False(RestrictionCheck.RuleMatch(rule("BalanceMax", 1999), e))
        Assert.True(RestrictionCheck.RuleMatch(rule("BalanceMin", 2000), e))
        Assert.False(RestrictionCheck.RuleMatch(rule("PrivilegeLevelMin", 3), e))
        ' Making the match-all rule exclusive inverts it; with a gender the entity lacks, the
        ' exclusive rule matches.
        Assert.False(RestrictionCheck.RuleMatch(rule("IsInclusive", False), e))
        Dim exclusive As DataRow = rule("IsInclusive", False)
        exclusive("Gender") = "F"
        Assert.True(RestrictionCheck.RuleMatch(exclusive, e))
    End Sub

    <Fact>
    Public Sub ReceiptIsLaidOutInColumnsOfEightDots()
        ' Empties COM3 and selects port 3, so Printed holds only this receipt.
        Handheld.Printer()
        Options.ReceiptMessage = "I authorize this purchase."
        Dim soap As New ReceiptItem With {.ItemName = "SOAP", .Price = 1.5!, .Qty = 2, .Taxable = True}
        Dim comb As New ReceiptItem With {.ItemName = "COMB", .Price = 0.75!, .Qty = 1, .Taxable = False}
        ' Subtotal 3.75; tax 0.21 falls only on the taxable 3.00; total 3.96 takes 25.00 down to
        ' 21.04.
        Assert.True(New ReceiptPrinter().PrintReceipt("Main Facility", "12/15/2026 10:30:00", "ADMIN", "7", "12", {soap, comb}, 3, 0.07!, 0.21!, 3.75!, 3.96!, "DOE, JOHN", "", "1001", 25.0!, 21.04!))
        Dim text As String = Printed()
        ' Every X offset is a multiple of 8.
        Assert.StartsWith("! U1 JOURNAL" & vbCrLf & "! U1 SETLP 0 2 18" & vbCrLf & vbCrLf, text)
        For Each expected As String In {
                "! U1 X 176" & vbCrLf & "Main Facility" & vbCrLf,
                "! U1 X 144" & vbCrLf & "Receipt Number: 7" & vbCrLf,
                "! U1 X 24" & vbCrLf & "2@1.50! U1 X 96" & vbCrLf & "SOAP! U1 X 392" & vbCrLf & "3.00! U1 X 432" & vbCrLf & "T" & vbCrLf,
                "! U1 X 96" & vbCrLf & "COMB! U1 X 392" & vbCrLf & "0.75" & vbCrLf,
                "! U1 X 368" & vbCrLf & "--------" & vbCrLf,
                "Tax @ 0.0700! U1 X 392" & vbCrLf & "0.21" & vbCrLf,
                "*** TOTAL ***! U1 SETBOLD 1" & vbCrLf & "! U1 X 376" & vbCrLf & "3.96! U1 SETSP 0" & vbCrLf,
                "*** BEG BAL ***! U1 X 264" & vbCrLf & "25.00" & vbCrLf,
                "*** END BAL ***! U1 X 264" & vbCrLf & "21.04" & vbCrLf,
                "TOTAL NUMBER OF ITEMS SOLD = 3" & vbCrLf,
                "! U1 X 32" & vbCrLf & "1001 , DOE, JOHN" & vbCrLf,
                "I authorize this purchase."}
            ' Each fragment is a position command followed by the text it places; the soap line
            ' carries T for taxable.
            Assert.Contains(expected, text)
        Next
    End Sub

    <Fact>
    Public Sub RestrictionAssignmentRowsAreAddedFoundRemovedAndCloned()
        Dim ds As New dsRestrictionAssignments
        Dim table = ds.RestrictionAssignments
        Dim changed As New List(Of DataRowAction)
        AddHandler table.RestrictionAssignmentsRowChanged, Sub(s, e) changed.Add(e.Action)
        AddHandler table.RestrictionAssignmentsRowDeleted, Sub(s, e) changed.Add(e.Action)
        ' Rows get distinct IDs, and the lookup returns the very same row object.
        Dim first = table.AddRestrictionAssignmentsRow(50, 1, 1, Date.Today, Date.Today.AddDays(30), True, "first")
        Dim second = table.AddRestrictionAssignmentsRow(51, 2, 1, Date.Today, Date.Today.AddDays(7), False, "second")
        Assert.Equal(2, table.Count)
        Assert.NotEqual(first.RestrictionAssignmentID, second.RestrictionAssignmentID)
        Assert.Same(second, table.FindByRestrictionAssignmentID(second.RestrictionAssignmentID))
        Assert.Equal(2, table.FindByRestrictionAssignmentID(second.RestrictionAssignmentID).EntityID)

        Dim firstID As Integer = first.RestrictionAssignmentID
        table.RemoveRestrictionAssignmentsRow(first)
        Assert.Null(table.FindByRestrictionAssignmentID(firstID))
        ' The handlers record two adds and then one delete, in order.
        Assert.Equal({DataRowAction.Add, DataRowAction.Add, DataRowAction.Delete}, changed.ToArray())

        ' DataSet.Clone copies the schema without rows, so the copy starts empty and the original
        ' stays at 1.
        Dim copy As dsRestrictionAssignments = CType(ds.Clone(), dsRestrictionAssignments)
        Assert.Equal(0, copy.RestrictionAssignments.Count)
        copy.RestrictionAssignments.AddRestrictionAssignmentsRow(52, 3, 1, Date.Today, Date.Today, False, "copy")
        Assert.Equal("copy", copy.RestrictionAssignments(0).Comment)
        Assert.Equal(1, table.Count)
    End Sub
End Class
