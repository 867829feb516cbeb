' Runs the main screen of a barcode scanning app. It wires a scanner's trigger and scan-complete
' events to handlers, then turns each scan into one of two things: a reprint of the latest
' receipt, or, through a one-shot timer, a customer lookup that opens the order dialog. Scan
' handlers are detached while the order or receipt dialogs are open and re-attached afterwards;
' the order path re-attaches them through a 250 ms timer. The form also hosts printer,
' configuration, power and sync commands, shows sync progress in a shared info window, and keeps
' itself full screen and pinned to the top-left corner.
Imports IxroVex.Barcode
Imports IxroVex.Barcode.ScannerServices
Imports System.Data.SqlServerCe

Public Class frmMain

    Private _Scanner As Scanner
    ''' <summary>
    ''' Assigned to the scanner as its driver in main_Load; its scan feedback settings are switched
    ''' off there.
    ''' </summary>
    Private _ScanDriver As ScannerServicesDriver
    ''' <summary>
    ''' Text of the most recent scan, stored on every scan including the print barcode;
    ''' ShowOrderScreen reads it for the customer lookup.
    ''' </summary>
    Private _CustomerWristband As String
    Private _OrderFormActive As Boolean = False

    ''' <summary>
    ''' Declared WithEvents so the StatusChanged and SyncFailed handlers below are bound to it.
    ''' </summary>
    Private WithEvents _Synchronizer As New Synchronizer()
    ''' <summary>
    ''' A single info window reused for every sync; StatusChanged appends to it and btnSync_Click
    ''' clears and hides it.
    ''' </summary>
    Private _InfoWindow As New frmInfo

    ''' <summary>
    ''' Shared by the two scanner handlers: TriggerEvent clears it on trigger down and the
    ''' scan-complete handler sets it, so on trigger up it tells whether anything was read.
    ''' </summary>
    Private _ScanComplete As Boolean

    Private WithEvents timEnableScanner As New Timer 'delay for enabling scanner after message box is cleared

    Public Sub New()
        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call.
    End Sub

    Public ReadOnly Property ScannedCustomerWristband() As String
        Get
            Return _CustomerWristband
        End Get
    End Property

    Private Sub btnPrinter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrinter.Click
        Dim frmPrinter As New printer
        frmPrinter.ShowDialog()
        ' Runs after the printer dialog closes, so the user is warned again if they left without
        ' choosing a printer.
        CheckPrinter()
    End Sub

    Private Sub btnLogout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLogout.Click
        Me.Close()
    End Sub

    Private Sub btnConfig_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConfig.Click
        Dim config As New frmConfig
        config.ShowDialog()
    End Sub

    Private Sub Scanner1_ScanCompleteEvent(ByVal sender As Object, ByVal e As IxroVex.Barcode.ScanCompleteEventArgs)
        _ScanComplete = True 'for triggerup sync
        ' Hides any earlier notice such as "Bad Inmate Barcode" as soon as a new scan arrives.
        Panel1.Visible = False
        _CustomerWristband = e.Text

        Try
            ' The configured print barcode acts as a command to reprint the latest receipt rather
            ' than as a customer wristband.
            If e.Text = Options.PrintBarcode Then
                GoodBeep()
                ' MAX gives the highest receipt number, e.g. 57 when receipts 1 to 57 exist; on an
                ' empty table it gives DBNull, which leads to "No Receipts to Print".
                Dim recNum = Db.SQLScalar("SELECT MAX(ReceiptNumber) FROM Transactions")
                If recNum.GetType IsNot GetType(DBNull) Then
                    Dim receiptOrder As New Order(-1, recNum, True)
                    receiptOrder.LoadNonFinalizedOrder("name", recNum, False)
                    If receiptOrder.PrintReceipt(recNum) = Order.OrderMessage.PrintSuccess Then
                        GoodBeep()
                    Else
                        BadBeep()
                        Panel1.Visible = True
                        lblNotify.Text = "Printer Error"
                    End If
                Else
                    Panel1.Visible = True
                    lblNotify.Text = "No Receipts to Print"
                End If
            Else
                ' Any other text is treated as a wristband; the lookup runs later from
                ' timOrderForm's Tick, not inside this scanner event.
                timOrderForm.Enabled = True
            End If
        Catch ex As Exception
            MessageBox.Show("There was an error printing the receipt: " & ex.Message)
        End Try
    End Sub

    Private Sub TriggerEvent(ByVal sender As Object, ByVal e As IxroVex.Barcode.ScanTriggerEventArgs)
        ' Trigger down clears the flag and a completed scan sets it, so releasing the trigger
        ' without a read gives the bad beep.
        If e.ScanTriggerState = TriggerState.Up And _ScanComplete = False Then
            BadBeep()
            Return
        End If

        If e.ScanTriggerState = TriggerState.Down Then
            _ScanComplete = False
        End If

    End Sub

    Private Sub main_Closed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        'clean up 
        _Scanner = Nothing
        _ScanDriver = Nothing

        'Show toolbar
        SystemHooks.UnsetFullScreen(Me)
    End Sub


    Private Sub frmMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Me.timRelocate.Enabled = False 'stop this foolishness!
    End Sub

    Private Sub main_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Configuration and power buttons are shown only to admins.
        If Not IsAdmin Then
            btnConfig.Hide()
            btnPower.Hide()
        End If

        Try
            SystemHooks.SetFullScreen(Me)
        Catch ex As Exception
            'Ignore, assume old style of toolbar
        End Try

        _Scanner = New Scanner
        _ScanDriver = New ScannerServicesDriver

        ' Set up the configuration adapter properties
        With _ScanDriver
            ' The driver is reconfigured only when at least one of the five feedback settings is
            ' not already off or zero; if all already match, nothing is applied and the info timer
            ' does not start.
            If Not (.ScanResult = False And .ScanIndicator = False And _
                                .ScanResultTime = 0 And .ScanBeep = False And _
                                    .ScanFailedBeep = False) Then
                ' they aren't already set, so set them here
                .ScanResult = False
                .ScanIndicator = False
                .ScanResultTime = 0
                .ScanBeep = False
                .ScanFailedBeep = False
                ' Apply the changed settings


                .ApplySettingChanges()

                ' Starts the "Enabling Scanner" notice, which timScanner_Tick keeps up for 40
                ' ticks.
                Me.timScanner.Enabled = True
            End If
        End With

        ' Set this connection"
        _Scanner.Driver = _ScanDriver
        EnableScanner()

        CheckPrinter()

        timEnableScanner.Interval = 250
        ' Hooked up here instead of by Handles because the timer is created in code; it fires 250
        ' ms after ShowOrderScreen enables it.
        AddHandler timEnableScanner.Tick, AddressOf EnableScanner_Tick

    End Sub

    Private Sub DisableScanner()
        If _Scanner IsNot Nothing Then
            RemoveHandler _Scanner.ScanCompleteEvent, AddressOf Scanner1_ScanCompleteEvent
            RemoveHandler _Scanner.ScanTriggerEvent, AddressOf TriggerEvent
        End If
    End Sub

    Private Sub EnableScanner()
        AddHandler _Scanner.ScanCompleteEvent, AddressOf Scanner1_ScanCompleteEvent
        AddHandler _Scanner.ScanTriggerEvent, AddressOf TriggerEvent
        _Scanner.Enabled = True
    End Sub

    Private Sub timOrderForm_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timOrderForm.Tick
        ' Turned off first so the timer works as a one-shot and the order screen opens once per
        ' scan.
        timOrderForm.Enabled = False

        ShowOrderScreen()
    End Sub

    Private Sub ShowOrderScreen()
        Dim orderForm As New frmOrder
        Dim rst As SqlCeDataReader

        Try
            ' The wristband text is cut at the first "-" and looked up by its first part; if no
            ' entity matches, the whole text is tried. For "1234-07", "1234" is tried
            ' first, then "1234-07". Single quotes are doubled so they stay inside the SQL
            ' literal.
            rst = Db.GetReader("SELECT * FROM Entities WHERE SSNString = '" & _CustomerWristband.Split("-")(0).Replace("'", "''") & "'")

            If rst.Read Then
                GoodBeep()
                ' Detaches the scan handlers so scans made while the order dialog is open don't
                ' reach this form; timEnableScanner re-attaches them after the dialog closes.
                DisableScanner()
                orderForm.CustomerID = rst("EntityID")
                orderForm.CustomerName = rst("Name")
                ' The reader is closed before the modal dialog opens so it is not held open for
                ' the dialog's lifetime.
                rst.Close()
                orderForm.ShowDialog()
                orderForm.Dispose()
                Me.Focus()
                timEnableScanner.Enabled = True
            Else
                rst.Close()
                rst = Db.GetReader("SELECT * FROM Entities WHERE SSNString = '" & _CustomerWristband.Replace("'", "''") & "'")

                If rst.Read Then
                    GoodBeep()
                    DisableScanner()
                    orderForm.CustomerID = rst("EntityID")
                    orderForm.CustomerName = rst("Name")
                    rst.Close()
                    orderForm.ShowDialog()
                    orderForm.Dispose()
                    Me.Focus()
                    timEnableScanner.Enabled = True
                Else
                    ' No match on either form of the text; the notice stays until the next scan
                    ' hides Panel1.
                    BadBeep()
                    Panel1.Visible = True
                    lblNotify.Text = "Bad Inmate Barcode"
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
            ' rst may be unassigned or already closed depending on which branch ran, so it is
            ' closed only when still open.
            If rst IsNot Nothing AndAlso Not rst.IsClosed Then
                rst.Close()
            End If
        End Try
    End Sub

    Private Sub timScanner_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timScanner.Tick

        ' Static locals keep the same window and running count across ticks; once the count
        ' reaches 40 the timer stops and the window is hidden.
        Static infoWindow As New frmInfo
        Static scanCountEnable As Integer
        infoWindow.Message = "Enabling Scanner"
        infoWindow.Show()
        infoWindow.Refresh()

        scanCountEnable += 1
        If scanCountEnable >= 40 Then
            Me.timScanner.Enabled = False
            infoWindow.Hide()
        End If
    End Sub

    Private Sub btnPower_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPower.Click

        Dim powerForm As New Power
        powerForm.ShowDialog()

    End Sub
#Region " Synchronizer "
    Private Sub btnSync_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSync.Click

        Dim dlgSelect As New frmSelectSync
        dlgSelect.ShowDialog()

        Try

            ' A full sync asks for confirmation with No as the default button; a transactions-only
            ' sync starts at once, and any other result does nothing.
            If dlgSelect.SyncDialogResult = frmSelectSync.SyncType.Full Then
                If MessageBox.Show("This could take a few minutes and will refresh the inmate balances.  Are you sure?", _
                   "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = _
                   Windows.Forms.DialogResult.Yes Then

                    _InfoWindow.Show()
                    _Synchronizer.Synchronize()

                End If
            ElseIf dlgSelect.SyncDialogResult = frmSelectSync.SyncType.TransactionsOnly Then

                _InfoWindow.Show()
                _Synchronizer.SynchronizeTransactions()

            End If


        Catch ex As Exception
            ' For SQL CE failures, the first entry of the innermost exception's error collection
            ' is shown instead of the outer message.
            If TypeOf (ex.GetBaseException) Is SqlCeException Then
                MessageBox.Show("Sync Failed. " & CType(ex.GetBaseException, SqlCeException).Errors(0).ToString(), "", _
                                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Else
                MessageBox.Show("Sync Failed. " & ex.Message, "", _
                                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            End If
        Finally
            ' Runs whether the sync succeeded, failed or was never started, so the progress log is
            ' cleared, and wireless is turned off when the option is set to 1.
            _InfoWindow.Message = ""
            _InfoWindow.Hide()
            If Options.AutoWirelessDisable = 1 Then DisableWireless()
        End Try
    End Sub

    Private Sub Synchronizer_StatusChanged(ByVal Message As String) Handles _Synchronizer.StatusChanged
        ' Each status line is appended with a line break, so the window shows a running log until
        ' the Finally block clears it.
        _InfoWindow.Message &= Message & vbCrLf
        _InfoWindow.Refresh()
    End Sub

    Private Sub _Synchronizer_SyncComplete(ByVal Message As String) Handles _Synchronizer.SyncComplete
    End Sub

    Private Sub _Synchronizer_SyncFailed(ByVal Message As String) Handles _Synchronizer.SyncFailed
        MessageBox.Show(Message, "Sync Failed", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
    End Sub
#End Region

    Private Sub CheckPrinter()
        ' A value of -1 means no printer is chosen; checked at load and after the printer dialog.
        If Options.CurrentPrinter = -1 Then
            MessageBox.Show("No printer selected", "", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        End If
    End Sub

    Private Sub btnReceipts_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReceipts.Click
        Dim receiptPrint As New frmReceiptPrint

        ' Handlers are detached so scans while the receipt dialog is open don't trigger this
        ' form's receipt or order handling; they are re-attached when it closes.
        DisableScanner() 'to allow user to scan to find receipt.
        receiptPrint.ShowDialog()
        EnableScanner()

    End Sub

    Private Sub EnableScanner_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Stops the timer first so the handlers are attached once per order dialog.
        timEnableScanner.Enabled = False
        EnableScanner()
    End Sub

    Private Sub timRelocate_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timRelocate.Tick
        ' Moves the form back to the top-left corner whenever it has been shifted; frmMain_Closing
        ' stops this timer before the form closes.
        If Me.Location.X <> 0 Or Me.Location.Y <> 0 Then Me.Location = New Point(0, 0)
    End Sub
End Class
