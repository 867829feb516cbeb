' Runs one customer's order screen on a handheld scanner. The load handler builds an Order for
' CustomerID, shows the starting balance and wires up the scanner, the timers and the order
' events, so CustomerID and CustomerName must be set before the form loads. Each completed scan
' goes to Scanner1_ScanCompleteEvent. It passes the barcode and any typed quantity to
' Order.ScanItem and, depending on the returned OrderMessage, refreshes the list, shows the
' message panel, beeps or closes the form. The order object holds the line items; the list view is
' cleared and rebuilt from them on each refresh. Digit keys build a pending quantity that the next
' scan uses, and closing asks for confirmation unless the order was finalized or cancelled.
Imports IxroVex.Barcode
Imports IxroVex.Barcode.ScannerServices

Public Class frmOrder

    ''' <summary>
    ''' Starts at 1 and grows by one per added row, so it is one more than the row count;
    ''' AddToListView uses it minus 2 as the index of the row it just added.
    ''' </summary>
    Dim _NumberOfItems As Integer
    Dim _Total As Integer
    Dim _CustomerName As String
    Dim _TotalTax As Double

    Private _CustomerID As Integer
    Public Property CustomerName() As String
        Get
            Return _CustomerName
        End Get
        Set(ByVal Value As String)
            _CustomerName = Value
        End Set
    End Property
    Public Property CustomerID() As Integer
        Get
            Return _CustomerID
        End Get
        Set(ByVal Value As Integer)
            ' Rejects zero and negative IDs, so order_Load only ever builds an Order for a
            ' positive ID once this setter has run.
            If Value < 1 Then
                Throw New ArgumentException("CustomerID must be greater than zero.")
            End If
            _CustomerID = Value
        End Set
    End Property
    Private _CustomerBalance As Single

    ''' <summary>
    ''' Set to True when the order is finalized or cancelled; order_Closing skips the "not
    ''' finalized" prompt only in that case.
    ''' </summary>
    Private _Finalized As Boolean = False
    ''' <summary>
    ''' Pending quantity typed on the keypad; 0 means none was typed, and a scan then counts one
    ''' unit.
    ''' </summary>
    Private _Qty As Integer = 0
    ''' <summary>
    ''' The ticks of the fading message shown, and the beep its first tick plays.
    ''' </summary>
    Private _InfoPanelTicks As Integer = 0
    ''' <summary>
    ''' Beep stored for the first tick of timInfoPanel when a fading message starts the timer.
    ''' </summary>
    Private _FadeBeep As Beeps

    ''' <summary>
    ''' Created in order_Load, which also attaches its Printing and Finalizing events with
    ''' AddHandler.
    ''' </summary>
    Private WithEvents _Order As Order

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call
    End Sub

    ''' <summary>
    ''' The values 0 to 2 index the fonts array filled in order_Load: Small is 9 pt, Medium 12 pt
    ''' and Large 14 pt Tahoma.
    ''' </summary>
    Private Enum FontSizes
        Small
        Medium
        Large
    End Enum

    ''' <summary>
    ''' None matches no beep check in ShowInfoPanel or timInfoPanel_Tick, so it plays nothing.
    ''' </summary>
    Private Enum Beeps
        BadBeep
        GoodBeep
        DoubleBeep
        None
    End Enum

#Region " PropertyGet ListViewQty"
    Private Property ListViewQty(ByVal index As Integer) As String
        Get
            Return ListView1.Items(index).Text
        End Get
        Set(ByVal Value As String)
            ListView1.Items(index).Text = Value
        End Set
    End Property
#End Region

#Region " PropertyGet ListViewPrice"
    ''' <summary>
    ''' Column 2 holds the line subtotal as AddToListView formats it, divided by 100.
    ''' </summary>
    Private Property ListViewPrice(ByVal index As Integer) As String
        Get
            Return ListView1.Items(index).SubItems(2).Text
        End Get
        Set(ByVal Value As String)
            ListView1.Items(index).SubItems(2).Text = Value
        End Set
    End Property
#End Region

#Region " PropertyGet ListViewUpc"
    ''' <summary>
    ''' Column 3 holds the UPC, which GetLviIndex compares with the scanned text.
    ''' </summary>
    Private Property ListViewUpc(ByVal index As Integer) As String
        Get
            Return ListView1.Items(index).SubItems(3).Text
        End Get
        Set(ByVal Value As String)
            ListView1.Items(index).SubItems(3).Text = Value
        End Set
    End Property
#End Region

#Region " Scanner1_ScanCompleteEvent"
    Private Sub Scanner1_ScanCompleteEvent(ByVal sender As Object, ByVal e As IxroVex.Barcode.ScanCompleteEventArgs)

        ' Marks this trigger pull as having produced a scan, so a TriggerTimer tick still pending
        ' does not play the bad beep.
        _ScanComplete = True

        ' The scanner stays off while the result is handled, including the pauses and modal
        ' message boxes, and is switched back on at the end if it still exists.
        _Scanner.Enabled = False

        Dim Msg As Order.OrderMessage
        'Raised when a scan has occurred.  Can happen from a keyboard wedge scan 
        'or an actual scanner event.
        Dim input As String = e.Text.Trim()

        ' With the tick handler detached, a TriggerTimer tick during handling does nothing;
        ' EnableTriggerTimer attaches it again at the end.
        DisableTriggerTimer()

        ' For example, typing 1 then 2 leaves _Qty at 12, so the item is scanned as
        ' ScanItem(input, 12).
        If _Qty = 0 Then
            Msg = _Order.ScanItem(input, 1)
        Else
            Msg = _Order.ScanItem(input, _Qty)
        End If

        'The ScanItem command has just scanned a specific item.  It adds the item to the 
        'order OR it removes the item from the order.  ScanItem returns whether or not the 
        'item was successfully added/removed.
        Select Case Msg
            Case Order.OrderMessage.Success, Order.OrderMessage.Removed
                Globals.GoodBeep()
                RefreshListView()

                ' Selects and focuses the rebuilt row whose UPC equals the scanned text; when no
                ' row matches, GetLviIndex returns -1 and the selection is skipped.
                If GetLviIndex(input) <> -1 Then
                    ListView1.Items(GetLviIndex(input)).Selected = True
                    ListView1.Items(GetLviIndex(input)).Focused = True
                End If

                _Qty = 1
                HideInfoPanel()
                _Qty = 0

                ' The half-second pauses after removal, mode changes and errors hold the feedback
                ' before the scanner is enabled again.
                If Msg = Order.OrderMessage.Removed Then
                    System.Threading.Thread.Sleep(500)
                End If

            Case Order.OrderMessage.RemoveModeActivated
                ' Raised before the panel is shown, so RemoveModeEntered stops any fading timer
                ' that would otherwise hide the persistent "Remove Mode" message.
                RaiseEvent RemoveMode()
                ShowInfoPanel("Remove Mode", FontSizes.Large, False, Beeps.DoubleBeep)
                System.Threading.Thread.Sleep(500)

            Case Order.OrderMessage.RemoveModeDeactivated
                Globals.DoubleBeep()
                HideInfoPanel()
                System.Threading.Thread.Sleep(500)

            Case Order.OrderMessage.OrderFinalized
                Globals.GoodBeep()
                ' Setting the flag before Close lets order_Closing skip the prompt and just
                ' release the scanner and timers.
                _Finalized = True
                Me.Close()

            Case Order.OrderMessage.FinalizeFailure
                ' The scanner is off while the modal box is open, so no scan is handled until it
                ' is dismissed.
                _Scanner.Enabled = False
                Globals.BadBeep()

                System.Windows.Forms.MessageBox.Show("The Order was not finalized correctly.  Resident has not been charged", "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation, System.Windows.Forms.MessageBoxDefaultButton.Button1)

                _Scanner.Enabled = True

            Case Order.OrderMessage.ItemAddError
                ShowInfoPanel(_Order.LastError, FontSizes.Medium, True, Beeps.BadBeep)
                _Qty = 0
                System.Threading.Thread.Sleep(500)

            Case Order.OrderMessage.InvalidBarcode
                ShowInfoPanel("Invalid Barcode", FontSizes.Large, True, Beeps.BadBeep)
                _Qty = 0
                System.Threading.Thread.Sleep(500)

            Case Order.OrderMessage.UnknownError
                System.Windows.Forms.MessageBox.Show("ERROR.  Resident has not been charged. " & _Order.LastError, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation, System.Windows.Forms.MessageBoxDefaultButton.Button1)
                ' _Finalized stays False here, so order_Closing still asks whether to close.
                Me.Close()

            Case Order.OrderMessage.OrderCancelled
                Globals.GoodBeep()
                _Finalized = True
                Me.Close()

            Case Order.OrderMessage.CancelFailure
                _Scanner.Enabled = False
                Globals.BadBeep()

                System.Windows.Forms.MessageBox.Show("Order was not cancelled", "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation, System.Windows.Forms.MessageBoxDefaultButton.Button1)

                _Scanner.Enabled = True

            Case Order.OrderMessage.PrintSuccess
                ' Print results use fading panels, which timInfoPanel hides on its 32nd tick.
                ShowInfoPanel("Order Printed", FontSizes.Large, True, Beeps.GoodBeep)

            Case Order.OrderMessage.PrintError
                ShowInfoPanel("Printer Error", FontSizes.Large, True, Beeps.BadBeep)

            Case Order.OrderMessage.Restricted
                ' The order's LastError is shown as a fading message, the list is rebuilt and the
                ' pending quantity is dropped.
                ShowInfoPanel(_Order.LastError, FontSizes.Large, True, Beeps.BadBeep)
                RefreshListView()
                _Qty = 0
        End Select

        ' A Close above can run order_Closing, which sets _Scanner to Nothing through
        ' DisableScanner, so re-enabling is skipped in that case.
        If Not _Scanner Is Nothing Then
            _Scanner.Enabled = True
        End If
        EnableTriggerTimer()

    End Sub
#End Region

#Region " Private Members"

    ''' <summary>
    ''' Started when the trigger goes down; 175 ms later its tick checks whether a scan completed.
    ''' </summary>
    Private WithEvents TriggerTimer As New Timer
    ''' <summary>
    ''' Handled by RemoveModeEntered, which order_Load attaches.
    ''' </summary>
    Private Event RemoveMode()

#End Region


#Region " PropertyGet Form Events"
    Private Sub frmOrder_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate

        ' Re-activates the form as soon as it loses activation, keeping it in front.
        Me.Activate()

    End Sub

    Dim _Scanner As IxroVex.Barcode.Scanner
    Dim _ScanDriver As ScannerServices.ScannerServicesDriver
    ''' <summary>
    ''' Set in EnableScanner; DisableScanner detaches handlers only when it is True.
    ''' </summary>
    Dim _ScannerEnabled As Boolean = False
    ''' <summary>
    ''' False once the trigger is released and True once a scan completes; TriggerTimerTick reads
    ''' it.
    ''' </summary>
    Dim _ScanComplete As Boolean


    ''' <summary>
    ''' Upper bound 2 gives three fonts, one for each FontSizes value.
    ''' </summary>
    Dim fonts(2) As System.Drawing.Font

    Private Sub order_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The steps run in order: fonts exist before ShowInfoPanel is used for the unsynced
        ' warning, and _Order exists before the balance labels and event wiring. Any exception
        ' shows a message and closes the form.
        _ScanComplete = True
        Try
            SystemHooks.SetFullScreen(Me)

            fonts(0) = New System.Drawing.Font("Tahoma", 9, Drawing.FontStyle.Regular)
            fonts(1) = New System.Drawing.Font("Tahoma", 12, Drawing.FontStyle.Regular)
            fonts(2) = New System.Drawing.Font("Tahoma", 14, Drawing.FontStyle.Regular)

            _NumberOfItems = 1

            _Order = New Order(CustomerID, -1, True)

            lblBegBal.Text = FormatNumber(_Order.CustomerBalance, 2, TriState.True)
            ' Both labels start at the order's balance; RefreshListView later sets the end balance
            ' to the balance minus the order total.
            lblEndBal.Text = FormatNumber(_Order.CustomerBalance, 2, TriState.True)

            Me.Text = CustomerName

            Try
                ' Counts this customer's Transactions rows with IsSynced = 0, and any count above
                ' zero shows a persistent warning. If the check fails, the error is swallowed and
                ' loading goes on.
                If CInt(Globals.Db.SQLScalar("Select COUNT(*) FROM Transactions WHERE EntityID = " & _CustomerID & " AND IsSynced = 0")) > 0 Then
                    Me.ShowInfoPanel("Unsynced order exists", FontSizes.Large, False, Beeps.BadBeep)
                End If
            Catch ex As Exception
            End Try

            EnableScanner()

            TriggerTimer.Interval = 175
            ' DisableTriggerTimer and EnableTriggerTimer later detach and reattach this same
            ' handler around each scan.
            AddHandler TriggerTimer.Tick, AddressOf TriggerTimerTick

            'need to add event handlers
            AddHandler RemoveMode, AddressOf RemoveModeEntered

            AddHandler _Order.Printing, AddressOf Printing
            AddHandler _Order.Finalizing, AddressOf Finalizing

        Catch ex As Exception
            ' For SQL Server CE errors, the first entry of the Errors collection is shown instead
            ' of the outer message.
            If TypeOf ex.GetBaseException Is System.Data.SqlServerCe.SqlCeException Then
                System.Windows.Forms.MessageBox.Show("ERROR.  " & CType(ex.GetBaseException, System.Data.SqlServerCe.SqlCeException).Errors(0).ToString, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation, System.Windows.Forms.MessageBoxDefaultButton.Button1)
            Else
                System.Windows.Forms.MessageBox.Show("ERROR.  " & ex.Message, "", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Exclamation, System.Windows.Forms.MessageBoxDefaultButton.Button1)
            End If

            Me.Close()
            Me.Dispose()
        End Try

    End Sub

#End Region

#Region " Listview"
    ''' <summary>
    ''' Rebuilds the list from the order's line items and sums their quantities. The three totals
    ''' are passed to GetOrderTotals and displayed. For example, a balance of 50.00 and a total of
    ''' 12.34 give an end balance of 37.66.
    ''' </summary>
    Private Sub RefreshListView()
        Dim lineitem As OrderLineItem
        Dim lvi As ListViewItem
        Dim SubTotal As Double = 0
        Dim Total As Double = 0
        Dim Tax As Double = 0
        ListView1.Items.Clear()
        _NumberOfItems = 1

        Dim orderqty As Integer
        For Each lineitem In _Order.ScanOrderArray

            AddToListView(lineitem.Qty, lineitem.Product.Name, lineitem.SubTotal, lineitem.Product.Upc)
            orderqty += lineitem.Qty

        Next

        _Order.GetOrderTotals(SubTotal, Total, Tax)

        Me.lblTotalTax.Text = FormatNumber(Tax, 2, TriState.True)
        Me.lblTotalPrice.Text = FormatNumber(Total, 2, TriState.True)
        Me.lblSubTotalValue.Text = FormatNumber(SubTotal, 2, TriState.True)
        Me.lblEndBal.Text = FormatNumber(_Order.CustomerBalance - Total, 2, TriState.True)

        ' The shown quantity is the sum of line quantities; lines of 2 and 3 show 5.
        lblTotalQty.Text = orderqty

    End Sub
#End Region

#Region " Form States"
    ''' <summary>
    ''' Every 4th tick turns the panel red, and every 8th turns it black and beeps. Ticks that are
    ''' not multiples of 4 do nothing until State passes 48; tick 49 stops the timer, leaves the
    ''' panel red and resets State to 0.
    ''' </summary>
    Private Sub timInfoPanelCrit_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timInfoPanelCrit.Tick

        Static State As Integer = 0
        State += 1

        If State Mod 4 = 0 Then
            Panel1.BackColor = Drawing.Color.Red
            If State Mod 8 = 0 Then
                Panel1.BackColor = Drawing.Color.Black
                Globals.BadBeep()
            End If
        Else
            If State < 48 Then Exit Sub
            timInfoPanelCrit.Enabled = False
            Panel1.BackColor = Drawing.Color.Red
            State = Nothing
        End If

    End Sub

    Private Sub timInfoPanel_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timInfoPanel.Tick

        ' Beeps on the first tick and hides the panel on the 32nd. The count is then reset to 0
        ' for the next message.
        _InfoPanelTicks += 1

        ' _FadeBeep was set by ShowInfoPanel when it started this timer.
        If _InfoPanelTicks = 1 Then
            If _FadeBeep = Beeps.BadBeep Then Globals.BadBeep()
            If _FadeBeep = Beeps.DoubleBeep Then Globals.DoubleBeep()
            If _FadeBeep = Beeps.GoodBeep Then Globals.GoodBeep()
        Else
            If _InfoPanelTicks < 32 Then Exit Sub
            timInfoPanel.Enabled = False
            Me.Panel1.Hide()
            _InfoPanelTicks = 0
        End If

    End Sub

    ''' <summary>
    ''' Size indexes the fonts array. A fading message starts timInfoPanel and defers its beep to
    ''' the first tick. If the timer is already running, it beeps at once and the running count
    ''' still decides when the panel hides. A non-fading message beeps at once and stays up until
    ''' HideInfoPanel, unless a running fade timer reaches 32 first.
    ''' </summary>
    Private Sub ShowInfoPanel(ByVal Message As String, ByVal Size As FontSizes, ByVal Fade As Boolean, ByVal Beep As Beeps)
        lblRemoveMode.Font = fonts(Size)
        lblRemoveMode.Text = Message
        Me.Panel1.Show()
        ' Refresh paints the panel at once, before the handler's Thread.Sleep calls block the UI
        ' thread.
        Me.Panel1.Refresh()

        If Fade Then
            If timInfoPanel.Enabled Then
                If Beep = Beeps.BadBeep Then Globals.BadBeep()
                If Beep = Beeps.DoubleBeep Then Globals.DoubleBeep()
                If Beep = Beeps.GoodBeep Then Globals.GoodBeep()
            Else
                _FadeBeep = Beep
                timInfoPanel.Enabled = True
            End If
        Else
            If Beep = Beeps.BadBeep Then Globals.BadBeep()
            If Beep = Beeps.GoodBeep Then Globals.GoodBeep()
            If Beep = Beeps.DoubleBeep Then Globals.DoubleBeep()
        End If
    End Sub

    Private Sub HideInfoPanel()
        Me.Panel1.Hide()
    End Sub
#End Region

#Region " ListViewItem"

    ''' <summary>
    ''' Walks every row and keeps the last match, so a UPC in rows 1 and 3 gives 3; with no match or
    ''' an empty list it returns -1.
    ''' </summary>
    Private Function GetLviIndex(ByVal UPC As String) As Integer

        Dim index As Integer
        Dim i As Integer

        'Get index in the list view of specified UPC
        index = -1
        For i = 0 To ListView1.Items.Count - 1
            If ListViewUpc(i) = UPC Then index = i
        Next
        Return index
    End Function

    Private Sub AddToListView(ByVal qty As Integer, ByVal name As String, ByVal price As Single, ByVal upc As String)

        Dim lvi As New ListViewItem
        lvi.Text = qty
        lvi.SubItems.Add(name)
        ' Price is divided by 100 and shown with two decimals, so 250 shows as 2.50.
        lvi.SubItems.Add(FormatNumber(price / 100, 2, TriState.True))
        lvi.SubItems.Add(upc)
        ListView1.Items.Add(lvi)
        _NumberOfItems = _NumberOfItems + 1
        ' With the counter one above the row count, minus 2 is the index of the new row, which is
        ' scrolled into view.
        ListView1.EnsureVisible(_NumberOfItems - 2)
    End Sub

    Private Sub RemoveFromListView(ByVal index As Integer)
        ListView1.Items.RemoveAt(index)
        _NumberOfItems = _NumberOfItems - 1
    End Sub

#End Region

    Private Sub order_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        If _Finalized = False Then
            ' Button2 makes No the default. No cancels the close; Yes stops the timers and
            ' releases the scanner.
            Dim result As System.Windows.Forms.DialogResult = System.Windows.Forms.MessageBox.Show("Order not finalized.  Are you sure you want to close?", "", System.Windows.Forms.MessageBoxButtons.YesNo, System.Windows.Forms.MessageBoxIcon.Question, System.Windows.Forms.MessageBoxDefaultButton.Button2)

            If result = Windows.Forms.DialogResult.No Then
                e.Cancel = True
            ElseIf result = Windows.Forms.DialogResult.Yes Then
                e.Cancel = False
                timInfoPanel.Enabled = False
                timInfoPanelCrit.Enabled = False
                timRelocate.Enabled = False
                DisableScanner()

            End If

        Else
            ' The finalized path also detaches the trigger timer handler.
            DisableScanner()
            timInfoPanel.Enabled = False
            timInfoPanelCrit.Enabled = False
            timRelocate.Enabled = False
            DisableTriggerTimer()
        End If
    End Sub


#Region " Scanner Section"

    Private Sub DisableScanner()
        If _ScannerEnabled Then

            ' Handlers are detached before the references are dropped, so no further scan or
            ' trigger events reach the form.
            RemoveHandler _Scanner.ScanCompleteEvent, AddressOf Scanner1_ScanCompleteEvent
            RemoveHandler _Scanner.ScanTriggerEvent, AddressOf TriggerEvent

            _Scanner = Nothing
            _ScanDriver = Nothing

        End If
    End Sub

    Private Sub EnableScanner()
        'Enable Scanner Barcode Reading
        _Scanner = New IxroVex.Barcode.Scanner
        _ScanDriver = New IxroVex.Barcode.ScannerServices.ScannerServicesDriver
        ' The driver is assigned and both handlers are attached before Enabled is set, so the
        ' first scan already reaches the form.
        _Scanner.Driver = _ScanDriver

        AddHandler _Scanner.ScanCompleteEvent, AddressOf Scanner1_ScanCompleteEvent
        AddHandler _Scanner.ScanTriggerEvent, AddressOf TriggerEvent

        _Scanner.Enabled = True
        _ScannerEnabled = True
    End Sub

#End Region

    Private Sub TriggerEvent(ByVal sender As Object, ByVal e As IxroVex.Barcode.ScanTriggerEventArgs)

        'Occurs when a scan occurred outside of the app.  ScanCompleteEvent raised directly afterwards.
        If e.ScanTriggerState = IxroVex.Barcode.TriggerState.Down Then
            TriggerTimer.Enabled = True
        End If

        If e.ScanTriggerState = IxroVex.Barcode.TriggerState.Up Then
            _ScanComplete = False
        End If
    End Sub


    Private Sub frmOrder_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress, ListView1.KeyPress
        'Raised during a KeyPress event.  Used to pick up audio quantities from sscs.

        If e.KeyChar >= "0"c And e.KeyChar <= "9"c Then
            If _Qty < 10 Then
                ' Val turns the digit character into its numeric value.
                _Qty = _Qty * 10 + Val(e.KeyChar)
            Else
                If e.KeyChar <> "0"c Then _Qty = Val(e.KeyChar)
            End If

            ShowInfoPanel("Quantity " & _Qty, FontSizes.Large, False, Beeps.DoubleBeep)

        ElseIf e.KeyChar = ControlChars.Back Then
            ' Nothing sets the Integer to 0, so the next scan counts one unit, as the panel shows.
            _Qty = Nothing
            ShowInfoPanel("Quantity 1", FontSizes.Large, False, Beeps.GoodBeep)
        End If

    End Sub


    'Raised when audio switch gets input.
    Private Sub TriggerTimerTick(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' Disabling on the first tick makes each trigger-down give a single check.
        TriggerTimer.Enabled = False

        'If handler was raised, then no problems with audio switch.  If it wasn't raised, then it suffers from a barcode
        'resolution issue.  Beep and don't hold down that trigger for so long
        If Not _ScanComplete Then Globals.BadBeep()
    End Sub

    Private Sub DisableTriggerTimer()
        RemoveHandler TriggerTimer.Tick, AddressOf TriggerTimerTick
    End Sub

    Private Sub EnableTriggerTimer()

        AddHandler TriggerTimer.Tick, AddressOf TriggerTimerTick
    End Sub

    Private Sub RemoveModeEntered()
        ' Stops any fading message from hiding the "Remove Mode" panel that is shown right after
        ' this event; the next one counts its ticks from the start.
        timInfoPanel.Enabled = False
        _InfoPanelTicks = 0

    End Sub

    ''' <summary>
    ''' Printing and Finalizing handle the order's events attached in order_Load and show persistent
    ''' panels.
    ''' </summary>
    Private Sub Printing()
        ShowInfoPanel("Printing...", FontSizes.Large, False, Beeps.GoodBeep)
    End Sub

    Private Sub Finalizing()
        ShowInfoPanel("Completing...", FontSizes.Large, False, Beeps.GoodBeep)
    End Sub

    Private Sub frmOrder_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        Select Case e.KeyValue

        End Select

    End Sub

    Private Sub frmOrder_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp

        Select Case e.KeyValue

            Case Keys.Left

            Case Keys.Right

            Case Keys.Up

            Case Keys.Down

        End Select

    End Sub


    Private Sub timRelocate_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timRelocate.Tick
        ' Moves the form back to the screen origin whenever it has been moved; order_Closing stops
        ' this timer.
        If Me.Location.X <> 0 Or Me.Location.Y <> 0 Then Me.Location = New Drawing.Point(0, 0)
    End Sub

End Class
