Imports System.Windows.Forms
Imports ASCOM.AP_Mini_v2
Imports ASCOM.DeviceInterface
Imports Xunit

''' <summary>
''' These tests create Telescope directly, without COM or a connection; SetupDialog still reads and
''' writes the Profile.
''' </summary>
Public Class DriverClasses

    <Fact>
    Public Sub AxisRatesHoldTheMoveAxisRatesAndNoneForTheTertiaryAxis()
        Dim rates As IAxisRates = New Telescope().AxisRates(TelescopeAxes.axisSecondary)
        ' Item is 1-based, so indexes run from 1 to Count; the third range spans Sid to 255*Sid
        ' while the others are single rates.
        Assert.Equal({0.25 * Sid, 0.5 * Sid, Sid, 600 * Sid}, Enumerable.Range(1, rates.Count).Select(Function(i) rates.Item(i).Minimum))
        Assert.Equal({0.25 * Sid, 0.5 * Sid, 255 * Sid, 600 * Sid}, Enumerable.Range(1, rates.Count).Select(Function(i) rates.Item(i).Maximum))
        Assert.Equal(0, New Telescope().AxisRates(TelescopeAxes.axisTertiary).Count)
    End Sub

    <Fact>
    Public Sub TrackingRatesHoldSiderealLunarSolar()
        Dim rates As ITrackingRates = New Telescope().TrackingRates
        Assert.Equal("driveSidereal driveLunar driveSolar", String.Join(" ", Enumerable.Range(1, rates.Count).Select(Function(i) rates.Item(i).ToString())))
        ' Enumerating the collection yields the same rates in the same order as Item.
        Assert.Equal("driveSidereal driveLunar driveSolar", String.Join(" ", rates.Cast(Of DriveRates)()))
    End Sub

    <Fact>
    Public Sub SetupDialogOkSavesTheEnteredSettingsAndCancelNone()
        ' Resets the Profile so the checked values can only come from the dialog.
        SetProfile("XPort", 1, False)
        WhenShown(Of SetupDialogForm)(
            Sub(dialog)
                dialog.Controls("ComboBoxComPort").Text = "CP4 IP"
                dialog.Controls("TextBoxIPPort").Text = "7001"
                CType(dialog.Controls("CheckBoxCP4"), CheckBox).Checked = True
                CType(dialog.Controls("OK_Button"), Button).PerformClick()
            End Sub)
        Call New Telescope().SetupDialog()
        ' The IP address keeps the value SetProfile wrote, since the handler left that field
        ' alone.
        Assert.Equal({"CP4 IP", "127.0.0.1", "7001", "True"}, ProfileValues())

        Dim shownPort As String = ""
        WhenShown(Of SetupDialogForm)(
            Sub(dialog)
                shownPort = dialog.Controls("TextBoxIPPort").Text
                ' The port shown is the saved 7001; changing it and cancelling must leave the
                ' Profile as it was.
                dialog.Controls("TextBoxIPPort").Text = "1"
                CType(dialog.Controls("Cancel_Button"), Button).PerformClick()
            End Sub)
        Call New Telescope().SetupDialog()
        Assert.Equal("7001", shownPort)
        Assert.Equal({"CP4 IP", "127.0.0.1", "7001", "True"}, ProfileValues())
    End Sub

End Class
