Imports ASCOM.DeviceInterface

''' <summary>
''' A range of rates in degrees per second; a single rate has Minimum equal to Maximum.
''' </summary>
Public Class Rate
    Implements IRate

    Private ReadOnly min, max As Double

    Friend Sub New(minimum As Double, maximum As Double)
        min = minimum
        max = maximum
    End Sub

    Public ReadOnly Property Minimum As Double Implements IRate.Minimum
        Get
            Return min
        End Get
    End Property

    Public ReadOnly Property Maximum As Double Implements IRate.Maximum
        Get
            Return max
        End Get
    End Property
End Class

''' <summary>
''' The rates MoveAxis can set on an axis: 0.25, 0.5, 1 to 255 and 600 times the sidereal
''' rate for the primary and secondary axes, none for the tertiary axis. Item is 1-based.
''' </summary>
Public Class AxisRates
    Implements IAxisRates

    Private ReadOnly rates As Rate()

    Friend Sub New(axis As TelescopeAxes)
        Dim sid As Double = Telescope.Sid_Deg_Sec
        If axis = TelescopeAxes.axisTertiary Then
            rates = {}
        Else
            rates = {New Rate(0.25 * sid, 0.25 * sid), New Rate(0.5 * sid, 0.5 * sid), New Rate(sid, 255 * sid), New Rate(600 * sid, 600 * sid)}
        End If
    End Sub

    Public ReadOnly Property Count As Integer Implements IAxisRates.Count
        Get
            Return rates.Length
        End Get
    End Property

    Public ReadOnly Property Item(index As Integer) As IRate Implements IAxisRates.Item
        Get
            Return rates(index - 1)
        End Get
    End Property
End Class

''' <summary>
''' The drive rates the TrackingRate setter takes. Item is 1-based.
''' </summary>
Public Class TrackingRates
    Implements ITrackingRates

    Private ReadOnly rates As DriveRates() = {DriveRates.driveSidereal, DriveRates.driveLunar, DriveRates.driveSolar}

    Public ReadOnly Property Count As Integer Implements ITrackingRates.Count
        Get
            Return rates.Length
        End Get
    End Property

    Public ReadOnly Property Item(index As Integer) As DriveRates Implements ITrackingRates.Item
        Get
            Return rates(index - 1)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return rates.GetEnumerator()
    End Function
End Class
