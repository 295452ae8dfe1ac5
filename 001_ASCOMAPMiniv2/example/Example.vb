' Does an ASCOM client's part for the driver: creates it by its ProgID as a COM client does,
' connects with the settings in the Profile, prints what each call gives back, and disconnects.
Module Example
    Sub Main()
        ' Declared As Object, so each member below is bound late, and a member the driver lacks
        ' fails only when its line runs.
        Dim telescope As Object = CreateObject("ASCOM.AP_Mini_v2.Telescope")
        telescope.Connected = True
        Console.WriteLine("Connected = " & telescope.Connected)

        telescope.SlewToCoordinatesAsync(5.5, 20.25)
        Console.Write("SlewToCoordinatesAsync(5.5, 20.25): Slewing = " & telescope.Slewing)
        ' Polls every 100 ms until Slewing reads False, so the coordinates printed next are those
        ' where the slew ended.
        Do While telescope.Slewing
            Threading.Thread.Sleep(100)
        Loop
        Console.WriteLine(", once it reads False: RightAscension = " & telescope.RightAscension & ", Declination = " & telescope.Declination)
        telescope.SyncToCoordinates(6.25, 30.5)
        Console.WriteLine("SyncToCoordinates(6.25, 30.5): RightAscension = " & telescope.RightAscension & ", Declination = " & telescope.Declination)
        telescope.TargetRightAscension = 7.75
        telescope.SyncToTarget()
        Console.WriteLine("TargetRightAscension = 7.75, SyncToTarget: RightAscension = " & telescope.RightAscension & ", Declination = " & telescope.Declination)
        telescope.SlewToAltAzAsync(135.5, 40.25)
        ' Waits a fixed second instead of polling Slewing, so the printed position may be partway
        ' through the slew.
        Threading.Thread.Sleep(1000)
        Console.WriteLine("SlewToAltAzAsync(135.5, 40.25), a second on: Altitude = " & telescope.Altitude & ", Azimuth = " & telescope.Azimuth)
        telescope.AbortSlew()
        Console.WriteLine("AbortSlew: Slewing = " & telescope.Slewing)

        ' 0.004166666665 degrees per second is 15 arcseconds per second, so half of it sets 7.5
        ' arcseconds per second.
        telescope.GuideRateDeclination = 0.5 * 0.004166666665
        Console.WriteLine("GuideRateRightAscension = " & telescope.GuideRateRightAscension & ", GuideRateDeclination = " & telescope.GuideRateDeclination)
        Dim declination As Double = telescope.Declination
        telescope.PulseGuide(0, 1000) ' guideNorth for one second
        ' Times 3600 turns the declination change from degrees into arcseconds; a full one-second
        ' pulse at 7.5 arcseconds per second comes to about 7.5, rounded by the "0" format.
        Console.WriteLine("PulseGuide north 1000 ms: IsPulseGuiding = " & telescope.IsPulseGuiding & ", Declination moved " & Format((telescope.Declination - declination) * 3600, "0") & " arcseconds")

        Dim ra As Double = telescope.RightAscension
        Console.WriteLine("SiderealTime = " & telescope.SiderealTime & ", SideOfPier = " & telescope.SideOfPier.ToString())
        Console.WriteLine("DestinationSideOfPier(" & ra & ", 0) = " & telescope.DestinationSideOfPier(ra, 0).ToString())
        ' (ra + 18) Mod 24 is ra moved back 6 hours within 0 to 24, e.g. ra 10 gives 4, so these
        ' two lines ask about targets six hours apart.
        Console.WriteLine("DestinationSideOfPier(" & (ra + 18) Mod 24 & ", 0) = " & telescope.DestinationSideOfPier((ra + 18) Mod 24, 0).ToString())
        Console.WriteLine("CommandString("":RT9#"") = " & telescope.CommandString(":RT9#"))

        telescope.Connected = False
        Console.WriteLine("Connected = " & telescope.Connected)
    End Sub
End Module
