Imports System.Reflection
Imports System.Windows.Forms
Imports ASCOM.AP_Mini
Imports ASCOM.AP_Mini_v2
Imports Xunit

''' <summary>The client's buttons through Form1 itself, with the driver registered and a mount stand-in running.</summary>
Public Class ClientTests
    Implements IDisposable

    ''' <summary>
    ''' WhenShown picks forms by this title, so handlers act on the Chooser dialog and not on Form1
    ''' or the setup dialog.
    ''' </summary>
    Private Const Chooser As String = "ASCOM Telescope Chooser"
    Private ReadOnly DriverDll As String = GetType(Telescope).Assembly.Location
    Private ReadOnly mount As Mount = StartMount("XPort")
    Private ReadOnly form As New Form1()

    Public Sub New()
        Regasm.Main({DriverDll})
        form.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
    End Sub

    Private ReadOnly Property Log As String
        Get
            ' The buttons append their lines here, each preceded by vbCrLf, which is why the
            ' expected texts below start with one.
            Return form.Controls("RichTextBoxCmds").Text
        End Get
    End Property

    Private Sub ChooseAndConnect()
        ' Armed before the click because Choose shows the Chooser modally and the click returns
        ' only once it closes; the timer still ticks inside that modal loop.
        WhenShown(Of Form)(Sub(dialog) dialog.AcceptButton.PerformClick(), Chooser)
        Click(form, "buttonChoose")
        Click(form, "buttonConnect")
    End Sub

    ''' <summary>The drivers the Chooser lists, as ProgID=description; Cancel closes it.</summary>
    Private Function ChooserList() As String()
        Dim listed As String() = Nothing
        WhenShown(Of Form)(
            Sub(dialog)
                listed = dialog.Controls.OfType(Of ComboBox)().Single().Items.Cast(Of KeyValuePair(Of String, String))().Select(Function(item) item.Key & "=" & item.Value).ToArray()
                dialog.CancelButton.PerformClick()
            End Sub, Chooser)
        ' Choose blocks until the handler has cancelled, so listed is filled before it is
        ' returned; after Cancel no driver id comes back.
        Assert.Equal("", ASCOM.DriverAccess.Telescope.Choose(ProgId))
        Return listed
    End Function

    <Fact>
    Public Sub RegistrationAddsAndRemovesTheDriverInTheProfile()
        Assert.Equal({ProgId & "=AP_Mini_v2 Telescope"}, ChooserList())
        ' Unregistering runs the driver's ComUnregisterFunction methods, which must take it out of
        ' the Profile so the Chooser lists nothing.
        Regasm.Main({"/u", DriverDll})
        Assert.Empty(ChooserList())
    End Sub

    <Fact>
    Public Sub ChoosesTheDriverAndSetsItUpFromTheChooser()
        Dim mountPort As String = ProfileValues()(2)
        SetProfile("XPort", 1, False)
        WhenShown(Of Form)(
            Sub(dialog)
                ' Armed inside the Chooser handler because Properties opens the setup dialog
                ' modally within the Chooser's own loop, and PerformClick returns only after OK
                ' closes it.
                WhenShown(Of SetupDialogForm)(
                    Sub(setup)
                        setup.Controls("TextBoxIPPort").Text = mountPort
                        Click(setup, "OK_Button")
                    End Sub)
                dialog.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Properties...").PerformClick()
                dialog.AcceptButton.PerformClick()
            End Sub, Chooser)
        Click(form, "buttonChoose")
        Assert.Equal(mountPort, ProfileValues()(2))
        Assert.True(form.Controls("buttonConnect").Enabled)
        ' The chosen id is kept: the form built at the next start shows it and connects to it.
        Using nextStart As New Form1()
            nextStart.Show()
            Assert.Equal(ProgId, nextStart.Controls("labelDriverId").Text)
            Click(nextStart, "buttonConnect")
            Assert.Equal({"AP_Mini_v2 Telescope", "Disconnect"}, {nextStart.Controls("Label1").Text, nextStart.Controls("buttonConnect").Text})
            nextStart.Close()
        End Using
    End Sub

    <Fact>
    Public Sub ConnectShowsTheDriverAndDisconnectOrClosingReleasesIt()
        ChooseAndConnect()
        Assert.Equal({"AP_Mini_v2 Telescope", "2.5.0", "Disconnect", "False"}, {form.Controls("Label1").Text, form.Controls("LabelDriverVersion").Text, form.Controls("buttonConnect").Text, form.Controls("buttonChoose").Enabled.ToString()})
        Click(form, "buttonConnect")
        Assert.Equal({"Connect", "True"}, {form.Controls("buttonConnect").Text, form.Controls("buttonChoose").Enabled.ToString()})
        Click(form, "buttonConnect")
        Assert.True(WaitFor(Function() mount.Connections = 1))
        form.Close()
        Assert.True(WaitFor(Function() mount.Connections = 0))
    End Sub

    <Fact>
    Public Sub TestLogsWhatTheMountReports()
        ChooseAndConnect()
        mount.RA = 5.5
        mount.Dec = -20.25
        Click(form, "ButtonInfo")
        Assert.Contains(vbCrLf & "Name = AP Mini v2" & vbCrLf & "SideOfPier = ", Log)
        Assert.Contains(vbCrLf & "RightAscension = 5.5" & vbCrLf & "Declination = -20.25" & vbCrLf & "Altitude = ", Log)
        ' 11 + 35/60 is 11.58333..., a Double concatenated as text, so the log must show the
        ' longitude in the same default formatting.
        Assert.Contains(vbCrLf & "SiteLongitude = " & (11 + 35 / 60), Log)
    End Sub

    <Fact>
    Public Sub TestSlewMovesTheMountToTheTarget()
        ChooseAndConnect()
        Click(form, "Button1")
        Assert.EndsWith("SlewToTargetAsync", Log)
        ' 05:48:19.0 is 5 + 48/60 + 19/3600 ≈ 5.8053 hours and +45*40:00 is 45.667 degrees;
        ' WaitFor allows for the slew still running after the click.
        Assert.True(WaitFor(Function() mount.Reply("GR") & mount.Reply("GD") = "05:48:19.0#+45*40:00#"))
    End Sub

    <Fact>
    Public Sub TrackingButtonsSetWhatTheMountTracksAt()
        ChooseAndConnect()
        Click(form, "ButtonLunar")
        Assert.True(WaitFor(Function() mount.TrackingRate = Mount.Lunar))
        Click(form, "ButtonStop")
        Assert.True(WaitFor(Function() mount.TrackingRate = 0))
        ' Start resumes the last chosen rate, Lunar, rather than falling back to sidereal.
        Click(form, "ButtonTstart")
        Assert.True(WaitFor(Function() mount.TrackingRate = Mount.Lunar))
        Click(form, "ButtonSolar")
        Assert.True(WaitFor(Function() mount.TrackingRate = Mount.Solar))
        Click(form, "ButtonSidereal")
        Assert.True(WaitFor(Function() mount.TrackingRate = Mount.Sidereal))
        Assert.EndsWith("Tracking Lunar" & vbCrLf & "Tracking Stop" & vbCrLf & "Tracking Start" & vbCrLf & "Tracking Solar" & vbCrLf & "Tracking Sidereal", Log)
    End Sub

    <Fact>
    Public Sub TestMoveRunsEachRateAndStops()
        ChooseAndConnect()
        Click(form, "Button2")
        ' A move rate of 30 with nothing moving shows the last rate ran and the stop came after
        ' it.
        Assert.True(WaitFor(Function() mount.MoveRate = 30 And mount.Moving = ""))
        Assert.EndsWith("Move Axis 600x" & vbCrLf & "Move Axis 30x" & vbCrLf & "Move Axis Stop", Log)
    End Sub

    <Fact>
    Public Sub RateButtonsLogTheDriversCollections()
        ChooseAndConnect()
        Click(form, "ButtonAxisRates")
        Click(form, "ButtonTrckingRates")
        Assert.Contains(vbCrLf & "axisPrimary " & Sid & "  " & 255 * Sid, Log)
        Assert.Contains(vbCrLf & "axisSecondary " & 600 * Sid & "  " & 600 * Sid, Log)
        ' Tracking rates are logged as their DriveRates numbers: 0 sidereal, 1 lunar, 2 solar.
        Assert.EndsWith(vbCrLf & "0" & vbCrLf & "1" & vbCrLf & "2", Log)
    End Sub

    <Fact>
    Public Sub AButtonPressedBeforeConnectLogsItsErrorAndClearEmptiesTheLog()
        Click(form, "ButtonStop")
        ' With no driver yet, the handler fails with a NullReferenceException whose message is
        ' logged after the command's name.
        Assert.StartsWith(vbCrLf & "Tracking Stop" & vbCrLf & "Object reference not set", Log)
        ' A Label has no PerformClick, so the protected Control.OnClick is invoked by reflection
        ' to raise its Click event.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form.Controls("LabelClear"), {EventArgs.Empty})
        Assert.Equal("", Log)
    End Sub

End Class
