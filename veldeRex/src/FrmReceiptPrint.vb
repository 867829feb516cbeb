' Lets the user look up an ID's receipts, list them, and print one. The ID comes either from the
' text box via the OK button or from a barcode scan, and both paths go through GetReceipts.
' GetReceipts refills ReceiptList and ListView1, and the print button reads the focused row back
' out of ReceiptList. Load creates and enables the scanner and hooks its event, and Closing
' unhooks and disables it. A timer keeps the form pinned at the screen origin.
Imports IxroVex.Barcode
Imports IxroVex.Barcode.ScannerServices

Public Class frmReceiptPrint

    Private _Scanner As Scanner
    Private _ScanDriver As ScannerServicesDriver
    ''' <summary>
    ''' Holds whatever the last lookup loaded, so printing only reaches receipts from the most
    ''' recent GetReceipts call.
    ''' </summary>
    Private ReceiptList As New ReceiptList

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Only trimmed text that IsNumeric accepts goes on, so " 123 " is searched as "123".
        If IsNumeric(txtID.Text.Trim) Then
            GetReceipts(txtID.Text.Trim)
        Else
            MessageBox.Show("ID must be a number", "", MessageBoxButtons.OK, _
                MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)
        End If
    End Sub

    Private Sub frmReceiptPrint_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SystemHooks.SetFullScreen(Me)
        _Scanner = New Scanner
        _ScanDriver = New ScannerServicesDriver
        _Scanner.Driver = _ScanDriver
        AddHandler _Scanner.ScanCompleteEvent, AddressOf Scanner_ScanComplete
        _Scanner.Enabled = True
    End Sub

    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        If Me.ListView1.FocusedItem IsNot Nothing Then
            ' The row's first column is the receipt Number, so CInt turns it back into the key for
            ' printing.
            ReceiptList.PrintReceipt(CInt(Me.ListView1.FocusedItem.Text))
        End If
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub Scanner_ScanComplete(ByVal sender As Object, ByVal e As IxroVex.Barcode.ScanCompleteEventArgs)
        GoodBeep()
        ' Only the text before the first dash is used, so a scan of "12345-7" looks up "12345";
        ' text with no dash is used whole.
        GetReceipts(e.Text.Split("-"c)(0))
    End Sub

    Private Sub GetReceipts(ByVal ID As String)
        'list receipts
        ListView1.Items.Clear()
        ' An empty ID, such as a scan starting with a dash, leaves the list cleared with no
        ' message.
        If ID.Length > 0 Then
            ' Single quotes are doubled to keep the ID inside the SQL literal; a count of zero
            ' shows a message instead of loading receipts.
            If Db.SQLScalar("SELECT COUNT(*) FROM Entities WHERE SSNString = '" & ID.Replace("'", "''") & "'") <> 0 Then
                ReceiptList.GetReceipts(ID)
                For Each myReceipt As Receipt In ReceiptList.Receipts.Values
                    Dim myLvi As New ListViewItem
                    myLvi.Text = myReceipt.Number.ToString
                    myLvi.SubItems.Add(myReceipt.ReceiptDate.ToString)
                    myLvi.SubItems.Add(myReceipt.Total.ToString)
                    ListView1.Items.Add(myLvi)
                Next
            Else
                MessageBox.Show("Inmate not found.  Please print a receipt from Lockdown", "", MessageBoxButtons.OK, _
                        MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            End If
        End If

    End Sub

    Private Sub frmReceiptPrint_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        ' Unhooking and disabling stop scans from reaching this form after it closes.
        RemoveHandler _Scanner.ScanCompleteEvent, AddressOf Scanner_ScanComplete
        _Scanner.Enabled = False
        timRelocate.Enabled = False
    End Sub

    Private Sub timRelocate_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles timRelocate.Tick
        ' Any move away from the origin is undone on the next tick.
        If Me.Location.X <> 0 Or Me.Location.Y <> 0 Then
            Me.Location = New Point(0, 0)
        End If
    End Sub
End Class
