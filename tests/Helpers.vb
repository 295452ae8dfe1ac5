Imports System.IO
Imports System.Windows.Forms
Imports ASCOM.DeviceInterface
Imports ASCOM.Utilities

Module Helpers
    Public Const ProgId As String = "ASCOM.AP_Mini_v2.Telescope"
    Public Const Sid As Double = 0.004166666665 ' The sidereal rate in degrees per second
    Private ReadOnly Names As String() = {"COM Port", "XPort IP Address", "XPort IP Port", "CP4 Network Connect"}

    ''' <summary>Points the driver's Profile settings at a link on this machine.</summary>
    Sub SetProfile(comPort As String, port As Integer, cp4 As Boolean)
        Dim values As String() = {comPort, "127.0.0.1", port.ToString(), cp4.ToString()}
        Using p As New Profile()
            For i As Integer = 0 To Names.Length - 1
                p.WriteValue(ProgId, Names(i), values(i))
            Next
        End Using
    End Sub

    Function ProfileValues() As String()
        Using p As New Profile()
            Return Names.Select(Function(name) p.GetValue(ProgId, name, "", "")).ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Starts a mount stand-in on a free loopback port, and points the Profile at it over the
    ''' link: "XPort", "CP4 IP" (with CP4 replies) or "serial" (a socat pseudo-terminal).
    ''' </summary>
    Function StartMount(link As String) As Mount
        Dim mount As New Mount()
        Dim port As Integer = mount.Listen(0, link = "CP4 IP")
        Dim comPort As String = link
        If link = "serial" Then
            comPort = Path.Combine(Path.GetTempPath(), "apmini-tty-" & port)
            Process.Start("socat", "PTY,link=" & comPort & ",raw,echo=0 TCP:127.0.0.1:" & port)
            Do Until File.Exists(comPort)
                Threading.Thread.Sleep(50)
            Loop
        End If
        SetProfile(comPort, port, link = "CP4 IP")
        Return mount
    End Function

    ''' <summary>A driver created as an ASCOM client creates it, connected to a new mount stand-in.</summary>
    Function Connect(link As String, ByRef mount As Mount) As ITelescopeV3
        mount = StartMount(link)
        Dim driver As ITelescopeV3 = CType(CreateObject(ProgId), ITelescopeV3)
        driver.Connected = True
        Return driver
    End Function

    ''' <summary>Waits for a reply, so the mount has carried out every command sent before.</summary>
    Sub Settle(driver As ITelescopeV3)
        Dim unused As PierSide = driver.SideOfPier
    End Sub

    ''' <summary>Runs action on the open form of type T (with that title, if given) once a modal loop shows it.</summary>
    Sub WhenShown(Of T As Form)(action As Action(Of T), Optional title As String = Nothing)
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick,
            Sub()
                Dim shown As T = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(f) f.Visible And (title Is Nothing OrElse f.Text = title))
                If shown Is Nothing Then Return
                timer.Dispose()
                action(shown)
            End Sub
        timer.Start()
    End Sub

    Sub Click(form As Form, name As String)
        CType(form.Controls(name), Button).PerformClick()
    End Sub

    ''' <summary>Waits up to three seconds for the mount to carry out the commands sent to it.</summary>
    Function WaitFor(condition As Func(Of Boolean)) As Boolean
        For i As Integer = 1 To 150
            If condition() Then Return True
            Threading.Thread.Sleep(20)
        Next
        Return False
    End Function
End Module
