Imports System
Imports System.Collections
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Windows.Forms
Imports ASCOM
Imports ASCOM.Astrometry
Imports ASCOM.Astrometry.AstroUtils
Imports ASCOM.Utilities
Imports ASCOM.DeviceInterface
Imports System.IO.Ports

Imports System.Net.Sockets
Imports System.Net
Imports System.Threading

''' <summary>
''' Telescope driver exposed over COM. Every mount query is a command written by CommandBlind
''' followed by a separately read reply on one link, serial or TCP, so two exchanges must not
''' interleave.
''' </summary>
<Guid("974206f8-00b8-42f1-ab33-2a9ffc2b7cd4")>
<ClassInterface(ClassInterfaceType.None)>
Public Class Telescope
    Implements ITelescopeV3

    ' The Guid attribute sets the CLSID for ASCOM.AP_Mini_v2.Telescope
    ' The ClassInterface/None attribute prevents an empty interface called
    ' _AP_Mini_v2 from being created and used as the [default] interface

    '
    ' Driver ID and descriptive string that shows in the Chooser
    '
    Friend Shared driverID As String = "ASCOM.AP_Mini_v2.Telescope"
    Friend Shared driverDescription As String = "AP_Mini_v2 Telescope"
    Friend Shared driverName As String = "AP Mini v2"
    Friend Shared driverVer As String = "2.5.0"

    Friend Shared comPortProfileName As String = "COM Port" 'Constants used for Profile persistence
    Friend Shared traceStateProfileName As String = "Trace Level"
    Friend Shared xPortIPaddrProfileName As String = "XPort IP Address"
    Friend Shared xPortIPportProfileName As String = "XPort IP Port"
    Friend Shared cp4NetworkProfileName As String = "CP4 Network Connect"

    Friend Shared comPortDefault As String = "COM1"
    Friend Shared traceStateDefault As String = "False"
    Friend Shared ipAddrDefault As String = "192.168.0.30"
    Friend Shared ipPortDefault As String = "7777"
    Friend Shared cp4NetworkDefault As String = "False"

    ''' <summary>
    ''' In milliseconds. It is used as the receive timeout on both the serial port and the TCP
    ''' client.
    ''' </summary>
    Friend Shared comPortTimeout As Integer = 3000

    ''' <summary>
    ''' These settings are Shared, so every instance and WriteProfile work on one copy.
    ''' Connected reads them at connect time.
    ''' </summary>
    Friend Shared comPort As String
    Friend Shared traceState As Boolean
    Friend Shared APipAddress As String
    Friend Shared APipPort As Int32
    Friend Shared APCP4 As Boolean ' True if a CP4 instead of an Xport or Serial connection

    Private connectedState As Boolean  'Private variable to hold the connected state
    Private utilities As Util  'Private variable to hold an ASCOM Utilities object
    Private astroUtilities As AstroUtils 'Private variable to hold an AstroUtils object to provide the Range method
    Private TL As TraceLogger  'Private variable to hold the trace logger object
    Private SerPort As Serial  'Private variable to hold the serial port 

    Private TargetRA As Double = 0 'Holds a target right ascension for MoveAxis
    Private TargetDEC As Double = 0 'Holds a target declination for MoveAxis
    Private LastTracking As String = "" 'Holds the command to execute the last used tracking rate
    Private CurrentTrackingRate As Integer
    Private TrackingState As Boolean = True 'Holds the last state Tracking was set to
    ''' <summary>
    ''' Equals 1/240 degree, or 15 arcseconds, per second. MoveAxis divides by it to express
    ''' rates as multiples, and it is the starting GuideRate.
    ''' </summary>
    Friend Shared Sid_Deg_Sec As Double = 0.004166666665 ' Sidereal rate in degrees per second
    Private IsSlewing As Boolean = False
    Private IsGoingTo As Boolean = False ' True from the start of a goto until the mount reports its target

    'Used for Ethernet to serial transmission
    Private tcpClient As New TcpClient
    Private networkStream As NetworkStream
    Private IPaddr As System.Net.IPAddress
    Private SocketIsOpen As Boolean = False

    Private APipPurgeTimeout As Integer = 200 ' Set IP port read timeout to 200 milliseconds before use and purges it to remove detritus
    Private MountRec(50) As Byte ' 51 bytes seems to be max AP ever sends, A coordinate response is 32 bytes + 1 for the Y1 ack when using ethernet
    Private NumBytesRead As Integer = 0 ' Number of bytes read 
    Private GuideRate As Double = Sid_Deg_Sec
    Private PulseGuiding As Boolean = False
    Private MountLock As New Object ' Held for each command and its reply, so exchanges from two threads never interleave

    ''' <summary>
    ''' Initialises a new instance of the <see cref="Telescope"/> class.
    ''' Must be public for COM registration.
    ''' </summary>
    Public Sub New()
        ' ReadProfile must run first because TL.Enabled takes the traceState it loads. For the
        ' same reason ReadProfile cannot log.
        ReadProfile() ' Read device configuration from the ASCOM Profile store
        TL = New TraceLogger("", "AP_Mini")
        TL.Enabled = traceState
        TL.LogMessage("Telescope", "Starting initialisation")

        connectedState = False ' Initialise connected to false
        utilities = New Util() 'Initialise util object
        astroUtilities = New AstroUtils 'Initialise new astro utilities object

        TL.LogMessage("Telescope", "Completed initialisation")
    End Sub


    '
    ' PUBLIC COM INTERFACE ITelescopeV3 IMPLEMENTATION
    '

#Region "Common properties and methods"
    ''' <summary>
    ''' Displays the Setup Dialog form.
    ''' If the user clicks the OK button to dismiss the form, then
    ''' the new settings are saved, otherwise the old values are reloaded.
    ''' THIS IS THE ONLY PLACE WHERE SHOWING USER INTERFACE IS ALLOWED!
    ''' </summary>
    Public Sub SetupDialog() Implements ITelescopeV3.SetupDialog
        ' Warn if already connected
        If IsConnected Then MessageBox.Show("Already connected, just press OK")

        ' WriteProfile runs only on OK and saves the shared settings as they stand then. A
        ' changed connection takes effect on the next connect.
        Using F As New SetupDialogForm()
            Dim result As System.Windows.Forms.DialogResult = F.ShowDialog()
            If result = DialogResult.OK Then
                WriteProfile() ' Persist device configuration values to the ASCOM Profile store
            End If
        End Using
    End Sub

    Public ReadOnly Property SupportedActions() As ArrayList Implements ITelescopeV3.SupportedActions
        Get
            TL.LogMessage("SupportedActions Get", "Returning empty arraylist")
            Return New ArrayList()
        End Get
    End Property

    Public Function Action(ByVal ActionName As String, ByVal ActionParameters As String) As String Implements ITelescopeV3.Action
        Throw New ActionNotImplementedException("Action " & ActionName & " is not supported by this driver")
    End Function

    Public Sub CommandBlind(ByVal Command As String, Optional Raw As Boolean = False) Implements ITelescopeV3.CommandBlind
        CheckConnected("CommandBlind")
        CommandString(Command, Raw)
    End Sub

    ''' <summary>
    ''' Sends the command and then always throws MethodNotImplementedException, so the mount
    ''' still receives the command.
    ''' </summary>
    Public Function CommandBool(ByVal Command As String, Optional ByVal Raw As Boolean = False) As Boolean Implements ITelescopeV3.CommandBool
        CheckConnected("CommandBool")
        CommandString(Command, Raw)
        Throw New MethodNotImplementedException("CommandBool")
    End Function

    ''' <summary>
    ''' This only sends; no reply is read here. Callers that expect a reply must follow with
    ''' ReceiveDataTerminated or ReceiveDataCounted on the same link, holding MountLock over
    ''' both. Raw has no effect. The Boolean return is converted to the string "True". ASCII
    ''' gives one byte per character, so Command.Length is also the byte count.
    ''' </summary>
    Public Function CommandString(ByVal Command As String, Optional Raw As Boolean = False) As String Implements ITelescopeV3.CommandString
        CheckConnected("CommandString")
        If Not SocketIsOpen Then
            SerPort.Transmit(Command)
        Else
            ' Send the command over the NetworkStream.
            Dim cmdACPString As Byte() = Encoding.ASCII.GetBytes(Command)
            networkStream.Write(cmdACPString, 0, Command.Length)
        End If
        Return True
    End Function

    Public Property Connected() As Boolean Implements ITelescopeV3.Connected
        Get
            TL.LogMessage("Connected Get", IsConnected.ToString())
            Return IsConnected
        End Get
        Set(value As Boolean)
            TL.LogMessage("Connected Set", value.ToString())
            If value = IsConnected Then
                Exit Property
            End If

            ' connectedState must be True before the ":U#" below, because CommandBlind goes
            ' through CheckConnected. SocketIsOpen must also be True, or CommandString would
            ' write to the serial port. If the network connect fails, the message is shown
            ' here and Connected stays False without throwing.
            Try
                If value Then
                    ' Only the names "XPort" and "CP4 IP" select the TCP link; any other
                    ' comPort value is taken as a serial port name. APCP4 is separate and only
                    ' changes how replies are framed.
                    If (comPort = "XPort") Or (comPort = "CP4 IP") Then
                        If Not SocketIsOpen Then        ' Try to open a network socket
                            Try
                                tcpClient = New TcpClient ' Set up the ACP Server TCP connection.
                                IPaddr = IPAddress.Parse(APipAddress)
                                tcpClient.Connect(IPaddr, APipPort)
                                networkStream = tcpClient.GetStream
                                tcpClient.ReceiveTimeout = APipPurgeTimeout
                                Try
                                    ' With the 200 ms timeout, this Read either returns
                                    ' whatever the link already holds or times out. The empty
                                    ' Catch discards the timeout, so a quiet link still
                                    ' connects.
                                    NumBytesRead = networkStream.Read(MountRec, 0, MountRec.Length) ' Purge
                                Catch
                                End Try
                                tcpClient.ReceiveTimeout = comPortTimeout ' Revert IP port Rec to normal non blocking
                                SocketIsOpen = True
                                connectedState = True
                                TL.LogMessage("Connected Set", "Connecting to " & comPort & " " & APipAddress & ":" & APipPort)
                                CommandBlind(":U#")
                            Catch ex As Exception
                                MsgBox("Connect network error " & APipAddress & " :" & ex.Message)
                            End Try
                        End If
                    Else    ' Try to connect to the nominated COM port
                        SerPort = New Serial
                        SerPort.PortName = comPort
                        SerPort.Handshake = SerialHandshake.None
                        SerPort.ReceiveTimeoutMs = comPortTimeout
                        SerPort.ClearBuffers()
                        SerPort.Connected = True
                        connectedState = True
                        TL.LogMessage("Connected Set", "Connecting to port " & comPort)
                        CommandBlind(":U#")
                    End If
                Else
                    If SocketIsOpen Then    ' The link in use, whatever comPort says by now
                        connectedState = False
                        TL.LogMessage("Connected Set", "Disconnecting from " & comPort & " " & APipAddress & ":" & APipPort)
                        tcpClient.Close()
                        SocketIsOpen = False
                    Else    ' Disconnect from the nominated COM port
                        connectedState = False
                        TL.LogMessage("Connected Set", "Disconnecting from port " & comPort)
                        SerPort.Connected = False
                    End If
                End If
            Catch ex As Exception
                ' If opening the serial port fails, connectedState has not been set yet and
                ' stays False. The port object is disposed, and the next connect builds a new
                ' one.
                If (comPort = "XPort") Or (comPort = "CP4 IP") Then
                    MsgBox("TCP/IP exception:" & ex.Message)
                Else    ' Serial port failure
                    MsgBox("Serial port exception for " & comPort & " :" & ex.Message)
                    SerPort.Dispose()
                End If
            End Try
        End Set
    End Property

    Public ReadOnly Property Description As String Implements ITelescopeV3.Description
        Get
            TL.LogMessage("Description Get", driverDescription)
            Return driverDescription
        End Get
    End Property

    Public ReadOnly Property DriverInfo As String Implements ITelescopeV3.DriverInfo
        Get
            Dim m_version As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
            Dim s_driverInfo As String = "AP Mini driver ASCOM build v " & m_version.Major.ToString() & "." & m_version.Minor.ToString()
            TL.LogMessage("DriverInfo Get", s_driverInfo)
            Return s_driverInfo
        End Get
    End Property

    Public ReadOnly Property DriverVersion() As String Implements ITelescopeV3.DriverVersion
        Get
            TL.LogMessage("DriverVersion Get", driverVer)
            Return driverVer
        End Get
    End Property

    Public ReadOnly Property InterfaceVersion() As Short Implements ITelescopeV3.InterfaceVersion
        Get
            TL.LogMessage("InterfaceVersion Get", "3")
            Return 3
        End Get
    End Property

    Public ReadOnly Property Name As String Implements ITelescopeV3.Name
        Get
            TL.LogMessage("Name Get", driverName)
            Return driverName
        End Get
    End Property

    ''' <summary>
    ''' After this, TL and utilities are Nothing, so no member that logs may be called on this
    ''' instance.
    ''' </summary>
    Public Sub Dispose() Implements ITelescopeV3.Dispose
        Connected = False ' Releases the port or socket if still connected
        ' Clean up the trace logger and util objects
        TL.Enabled = False
        TL.Dispose()
        TL = Nothing
        utilities.Dispose()
        utilities = Nothing
        astroUtilities.Dispose()
        astroUtilities = Nothing
    End Sub
#End Region

#Region "ITelescope Implementation"
    Public Sub AbortSlew() Implements ITelescopeV3.AbortSlew
        ' No reply is read. IsSlewing and IsGoingTo are cleared once the command has been sent.
        CommandBlind(":Q#")
        IsSlewing = False
        IsGoingTo = False
    End Sub

    Public ReadOnly Property AlignmentMode As AlignmentModes Implements ITelescopeV3.AlignmentMode
        Get
            TL.LogMessage("AlignmentMode Get", "Not implemented")
            Throw New PropertyNotImplementedException("AlignmentMode", False)
        End Get
    End Property

    ''' <summary>
    ''' The reply is read by position: sign first, two degree digits, minutes at 5-6 and seconds
    ''' at 8-9; the low-precision "sDD*MM#" has none. Example: "+45*30:15#" gives 45.50417. The
    ''' sign is applied after summing, so minutes and seconds share it.
    ''' </summary>
    Public ReadOnly Property Altitude As Double Implements ITelescopeV3.Altitude
        Get
            Dim ReturnStr As String = ""
            Dim sAlt As String
            Dim Alt As Double
            Try
                SyncLock MountLock
                    CommandBlind(":GA#")
                    ReceiveDataTerminated(ReturnStr, "#")
                End SyncLock
                Dim sSign As String = Mid(ReturnStr, 1, 1)
                Dim iDeg As Integer = CInt(Mid(ReturnStr, 2, 2))
                Dim iMin As Integer = CInt(Mid(ReturnStr, 5, 2))
                Dim iSec As Single = If(ReturnStr.Length < 10, 0, CSng(Mid(ReturnStr, 8, 2)))
                Alt = iDeg + iMin / 60 + iSec / 3600
                If sSign = "-" Then Alt *= -1 ' Then return a minus value
                sAlt = Format(Alt, "0.0")
                TL.LogMessage("Altitude", "Get - " & utilities.HoursToHMS(Alt) & " " & sAlt & "  " & ReturnStr)
                Return Alt
            Catch ex As Exception
                Throw New DriverException("Altitude Exception: " & ex.Message, 0)
            End Try
        End Get
    End Property

    Public ReadOnly Property ApertureArea As Double Implements ITelescopeV3.ApertureArea
        Get
            TL.LogMessage("ApertureArea Get", "Not implemented")
            Throw New PropertyNotImplementedException("ApertureArea", False)
        End Get
    End Property

    Public ReadOnly Property ApertureDiameter As Double Implements ITelescopeV3.ApertureDiameter
        Get
            TL.LogMessage("ApertureDiameter Get", "Not implemented")
            Throw New PropertyNotImplementedException("ApertureDiameter", False)
        End Get
    End Property

    Public ReadOnly Property AtHome As Boolean Implements ITelescopeV3.AtHome
        Get
            TL.LogMessage("AtHome", "Get - " & False.ToString)
            Return False
        End Get
    End Property

    Public ReadOnly Property AtPark As Boolean Implements ITelescopeV3.AtPark
        Get
            TL.LogMessage("AtPark", "Get - " & False.ToString)
            Return False
        End Get
    End Property

    Public Function AxisRates(ByVal Axis As TelescopeAxes) As IAxisRates Implements ITelescopeV3.AxisRates
        TL.LogMessage("AxisRates", "Get - " & Axis.ToString())
        Return New AxisRates(Axis)
    End Function

    ''' <summary>
    ''' Degrees are whatever lies between the optional '+' and the '*', so one to three digits
    ''' work. With no '+', InStr gives 0 and degrees start at the first character. Seconds start
    ''' four characters after the '*'. Example: "123*45:30#" gives 123.75833.
    ''' </summary>
    Public ReadOnly Property Azimuth As Double Implements ITelescopeV3.Azimuth
        ' :GZ#    Get telescope azimuth
        '                Returns: DDD*MM# or DDD*MM'SS#
        '        The current telescope azimuth depending on the selected precision.
        Get
            Dim ReturnStr As String = ""
            Dim sAz As String
            Dim Az As Double
            Try
                SyncLock MountLock
                    CommandBlind(":GZ#")
                    ReceiveDataTerminated(ReturnStr, "#")
                End SyncLock
                Dim Sec As Single = 0
                Dim iPos1 As Integer = InStr(ReturnStr, "+")
                Dim iPos2 As Integer = InStr(ReturnStr, "*")
                Dim iPos5 As Integer = iPos2 + 3  ' Extract multiples of 3 or 10s for positive of 0 for negative
                Dim Deg As Integer = CInt(Mid(ReturnStr, iPos1 + 1, iPos2 - iPos1 - 1))
                Dim iMin As Integer = CInt(Mid(ReturnStr, iPos2 + 1, 2))
                If ReturnStr.Length > iPos5 + 2 Then Sec = CSng(Mid(ReturnStr, iPos5 + 1, 2))
                Az = Deg + iMin / 60 + Sec / 3600
                sAz = Format(Az, "0.0")
                TL.LogMessage("Azimuth", "Get - " & utilities.HoursToHMS(Az) & " " & sAz & "  " & ReturnStr)
                Return Az
            Catch ex As Exception
                Throw New DriverException("Azimuth Exception: " & ex.Message, 0)
            End Try
        End Get
    End Property

    Public ReadOnly Property CanFindHome As Boolean Implements ITelescopeV3.CanFindHome
        Get
            TL.LogMessage("CanFindHome", "Get - " & False.ToString)
            Return False
        End Get
    End Property

    Public Function CanMoveAxis(ByVal Axis As TelescopeAxes) As Boolean Implements ITelescopeV3.CanMoveAxis
        TL.LogMessage("CanMoveAxis", "Get - " & Axis.ToString())
        Select Case Axis
            Case TelescopeAxes.axisPrimary : Return True
            Case TelescopeAxes.axisSecondary : Return True
            Case TelescopeAxes.axisTertiary : Return False
            Case Else : Throw New InvalidValueException("CanMoveAxis", Axis.ToString, "0 to 2")
        End Select
    End Function

    Public ReadOnly Property CanPark As Boolean Implements ITelescopeV3.CanPark
        Get
            TL.LogMessage("CanPark", "Get - " & False.ToString)
            Return False
        End Get
    End Property

    Public ReadOnly Property CanPulseGuide As Boolean Implements ITelescopeV3.CanPulseGuide
        Get
            TL.LogMessage("CanPulseGuide", "Get - " & True.ToString)
            Return True
        End Get
    End Property

    Public ReadOnly Property CanSetDeclinationRate As Boolean Implements ITelescopeV3.CanSetDeclinationRate
        Get
            TL.LogMessage("CanSetDeclinationRate", "Get - " & False.ToString)
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSetGuideRates As Boolean Implements ITelescopeV3.CanSetGuideRates
        Get
            TL.LogMessage("CanSetGuideRates", "Get - " & True.ToString)
            Return True
        End Get
    End Property

    Public ReadOnly Property CanSetPark As Boolean Implements ITelescopeV3.CanSetPark
        Get
            TL.LogMessage("CanSetPark", "Get - " & False.ToString)
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSetPierSide As Boolean Implements ITelescopeV3.CanSetPierSide
        Get
            TL.LogMessage("CanSetPierSide", "Get - " & False.ToString)
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSetRightAscensionRate As Boolean Implements ITelescopeV3.CanSetRightAscensionRate
        Get
            TL.LogMessage("CanSetRightAscensionRate", "Get - " & False.ToString)
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSetTracking As Boolean Implements ITelescopeV3.CanSetTracking
        Get
            TL.LogMessage("CanSetTracking", "Get - " & True.ToString)
            Return True
        End Get
    End Property

    Public ReadOnly Property CanSlew As Boolean Implements ITelescopeV3.CanSlew
        Get
            TL.LogMessage("CanSlew", "Get - " & True.ToString)
            Return True
        End Get
    End Property

    Public ReadOnly Property CanSlewAltAz As Boolean Implements ITelescopeV3.CanSlewAltAz
        Get
            TL.LogMessage("CanSlewAltAz", "Get - " & False.ToString)
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSlewAltAzAsync As Boolean Implements ITelescopeV3.CanSlewAltAzAsync
        Get
            TL.LogMessage("CanSlewAltAzAsync", "Get - " & True.ToString)
            Return True
        End Get
    End Property

    Public ReadOnly Property CanSlewAsync As Boolean Implements ITelescopeV3.CanSlewAsync
        Get
            TL.LogMessage("CanSlewAsync", "Get - " & True.ToString)
            Return True
        End Get
    End Property

    Public ReadOnly Property CanSync As Boolean Implements ITelescopeV3.CanSync
        Get
            TL.LogMessage("CanSync", "Get - " & True.ToString)
            Return True
        End Get
    End Property

    Public ReadOnly Property CanSyncAltAz As Boolean Implements ITelescopeV3.CanSyncAltAz
        Get
            TL.LogMessage("CanSyncAltAz", "Get - " & False.ToString)
            Return False
        End Get
    End Property

    Public ReadOnly Property CanUnpark As Boolean Implements ITelescopeV3.CanUnpark
        Get
            TL.LogMessage("CanUnpark", "Get - " & False.ToString)
            Return False
        End Get
    End Property

    Public ReadOnly Property Declination As Double Implements ITelescopeV3.Declination
        Get
            Dim ReturnStr As String = ""
            Try
                SyncLock MountLock
                    CommandBlind(":GD#")
                    ReceiveDataTerminated(ReturnStr, "#")
                End SyncLock
                Dim sSign As String = Mid(ReturnStr, 1, 1)
                Dim iDeg As Integer = CInt(Mid(ReturnStr, 2, 2))
                Dim iMin As Integer = CInt(Mid(ReturnStr, 5, 2))
                Dim Sec As Single
                ' Example: "-12*34:56#" gives -12.58222; the low-precision "-12*34#" has no seconds.
                If ReturnStr.Length < 10 Then
                    Sec = 0
                Else
                    Sec = CSng(Mid(ReturnStr, 8, 2))
                End If
                Dim Dec As Double = iDeg + iMin / 60 + Sec / 3600
                If sSign = "-" Then Dec *= -1 ' Then return a minus value
                TL.LogMessage("Declination", "Get - " & utilities.HoursToHMS(Dec) & "  " & ReturnStr)
                Return Dec
            Catch ex As Exception
                Throw New DriverException("Declination Exception: " & ex.Message, 0)
            End Try
        End Get
    End Property

    Public Property DeclinationRate As Double Implements ITelescopeV3.DeclinationRate
        Get
            Dim dDeclinationRate As Double = 0.0
            TL.LogMessage("DeclinationRate", "Get - " & dDeclinationRate.ToString())
            Return dDeclinationRate
        End Get
        Set(value As Double)
            TL.LogMessage("DeclinationRate Set", "Not implemented")
            Throw New PropertyNotImplementedException("DeclinationRate", True)
        End Set
    End Property

    ''' <summary>
    ''' The hour angle is sidereal time minus RightAscension, scaled into [-12, 12). The
    ''' conversion to radians keeps the sign, and only the sign is used: zero or positive gives
    ''' 0 (pierEast), negative gives 1 (pierWest). Example: sidereal time 2 h and RA 23 h give
    ''' -21, scaled to 3, so East. Reading SiderealTime queries the mount, so this needs a
    ''' connection.
    ''' </summary>
    Public Function DestinationSideOfPier(ByVal RightAscension As Double, ByVal Declination As Double) As PierSide Implements ITelescopeV3.DestinationSideOfPier
        Dim sop As Integer
        Dim sHem As String
        Dim hrang As Double = HAScale(SiderealTime - RightAscension) * 15 * Math.PI / 180.0
        If hrang >= 0 Then
            sop = 0
            sHem = "East"
        Else
            sop = 1
            sHem = "West"
        End If
        TL.LogMessage("DestinationSideOfPier Get", sop & " " & sHem)
        Return CType(sop, PierSide)
    End Function

    ''' <summary>
    ''' Example: -21 becomes 3, and 12 becomes -12.
    ''' </summary>
    Function HAScale(ByVal HA As Double) As Double
        ' Scale hour angle [ -12 to 12]
        Do While HA < -12
            HA += 24
        Loop
        Do While HA >= 12
            HA -= 24
        Loop
        HAScale = HA
    End Function

    Public Property DoesRefraction As Boolean Implements ITelescopeV3.DoesRefraction
        Get
            TL.LogMessage("DoesRefraction Get", "Not implemented")
            Throw New PropertyNotImplementedException("DoesRefraction", False)
        End Get
        Set(value As Boolean)
            TL.LogMessage("DoesRefraction Set", "Not implemented")
            Throw New PropertyNotImplementedException("DoesRefraction", True)
        End Set
    End Property

    Public ReadOnly Property EquatorialSystem As EquatorialCoordinateType Implements ITelescopeV3.EquatorialSystem
        Get
            Dim eqSystem As EquatorialCoordinateType = EquatorialCoordinateType.equTopocentric
            TL.LogMessage("DeclinationRate", "Get - " & eqSystem.ToString())
            Return eqSystem
        End Get
    End Property

    Public Sub FindHome() Implements ITelescopeV3.FindHome
        TL.LogMessage("FindHome", "Not implemented")
        Throw New MethodNotImplementedException("FindHome")
    End Sub

    Public ReadOnly Property FocalLength As Double Implements ITelescopeV3.FocalLength
        Get
            TL.LogMessage("FocalLength Get", "Not implemented")
            Throw New PropertyNotImplementedException("FocalLength", False)
        End Get
    End Property


    ''' <summary>
    ''' Both guide-rate properties share one GuideRate, so setting either changes both. MoveAxis
    ''' also overwrites it when it picks a ":RG" preset.
    ''' </summary>
    Public Property GuideRateDeclination As Double Implements ITelescopeV3.GuideRateDeclination
        Get
            TL.LogMessage("GuideRateDeclination Get", GuideRate)
            Return GuideRate
        End Get

        Set(value As Double)
            TL.LogMessage("GuideRateDeclination Set", value)
            GuideRate = value
        End Set
    End Property

    Public Property GuideRateRightAscension As Double Implements ITelescopeV3.GuideRateRightAscension
        Get
            TL.LogMessage("GuideRateRightAscension Get", GuideRate)
            Return GuideRate
        End Get

        Set(value As Double)
            TL.LogMessage("GuideRateRightAscension Set", value)
            GuideRate = value
        End Set
    End Property


    Public ReadOnly Property IsPulseGuiding() As Boolean Implements ITelescopeV3.IsPulseGuiding
        Get
            TL.LogMessage("IsPulseGuiding Get", PulseGuiding)
            Return PulseGuiding
        End Get
    End Property


    ''' <summary>
    ''' Rate is in degrees per second and is turned into a multiple of Sid_Deg_Sec. Multiples of
    ''' 0.25, 0.5 and 1 use the ":RG" presets and also become GuideRate. Multiples of 12, 64 and
    ''' 600 use the ":RC" presets. Any other multiple from 1 to 255 is rounded to three digits
    ''' for ":Rc". Example: Rate 0.0833333 gives 20.00, so ":Rc020#" is sent. A multiple outside
    ''' all of these sends no rate command, and the axis moves at the mount's current rate. The
    ''' rate is sent before the move so the move starts at it. Positive Rate moves east or
    ''' north; negative moves west or south.
    ''' </summary>
    Public Sub MoveAxis(ByVal Axis As TelescopeAxes, ByVal Rate As Double) Implements ITelescopeV3.MoveAxis
        ' slew at Rate of axis with 200 speeds to go)
        Dim MovingRate As Double
        Dim sMovingRate, Command As String

        Try
            TL.LogMessage("MoveAxis", "Axis=" & Axis & " Rate=" & Rate)
            If Rate <> 0 Then       ' Start the move
                MovingRate = System.Math.Abs(Rate) / Sid_Deg_Sec
                sMovingRate = Format(MovingRate, "000.00")

                ' The match is on text rounded to two decimals, so 0.499 times the rate
                ' formats as "000.50" and still picks ":RG1#".
                Select Case sMovingRate   ' Ensure closest rate is used 0.5x has no effect
                    Case "000.25" : CommandBlind(":RG0#") : GuideRate = MovingRate * Sid_Deg_Sec
                    Case "000.50" : CommandBlind(":RG1#") : GuideRate = MovingRate * Sid_Deg_Sec
                    Case "001.00" : CommandBlind(":RG2#") : GuideRate = MovingRate * Sid_Deg_Sec
                    Case "012.00" : CommandBlind(":RC0#")
                    Case "064.00" : CommandBlind(":RC1#")
                    Case "600.00" : CommandBlind(":RC2#")
                    Case Else
                        If MovingRate >= 1 And MovingRate <= 255 Then ' Requires 3 integers
                            Command = ":Rc" + Format(MovingRate, "000") + "#"
                            CommandBlind(Command)
                        End If
                End Select
                Select Case Axis          ' Now do the slew
                    Case TelescopeAxes.axisPrimary : If Rate > 0 Then CommandBlind(":Me#") : IsSlewing = True Else CommandBlind(":Mw#") : IsSlewing = True
                    Case TelescopeAxes.axisSecondary : If Rate > 0 Then CommandBlind(":Mn#") : IsSlewing = True Else CommandBlind(":Ms#") : IsSlewing = True
                    Case Else
                        TL.LogMessage("MoveAxis", "Not implemented")
                        Throw New MethodNotImplementedException("MoveAxis")
                End Select
            Else            ' Stop the move
                ' A stop sends both quit commands for the axis, so it halts whichever
                ' direction was moving.
                Select Case Axis
                    Case TelescopeAxes.axisPrimary : CommandBlind(":Qe#") : CommandBlind(":Qw#") : IsSlewing = False
                    Case TelescopeAxes.axisSecondary : CommandBlind(":Qn#") : CommandBlind(":Qs#") : IsSlewing = False
                    Case Else
                        TL.LogMessage("MoveAxis", "Not implemented")
                        Throw New MethodNotImplementedException("MoveAxis")
                End Select
            End If
        Catch ex As Exception
            ' Every failure, including a request for the third axis, reaches the caller as a
            ' DriverException.
            Throw New DriverException("MoveAxis Exception: " & ex.Message, 0)
        End Try
    End Sub

    Public Sub Park() Implements ITelescopeV3.Park
        TL.LogMessage("Park", "Not implemented")
        Throw New MethodNotImplementedException("Park")
    End Sub

    ''' <summary>
    ''' Blocks for Duration milliseconds between starting and stopping the axis, so
    ''' IsPulseGuiding reads True only from another thread during the call. The pulse speed
    ''' comes from MoveAxis's rate table. Example: the default GuideRate of one Sid_Deg_Sec
    ''' formats as "001.00" and selects ":RG2#". A Direction outside the four cases does
    ''' nothing.
    ''' </summary>
    Public Sub PulseGuide(ByVal Direction As GuideDirections, ByVal Duration As Integer) Implements ITelescopeV3.PulseGuide

        TL.LogMessage("PulseGuide", "Direction=" & Direction & " Duration=" & Duration)

        Try
            Select Case Direction
                Case GuideDirections.guideEast : PulseGuiding = True : MoveAxis(TelescopeAxes.axisPrimary, GuideRate) : utilities.WaitForMilliseconds(Duration) : MoveAxis(TelescopeAxes.axisPrimary, 0) : PulseGuiding = False
                Case GuideDirections.guideWest : PulseGuiding = True : MoveAxis(TelescopeAxes.axisPrimary, GuideRate * -1) : utilities.WaitForMilliseconds(Duration) : MoveAxis(TelescopeAxes.axisPrimary, 0) : PulseGuiding = False
                Case GuideDirections.guideNorth : PulseGuiding = True : MoveAxis(TelescopeAxes.axisSecondary, GuideRate) : utilities.WaitForMilliseconds(Duration) : MoveAxis(TelescopeAxes.axisSecondary, 0) : PulseGuiding = False
                Case GuideDirections.guideSouth : PulseGuiding = True : MoveAxis(TelescopeAxes.axisSecondary, GuideRate * -1) : utilities.WaitForMilliseconds(Duration) : MoveAxis(TelescopeAxes.axisSecondary, 0) : PulseGuiding = False
            End Select
        Catch ex As Exception
            PulseGuiding = False
            Throw New DriverException("PulseGuide Exception: " & ex.Message, 0)
        End Try
    End Sub

    Public ReadOnly Property RightAscension As Double Implements ITelescopeV3.RightAscension
        Get
            Dim ReturnStr As String = ""
            Try
                SyncLock MountLock
                    CommandBlind(":GR#")
                    ReceiveDataTerminated(ReturnStr, "#")
                End SyncLock
                Dim iHH As Integer = CType(Mid(ReturnStr, 1, 2), Integer)
                Dim iMM As Integer = CType(Mid(ReturnStr, 4, 2), Integer)
                Dim iSS As Single
                ' A reply longer than 10 characters carries tenths of seconds, as HH:MM:SS.S#,
                ' so four characters are taken for seconds. Example: "12:30:45.6#" gives
                ' 12.51267 hours.
                If ReturnStr.Length > 10 Then
                    iSS = CSng(Mid(ReturnStr, 7, 4))
                Else
                    iSS = CSng(Mid(ReturnStr, 7, 2))
                End If
                Dim RA As Double = iHH + iMM / 60 + iSS / 3600
                TL.LogMessage("RightAscension", "Get - " & utilities.HoursToHMS(RA) & "  " & ReturnStr)
                Return RA
            Catch ex As Exception
                Throw New DriverException("RightAscension Exception: " & ex.Message, 0)
            End Try
        End Get
    End Property

    Public Property RightAscensionRate As Double Implements ITelescopeV3.RightAscensionRate
        Get
            Dim dRightAscensionRate As Double = 0.0
            TL.LogMessage("RightAscensionRate", "Get - " & dRightAscensionRate.ToString())
            Return dRightAscensionRate
        End Get
        Set(value As Double)
            TL.LogMessage("RightAscensionRate Set", "Not implemented")
            Throw New PropertyNotImplementedException("RightAscensionRate", True)
        End Set
    End Property

    Public Sub SetPark() Implements ITelescopeV3.SetPark
        TL.LogMessage("SetPark", "Not implemented")
        Throw New MethodNotImplementedException("SetPark")
    End Sub

    Public Property SideOfPier As PierSide Implements ITelescopeV3.SideOfPier
        Get
            Dim ReturnStr As String = ""
            Dim spr As Integer = -1
            Try
                SyncLock MountLock
                    CommandBlind(":pS#") ' AP GM duino reports scope side of pier
                    ReceiveDataTerminated(ReturnStr, "#")
                End SyncLock
                ' The comparison includes the '#', since the terminated read keeps it. Any
                ' other reply returns -1, which is pierUnknown.
                If ReturnStr = "East#" Then spr = 0
                If ReturnStr = "West#" Then spr = 1
                TL.LogMessage("SideOfPier Get", spr & " " & ReturnStr)
                Return spr
            Catch ex As Exception
                Throw New DriverException("SideOfPier Exception: " & ex.Message, 0)
            End Try
        End Get
        Set(value As PierSide)
            TL.LogMessage("SideOfPier Set", "Not implemented")
            Throw New PropertyNotImplementedException("SideOfPier", True)
        End Set
    End Property

    Public ReadOnly Property SiderealTime As Double Implements ITelescopeV3.SiderealTime
        Get
            ' :GS# Get Sidereal Time ; Returns: HH:MM:SS# The Sidereal Time as HH:MM:SS
            Dim ReturnStr As String = ""
            Dim sST As String
            Try
                SyncLock MountLock
                    CommandBlind(":GS#")
                    ReceiveDataTerminated(ReturnStr, "#")
                End SyncLock
                Dim iHH As Integer = CInt(Mid(ReturnStr, 1, 2))
                Dim iMM As Integer = CInt(Mid(ReturnStr, 4, 2))
                Dim iSS As Single
                ' The same layout rule as RightAscension applies here.
                If ReturnStr.Length > 10 Then
                    iSS = CSng(Mid(ReturnStr, 7, 4))
                Else
                    iSS = CSng(Mid(ReturnStr, 7, 2))
                End If
                Dim ST As Double = iHH + iMM / 60 + iSS / 3600
                sST = Format(ST, "0.0")
                TL.LogMessage("SiderealTime", "Get - " & utilities.HoursToHMS(ST) & " " & sST & "  " & ReturnStr)
                Return ST
            Catch ex As Exception
                Throw New DriverException("SiderealTime Exception: " & ex.Message, 0)
            End Try

        End Get
    End Property

    Public Property SiteElevation As Double Implements ITelescopeV3.SiteElevation
        Get
            TL.LogMessage("SiteElevation Get", "Not implemented")
            Throw New PropertyNotImplementedException("SiteElevation", False)
        End Get
        Set(value As Double)
            TL.LogMessage("SiteElevation Set", "Not implemented")
            Throw New PropertyNotImplementedException("SiteElevation", True)
        End Set
    End Property

    Public Property SiteLatitude As Double Implements ITelescopeV3.SiteLatitude
        Get
            Dim ReturnStr As String = ""
            Dim iDeg As Integer
            Dim iMin As Integer
            Dim Sec As Single
            Dim SiteLat As Double
            Dim sSign As String
            Try
                SyncLock MountLock
                    CommandBlind(":Gt#")
                    ReceiveDataTerminated(ReturnStr, "#")
                End SyncLock
                ' Fixed positions as in Altitude. Example: "-33*52:10#" gives -33.86944.
                sSign = Mid(ReturnStr, 1, 1)
                iDeg = CInt(Mid(ReturnStr, 2, 2))
                iMin = CInt(Mid(ReturnStr, 5, 2))
                If ReturnStr.Length >= 10 Then Sec = CSng(Mid(ReturnStr, 8, 2))
                SiteLat = iDeg + iMin / 60 + Sec / 3600
                If sSign = "-" Then SiteLat *= -1 ' Then return a minus value
                TL.LogMessage("SiteLatitude", "Get - " & utilities.HoursToHMS(SiteLat) & "  " & ReturnStr)
                Return SiteLat
            Catch ex As Exception
                Throw New DriverException("SiteLatitude Exception: " & ex.Message, 0)
            End Try
        End Get
        Set(value As Double)
            TL.LogMessage("SiteLatitude Set", "Not implemented")
            Throw New PropertyNotImplementedException("SiteLatitude", True)
        End Set
    End Property

    Public Property SiteLongitude As Double Implements ITelescopeV3.SiteLongitude
        Get
            Dim ReturnStr As String = ""
            Try
                SyncLock MountLock
                    CommandBlind(":Gg#")
                    ReceiveDataTerminated(ReturnStr, "#")
                End SyncLock
                Dim iDeg As Integer
                Dim iMin As Integer
                Dim Sec As Single = 0
                ' Length 10 means two degree digits and 11 means three. Any other length
                ' leaves the parts at 0 and returns 0. The sign character is skipped, so the
                ' result is never negative. Example: "+122*15:30#" gives 122.25833.
                If ReturnStr.Length = 10 Then
                    iDeg = CInt(Mid(ReturnStr, 2, 2))
                    iMin = CInt(Mid(ReturnStr, 5, 2))
                    Sec = CSng(Mid(ReturnStr, 8, 2))
                End If
                If ReturnStr.Length = 11 Then
                    iDeg = CInt(Mid(ReturnStr, 2, 3))
                    iMin = CInt(Mid(ReturnStr, 6, 2))
                    Sec = CSng(Mid(ReturnStr, 9, 2))
                End If
                Dim SiteLong As Double
                SiteLong = iDeg + iMin / 60 + Sec / 3600
                TL.LogMessage("Longitude", "Get - " & utilities.HoursToHMS(SiteLong) & "  " & ReturnStr)
                Return SiteLong
            Catch ex As Exception
                Throw New DriverException("SiteLongitude Exception: " & ex.Message, 0)
            End Try

        End Get
        Set(value As Double)
            TL.LogMessage("SiteLongitude Set", "Not implemented")
            Throw New PropertyNotImplementedException("SiteLongitude", True)
        End Set
    End Property

    Public Property SlewSettleTime As Short Implements ITelescopeV3.SlewSettleTime
        Get
            TL.LogMessage("SlewSettleTime Get", "Not implemented")
            Throw New PropertyNotImplementedException("SlewSettleTime", False)
        End Get
        Set(value As Short)
            TL.LogMessage("SlewSettleTime Set", "Not implemented")
            Throw New PropertyNotImplementedException("SlewSettleTime", True)
        End Set
    End Property

    Public Sub SlewToAltAz(ByVal Azimuth As Double, ByVal Altitude As Double) Implements ITelescopeV3.SlewToAltAz
        TL.LogMessage("SlewToAltAz", "Not implemented")
        Throw New MethodNotImplementedException("SlewToAltAz")
    End Sub

    ''' <summary>
    ''' Azimuth goes as DD:MM:SS through ":Sz", and altitude as sDD*MM:SS through ":Sa" with an
    ''' explicit "+" when not negative. Target replies other than "1" are only logged; a
    ''' slew-start reply other than "0" opens a message box. ReturnStr is reused for each reply.
    ''' </summary>
    Public Sub SlewToAltAzAsync(ByVal Azimuth As Double, ByVal Altitude As Double) Implements ITelescopeV3.SlewToAltAzAsync
        Dim ReturnStr As String = ""
        Try
            Dim utl As New Util
            Dim sAzimuth As String = utl.DegreesToDMS(Azimuth, ":", ":", "", 0)
            Dim AzCommand As String = ":Sz " & sAzimuth & "#"
            SyncLock MountLock
                CommandBlind(AzCommand)
                ReceiveDataCounted(ReturnStr, 1)
            End SyncLock
            TL.LogMessage("TargetAzimuth ", AzCommand & " " & ReturnStr)
            If ReturnStr <> "1" Then TL.LogMessage("SetAZ ", "response = '" & ReturnStr & "' should be '1'")
        Catch ex As Exception
            Throw New DriverException("TargetAzimuth Exception: " & ex.Message, 0)
        End Try

        ' Now do the altitude
        Try
            Dim utl As New Util
            Dim sAltitude As String = utl.DegreesToDMS(Altitude, "*", ":", "", 0)
            Dim sSignAlt As String = "+"
            If Altitude < 0 Then
                sSignAlt = ""
            End If
            Dim AltCommand As String = ":Sa " & sSignAlt & sAltitude & "#"
            SyncLock MountLock
                CommandBlind(AltCommand)
                ReceiveDataCounted(ReturnStr, 1)
            End SyncLock
            TL.LogMessage("TargetAltitude ", AltCommand & " " & ReturnStr)
            If ReturnStr <> "1" Then TL.LogMessage("SetALT ", "response = '" & ReturnStr & "' should be '1'")
        Catch ex As Exception
            Throw New DriverException("TargetDeclination Exception: " & ex.Message, 0)
        End Try

        ' Now start the slew
        Try
            SyncLock MountLock
                CommandBlind(":MS#")
                ReceiveDataCounted(ReturnStr, 1)
            End SyncLock
            TL.LogMessage("SlewToAltAzAsync", ReturnStr)
            If ReturnStr <> "0" Then MsgBox("SlewToAltAzAsync response = '" & ReturnStr & "' should be '0'")
        Catch ex As Exception
            Throw New DriverException("SlewToAltAzAsync Exception: " & ex.Message, 0)
        End Try

    End Sub

    ''' <summary>
    ''' Dec is set before RA, then the slew starts. This returns once the goto has ended: the
    ''' mount has reached the target, or the slew was refused or aborted.
    ''' </summary>
    Public Sub SlewToCoordinates(ByVal RightAscension As Double, ByVal Declination As Double) Implements ITelescopeV3.SlewToCoordinates
        SetDEC(Declination)
        SetRA(RightAscension)
        SlewToTargetAsync()
        Do While Slewing And IsGoingTo ' Slewing updates IsGoingTo; an axis moved by MoveAxis does not hold this
            utilities.WaitForMilliseconds(100)
        Loop
    End Sub

    Public Sub SlewToCoordinatesAsync(ByVal RightAscension As Double, ByVal Declination As Double) Implements ITelescopeV3.SlewToCoordinatesAsync
        SetDEC(Declination)
        SetRA(RightAscension)
        SlewToTargetAsync()
    End Sub

    Public Sub SlewToTarget() Implements ITelescopeV3.SlewToTarget
        TL.LogMessage("SlewToTarget", "Not implemented")
        Throw New MethodNotImplementedException("SlewToTarget")
    End Sub


    Public Sub SlewToTargetAsync() Implements ITelescopeV3.SlewToTargetAsync
        Dim ReturnStr As String = ""
        Try
            SyncLock MountLock
                CommandBlind(":MS#")
                ReceiveDataCounted(ReturnStr, 1)
            End SyncLock
            TL.LogMessage("SlewToTargetAsync", ":MS# " & ReturnStr)
            ' A reply other than "0" opens a message box but does not throw; "0" starts the goto
            ' that Slewing follows.
            If ReturnStr <> "0" Then MsgBox("SlewToTargetAsync response = '" & ReturnStr & "' should be '0'") Else IsGoingTo = True
        Catch ex As Exception
            Throw New DriverException("SlewToTargetAsync Exception: " & ex.Message, 0)
        End Try
    End Sub

    ''' <summary>
    ''' True while MoveAxis moves an axis, and from a goto that SlewToTargetAsync started until
    ''' RightAscension and Declination read the target to within one arcminute. The alt/az slew
    ''' is not followed. AbortSlew clears both.
    ''' </summary>
    Public ReadOnly Property Slewing() As Boolean Implements ITelescopeV3.Slewing
        Get
            If IsGoingTo Then IsGoingTo = Math.Abs(((RightAscension - TargetRA) Mod 24 + 36) Mod 24 - 12) * 15 > 1 / 60 Or Math.Abs(Declination - TargetDEC) > 1 / 60
            Return IsSlewing Or IsGoingTo
        End Get
    End Property

    Public Sub SyncToAltAz(ByVal Azimuth As Double, ByVal Altitude As Double) Implements ITelescopeV3.SyncToAltAz
        TL.LogMessage("SyncToAltAz", "Not implemented")
        Throw New MethodNotImplementedException("SyncToAltAz")
    End Sub

    ''' <summary>
    ''' RA is set before Dec here, the reverse of SlewToCoordinates. The ":CMR#" reply is read
    ''' by count as 33 characters.
    ''' </summary>
    Public Sub SyncToCoordinates(ByVal RightAscension As Double, ByVal Declination As Double) Implements ITelescopeV3.SyncToCoordinates
        Try
            ' First send the RA and Dec
            SetRA(RightAscension)
            SetDEC(Declination)
            ' Now sync
            Dim Command As String = ":CMR#"
            Dim ReturnStr As String = ""
            SyncLock MountLock
                CommandBlind(Command)
                ReceiveDataCounted(ReturnStr, 33)
            End SyncLock
            TL.LogMessage("SyncToCoordinates", ":CMR# " & ReturnStr)
            If ReturnStr.Length <> 33 Then MsgBox("SyncToCoordinates response = '" & ReturnStr & "' should be 'Coordinates     matched.        #'")
        Catch ex As Exception
            Throw New DriverException("SyncToCoordinates Exception: " & ex.Message, 0)
        End Try
    End Sub


    Public Sub SyncToTarget() Implements ITelescopeV3.SyncToTarget
        Dim ReturnStr As String = ""
        Try
            ' The same ":CMR#" reply is read up to its '#' here instead of by count.
            SyncLock MountLock
                CommandBlind(":CMR#")
                ReceiveDataTerminated(ReturnStr, "#")
            End SyncLock
            TL.LogMessage("SyncToTarget", ReturnStr)
        Catch ex As Exception
            Throw New DriverException("SyncToTarget Exception: " & ex.Message, 0)
        End Try
    End Sub

    Public Property TargetDeclination As Double Implements ITelescopeV3.TargetDeclination
        Get
            Return TargetDEC
        End Get
        Set(value As Double)
            SetDEC(value)
        End Set
    End Property
    ' :Sd sDD*MM# or whatever AP mini expects
    '            Set target declination
    '                Returns: 0 if valid
    '                    1 object below horizon
    '        The target 0declination should be set with a string of the form
    '        sDD*MM# or sDD*MM'SS# with sDD being a signed two digit angle
    '        in the range -90 to +90.   
    Private Sub SetDEC(ByVal Value As Double)
        ' Degrees are sent as sDD*MM:SS with no decimals. Non-negative values get an explicit
        ' "+", and negative ones keep the minus from DegreesToDMS. Example: 12.5 becomes
        ' "+12*30:00". A reply other than "1" is only logged. TargetDEC changes only after the
        ' exchange succeeds, so on an exception the old target remains.
        Try
            Dim utl As New Util
            Dim sDEC As String = utl.DegreesToDMS(Value, "*", ":", "", 0)
            Dim sSignDec As String = "+"
            If Value < 0 Then
                sSignDec = ""
            End If
            Dim Command As String = ":Sd " & sSignDec & sDEC & "#"
            Dim ReturnStr As String = ""
            SyncLock MountLock
                CommandBlind(Command)
                ReceiveDataCounted(ReturnStr, 1)
            End SyncLock
            TL.LogMessage("TargetDeclination ", Command & " " & ReturnStr)
            If ReturnStr <> "1" Then TL.LogMessage("SetDEC ", "response = '" & ReturnStr & "' should be '1'")
            TargetDEC = Value
        Catch ex As Exception
            Throw New DriverException("TargetDeclination Exception: " & ex.Message, 0)
        End Try
    End Sub

    Public Property TargetRightAscension As Double Implements ITelescopeV3.TargetRightAscension
        Get
            Return TargetRA
        End Get
        Set(value As Double)
            SetRA(value)
        End Set
    End Property
    ' :Sr HH:MM.T#  or whatever AP mini expects of the SQLE
    ' Set target Right Ascension
    ' Returns: 0 if valid
    '        The Right Ascension should be set with the a strin of the form
    '         HH:MM.T# or HH:MM:SS#   
    Private Sub SetRA(ByVal Value As Double)

        ' RA in hours goes through DegreesToDMS with ":" separators and one decimal on the
        ' seconds. Example: 12.5125 becomes "12:30:45.0". TargetRA changes only after the
        ' exchange succeeds.
        Try
            Dim utl As New Util
            Dim sRA As String = utl.DegreesToDMS(Value, ":", ":", "", 1)
            Dim Command As String = ":Sr " & sRA & "#"
            Dim ReturnStr As String = ""
            SyncLock MountLock
                CommandBlind(Command)
                ReceiveDataCounted(ReturnStr, 1)
            End SyncLock
            TL.LogMessage("TargetRightAscesion ", Command & " " & ReturnStr)
            If ReturnStr <> "1" Then TL.LogMessage("SetRA ", "response = '" & ReturnStr & "' should be '1'")
            TargetRA = Value
        Catch ex As Exception
            Throw New DriverException("TargetRightAscension Exception: " & ex.Message, 0)
        End Try
    End Sub

    Public Property Tracking As Boolean Implements ITelescopeV3.Tracking
        Get
            ' The state is the last one this instance set, not read from the mount. Before any
            ' Tracking or TrackingRate call it reports True.
            TL.LogMessage("Tracking", "Get - " & TrackingState.ToString())
            Return TrackingState
        End Get
        Set(value As Boolean)

            ' :RT9#    Set tracking rate to none (disables tracking)
            ' Returns: Nothing

            Try
                Dim Command As String = ""
                If value Then
                    ' Turning tracking on reuses the last rate chosen, or sidereal ":RT2#" the
                    ' first time.
                    If LastTracking = "" Then LastTracking = ":RT2#"
                    Command = LastTracking
                Else
                    Command = ":RT9#"
                End If
                CommandBlind(Command)
                TrackingState = value
            Catch ex As Exception
                Throw New DriverException("Tracking Exception: " & ex.Message, 0)
            End Try
        End Set
    End Property

    Public Property TrackingRate As DriveRates Implements ITelescopeV3.TrackingRate
        Get
            ' CurrentTrackingRate starts at 0, which is driveSidereal, until a rate is set.
            TL.LogMessage("TrackingRate Get", CurrentTrackingRate)
            Return CType(CurrentTrackingRate, DriveRates)
        End Get
        Set(value As DriveRates)
            ' LastTracking is set before Tracking = True, so the Tracking setter sends this
            ' rate command, and it is then sent once more below. driveKing matches no case and
            ' is ignored without error.
            Try
                Dim Command As String = ""
                Select Case value
                    Case DriveRates.driveSidereal : Command = ":RT2#"
                    Case DriveRates.driveLunar : Command = ":RT0#"
                    Case DriveRates.driveSolar : Command = ":RT1#"
                End Select
                If Command <> "" Then
                    LastTracking = Command
                    Tracking = True
                    CurrentTrackingRate = value
                    CommandBlind(Command)
                End If
            Catch ex As Exception
                Throw New DriverException("TrackingRate Exception: " & ex.Message, 0)
            End Try
        End Set
    End Property

    Public ReadOnly Property TrackingRates() As ITrackingRates Implements ITelescopeV3.TrackingRates
        Get

            Dim rates As ITrackingRates = New TrackingRates()
            TL.LogMessage("TrackingRates", "Get - ")
            For Each rate As DriveRates In rates
                TL.LogMessage("TrackingRates", "Get - " & rate.ToString())
            Next
            Return rates
        End Get
    End Property

    ''' <summary>
    ''' The time comes from the PC clock, not the mount.
    ''' </summary>
    Public Property UTCDate() As DateTime Implements ITelescopeV3.UTCDate
        Get
            Dim currentUtcDate As DateTime = System.DateTime.UtcNow
            TL.LogMessage("UTCDate", String.Format("Get - {0}", currentUtcDate))
            Return currentUtcDate
        End Get
        Set(value As DateTime)
            Throw New PropertyNotImplementedException("UTCDate", True)
        End Set
    End Property

    Public Sub Unpark() Implements ITelescopeV3.Unpark
        TL.LogMessage("Unpark", "Not implemented")
        Throw New MethodNotImplementedException("Unpark")
    End Sub

#End Region

#Region "Support code"

    '**************************************************************
    '*             Serial Communication methods
    '**************************************************************
    Private Sub ReceiveDataTerminated(ByRef Resp As String, ByVal Term As String)  ' Supports async slews
        ' SocketIsOpen alone picks the link. It is True only while a TCP connection made by
        ' Connected is open.
        If Not SocketIsOpen Then
            Resp = SerPort.ReceiveTerminated(Term)
        Else
            Resp = GetTheResponseTerminated(Term)
        End If
    End Sub

    Private Sub ReceiveDataCounted(ByRef Resp As String, Cnt As Integer)
        ' With a CP4 the count grows by one to take in the extra acknowledgement character,
        ' and the Mid below drops the last character so the caller gets the count it asked
        ' for. Example: SyncToCoordinates asks for 33, so 34 characters are read and the first
        ' 33 are returned.
        If APCP4 Then Cnt = Cnt + 1 ' CP4 responds with Y1 acknowledgement
        If Not SocketIsOpen Then
            Resp = SerPort.ReceiveCounted(Cnt)
        Else
            Resp = GetTheResponseCounted(Cnt)
        End If
        If APCP4 Then Resp = Mid(Resp, 1, Cnt - 1) ' remove the Y1 terminator
    End Sub

    ''' <summary>
    ''' Reads from the network stream until the reply ends with the terminator. Only the last
    ''' single character is compared, so Term must be one character. With a CP4 the terminator
    ''' is always a line feed, whatever Term says, and it is cut off before returning; the
    ''' caller's own terminator, such as '#', stays in the result. Each Read waits at most the
    ''' client's receive timeout and then throws, as it does when the mount closes the link, and
    ''' the callers turn that into a DriverException.
    ''' </summary>
    Function GetTheResponseTerminated(ByVal Term As String) ' Reads from an ethernet network stream
        Dim ReturnStr As String = ""

        Dim Termination As String = Term ' Initialse termination character(s) e.g. # or *
        If APCP4 Then Termination = vbLf ' e.g. LineFeed

        ' Read the mount response into the ReturnStr string and return it
        Do
            NumBytesRead = networkStream.Read(MountRec, 0, MountRec.Length)
            If NumBytesRead = 0 Then Throw New IO.IOException("The mount closed the connection")
            ReturnStr = ReturnStr & Encoding.ASCII.GetString(MountRec, 0, NumBytesRead)
        Loop While Right(ReturnStr, 1) <> Termination
        If APCP4 Then ReturnStr = Mid(ReturnStr, 1, ReturnStr.Length - 1) ' Remove the LineFeed terminator
        ' Replace removes every "Y1" in the reply, not only the leading one. The loop repeats
        ' only while the result still starts with "Y1".
        While Mid(ReturnStr, 1, 2) = "Y1"
            ReturnStr = ReturnStr.Replace("Y1", "") ' Remove the Y1 strings inserted by ACP
        End While
        Return ReturnStr
    End Function

    ''' <summary>
    ''' Reads until Cnt characters have built up and returns those Cnt. One Read takes at most 51
    ''' bytes, the size of MountRec, so longer replies arrive over several passes. A closed link
    ''' throws, as in GetTheResponseTerminated.
    ''' </summary>
    Function GetTheResponseCounted(ByVal Cnt As Integer) ' Reads from an ethernet network stream
        Dim ReturnStr As String = ""
        ' Read the wanted response into the ReturnStr string and return it
        Do
            NumBytesRead = networkStream.Read(MountRec, 0, MountRec.Length)
            If NumBytesRead = 0 Then Throw New IO.IOException("The mount closed the connection")
            ReturnStr = ReturnStr & Encoding.ASCII.GetString(MountRec, 0, NumBytesRead)
        Loop While ReturnStr.Length < Cnt
        Return Mid(ReturnStr, 1, Cnt)
    End Function

    ''' <summary>
    ''' Register or unregister the driver with the ASCOM Platform.
    ''' This is harmless if the driver is already registered/unregistered.
    ''' </summary>
    ''' <param name="bRegister">If <c>true</c>, registers the driver, otherwise unregisters it.</param>
    Private Shared Sub RegUnregASCOM(ByVal bRegister As Boolean)
        Using P As New Profile()
            P.DeviceType = "Telescope"
            If bRegister Then
                P.Register(driverID, driverDescription)
            Else
                P.Unregister(driverID)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' COM registration calls this, which adds the driver to the ASCOM Profile under driverID.
    ''' </summary>
    <ComRegisterFunction()>
    Public Shared Sub RegisterASCOM(ByVal T As Type)
        RegUnregASCOM(True)
    End Sub

    <ComUnregisterFunction()>
    Public Shared Sub UnregisterASCOM(ByVal T As Type)
        RegUnregASCOM(False)
    End Sub

    ''' <summary>
    ''' Returns true if there is a valid connection to the driver hardware
    ''' </summary>
    Private ReadOnly Property IsConnected As Boolean
        Get
            Return connectedState
        End Get
    End Property

    ''' <summary>
    ''' Use this function to throw an exception if we aren't connected to the hardware
    ''' </summary>
    ''' <param name="message"></param>
    Private Sub CheckConnected(ByVal message As String)
        ' Every mount exchange starts with CommandBlind, so each query made while disconnected
        ' fails here. The property getters wrap that failure in a DriverException.
        If Not IsConnected Then
            Throw New NotConnectedException(message)
        End If
    End Sub

    ''' <summary>
    ''' Read the device configuration from the ASCOM Profile store
    ''' </summary>
    Friend Sub ReadProfile()
        Using driverProfile As New Profile()
            driverProfile.DeviceType = "Telescope"
            ' Values come back as strings. The trace state and CP4 flag go through Boolean
            ' conversion, and the port through implicit Integer conversion. A stored value
            ' that is not a number or "True"/"False" therefore throws, here during
            ' construction.
            traceState = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, String.Empty, traceStateDefault))
            comPort = driverProfile.GetValue(driverID, comPortProfileName, String.Empty, comPortDefault)
            APipAddress = driverProfile.GetValue(driverID, xPortIPaddrProfileName, String.Empty, ipAddrDefault)
            APipPort = driverProfile.GetValue(driverID, xPortIPportProfileName, String.Empty, ipPortDefault)
            APCP4 = driverProfile.GetValue(driverID, cp4NetworkProfileName, String.Empty, cp4NetworkDefault)
        End Using
    End Sub

    ''' <summary>
    ''' Write the device configuration to the  ASCOM  Profile store
    ''' </summary>
    Friend Sub WriteProfile()
        Using driverProfile As New Profile()
            driverProfile.DeviceType = "Telescope"
            driverProfile.WriteValue(driverID, traceStateProfileName, traceState.ToString())
            driverProfile.WriteValue(driverID, comPortProfileName, comPort.ToString())
            driverProfile.WriteValue(driverID, xPortIPaddrProfileName, APipAddress.ToString())
            driverProfile.WriteValue(driverID, xPortIPportProfileName, APipPort.ToString())
            driverProfile.WriteValue(driverID, cp4NetworkProfileName, APCP4.ToString())
        End Using
    End Sub

#End Region

End Class
