''' <summary>
''' A Windows Forms test bench for an ASCOM telescope driver. The Choose button stores a driver id
''' in My.Settings, and Connect then builds a DriverAccess.Telescope from that id in the shared
''' driver field. The test buttons call that driver and add each result or error message as a new
''' line to RichTextBoxCmds. SetUIState runs after Choose and after each connect or disconnect, so
''' Connect stays disabled until an id exists and Choose stays disabled while connected. The test
''' handlers never check the connection themselves; any exception, including one from a driver that
''' was never created, is caught and shown in the log.
''' </summary>
Public Class Form1

    ''' <summary>
    ''' Put in front of each log entry, so every write through SelectedText starts on a new line at
    ''' the caret, and the caret then moves past the inserted text.
    ''' </summary>
    Private NL As String = vbCrLf 'New Line
    ''' <summary>
    ''' Stays Nothing until the first Connect and keeps its instance after Disconnect, so
    ''' IsConnected and the test handlers must allow for both states.
    ''' </summary>
    Private driver As DriverAccess.Telescope

    Private Sub buttonChoose_Click(sender As System.Object, e As System.EventArgs) Handles buttonChoose.Click
        ' The value the chooser returns overwrites the stored id every time; SetUIState then
        ' enables Connect only if that value is non-empty.
        My.Settings.DriverId = ASCOM.DriverAccess.Telescope.Choose(My.Settings.DriverId)
        SetUIState()
    End Sub

    Private Sub buttonConnect_Click(sender As System.Object, e As System.EventArgs) Handles buttonConnect.Click
        ' Acts as a toggle by asking the driver for its live state, not by reading a local flag.
        If IsConnected Then
            driver.Connected = False
        Else
            ' A new driver object is created on every connect. Disconnect keeps the old instance
            ' and only clears Connected; it is disposed here, before it is replaced.
            If driver IsNot Nothing Then driver.Dispose()
            driver = New DriverAccess.Telescope(My.Settings.DriverId)
            driver.Connected = True
            ' Runs only after Connected is set to True, so the description and version are read
            ' from a linked device.
            SetProps()
        End If
        ' Runs after both branches, so the button label and Choose button follow the new
        ' connection state.
        SetUIState()
    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Drops the link before Dispose releases the driver object.
        If IsConnected Then
            driver.Connected = False
        End If
        ' Also covers a driver that was disconnected earlier but is still held in the field.
        If driver IsNot Nothing Then driver.Dispose()
    End Sub

    Private Sub SetUIState()
        buttonConnect.Enabled = Not String.IsNullOrEmpty(My.Settings.DriverId)
        ' Blocks a change of driver id while a connection is live; a new id only takes effect on
        ' the next Connect.
        buttonChoose.Enabled = Not IsConnected
        ' IIf returns Object, which is converted to String for Text.
        buttonConnect.Text = IIf(IsConnected, "Disconnect", "Connect")
    End Sub

    ''' <summary>
    ''' False when no driver was ever created; otherwise asks the driver each time, so it reflects
    ''' the driver's own view.
    ''' </summary>
    Private ReadOnly Property IsConnected As Boolean
        Get
            If driver Is Nothing Then Return False
            Return driver.Connected
        End Get
    End Property

    Private Sub Form1_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        RichTextBoxCmds.Clear()
    End Sub

    Private Sub SetProps()
        Label1.Text = driver.Description
        LabelDriverVersion.Text = driver.DriverVersion
    End Sub

    Private Sub LabelClear_Click(sender As System.Object, e As System.EventArgs) Handles LabelClear.Click
        RichTextBoxCmds.Clear()
    End Sub

#Region "test methods"

    ''' <summary>
    ''' Each of the three identity properties has its own Try, so a failure shows "Not Returned" for
    ''' that item alone and the sequence continues.
    ''' </summary>
    Private Sub ButtonInfo_Click(sender As System.Object, e As System.EventArgs) Handles ButtonInfo.Click
        '-----------------------------------------------------------------------------------------------
        'Get info on the device
        '-----------------------------------------------------------------------------------------------
        Dim driverInfo As String
        Try
            driverInfo = driver.DriverInfo
            RichTextBoxCmds.SelectedText = NL & "Driver Info = " & driverInfo
        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & "DriverInfo = Not Returned"
        End Try
        Dim driverVersion As String
        Try
            driverVersion = driver.DriverVersion
            RichTextBoxCmds.SelectedText = NL & "Driver Version = " & driverVersion
        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & "DriverVersion = Not Returned"
        End Try
        Dim driverName As String
        Try
            driverName = driver.Name
            RichTextBoxCmds.SelectedText = NL & "Name = " & driverName
        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & "Name = Not Returned"
        End Try

        '-----------------------------------------------------------------------------------------------------
        Dim SideOfPier As Integer
        Dim S As String = ""
        Try
            SideOfPier = driver.SideOfPier
            ' Only 0 and 1 are named; any other value leaves S empty, so -1 prints as "SideOfPier
            ' = -1 ()".
            If SideOfPier = 0 Then S = "East"
            If SideOfPier = 1 Then S = "West"
            RichTextBoxCmds.SelectedText = NL & "SideOfPier = " & SideOfPier & " (" & S & ")"
        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & ex.Message
            ' A SideOfPier failure ends the whole readout, so none of the position values below
            ' are tried.
            Exit Sub
        End Try

        '---------------------------------------------------------------------------------------------------
        Dim Rtn As String
        ' Rtn is a String, so each numeric property is turned into text by implicit conversion.
        ' Each reading has its own Try, so one failing property does not hide the others.
        Try
            Rtn = driver.RightAscension
            RichTextBoxCmds.SelectedText = NL & "RightAscension = " & Rtn
        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & ex.Message
        End Try
        Try
            Rtn = driver.Declination
            RichTextBoxCmds.SelectedText = NL & "Declination = " & Rtn
        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & ex.Message
        End Try
        Try
            Rtn = driver.Altitude
            RichTextBoxCmds.SelectedText = NL & "Altitude = " & Rtn
        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & ex.Message
        End Try
        Try
            Rtn = driver.Azimuth
            RichTextBoxCmds.SelectedText = NL & "Azimuth = " & Rtn
        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & ex.Message
        End Try
        Try
            Rtn = driver.SiderealTime
            RichTextBoxCmds.SelectedText = NL & "SiderealTime = " & Rtn
        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & ex.Message
        End Try
        Try
            Rtn = driver.SiteLatitude
            RichTextBoxCmds.SelectedText = NL & "SiteLatitude = " & Rtn
        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & ex.Message
        End Try
        Try
            Rtn = driver.SiteLongitude
            RichTextBoxCmds.SelectedText = NL & "SiteLongitude = " & Rtn
        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' The targets are set before SlewToTargetAsync because the slew goes to the stored target. RA
    ''' is in hours and Dec in degrees: 5.80529 h is about 5h 48m 19s, and 45.6666 + 0.0/60.0 stays
    ''' 45.6666.
    ''' </summary>
    Private Sub Button1_Click(sender As System.Object, e As System.EventArgs) Handles Button1.Click
        '----------------------------------------------------------------------------------------------------
        'Test a Slew
        '----------------------------------------------------------------------------------------------------
        Try
            Dim RaHrs As Double
            Dim DecDeg As Double
            RaHrs = 5.80529
            RichTextBoxCmds.SelectedText = NL & "SetTargetRA to " & RaHrs
            driver.TargetRightAscension = RaHrs
            DecDeg = 45.6666 + 0.0 / 60.0
            RichTextBoxCmds.SelectedText = NL & "SetTargetDEC to " & DecDeg
            driver.TargetDeclination = DecDeg

            RichTextBoxCmds.SelectedText = NL & "SlewToTargetAsync"
            ' The async call returns at once; the log does not show when the slew ends.
            driver.SlewToTargetAsync()
        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & ex.Message
        End Try
        '---------------------------------------------------------------------------------------------------------
    End Sub

    Private Sub ButtonStop_Click(sender As System.Object, e As System.EventArgs) Handles ButtonStop.Click
        '----------------------------------------------------------------------------------------------------
        Try
            RichTextBoxCmds.SelectedText = NL & "Tracking Stop"
            ' Turns tracking off but leaves TrackingRate as it was, so ButtonTstart resumes at the
            ' last chosen rate.
            driver.Tracking = False
        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & ex.Message
        End Try
    End Sub

    Private Sub ButtonSidereal_Click(sender As System.Object, e As System.EventArgs) Handles ButtonSidereal.Click

        '----------------------------------------------------------------------------------------------------
        Try
            RichTextBoxCmds.SelectedText = NL & "Tracking Sidereal"
            ' Selects only the rate and does not switch Tracking on.
            driver.TrackingRate = DeviceInterface.DriveRates.driveSidereal 'driveSidereal
        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & ex.Message
        End Try
    End Sub

    Private Sub ButtonSolar_Click(sender As System.Object, e As System.EventArgs) Handles ButtonSolar.Click
        '----------------------------------------------------------------------------------------------------
        Try
            RichTextBoxCmds.SelectedText = NL & "Tracking Solar"
            driver.TrackingRate = DeviceInterface.DriveRates.driveSolar
        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & ex.Message
        End Try

    End Sub

    Private Sub ButtonLunar_Click(sender As System.Object, e As System.EventArgs) Handles ButtonLunar.Click


        '----------------------------------------------------------------------------------------------------
        Try
            RichTextBoxCmds.SelectedText = NL & "Tracking Lunar"
            driver.TrackingRate = DeviceInterface.DriveRates.driveLunar
        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & ex.Message
        End Try


    End Sub

    Private Sub ButtonTstart_Click(sender As System.Object, e As System.EventArgs) Handles ButtonTstart.Click

        '----------------------------------------------------------------------------------------------------
        Try
            RichTextBoxCmds.SelectedText = NL & "Tracking Start"
            driver.Tracking = True
        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Steps the primary axis through a series of rates, each a multiple of Sid_Deg_Sec in degrees
    ''' per second, and ends with rate 0. For example, 12x gives 12 * 0.004166666665 = about 0.05
    ''' deg/s and 600x about 2.5 deg/s. If any step throws, control jumps to the Catch and the
    ''' remaining steps, including the final stop, are not run.
    ''' </summary>
    Private Sub Button2_Click(sender As System.Object, e As System.EventArgs) Handles Button2.Click
        '----------------------------------------------------------------------------------------------------
        Dim Sid_Deg_Sec As Double = 0.004166666665
        Try
            RichTextBoxCmds.SelectedText = NL & "Move Axis 0.1x"
            driver.MoveAxis(DeviceInterface.TelescopeAxes.axisPrimary, 0.1 * Sid_Deg_Sec)
            ' Sleep blocks the UI thread, so the form freezes for about 4 seconds while each
            ' rate runs for half a second.
            Threading.Thread.Sleep(500)
            RichTextBoxCmds.SelectedText = NL & "Move Axis 0.25x"
            driver.MoveAxis(DeviceInterface.TelescopeAxes.axisPrimary, 0.25 * Sid_Deg_Sec)
            Threading.Thread.Sleep(500)
            RichTextBoxCmds.SelectedText = NL & "Move Axis 0.5x"
            driver.MoveAxis(DeviceInterface.TelescopeAxes.axisPrimary, 0.5 * Sid_Deg_Sec)
            Threading.Thread.Sleep(500)
            RichTextBoxCmds.SelectedText = NL & "Move Axis 1x"
            driver.MoveAxis(DeviceInterface.TelescopeAxes.axisPrimary, 1.0 * Sid_Deg_Sec)
            Threading.Thread.Sleep(500)
            RichTextBoxCmds.SelectedText = NL & "Move Axis 12x"
            driver.MoveAxis(DeviceInterface.TelescopeAxes.axisPrimary, 12.0 * Sid_Deg_Sec)
            Threading.Thread.Sleep(500)
            RichTextBoxCmds.SelectedText = NL & "Move Axis 64x"
            driver.MoveAxis(DeviceInterface.TelescopeAxes.axisPrimary, 64.0 * Sid_Deg_Sec)
            Threading.Thread.Sleep(500)
            RichTextBoxCmds.SelectedText = NL & "Move Axis 600x"
            driver.MoveAxis(DeviceInterface.TelescopeAxes.axisPrimary, 600.0 * Sid_Deg_Sec)
            Threading.Thread.Sleep(500)
            RichTextBoxCmds.SelectedText = NL & "Move Axis 30x"
            driver.MoveAxis(DeviceInterface.TelescopeAxes.axisPrimary, 30 * Sid_Deg_Sec)
            Threading.Thread.Sleep(500)
            RichTextBoxCmds.SelectedText = NL & "Move Axis Stop"
            ' Rate 0 stops the motion set by the calls above.
            driver.MoveAxis(DeviceInterface.TelescopeAxes.axisPrimary, 0)
        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & ex.Message
        End Try
    End Sub

    Private Sub ButtonAxisRates_Click(sender As System.Object, e As System.EventArgs) Handles ButtonAxisRates.Click
        '----------------------------------------------------------------------------------------------------
        Dim rr As DeviceInterface.IAxisRates
        Dim i As Integer
        Try
            ' The rate collection is indexed from 1, hence 1 To Count. An empty collection prints
            ' nothing, and each axis has its own Try so a secondary failure still leaves the
            ' primary output.
            rr = driver.AxisRates(DeviceInterface.TelescopeAxes.axisPrimary)
            For i = 1 To rr.Count
                RichTextBoxCmds.SelectedText = NL & "axisPrimary " & rr.Item(i).Minimum & "  " & rr.Item(i).Maximum
            Next

        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & ex.Message
        End Try
        Try

            rr = driver.AxisRates(DeviceInterface.TelescopeAxes.axisSecondary)
            For i = 1 To rr.Count
                RichTextBoxCmds.SelectedText = NL & "axisSecondary " & rr.Item(i).Minimum & "  " & rr.Item(i).Maximum
            Next

        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & ex.Message
        End Try

    End Sub

    Private Sub ButtonTrckingRates_Click(sender As System.Object, e As System.EventArgs) Handles ButtonTrckingRates.Click
        ''----------------------------------------------------------------------------------------------------
        Dim rr As DeviceInterface.ITrackingRates
        Dim i As Integer
        Try
            ' Same 1-based loop as the axis rates; each item is concatenated onto a new log line.
            rr = driver.TrackingRates
            For i = 1 To rr.Count
                RichTextBoxCmds.SelectedText = NL & rr.Item(i)
            Next

        Catch ex As Exception
            RichTextBoxCmds.SelectedText = NL & ex.Message
        End Try
    End Sub

#End Region

End Class
