' Stand-in for the mount, a device: a console program serving the mount protocol on a loopback
' TCP port from its own state (position, target, tracking, motion, site).
' Usage: Mount [port] [cp4]   (port 7777 by default; cp4 ends every reply with a line feed)
Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class Mount
    ''' <summary>The site, in degrees; longitude is east-positive.</summary>
    Public Const SiteLatitude As Double = 48.1333, SiteLongitude As Double = 11.5833
    ''' <summary>Rates in arcseconds per second: sidereal, lunar and solar tracking.</summary>
    Public Const Sidereal As Double = 15.041067, Lunar As Double = 14.685, Solar As Double = 15.0

    ''' <summary>Right ascension in hours and declination in degrees.</summary>
    Public RA, Dec As Double
    ''' <summary>The right ascension axis's tracking rate in arcseconds per second; 0 is off.</summary>
    Public TrackingRate As Double = Sidereal
    ''' <summary>The move rate last set, in times sidereal, and the directions moving (of "ewns").</summary>
    Public MoveRate As Double = 1
    Public Moving As String = ""
    ''' <summary>The connections open now.</summary>
    Public Connections As Integer

    ''' <summary>How long a goto takes to reach its target, in seconds.</summary>
    Public Const SlewSeconds As Double = 0.5

    Private targetRA, targetDec, targetAz, targetAlt As Double
    Private targetIsAltAz As Boolean
    ''' <summary>Where the last goto or sync ends, and the seconds left of the goto under way.</summary>
    Private goRA, goDec, slewLeft As Double
    Private lastTime As DateTime = DateTime.UtcNow

    Public Sub New()
        RA = LocalSiderealTime()
    End Sub

    Public Shared Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0 AndAlso IsNumeric(args(0)), CInt(args(0)), 7777)
        Dim cp4 As Boolean = args.Contains("cp4")
        Console.WriteLine("Mount stand-in listening on 127.0.0.1:" & New Mount().Listen(port, cp4) & If(cp4, " with CP4 replies", ""))
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>Serves each connection on its own thread; returns the port listened on.</summary>
    Public Function Listen(port As Integer, cp4 As Boolean) As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim acceptor As New Thread(
            Sub()
                Do
                    Dim client As TcpClient = listener.AcceptTcpClient()
                    Dim server As New Thread(Sub() Serve(client, cp4)) With {.IsBackground = True}
                    server.Start()
                Loop
            End Sub) With {.IsBackground = True}
        acceptor.Start()
        Return CType(listener.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Serve(client As TcpClient, cp4 As Boolean)
        Dim buffer(255) As Byte
        Dim pending As String = ""
        Interlocked.Increment(Connections)
        Try
            Using client
                Dim stream As NetworkStream = client.GetStream()
                Do
                    Dim n As Integer = stream.Read(buffer, 0, buffer.Length)
                    If n = 0 Then Exit Do
                    pending &= Encoding.ASCII.GetString(buffer, 0, n)
                    Do While pending.Contains("#")
                        Dim command As String = pending.Substring(0, pending.IndexOf("#"c))
                        pending = pending.Substring(command.Length + 1)
                        Dim answer As String = Reply(command.Substring(command.IndexOf(":"c) + 1))
                        If answer IsNot Nothing Then
                            Dim bytes As Byte() = Encoding.ASCII.GetBytes(answer & If(cp4, vbLf, ""))
                            stream.Write(bytes, 0, bytes.Length)
                        End If
                    Loop
                Loop
            End Using
        Catch ex As IO.IOException
        Finally
            Interlocked.Decrement(Connections)
        End Try
    End Sub

    ''' <summary>Carries out one command (without ':' and '#'); returns the reply or Nothing.</summary>
    Public Function Reply(command As String) As String
        SyncLock Me
            Advance()
            Dim name As String = Left(command, 2)
            Select Case name
                Case "GR" : Return Hms(RA)
                Case "GS" : Return Hms(LocalSiderealTime())
                Case "GD" : Return Dms(Dec, "+", 2)
                Case "GA" : Return Dms(AltAz()(0), "+", 2)
                Case "GZ" : Return Dms(AltAz()(1), "", 3)
                Case "Gt" : Return Dms(SiteLatitude, "+", 2)
                Case "Gg" : Return Dms(SiteLongitude, "+", 3)
                Case "pS" : Return If(HourAngle() >= 0, "East#", "West#")
                Case "Sr", "Sd", "Sz", "Sa"
                    Dim value As Double = ParseAngle(command.Substring(2))
                    If name = "Sr" Then targetRA = value
                    If name = "Sd" Then targetDec = value
                    If name = "Sz" Then targetAz = value
                    If name = "Sa" Then targetAlt = value
                    targetIsAltAz = name = "Sz" Or name = "Sa"
                    Return "1"
                Case "MS"
                    GoToTarget()
                    slewLeft = SlewSeconds
                    Return "0"
                Case "CM"
                    GoToTarget()
                    RA = goRA
                    Dec = goDec
                    Return "Coordinates     matched.        #"
                Case "RT" : TrackingRate = If(command = "RT9", 0, {Lunar, Solar, Sidereal}(CInt(command.Substring(2))))
                Case "RG" : MoveRate = {0.25, 0.5, 1}(CInt(command.Substring(2)))
                Case "RC" : MoveRate = {12, 64, 600}(CInt(command.Substring(2)))
                Case "Rc" : MoveRate = CInt(command.Substring(2))
                Case "Me", "Mw", "Mn", "Ms"
                    Dim direction As String = command.Substring(1, 1)
                    Moving = Moving.Replace(Opposite(direction), "").Replace(direction, "") & direction
                Case "Q", "Qe", "Qw", "Qn", "Qs"
                    Moving = If(name = "Q", "", Moving.Replace(command.Substring(1), ""))
                    If name = "Q" Then slewLeft = 0
            End Select
            Return Nothing
        End SyncLock
    End Function

    ''' <summary>
    ''' Moves the position on to now: a goto under way moves it straight on towards its end in
    ''' the time left; else the right ascension runs with the sky less the tracking rate, and
    ''' each moving direction adds the move rate (east raises RA, north raises Dec).
    ''' </summary>
    Private Sub Advance()
        Dim now As DateTime = DateTime.UtcNow
        Dim seconds As Double = (now - lastTime).TotalSeconds
        lastTime = now
        If slewLeft > 0 Then
            Dim part As Double = Math.Min(seconds / slewLeft, 1)
            RA += (goRA - RA) * part
            Dec += (goDec - Dec) * part
            slewLeft -= seconds
            Return
        End If
        Dim moved As Double = MoveRate * Sidereal * seconds
        RA += (Sidereal - TrackingRate) * seconds / 54000
        If Moving.Contains("e") Then RA += moved / 54000
        If Moving.Contains("w") Then RA -= moved / 54000
        If Moving.Contains("n") Then Dec += moved / 3600
        If Moving.Contains("s") Then Dec -= moved / 3600
        RA = (RA Mod 24 + 24) Mod 24
    End Sub

    ''' <summary>Sets where the goto or sync ends: the target, or the target altitude and azimuth now.</summary>
    Private Sub GoToTarget()
        If targetIsAltAz Then
            Dim lat As Double = Radians(SiteLatitude), alt As Double = Radians(targetAlt), az As Double = Radians(targetAz)
            goDec = Degrees(Math.Asin(Math.Sin(alt) * Math.Sin(lat) + Math.Cos(alt) * Math.Cos(lat) * Math.Cos(az)))
            Dim ha As Double = Math.Atan2(-Math.Sin(az) * Math.Cos(alt), Math.Sin(alt) * Math.Cos(lat) - Math.Cos(alt) * Math.Sin(lat) * Math.Cos(az))
            goRA = ((LocalSiderealTime() - Degrees(ha) / 15) Mod 24 + 24) Mod 24
        Else
            goRA = targetRA
            goDec = targetDec
        End If
    End Sub

    Public Shared Function LocalSiderealTime() As Double
        Dim days As Double = (DateTime.UtcNow - New DateTime(2000, 1, 1, 12, 0, 0, DateTimeKind.Utc)).TotalDays
        Return ((18.697374558 + 24.06570982441908 * days + SiteLongitude / 15) Mod 24 + 24) Mod 24
    End Function

    ''' <summary>Sidereal time less right ascension, in hours from -12 to 12.</summary>
    Private Function HourAngle() As Double
        Return ((LocalSiderealTime() - RA) Mod 24 + 36) Mod 24 - 12
    End Function

    ''' <summary>Altitude and azimuth (north 0, east 90) of the position, in degrees.</summary>
    Public Function AltAz() As Double()
        Dim ha As Double = Radians(HourAngle() * 15), d As Double = Radians(Dec), lat As Double = Radians(SiteLatitude)
        Dim alt As Double = Math.Asin(Math.Sin(d) * Math.Sin(lat) + Math.Cos(d) * Math.Cos(lat) * Math.Cos(ha))
        Dim az As Double = Math.Atan2(-Math.Cos(d) * Math.Sin(ha), Math.Sin(d) * Math.Cos(lat) - Math.Cos(d) * Math.Sin(lat) * Math.Cos(ha))
        Return {Degrees(alt), (Degrees(az) + 360) Mod 360}
    End Function

    Private Shared Function Opposite(direction As String) As String
        Return "wesn".Substring("ewns".IndexOf(direction), 1)
    End Function

    Private Shared Function Radians(value As Double) As Double
        Return value * Math.PI / 180
    End Function

    Private Shared Function Degrees(value As Double) As Double
        Return value * 180 / Math.PI
    End Function

    ''' <summary>"HH:MM:SS.S#"</summary>
    Private Shared Function Hms(hours As Double) As String
        Dim tenths As Long = CLng(Math.Round(hours * 36000)) Mod 864000
        Return String.Format("{0:00}:{1:00}:{2:00}.{3}#", tenths \ 36000, tenths \ 600 Mod 60, tenths \ 10 Mod 60, tenths Mod 10)
    End Function

    ''' <summary>"sDD*MM:SS#" with the sign "-" or plus, and the given number of degree digits.</summary>
    Private Shared Function Dms(degrees As Double, plus As String, digits As Integer) As String
        Dim seconds As Long = CLng(Math.Round(Math.Abs(degrees) * 3600))
        Return If(degrees < 0, "-", plus) & (seconds \ 3600).ToString(New String("0"c, digits)) & String.Format("*{0:00}:{1:00}#", seconds \ 60 Mod 60, seconds Mod 60)
    End Function

    ''' <summary>"[s]DD[*:]MM:SS[.S]" as a number of degrees or hours.</summary>
    Private Shared Function ParseAngle(text As String) As Double
        Dim parts As String() = text.Trim().TrimStart("+"c, "-"c).Replace("*", ":").Split(":"c)
        Dim value As Double = 0
        For i As Integer = 0 To parts.Length - 1
            value += Double.Parse(parts(i), CultureInfo.InvariantCulture) / 60 ^ i
        Next
        Return If(text.Trim().StartsWith("-"), -value, value)
    End Function
End Class
