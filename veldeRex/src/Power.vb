' Lets the user set screen brightness and the wireless power option while showing live battery
' readings. On load the current backlight level is scaled down by 9 onto the track bar, the
' polling timer is started and the checkbox is restored from saved options. Moving the bar changes
' the backlight at once. Save stores both settings and switches the "PCMCIA Slot0" power to match,
' while Cancel puts back the level captured at load; both stop the timer before closing.
Imports System.Windows.Forms
Imports IxroVex.Backlight.BacklightControl
Imports IxroVex.Peripherals
Imports IxroVex.Power
Imports IxroVex.Power.PowerManagement

Public Class Power
    ''' <summary>
    ''' Kept because brightness changes apply live, so Cancel needs the level from before the form
    ''' opened.
    ''' </summary>
    Private _OriginalBrightness As Integer
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' Bar value times 9 gives the backlight level; for example, 5 is stored as the string
        ' "45".
        Globals.Options.ScreenBrightness = CStr(Me.TrackBar1.Value * 9)
        Globals.Options.AutoWirelessDisable = CStr(CInt(chkWireless.CheckState))
        ' Checked means wireless off, so a powered slot (1) is switched off; unchecked powers the
        ' slot back on only if it is off (0).
        If (chkWireless.CheckState = CheckState.Checked And IxroVex.Peripherals.Peripherals.GetPowerState("PCMCIA Slot0") = 1) Then
            IxroVex.Peripherals.Peripherals.SetPowerState("PCMCIA Slot0", 0)
        ElseIf (chkWireless.CheckState = CheckState.Unchecked And IxroVex.Peripherals.Peripherals.GetPowerState("PCMCIA Slot0") = 0) Then
            IxroVex.Peripherals.Peripherals.SetPowerState("PCMCIA Slot0", 1)
        End If
        timPoll.Enabled = False
        Me.Close()
    End Sub

    Private Sub TrackBar1_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TrackBar1.ValueChanged
        DisplayBacklightIntensity = TrackBar1.Value * 9
    End Sub

    Private Sub Power_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SystemHooks.SetFullScreen(Me)
        _OriginalBrightness = DisplayBacklightIntensity
        ' Set the current brightness of the screen on the track bar
        TrackBar1.Value = CInt(_OriginalBrightness / 9)
        Me.timPoll.Enabled = True
        chkWireless.CheckState = CType(CInt(Globals.Options.AutoWirelessDisable), CheckState)
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        DisplayBacklightIntensity = _OriginalBrightness
        timPoll.Enabled = False
        Me.Close()
    End Sub

    Private Sub timPoll_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles timPoll.Tick
        Me.lblConsumptionValue.Text = Math.Abs(MainBatteryCurrent) & " mW"
        Me.prbCapacity.Value = MainBatteryPercent
        Me.lblCapacity.Text = MainBatteryPercent & "%"

        ' Any other status value leaves the label's previous text in place.
        If BackupBatteryStatus = BatteryStatusValues.BatteryCriticalLowState Then
            Me.lblBackupStatus.Text = "Critical"
        ElseIf BackupBatteryStatus = BatteryStatusValues.BatteryLowState Then
            Me.lblBackupStatus.Text = "Low"
        ElseIf BackupBatteryStatus = BatteryStatusValues.BatteryMaximumState Then
            Me.lblBackupStatus.Text = "Good"
        ElseIf BackupBatteryStatus = BatteryStatusValues.BatteryUnknownState Then
            Me.lblBackupStatus.Text = "Unknown"
        ElseIf BackupBatteryStatus = BatteryStatusValues.BatteryNotPresentState Then
            Me.lblBackupStatus.Text = "Not Present"
        End If

    End Sub

End Class
