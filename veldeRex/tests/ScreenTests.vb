Imports System.Windows.Forms
Imports IxroVex.Backlight
Imports IxroVex.Peripherals

''' <summary>Each job of the handheld, run through its screen as the program joins them.</summary>
Public Class ScreenTests
    ''' <summary>
    ''' Same once-per-run setup as the other test classes.
    ''' </summary>
    Public Sub New()
        Handheld.Start()
    End Sub

    <Fact>
    Public Sub SecondStartIsRefusedWhileOneRuns()
        ' The first check records this instance, so the second finds one running.
        Assert.False(SystemHooks.IsInstanceRunning())
        Assert.True(SystemHooks.IsInstanceRunning())
    End Sub

    <Fact>
    Public Sub LoginRefusesAWrongPasswordAndTakesTheSyncedUser()
        ' Only log text written after this offset is checked.
        Dim log As Integer = DeviceLog().Length
        Globals.UserID = 0
        Dim f As New frmLogin
        f.Show()
        Assert.Equal(CheckState.Unchecked, f.chkSync.CheckState)
        ' The padded, lower-case name still logs in later, as does the password "1234 " with its
        ' trailing space.
        f.txtUsername.Text = " admin "
        f.txtPass.Text = "9999"
        ' A sync before the login leaves the screen open for a wrong password.
        f.chkSync.CheckState = CheckState.Checked
        f.btnLogin.PerformClick()
        Assert.True(f.Visible)
        f.chkSync.CheckState = CheckState.Unchecked
        f.btnLogin.PerformClick()
        Assert.True(f.timBadUser.Enabled)
        Assert.Contains("PlaySound system Critical Stop", DeviceLog().Substring(log))
        Assert.Contains("BeepScanError", DeviceLog().Substring(log))
        Assert.Equal(0, Globals.UserID)

        f.txtPass.Text = "1234 "
        f.btnLogin.PerformClick()
        Assert.Equal(1, Globals.UserID)
        Assert.True(Globals.IsAdmin)
        Assert.Equal("ADMIN", Globals.UserName)
        Assert.False(f.Visible)
    End Sub

    <Fact>
    Public Sub MainScreenRefusesAnUnknownWristbandAndReprintsTheLastReceipt()
        Handheld.Printer()
        Dim last As Integer = SoldReceipt(1)
        ' Scanner lines reach the form only as events on a UI thread, so this must come before the
        ' form is shown.
        AtTheHandheld()
        Dim f As New frmMain
        f.Show()
        ' An unknown wristband brings up the notice; the print code then reprints the receipt
        ' SoldReceipt made.
        Scan("9999-01")
        Assert.True(WaitUntil(Function() f.lblNotify.Visible AndAlso f.lblNotify.Text = "Bad Inmate Barcode"))
        Scan(Options.PrintBarcode)
        Assert.True(WaitUntil(Function() Printed().Contains("Receipt Number: " & last)))
        f.Close()
    End Sub

    <Fact>
    Public Sub OrderScreenSellsScannedProductsRemovesInRemoveModeAndFinalizesWithAReceipt()
        Handheld.Printer()
        Dim receipt As Integer = Options.CurrentReceiptNumber
        AtTheHandheld()
        Dim f As New frmOrder With {.CustomerID = Resident, .CustomerName = "DOE, JOHN"}
        f.Show()
        Dim log As Integer = DeviceLog().Length
        ' 555 is no product and gives the error beep. The offset is then reset, so the later check
        ' sees only soap scans.
        Scan("555")
        Assert.True(WaitUntil(Function() DeviceLog().Substring(log).Contains("BeepScanError")))
        log = DeviceLog().Length
        Scan(Soap)
        Scan(Soap)
        Scan(Soap)
        ' 4.82 is 4.50 plus 7% (4.815), rounded.
        Assert.True(WaitUntil(Function() f.ListView1.Items.Count = 1 AndAlso f.ListView1.Items(0).Text = "3"))
        Assert.Equal("4.82", f.lblTotalPrice.Text)
        ' In remove mode a scan takes off one unit, leaving 2 soaps at 3.21.
        Scan(Options.RemoveBarcode)
        Scan(Soap)
        Assert.True(WaitUntil(Function() f.ListView1.Items(0).Text = "2"))
        Assert.Equal("3.21", f.lblTotalPrice.Text)
        Scan(Options.FinalizeBarcode)
        Assert.True(WaitUntil(Function() Not f.Visible))
        Assert.DoesNotContain("BeepScanError", DeviceLog().Substring(log))
        Assert.Equal(2, Db.SQLScalar("SELECT Qty FROM Transactions WHERE ReceiptNumber = " & receipt))
        Assert.Contains("Receipt Number: " & receipt, Printed())
        Assert.Contains("TOTAL NUMBER OF ITEMS SOLD = 2", Printed())
        Assert.Contains("Tax @ 0.0700", Printed())
    End Sub

    <Fact>
    Public Sub ReceiptsOfAResidentAreListedAndTheChosenOneReprinted()
        Handheld.Printer()
        ' Four soaps: 6.00 plus 7% gives 6.42.
        Dim last As Integer = SoldReceipt(4)
        ' A clerk, as an admin, gets every receipt with all its lines.
        Globals.IsAdmin = False
        Dim list As New ReceiptList
        list.GetReceipts("1001")
        Assert.True(list.Receipts.ContainsKey(last))
        Assert.Equal(6.42!, CType(list.Receipts(last), Receipt).Total)
        list.PrintReceipt(last)
        Assert.Contains("Receipt Number: " & last, Printed())
        Assert.Contains("TOTAL NUMBER OF ITEMS SOLD = 4", Printed())

        list.GetReceipts("9999")
        Assert.Equal(0, list.Receipts.Count)
    End Sub

    <Fact>
    Public Sub PrinterIsAddedTestPrintedAndOnlyPrintersWhosePortOpensShowAsAvailable()
        Handheld.Printer()
        Globals.IsAdmin = True
        For Each d As Database In {Db, TxnBackupDb}
            ' Both databases start with only FAR on port 5, so adding RCPT makes two.
            d.SqlNonQuery("DELETE FROM Printers")
            d.AddPrinter("FAR", "5")
        Next
        Dim f As New printer
        f.Show()
        f.btnNew.PerformClick()
        f.txtName.Text = "RCPT"
        f.txtPort.Text = "3"
        f.btnAdd.PerformClick()
        Assert.Equal(1, TxnBackupDb.SQLScalar("SELECT COUNT(*) FROM Printers WHERE Port = 3 AND Name = 'RCPT'"))
        Assert.Equal(2, f.cmbPrinter.Items.Count)

        ' FAR drops out, while RCPT stays, on port 3, whose COM3 file Handheld.Printer made.
        f.chkShowAvailable.CheckState = CheckState.Checked
        f.btnRefresh.PerformClick()
        Assert.Equal(New Object() {"RCPT"}, f.cmbPrinter.Items.Cast(Of Object).ToArray())

        f.cmbPrinter.SelectedItem = "RCPT"
        f.btnTestPrint.PerformClick()
        Assert.Contains("Your printer works!", Printed())
        f.btnSave.PerformClick()
        Assert.Equal("3", Options.CurrentPrinter)
    End Sub

    <Fact>
    Public Sub ConfigSavesTheHandheldCodeAndServer()
        Globals.IsAdmin = True
        Dim f As New frmConfig
        f.Show()
        ' 12 comes from Start; the last line restores it for later tests.
        Assert.Equal("12", f.txtHandheldCode.Text)
        f.txtHandheldCode.Text = "34"
        f.txtSQLServerName.Text = "localhost"
        f.btnSave.PerformClick()
        Assert.Equal("34", Options.HandheldCode)
        Assert.Equal("34", BackupReg.GetSettingDB("HandheldCode", "", TxnBackupDb, False))
        Options.HandheldCode = "12"
    End Sub

    <Fact>
    Public Sub MoreConfigSavesTheKeepDaysWhenNoSyncIsRequired()
        Dim f As New frmMoreConfig
        f.Show()
        ' The days are saved with sync suggested but not required; RequireSync is set back
        ' afterwards.
        f.chkSuggest.Checked = True
        f.chkRequire.Checked = False
        f.txtOldTransactions.Text = "45"
        f.btnSave.PerformClick()
        Assert.Equal("45", Options.TransactionKeepThreshold)
        Assert.False(f.Visible)
        Options.RequireSync = True
    End Sub

    <Fact>
    Public Sub PowerScreenSetsTheBrightnessLiveCancelRestoresItAndSaveSwitchesTheWireless()
        ' The asserts expect 64%, 180 mW from current -180, and backup 2 shown as Low.
        File.WriteAllText("battery.txt", "percent=64" & vbLf & "current=-180" & vbLf & "backup=2" & vbLf)
        BacklightControl.DisplayBacklightIntensity = 72
        Dim f As New Power
        f.Show()
        ' The bar applies brightness at once, and Cancel restores 72.
        f.TrackBar1.Value = 5
        Assert.Equal(45, BacklightControl.DisplayBacklightIntensity)
        Assert.True(WaitUntil(Function() f.lblCapacity.Text = "64%" AndAlso f.lblBackupStatus.Text = "Low", 3000))
        Assert.Equal("180 mW", f.lblConsumptionValue.Text)
        f.btnCancel.PerformClick()
        Assert.Equal(72, BacklightControl.DisplayBacklightIntensity)

        f = New Power
        f.Show()
        f.chkWireless.Checked = True
        ' Saving with wireless checked powers slot 0 off and stores the auto-disable setting;
        ' EnableWireless powers it back on.
        f.btnSave.PerformClick()
        Assert.Equal(0, Peripherals.GetPowerState("PCMCIA Slot0"))
        Assert.Equal("1", Options.AutoWirelessDisable)
        Globals.EnableWireless()
        Assert.Equal(1, Peripherals.GetPowerState("PCMCIA Slot0"))
    End Sub

    <Fact>
    Public Sub BeepsAndAttentionTonesReachTheDevice()
        Dim log As Integer = DeviceLog().Length
        GoodBeep()
        BadBeep()
        AttentionBeep()
        Dim played As String = DeviceLog().Substring(log)
        Assert.Contains("PlaySound file \Windows\BeepScanGood.wav", played)
        Assert.Contains("PlaySound file \Windows\BeepScanError.wav", played)
        ' The three calls play five 500 ms tones in all.
        Assert.Equal(5, Text.RegularExpressions.Regex.Matches(played, "PlaySound tone 500 ms").Count)
    End Sub
End Class
