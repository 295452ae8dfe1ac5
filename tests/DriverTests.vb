Imports System.Net
Imports System.Net.Sockets
Imports ASCOM
Imports ASCOM.DeviceInterface
Imports Xunit

''' <summary>The driver's members through Telescope, created as a client creates it, against the mount stand-in.</summary>
Public Class DriverTests
    Private mount As Mount

    <Fact>
    Public Sub ConnectsAndDisconnectsOverTcp()
        Dim driver As ITelescopeV3 = Connect("XPort", mount)
        Assert.True(driver.Connected)
        Assert.Equal(mount.RA, driver.RightAscension, 0.001)
        driver.Connected = False
        Assert.False(driver.Connected)
        ' Once disconnected, a raw command fails with NotConnectedException rather than being
        ' sent.
        Assert.Throws(Of NotConnectedException)(Sub() driver.CommandBlind(":Q#"))
    End Sub

    <Fact>
    Public Sub ReadsThePositionOverCp4()
        Dim driver As ITelescopeV3 = Connect("CP4 IP", mount)
        ' (LST + 22) mod 24 is two hours below the sidereal time, so the target sits two hours
        ' west of the meridian; e.g. LST 1.0 gives RA 23.0.
        driver.SlewToCoordinates((Mount.LocalSiderealTime() + 22) Mod 24, -12.5)
        Dim altAz As Double() = mount.AltAz()
        Assert.Equal(mount.RA, driver.RightAscension, 0.001)
        Assert.Equal(-12.5, driver.Declination, 0.001)
        Assert.Equal(altAz(0), driver.Altitude, 0.01)
        Assert.Equal(altAz(1), driver.Azimuth, 0.01)
        Assert.Equal(Mount.LocalSiderealTime(), driver.SiderealTime, 0.001)
        Assert.Equal(Mount.SiteLatitude, driver.SiteLatitude, 0.001)
        Assert.Equal(Mount.SiteLongitude, driver.SiteLongitude, 0.001)
        Assert.Equal(PierSide.pierEast, driver.SideOfPier)
        ' At the current RA the pier side stays east; four hours later the target lies two hours
        ' east of the meridian and the expected side becomes west.
        Assert.Equal(PierSide.pierEast, driver.DestinationSideOfPier(mount.RA, 0))
        Assert.Equal(PierSide.pierWest, driver.DestinationSideOfPier(mount.RA + 4, 0))
    End Sub

    <Fact>
    Public Sub SlewsOverASerialPort()
        Dim driver As ITelescopeV3 = Connect("serial", mount)
        driver.TargetRightAscension = 5.80529
        driver.TargetDeclination = 45.6666
        driver.SlewToTargetAsync()
        ' The async slew returns while the mount is still moving, so Slewing is true at once.
        Assert.True(driver.Slewing)
        Assert.True(WaitFor(Function() Not driver.Slewing))
        Assert.Equal(5.80529, driver.RightAscension, 0.001)
        Assert.Equal(45.6666, driver.Declination, 0.001)
        Assert.Equal(5.80529, driver.TargetRightAscension)
        driver.SlewToCoordinatesAsync(10.25, -30.5)
        Assert.True(WaitFor(Function() Not driver.Slewing))
        Assert.Equal({10.25, -30.5}, {Math.Round(mount.RA, 4), Math.Round(mount.Dec, 4)})
        driver.SlewToAltAzAsync(123.5, 45.25)
        Assert.True(WaitFor(Function() Math.Abs(driver.Altitude - 45.25) < 0.01))
        Assert.Equal(123.5, driver.Azimuth, 0.01)
        driver.MoveAxis(TelescopeAxes.axisPrimary, 12 * Sid)
        driver.AbortSlew()
        Settle(driver)
        Assert.Equal("", mount.Moving)
        Assert.False(driver.Slewing)
        driver.Connected = False
    End Sub

    <Fact>
    Public Sub AnswersTwoThreadsEachWithItsOwnReply()
        Dim driver As ITelescopeV3 = Connect("XPort", mount)
        ' Sync fixes RA and Dec so every read below has a known answer.
        driver.SyncToCoordinates(3.5, 20.25)
        ' A second thread reads Dec while this one reads RA; if any reply went to the wrong
        ' caller, an RA read would see 20.25 or a Dec read 3.5.
        Dim decs As Task(Of Double()) = Task.Run(Function() Enumerable.Range(1, 200).Select(Function(i) driver.Declination).ToArray())
        Dim ras As Double() = Enumerable.Range(1, 200).Select(Function(i) driver.RightAscension).ToArray()
        Assert.All(ras, Sub(ra) Assert.Equal(3.5, ra, 0.001))
        Assert.All(decs.Result, Sub(dec) Assert.Equal(20.25, dec, 0.001))
    End Sub

    <Fact>
    Public Sub SyncsTheMountPosition()
        Dim driver As ITelescopeV3 = Connect("CP4 IP", mount)
        driver.SyncToCoordinates(3.5, 20.25)
        Assert.Equal({3.5, 20.25}, {Math.Round(mount.RA, 4), Math.Round(mount.Dec, 4)})
        driver.TargetRightAscension = 4.75
        driver.SyncToTarget()
        Assert.Equal(4.75, mount.RA, 0.001)
    End Sub

    <Fact>
    Public Sub SetsTrackingAndItsRate()
        Dim driver As ITelescopeV3 = Connect("XPort", mount)
        driver.TrackingRate = DriveRates.driveLunar
        Settle(driver)
        Assert.Equal(Mount.Lunar, mount.TrackingRate)
        Assert.True(driver.Tracking)
        driver.Tracking = False
        Settle(driver)
        Assert.Equal(0, mount.TrackingRate)
        Assert.False(driver.Tracking)
        ' Turning tracking back on resumes the last chosen rate, Lunar, not sidereal.
        driver.Tracking = True
        Settle(driver)
        Assert.Equal(Mount.Lunar, mount.TrackingRate)
        Assert.True(driver.Tracking)
        driver.TrackingRate = DriveRates.driveSolar
        Settle(driver)
        Assert.Equal(Mount.Solar, mount.TrackingRate)
        Assert.Equal(DriveRates.driveSolar, driver.TrackingRate)
        driver.TrackingRate = DriveRates.driveSidereal
        Settle(driver)
        Assert.Equal(Mount.Sidereal, mount.TrackingRate)
    End Sub

    <Fact>
    Public Sub MovesEachAxisAtEachRateBandAndStops()
        Dim driver As ITelescopeV3 = Connect("XPort", mount)
        Dim ra As Double = mount.RA
        driver.MoveAxis(TelescopeAxes.axisPrimary, 12 * Sid)
        Settle(driver)
        ' A positive primary rate of 12 times sidereal reaches the mount as rate 12 moving e.
        Assert.Equal({"12", "e"}, {mount.MoveRate.ToString(), mount.Moving})
        Assert.True(driver.Slewing)
        ' The pause lets the moving axis change RA enough for the check below.
        Threading.Thread.Sleep(300)
        driver.MoveAxis(TelescopeAxes.axisPrimary, 0)
        Settle(driver)
        Assert.True(mount.RA > ra)
        Assert.Equal("", mount.Moving)
        driver.MoveAxis(TelescopeAxes.axisSecondary, -0.5 * Sid)
        Settle(driver)
        ' A negative secondary rate moves s; the 0.5 rate also shows as the declination guide
        ' rate.
        Assert.Equal({"0.5", "s"}, {mount.MoveRate.ToString(), mount.Moving})
        Assert.Equal(0.5 * Sid, driver.GuideRateDeclination, 0.000000001)
        driver.MoveAxis(TelescopeAxes.axisSecondary, 30 * Sid)
        Settle(driver)
        Assert.Equal({"30", "n"}, {mount.MoveRate.ToString(), mount.Moving})
        driver.MoveAxis(TelescopeAxes.axisPrimary, -600 * Sid)
        Settle(driver)
        ' The north move from before is still running, so the west move adds to it and the one
        ' rate 600 applies to both.
        Assert.Equal({"600", "nw"}, {mount.MoveRate.ToString(), mount.Moving})
        ' The tertiary axis has no rates, so moving it fails with DriverException.
        Assert.Throws(Of DriverException)(Sub() driver.MoveAxis(TelescopeAxes.axisTertiary, Sid))
        Assert.True(driver.CanMoveAxis(TelescopeAxes.axisSecondary))
        Assert.False(driver.CanMoveAxis(TelescopeAxes.axisTertiary))
    End Sub

    <Fact>
    Public Sub PulseGuidesAtTheGuideRate()
        Dim driver As ITelescopeV3 = Connect("XPort", mount)
        Dim dec As Double = mount.Dec
        ' Only the RA guide rate is set, yet the north pulse runs at it, as the mount's move rate
        ' of 0.25 shows.
        driver.GuideRateRightAscension = 0.25 * Sid
        driver.PulseGuide(GuideDirections.guideNorth, 400)
        Settle(driver)
        Assert.Equal(0.25, mount.MoveRate)
        Assert.Equal("", mount.Moving)
        ' The expected shift is 0.25 × 15 arcsec/s × 0.4 s = 1.5 arcsec; the range allows for
        ' timing.
        Assert.InRange((mount.Dec - dec) * 3600, 1.2, 4)
        Assert.False(driver.IsPulseGuiding)
    End Sub

    <Fact>
    Public Sub SendsRawCommands()
        Dim driver As ITelescopeV3 = Connect("XPort", mount)
        driver.CommandBlind(":RT9#")
        Settle(driver)
        ' The test expects this raw command to stop tracking, shown by rate 0.
        Assert.Equal(0, mount.TrackingRate)
        Assert.Equal("True", driver.CommandString(":Me#"))
        Settle(driver)
        Assert.Equal("e", mount.Moving)
        ' CommandBool is not implemented, yet the command still reaches the mount: its move has
        ' stopped after the next reply.
        Assert.Throws(Of MethodNotImplementedException)(Function() driver.CommandBool(":Q#"))
        Settle(driver)
        Assert.Equal("", mount.Moving)
    End Sub

    <Fact>
    Public Sub TellsItsInformationAndCapabilities()
        ' Created without connecting; these members answer from the driver alone.
        Dim driver As ITelescopeV3 = CType(CreateObject(ProgId), ITelescopeV3)
        Assert.Equal({"AP_Mini_v2 Telescope", "AP Mini v2", "2.5.0", "3"}, {driver.Description, driver.Name, driver.DriverVersion, driver.InterfaceVersion.ToString()})
        Assert.StartsWith("AP Mini driver ASCOM build v ", driver.DriverInfo)
        Assert.Equal({True, True, True, True, True, True, True}, {driver.CanSlew, driver.CanSlewAsync, driver.CanSlewAltAzAsync, driver.CanSync, driver.CanSetTracking, driver.CanPulseGuide, driver.CanSetGuideRates})
        Assert.Equal({False, False, False, False, False}, {driver.CanPark, driver.CanSlewAltAz, driver.CanSyncAltAz, driver.CanFindHome, driver.AtPark})
        Assert.Empty(driver.SupportedActions)
        Assert.InRange(driver.UTCDate, DateTime.UtcNow.AddSeconds(-5), DateTime.UtcNow)
        Assert.Equal(EquatorialCoordinateType.equTopocentric, driver.EquatorialSystem)
        Assert.Throws(Of MethodNotImplementedException)(Sub() driver.Park())
        Assert.Throws(Of MethodNotImplementedException)(Sub() driver.SlewToTarget())
        Assert.Throws(Of PropertyNotImplementedException)(Function() driver.AlignmentMode)
        Assert.Throws(Of PropertyNotImplementedException)(Sub() driver.UTCDate = DateTime.UtcNow)
        Assert.Throws(Of ActionNotImplementedException)(Function() driver.Action("x", ""))
    End Sub

    <Fact>
    Public Sub QueriesFailWithADriverExceptionWhenNotConnected()
        Dim driver As ITelescopeV3 = CType(CreateObject(ProgId), ITelescopeV3)
        Assert.False(driver.Connected)
        ' IsType requires exactly DriverException, so a subclass such as NotConnectedException
        ' would fail here, while raw commands do throw NotConnectedException.
        Assert.IsType(Of DriverException)(Record.Exception(Function() driver.RightAscension))
        Assert.IsType(Of DriverException)(Record.Exception(Sub() driver.TargetDeclination = 10))
        Assert.Throws(Of NotConnectedException)(Function() driver.CommandString(":GR#"))
    End Sub

    ''' <summary>
    ''' A driver connected over TCP to a mount that answers each command (without ':' and '#')
    ''' with what reply gives: nothing for "", and it hangs up for Nothing.
    ''' </summary>
    Private Function ConnectToAMountThatReplies(reply As Func(Of String, String)) As ITelescopeV3
        ' Port 0 lets the system pick a free port, read back below for the Profile.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' Accepts one client, then serves it until it disconnects or reply returns Nothing.
        listener.BeginAcceptTcpClient(
            Sub(result)
                Dim client As TcpClient = listener.EndAcceptTcpClient(result)
                Dim buffer(0) As Byte, command As String = ""
                ' Bytes are read one at a time and gathered until '#' ends a command.
                Do While client.GetStream().Read(buffer, 0, 1) > 0
                    command &= ChrW(buffer(0))
                    If buffer(0) <> AscW("#") Then Continue Do
                    Dim answer As String = reply(command.Trim(":"c, "#"c))
                    command = ""
                    If answer Is Nothing Then Exit Do
                    ' ASCII gives one byte per character, so answer.Length is the byte count.
                    client.GetStream().Write(Text.Encoding.ASCII.GetBytes(answer), 0, answer.Length)
                Loop
                client.Close()
            End Sub, Nothing)
        ' XPort with CP4 off points the driver at this listener.
        SetProfile("XPort", CType(listener.LocalEndpoint, IPEndPoint).Port, False)
        Dim driver As ITelescopeV3 = CType(CreateObject(ProgId), ITelescopeV3)
        driver.Connected = True
        Return driver
    End Function

    <Fact>
    Public Sub RejectsAReplyItCannotRead()
        ' Only GR gets a malformed reply; every other command gets nothing back.
        Dim driver As ITelescopeV3 = ConnectToAMountThatReplies(Function(command) If(command = "GR", "1x:ab#", ""))
        Dim failure As Exception = Record.Exception(Function() driver.RightAscension)
        Assert.IsType(Of DriverException)(failure)
        Assert.StartsWith("RightAscension Exception:", failure.Message)
        driver.Connected = False
    End Sub

    <Fact>
    Public Sub ReadsLowPrecisionAndOverlongRepliesAndFailsWhenTheMountHangsUp()
        Dim replies As New Dictionary(Of String, String) From {{"U", ""}, {"GD", "-12*34#"}, {"GA", "+45*30#"}, {"GZ", "123*45#"}, {"Gt", "+48*08#"}, {"Sr", "1" & vbLf}}
        ' Replies are looked up by the command's first two letters; any other command makes the
        ' mount hang up.
        Dim driver As ITelescopeV3 = ConnectToAMountThatReplies(Function(command) If(replies.ContainsKey(Left(command, 2)), replies(Left(command, 2)), Nothing))
        ' Low-precision replies without seconds: -12*34 is -(12 + 34/60) = -12.5667, 45*30 is
        ' 45.5, 123*45 is 123.75 and +48*08 is 48.1333.
        Assert.Equal({-12.5667, 45.5, 123.75, 48.1333}, {Math.Round(driver.Declination, 4), driver.Altitude, driver.Azimuth, Math.Round(driver.SiteLatitude, 4)})
        ' The Sr reply carries a trailing line feed, which the driver must accept.
        driver.TargetRightAscension = 5
        ' GR has no reply listed, so the mount hangs up; the reads run on a task so a driver that
        ' blocked would fail the five-second wait.
        Dim hungUp As Task = Task.Run(
            Sub()
                Assert.IsType(Of DriverException)(Record.Exception(Function() driver.RightAscension))
                Assert.IsType(Of DriverException)(Record.Exception(Sub() driver.TargetDeclination = 1))
            End Sub)
        Assert.True(hungUp.Wait(5000))
    End Sub

End Class
