''' <summary>
''' Works out how many units of a product an entity may add to the current order. The constructor
''' reads the entity's privilege level and the product's group ID through scalar queries, and keeps
''' the requested quantity in _Qty. Check then applies every restriction assigned to the entity, and
''' every auto-assign restriction whose rule matches the entity, through CheckSingleRestriction.
''' That method sends each matching limit row either to a direct quantity cap or to
''' ProcessGroupLimits, which compares the order's unit totals and amount totals with the limit. All
''' these steps share _Qty as the running allowed quantity and only ever lower it, so the result is
''' the tightest of all the limits. _Response records the kind of the last limit that was hit.
''' </summary>
Public Class RestrictionCheck

    Private _Entity As New Entity
    Private _EntityID As Integer
    Private ProductUPC As String
    Private _Product As Product
    Private _Qty As Integer
    ''' <summary>
    ''' The values are expected to be OrderLineItem objects. ProcessGroupLimits sums them to see
    ''' what is already in the order.
    ''' </summary>
    Private _CurrentOrder As Hashtable
    Private _PrivilegeLevel As Integer
    Private _ProductGroupID As Integer
    Private _Response As RestrictionResponseType = RestrictionResponseType.NotRestricted
    Public Enum RestrictionResponseType
        NotRestricted
        PrivilegeLimit
        RestrictionLimit
    End Enum
    ''' <summary>
    ''' The Qty given here seeds _Qty, and _Qty is what Check hands back as the allowed quantity.
    ''' The qty passed to Check only supplies the original figure used for the returned reduction.
    ''' </summary>
    Public Sub New(ByVal Entity As Entity, ByVal Product As Product, ByRef Qty As Integer, ByVal CurrentOrder As Hashtable)
        _Entity = Entity
        _EntityID = Entity.EntityID
        _Product = Product
        _Qty = Qty
        _CurrentOrder = CurrentOrder
        ' DirectCast needs the scalar to come back as a boxed Integer. A DBNull value throws
        ' InvalidCastException.
        _PrivilegeLevel = DirectCast(Db.SQLScalar("SELECT PrivilegeLevel FROM Entities WHERE EntityID = " & _EntityID), Integer)
        _ProductGroupID = DirectCast(Db.SQLScalar("SELECT GroupID FROM Products WHERE ProductID = " & _Product.ProductID), Integer)
    End Sub

    ''' <summary>
    ''' Checks a quantity of product about to be purchased against Restrictions and Privilege Level
    ''' </summary>
    ''' <param name="qty">On Input, this is the qty of the product to be purchased. It should be greater than zero.  On output, this is the qty that may be purchased.</param>
    ''' <returns>the qty by which the input was reduced</returns>
    ''' <remarks>Output is based on : 
    '''         Lowest allowed value of all restictions assignment to the entity
    '''         Auto-Assign restrictions that match entity / additional auto-assign restrcition that may be matched
    '''         Privilege Level
    '''         Any Exceptions/Limits to the above</remarks>
    Public Function Check(ByRef qty As Integer) As Integer

        ' Example: Qty 5 is passed to the constructor and to Check, and a SingleProduct limit of 3
        ' applies. _Qty drops to 3, qty comes back as 3, and the function returns 2.
        Dim OriginalQuantity As Integer = qty
        'If Privilege if less than 0 (zero), then no purchase is allowed at the station, set _Qty to zero
        If _PrivilegeLevel < 0 Then
            ' Zeroing _Qty makes the guard below skip every restriction, so the result is 0.
            _Qty = 0
            _Response = RestrictionResponseType.PrivilegeLimit
        End If

        ' A constructor quantity of zero or less also skips the checks, and that quantity is
        ' copied out unchanged.
        If _Qty > 0 Then

            ' Each restriction assigned to the entity is checked in turn. Because each check only
            ' lowers _Qty, the order of the rows does not change the result.
            For Each drA As DataRow In dsRestrictions.Tables("RestrictionAssignments").Select("EntityID = " & _EntityID, "")
                Dim drR() As DataRow
                drR = dsRestrictions.Tables("Restrictions").Select("RestrictionID = " & drA("RestrictionID"))
                If drR.Length > 0 Then CheckSingleRestriction(drR(0), qty)
            Next

            Dim drRR As DataRow
            ' Every rule row is tested. A restriction that is reached through several matching
            ' rules, or that is also assigned directly, is checked again, which leaves an already
            ' lowered _Qty unchanged.
            For Each drRR In dsRestrictions.Tables("RestrictionRules").Select()
                If RuleMatch(drRR, _Entity) = True Then
                    Dim drR() As DataRow
                    drR = dsRestrictions.Tables("Restrictions").Select("Restrictionid = " & drRR("RestrictionID"))
                    ' Only restrictions flagged IsAutoAssign are applied through rule matching.
                    ' Other restrictions apply only when they are assigned to the entity.
                    If drR.Length > 0 AndAlso drR(0)("IsAutoAssign") Then
                        CheckSingleRestriction(drR(0), qty)
                    End If
                End If
            Next

        End If

        qty = _Qty
        Return OriginalQuantity - qty

    End Function

    ''' <summary>
    ''' Reads and writes the shared _Qty and _Response rather than the Qty argument. It never sets a
    ''' return value, so it returns False.
    ''' </summary>
    Private Function CheckSingleRestriction(ByVal Restriction As DataRow, ByRef Qty As Integer) As Boolean
        'Run through each RestrictionLimit of a given restriction
        Dim drL As DataRow
        ' A ProductID or ProductGroupID of 0 in a limit row acts as a wildcard. For example,
        ' ProductID 0 with ProductGroupID 7 applies to every product in group 7.
        For Each drL In dsRestrictions.Tables("RestrictionLimits").Select("RestrictionID = " & Restriction("RestrictionID") & _
            " AND (ProductID = 0 OR ProductID = " & _Product.ProductID & _
            ") AND (ProductGroupID = 0 OR ProductGroupID = " & _ProductGroupID & ")")

            ' Only four limit types have a case here. Rows of the other types fall through and
            ' have no effect.
            Select Case CType(drL("LimitType"), RestrictionLimitType)
                Case RestrictionLimitType.SingleProduct
                    ' A negative QtySingle means there is no cap. For example, QtySingle 3 with
                    ' _Qty 5 sets _Qty to 3.
                    If drL("QtySingle") >= 0 And _Qty > drL("QtySingle") Then
                        _Qty = drL("QtySingle")
                        _Response = RestrictionResponseType.RestrictionLimit
                    End If
                Case RestrictionLimitType.SingleGroup
                    ProcessGroupLimits(drL, Restriction, False, False)
                Case RestrictionLimitType.TotalAllProducts
                    ProcessGroupLimits(drL, Restriction, True, False)
                Case RestrictionLimitType.TotalLimitedProducts
                    ' This type applies only when the limit names this exact product, not through
                    ' the 0 wildcard. The totals then count only this product's lines in the
                    ' order.
                    If drL("ProductID") = _Product.ProductID Then
                        ProcessGroupLimits(drL, Restriction, False, True)
                    End If
            End Select
        Next

    End Function
    ''' <summary>
    ''' LimitType column values map to these names by position, from SingleProduct = 0 to
    ''' TotalAllProducts = 6, so reordering the members changes what stored rows mean.
    ''' </summary>
    Enum RestrictionLimitType
        SingleProduct
        SingleGroup
        TotalLimitedProducts
        TotalLimitedGroups
        TotalUnlimitedProducts
        TotalUnlimitedGroups
        TotalAllProducts
    End Enum

    Private Sub ProcessGroupLimits(ByVal Limit As DataRow, ByVal Restriction As DataRow, ByVal ProcessAllGroups As Boolean, ByVal LimitedProductsOnly As Boolean)

        Dim TotalQuantity As Integer
        Dim TotalWithTax As Integer
        Dim TotalBeforeTax As Integer
        Dim PotentialTotal As Integer
        ' Totals the units and amounts already in the order, either across all lines or only
        ' across lines in this product's group, or only this product's own lines.
        For Each olI As OrderLineItem In _CurrentOrder.Values
            If LimitedProductsOnly AndAlso olI.Product.ProductID <> _Product.ProductID Then Continue For
            If ProcessAllGroups = False Then
                ' This runs one group lookup per order line when totals are limited to one group.
                If Db.SQLScalar("SELECT GroupID FROM Products WHERE ProductID = " & olI.Product.ProductID) = _ProductGroupID Then
                    TotalQuantity += olI.Qty
                    TotalBeforeTax += olI.SubTotal
                    TotalWithTax += olI.Total
                End If
            Else
                TotalQuantity += olI.Qty
                TotalBeforeTax += olI.SubTotal
                TotalWithTax += olI.Total
            End If
        Next
        'Old Code for checking product Limits
        If Limit("QtySingle") >= 0 And TotalQuantity + _Qty > Limit("QtySingle") Then
            _Response = RestrictionResponseType.RestrictionLimit
            _Qty = Limit("QtySingle") - TotalQuantity
            If _Qty < 0 Then _Qty = 0
        End If


        ' A negative AmountSingle disables the amount cap. IsPretax = 0 means tax-inclusive totals
        ' are compared.
        If Limit("AmountSingle") >= 0 Then
            If Restriction("IsPretax") = 0 Then
                PotentialTotal = TotalWithTax + GetCost(_Product.Upc, True)
            Else
                PotentialTotal = TotalBeforeTax + GetCost(_Product.Upc, False)
            End If

            ' _Qty is lowered one unit at a time until the order total plus the cost of _Qty units
            ' fits. Pretax example: order subtotal 400, price 150, limit 800, _Qty 4. The totals
            ' are 1000, then 850, then 700, so _Qty ends at 2.
            Do While _Qty > 0 And PotentialTotal > Limit("AmountSingle")
                _Qty -= 1
                _Response = RestrictionResponseType.RestrictionLimit
                If Restriction("IsPretax") = 0 Then
                    PotentialTotal = TotalWithTax + GetCost(_Product.Upc, True)
                Else
                    PotentialTotal = TotalBeforeTax + GetCost(_Product.Upc, False)
                End If
            Loop
        End If

    End Sub

    ''' <summary>
    ''' Prices _Qty units of the current product, not the UPC that is passed in. Tax comes from
    ''' CalculateTax and is added only when UseTax is true.
    ''' </summary>
    Private Function GetCost(ByVal ProductUPC As String, ByVal UseTax As Boolean) As Integer
        Dim NetCost As Integer
        If UseTax Then
            NetCost = _Product.Price * _Qty + CalculateTax(_Product.Price, _Qty, _Product.TaxRate)
        Else
            NetCost = _Product.Price * _Qty
        End If
        Return NetCost
    End Function

#Region "Rule Checking"

    ''' <summary>
    ''' The rule matches only when every criterion passes. A negative numeric bound, or "*" in a
    ''' text field, switches that criterion off. Text is compared after trimming, ignoring case.
    ''' Example: AgeMin 18, AgeMax -1 and Gender "*" accept any entity aged 18 or more.
    ''' </summary>
    Public Shared Function RuleMatch(ByVal Rule As DataRow, ByVal Entity As Entity) As Boolean

        Dim EntityBalance As Long
        Dim Result As Boolean

        Result = True

        'Check the entity against the rule
        If (Rule("AgeMin") < 0 Or Entity.Age >= Rule("AgeMin")) And _
            (Rule("AgeMax") < 0 Or Entity.Age <= Rule("AgeMax")) Then
        Else
            Result = False
        End If

        EntityBalance = Entity.Balance

        If (Rule("BalanceMin") < 0 Or EntityBalance >= Rule("BalanceMin")) And _
            (Rule("BalanceMax") < 0 Or EntityBalance <= Rule("BalanceMax")) Then
        Else
            Result = False
        End If

        ' "*" matches any value. Otherwise the values must be equal after trimming and
        ' upper-casing, so "f " matches "F".
        If CType(Rule("Gender"), String).Trim.ToUpper = "*" Or CType(Rule("Gender"), String).Trim.ToUpper = Entity.Gender.Trim.ToUpper Then
        Else
            Result = False
        End If

        If CType(Rule("Location1"), String).Trim.ToUpper = "*" Or CType(Rule("Location1"), String).Trim.ToUpper = Entity.Location1.Trim.ToUpper Then
        Else
            Result = False
        End If
        If CType(Rule("Location2"), String).Trim.ToUpper = "*" Or CType(Rule("Location2"), String).Trim.ToUpper = Entity.Location2.Trim.ToUpper Then
        Else
            Result = False
        End If
        If CType(Rule("Location3"), String).Trim.ToUpper = "*" Or CType(Rule("Location3"), String).Trim.ToUpper = Entity.Location3.Trim.ToUpper Then
        Else
            Result = False
        End If
        If CType(Rule("Location4"), String).Trim.ToUpper = "*" Or CType(Rule("Location4"), String).Trim.ToUpper = Entity.Location4.Trim.ToUpper Then
        Else
            Result = False
        End If


        If (Rule("PrivilegeLevelMin") < 0 Or Entity.PrivilegeLevel >= Rule("PrivilegeLevelMin")) And _
            (Rule("PrivilegeLevelMax") < 0 Or Entity.PrivilegeLevel <= Rule("PrivilegeLevelMax")) Then
        Else
            Result = False
        End If

        ' When IsInclusive is false the result is inverted, so the rule matches exactly the
        ' entities that fail at least one criterion.
        If Rule("IsInclusive") Then
            Return Result
        Else
            Return Not Result
        End If


    End Function
#End Region

End Class
