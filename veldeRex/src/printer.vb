' Lets the user choose the receipt printer from the Printers table and saves that printer's port
' to Options.CurrentPrinter. Admins can also add or remove printers, and each change is written to
' both Db and TxnBackupDb. RefreshPrinterList rebuilds the list after load, add, remove and
' refresh. It reads the PollDevices flag, which the checkbox sets, to decide whether to list every
' row or only printers whose port opens. btnNew switches the text boxes into edit mode, and a
' successful add or a new selection switches them back.
Imports IxroVex
Imports NETCFDevelopersReference
Imports System.Data.SqlServerCe
Imports System.Data.SqlClient

Public Class printer
    Inherits System.Windows.Forms.Form
    ''' <summary>
    ''' When True, RefreshPrinterList lists only printers whose port can be opened. Otherwise it
    ''' lists every row.
    ''' </summary>
    Private PollDevices As Boolean = False
    Public Sub New()
        MyBase.New()
        '
        'Required for Windows Form Designer support
        '
        InitializeComponent()
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' A missing or blank selection clears the printer. The form closes in either case.
        If cmbPrinter.SelectedItem IsNot Nothing AndAlso CStr(cmbPrinter.SelectedItem).Trim <> "" Then
            ' Options.GetPrinterPortByName maps a printer name to its port, and CurrentPrinter stores
            ' that port; -1 means no printer is chosen.
            Options.CurrentPrinter = Options.GetPrinterPortByName(CStr(cmbPrinter.SelectedItem))
        Else
            Options.CurrentPrinter = -1
            End If
        Me.Close()
    End Sub

    Private Sub printer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SetFullScreen(Me)
        ' Non-admins still see the add and remove buttons, but the buttons are disabled.
        If IsAdmin = False Then
            btnNew.Enabled = False
            btnRemove.Enabled = False
        Else
            btnNew.Visible = True
            btnRemove.Visible = True
        End If
        txtName.ReadOnly = True
        txtPort.ReadOnly = True
        btnAdd.Visible = False
        ' The list is built before the checkbox is reset, so the first load always runs with
        ' PollDevices False and does not poll.
        RefreshPrinterList()
        chkShowAvailable.CheckState = CheckState.Unchecked
    End Sub
    ''' <summary>
    ''' Clears and refills the combo box from every Printers row, then reselects
    ''' Options.CurrentPrinterName and fills the name and port boxes to match.
    ''' </summary>
    Private Sub RefreshPrinterList()
        Dim sqlString As String = "SELECT * FROM Printers"
        Dim dr As SqlCeDataReader
        Dim comPort As Comm
        Dim frm As frmInfo

        cmbPrinter.Items.Clear()
        dr = Db.GetReader(sqlString)
        ' The dialog is always created because the code after the loop sets, hides and disposes it
        ' even when it was never shown.
        frm = New frmInfo
        If PollDevices = True Then
            frm.Message = "Scanning for Printers"
            frm.txtMessage.TextAlign = HorizontalAlignment.Center


            frm.ProgressBar1.Visible = True
            frm.ProgressBar1.Value = 0
            frm.Show()
            frm.Refresh()
        End If

        While dr.Read
            If PollDevices = True Then
                ' Polling opens the port named in the row and keeps the printer only if PortOpen
                ' reads back True.
                comPort = New Comm(CInt(dr.Item("Port")), 19600, "None", 8, 1)
                comPort.PortOpen = True
                If comPort.PortOpen = True Then
                    cmbPrinter.Items.Add(CStr(dr.Item("Name")).Trim)
                End If
                ' Each port is closed straight after the check, so no port stays held between
                ' rows.
                comPort.PortOpen = False
                ' The bar moves 12 per row. For example, 8 rows reach 96, and then it is set to
                ' 100 after the loop.
                frm.ProgressBar1.Value += 12
                frm.Refresh()
            Else
                cmbPrinter.Items.Add(CStr(dr.Item("Name")).Trim)
            End If
        End While
        frm.ProgressBar1.Value = 100
        frm.Refresh()
        dr.Close()
        ' Selecting by name restores the saved choice after the list was cleared.
        cmbPrinter.SelectedItem = Options.CurrentPrinterName
        txtName.Text = cmbPrinter.SelectedItem
        txtPort.Text = Options.GetPrinterPortByName(CStr(cmbPrinter.SelectedItem))
        frm.Hide()
        frm.Dispose()

    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        ' The port must be numeric, below 10 and above 1, so "1" and "10" are rejected. The name
        ' must be non-blank and shorter than 10 characters, and the port must not already be in
        ' the table.
        If IsNumeric(txtPort.Text.Trim) AndAlso CDbl(txtPort.Text.Trim) < 10 AndAlso CDbl(txtPort.Text.Trim) > 1 Then
            If txtName.Text.Trim <> "" And txtName.Text.Trim.Length < 10 Then
                If Db.SQLScalar("SELECT Count(*) FROM Printers WHERE Port = " & txtPort.Text.Trim) = 0 Then
                    ' The printer is written to both databases so the backup stays in step.
                    Db.AddPrinter(txtName.Text.Trim, txtPort.Text.Trim)
                    TxnBackupDb.AddPrinter(txtName.Text.Trim, txtPort.Text.Trim)
                    cmbPrinter.Items.Add(txtName.Text.Trim)
                    ' The refresh clears the combo box, so the item added just above is replaced
                    ' by the rebuilt list.
                    RefreshPrinterList()
                    ' On success the form leaves edit mode and restores the remove and new
                    ' buttons.
                    txtName.ReadOnly = True
                    txtPort.ReadOnly = True
                    btnAdd.Visible = False
                    btnRemove.Visible = True
                    btnNew.Visible = True
                Else
                    MessageBox.Show("Port already assigned", "", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                End If
            Else
                MessageBox.Show("You must enter a name less than 10 characters", "", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            End If
        Else
            MessageBox.Show("Port Must be a number from 2 to 9", "", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        End If
    End Sub

    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemove.Click
        ' Removal needs exactly one row matching both port and name. Val turns a non-numeric port
        ' into 0, and single quotes in the name are doubled before the text goes into the query.
        If Db.SQLScalar("SELECT Count(*) FROM Printers WHERE Port = " & CStr(Val(txtPort.Text.Trim)) & " AND Name = '" & txtName.Text.Trim.Replace("'", "''") & "'") = 1 Then
            If IsNumeric(txtPort.Text.Trim) AndAlso CDbl(txtPort.Text.Trim) < 10 AndAlso CDbl(txtPort.Text.Trim) > 1 Then
                If MessageBox.Show("Remove Printer " & txtName.Text.Trim & " on BSP" & txtPort.Text.Trim & "?", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Yes Then
                    Db.RemovePrinter(txtPort.Text.Trim)
                    TxnBackupDb.RemovePrinter(txtPort.Text.Trim)
                    ' If the removed port is the current printer, the current printer is cleared
                    ' to -1.
                    If Options.CurrentPrinter.Trim = txtPort.Text.Trim Then
                        Options.CurrentPrinter = -1
                    End If
                    RefreshPrinterList()
                End If
            Else
                MessageBox.Show("Port Must be a number from 2 to 9", "", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            End If
        Else
            MessageBox.Show("Not a valid printer", "", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
        End If
    End Sub

    Private Sub btnNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNew.Click
        ' Enters edit mode with empty boxes. Only btnAdd can save, and picking a printer from the
        ' list leaves edit mode.
        txtName.ReadOnly = False
        txtPort.ReadOnly = False
        btnAdd.Visible = True
        btnRemove.Visible = False
        btnNew.Visible = False
        txtPort.Text = ""
        txtName.Text = ""
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub cmbPrinter_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPrinter.SelectedIndexChanged
        txtName.Text = cmbPrinter.SelectedItem
        txtPort.Text = Options.GetPrinterPortByName(CStr(cmbPrinter.SelectedItem))
        txtName.ReadOnly = True
        txtPort.ReadOnly = True
        btnAdd.Visible = False
        btnRemove.Visible = True
        btnNew.Visible = True
    End Sub

    ''' <summary>
    ''' Handles both CheckStateChanged and CheckedChanged, so PollDevices follows the box on either
    ''' event.
    ''' </summary>
    Private Sub chkShowAvailable_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkShowAvailable.CheckStateChanged, chkShowAvailable.CheckedChanged
        ' Indeterminate also counts as True. Mono raises only CheckedChanged when the box is ticked.
        PollDevices = CBool(chkShowAvailable.CheckState)
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        RefreshPrinterList()
    End Sub

    Private Sub btnTestPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestPrint.Click
        ' Tests the selected printer through the port its name maps to, passing the name as well.
        Dim RP As New ReceiptPrinter
        If Not cmbPrinter.SelectedItem Is Nothing Then
            RP.TestPrint(Options.GetPrinterPortByName(CStr(Me.cmbPrinter.SelectedItem)), CStr(Me.cmbPrinter.SelectedItem))
        Else
            MessageBox.Show("You must select a printer to test.", "Select Printer", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        End If
    End Sub
End Class
