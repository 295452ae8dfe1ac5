' Stand-in for the ASCOM Platform's DriverAccess telescope: it creates the driver named by its
' ProgID with CreateObject and hands each member on to it; Choose is a small chooser dialog.
Imports System.Drawing
Imports System.Windows.Forms
Imports ASCOM.DeviceInterface
Imports ASCOM.Utilities

Namespace ASCOM.DriverAccess

    ''' <summary>
    ''' Carries only some of the ASCOM DriverAccess Telescope's members; the slews, PulseGuide and
    ''' the rest cannot be called through this stub.
    ''' </summary>
    Public Class Telescope
        Private ReadOnly device As ITelescopeV3

        Public Sub New(telescopeId As String)
            device = CType(CreateObject(telescopeId), ITelescopeV3)
        End Sub

        ''' <summary>
        ''' Lists the registered telescope drivers by description. Properties opens the selected
        ''' driver's setup dialog. OK returns the selected ProgID, Cancel returns "".
        ''' </summary>
        Public Shared Function Choose(telescopeId As String) As String
            Using dialog As New Form With {.Text = "ASCOM Telescope Chooser", .ClientSize = New Size(330, 75), .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterParent}
                Dim drivers As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Bounds = New Rectangle(10, 10, 220, 21)}
                Dim properties As New Button With {.Text = "Properties...", .Bounds = New Rectangle(240, 9, 80, 23)}
                Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK, .Bounds = New Rectangle(160, 42, 75, 23)}
                Dim cancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel, .Bounds = New Rectangle(245, 42, 75, 23)}
                dialog.Controls.AddRange({drivers, properties, ok, cancel})
                dialog.AcceptButton = ok
                dialog.CancelButton = cancel
                Using P As New Profile()
                    drivers.DisplayMember = "Value"
                    drivers.ValueMember = "Key"
                    drivers.DataSource = P.RegisteredDevices()
                End Using
                If telescopeId <> "" Then drivers.SelectedValue = telescopeId
                properties.Enabled = drivers.Items.Count > 0
                ok.Enabled = properties.Enabled
                AddHandler properties.Click,
                    Sub()
                        Dim driver As ITelescopeV3 = CType(CreateObject(CStr(drivers.SelectedValue)), ITelescopeV3)
                        driver.SetupDialog()
                        driver.Dispose()
                    End Sub
                If dialog.ShowDialog() = DialogResult.OK Then Return CStr(drivers.SelectedValue)
                Return ""
            End Using
        End Function

        Public Property Connected As Boolean
            Get
                Return device.Connected
            End Get
            Set(value As Boolean)
                device.Connected = value
            End Set
        End Property

        Public ReadOnly Property Description As String
            Get
                Return device.Description
            End Get
        End Property

        Public ReadOnly Property DriverInfo As String
            Get
                Return device.DriverInfo
            End Get
        End Property

        Public ReadOnly Property DriverVersion As String
            Get
                Return device.DriverVersion
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return device.Name
            End Get
        End Property

        ''' <summary>
        ''' Read-only in this stub, while the ASCOM DriverAccess Telescope also lets SideOfPier be
        ''' set.
        ''' </summary>
        Public ReadOnly Property SideOfPier As PierSide
            Get
                Return device.SideOfPier
            End Get
        End Property

        Public ReadOnly Property RightAscension As Double
            Get
                Return device.RightAscension
            End Get
        End Property

        Public ReadOnly Property Declination As Double
            Get
                Return device.Declination
            End Get
        End Property

        Public ReadOnly Property Altitude As Double
            Get
                Return device.Altitude
            End Get
        End Property

        Public ReadOnly Property Azimuth As Double
            Get
                Return device.Azimuth
            End Get
        End Property

        Public ReadOnly Property SiderealTime As Double
            Get
                Return device.SiderealTime
            End Get
        End Property

        ''' <summary>
        ''' SiteLatitude and SiteLongitude are read-only here; the ASCOM class can set them too.
        ''' </summary>
        Public ReadOnly Property SiteLatitude As Double
            Get
                Return device.SiteLatitude
            End Get
        End Property

        Public ReadOnly Property SiteLongitude As Double
            Get
                Return device.SiteLongitude
            End Get
        End Property

        ''' <summary>
        ''' This and the next three properties are write-only in this stub, whereas the ASCOM class
        ''' can also read TargetRightAscension, TargetDeclination, Tracking and TrackingRate.
        ''' </summary>
        Public WriteOnly Property TargetRightAscension As Double
            Set(value As Double)
                device.TargetRightAscension = value
            End Set
        End Property

        Public WriteOnly Property TargetDeclination As Double
            Set(value As Double)
                device.TargetDeclination = value
            End Set
        End Property

        Public WriteOnly Property Tracking As Boolean
            Set(value As Boolean)
                device.Tracking = value
            End Set
        End Property

        Public WriteOnly Property TrackingRate As DriveRates
            Set(value As DriveRates)
                device.TrackingRate = value
            End Set
        End Property

        Public ReadOnly Property TrackingRates As ITrackingRates
            Get
                Return device.TrackingRates
            End Get
        End Property

        Public Function AxisRates(axis As TelescopeAxes) As IAxisRates
            Return device.AxisRates(axis)
        End Function

        Public Sub MoveAxis(axis As TelescopeAxes, rate As Double)
            device.MoveAxis(axis, rate)
        End Sub

        Public Sub SlewToTargetAsync()
            device.SlewToTargetAsync()
        End Sub

        Public Sub Dispose()
            device.Dispose()
        End Sub
    End Class

End Namespace
