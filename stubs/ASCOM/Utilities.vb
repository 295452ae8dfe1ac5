' Stand-in for the ASCOM Platform's utilities (ASCOM.Utilities): angle formatting, a trace log
' file, a serial link on a port device, and the Profile kept in one file.
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Namespace ASCOM.Utilities

    Public Class Util
        Implements IDisposable

        ''' <summary>
        ''' Formats as DD, MM and SS with the given delimiters after each, the seconds rounded to
        ''' secDecimals digits. Example: (12.5125, ":", ":", "", 1) gives "12:30:45.0".
        ''' </summary>
        Public Function DegreesToDMS(degrees As Double, degDelim As String, minDelim As String, secDelim As String, secDecimals As Integer) As String
            Dim scale As Double = 10 ^ secDecimals
            Dim units As Double = Math.Round(Math.Abs(degrees) * 3600 * scale)
            Dim secFormat As String = "00" & If(secDecimals > 0, "." & New String("0"c, secDecimals), "")
            Return If(degrees < 0, "-", "") &
                Math.Floor(units / (3600 * scale)).ToString("00") & degDelim &
                (Math.Floor(units / (60 * scale)) Mod 60).ToString("00") & minDelim &
                ((units Mod (60 * scale)) / scale).ToString(secFormat, CultureInfo.InvariantCulture) & secDelim
        End Function

        Public Function HoursToHMS(hours As Double) As String
            Return DegreesToDMS(hours, ":", ":", "", 0)
        End Function

        Public Sub WaitForMilliseconds(milliseconds As Integer)
            Thread.Sleep(milliseconds)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Appends time-stamped lines to a log file while Enabled. With no file name the file is
    ''' ASCOM\Logs yyyy-MM-dd\{logFileType}.HHmmss.txt under the user's documents.
    ''' </summary>
    Public Class TraceLogger
        Implements IDisposable

        Private ReadOnly logFile As String
        Private writer As StreamWriter

        Public Property Enabled As Boolean

        Public Sub New(logFileName As String, logFileType As String)
            logFile = logFileName
            If logFile = "" Then logFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "ASCOM", "Logs " & Now.ToString("yyyy-MM-dd"), logFileType & Now.ToString(".HHmmss.fff") & ".txt")
        End Sub

        Public Sub LogMessage(identifier As String, message As String)
            If Not Enabled Then Return
            SyncLock Me
                If writer Is Nothing Then
                    Directory.CreateDirectory(Path.GetDirectoryName(logFile))
                    writer = New StreamWriter(logFile, True) With {.AutoFlush = True}
                End If
                writer.WriteLine(Now.ToString("HH:mm:ss.fff") & " " & identifier.PadRight(25) & " " & message)
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If writer IsNot Nothing Then writer.Dispose()
            writer = Nothing
        End Sub
    End Class

    Public Enum SerialHandshake
        None = 0
    End Enum

    ''' <summary>
    ''' A serial link on the port device named by PortName (a tty such as a pseudo-terminal),
    ''' opened as a stream. A read waits for input with poll, so nothing is read after the
    ''' receive timeout runs out or the link is closed.
    ''' </summary>
    Public Class Serial
        Implements IDisposable

        <StructLayout(LayoutKind.Sequential)>
        Private Structure PollFd
            Public fd As Integer
            Public events As Short
            Public revents As Short
        End Structure

        <DllImport("libc", SetLastError:=True)>
        Private Shared Function poll(ByRef fds As PollFd, nfds As UInteger, timeout As Integer) As Integer
        End Function

        Private port As FileStream
        Private ReadOnly received As New StringBuilder

        Public Property PortName As String
        Public Property Handshake As SerialHandshake
        Public Property ReceiveTimeoutMs As Integer

        Public Property Connected As Boolean
            Get
                Return port IsNot Nothing
            End Get
            Set(value As Boolean)
                If value And port Is Nothing Then
                    port = New FileStream(PortName, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite, 1)
                ElseIf Not value And port IsNot Nothing Then
                    port.Dispose()
                    port = Nothing
                End If
            End Set
        End Property

        Public Sub ClearBuffers()
            If port IsNot Nothing Then
                While ReadAvailable(0)
                End While
            End If
            received.Clear()
        End Sub

        Public Sub Transmit(data As String)
            Dim bytes As Byte() = Encoding.ASCII.GetBytes(data)
            port.Write(bytes, 0, bytes.Length)
            port.Flush()
        End Sub

        Public Function ReceiveTerminated(terminator As String) As String
            Return Receive(Function(s) If(s.Contains(terminator), s.IndexOf(terminator) + terminator.Length, -1))
        End Function

        Public Function ReceiveCounted(count As Integer) As String
            Return Receive(Function(s) If(s.Length >= count, count, -1))
        End Function

        ''' <summary>Reads until length gives how much of the input makes the reply.</summary>
        Private Function Receive(length As Func(Of String, Integer)) As String
            Dim deadline As DateTime = Now.AddMilliseconds(ReceiveTimeoutMs)
            Do
                Dim n As Integer = length(received.ToString())
                If n >= 0 Then
                    Dim reply As String = received.ToString(0, n)
                    received.Remove(0, n)
                    Return reply
                End If
            Loop While ReadAvailable(CInt(Math.Max(0, (deadline - Now).TotalMilliseconds)))
            Throw New TimeoutException("Serial port timed out waiting for a reply on " & PortName)
        End Function

        ''' <summary>Waits up to timeout ms for input, and appends what there is.</summary>
        Private Function ReadAvailable(timeout As Integer) As Boolean
            Dim fds As New PollFd With {.fd = port.SafeFileHandle.DangerousGetHandle().ToInt32(), .events = 1}
            If poll(fds, 1, timeout) <= 0 Then Return False
            Dim buffer(255) As Byte
            Dim n As Integer = port.Read(buffer, 0, buffer.Length)
            received.Append(Encoding.ASCII.GetString(buffer, 0, n))
            Return n > 0
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Connected = False
        End Sub
    End Class

    ''' <summary>
    ''' The ASCOM Profile, kept in one file (ASCOM/Profile.txt under the user's application
    ''' data): one line an entry, holding device type, driver id, value name and value, split by
    ''' tabs. The entry with the empty value name registers the driver with its description.
    ''' </summary>
    Public Class Profile
        Implements IDisposable

        Private Shared ReadOnly ProfileFile As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "ASCOM", "Profile.txt")

        Public Property DeviceType As String = "Telescope"

        Private Shared Function Load() As List(Of String())
            If Not File.Exists(ProfileFile) Then Return New List(Of String())
            Return File.ReadAllLines(ProfileFile).Select(Function(line) line.Split(ControlChars.Tab)).ToList()
        End Function

        Private Sub Save(entries As IEnumerable(Of String()))
            Directory.CreateDirectory(Path.GetDirectoryName(ProfileFile))
            File.WriteAllLines(ProfileFile, entries.Select(Function(entry) String.Join(ControlChars.Tab, entry)))
        End Sub

        Private Function IsOf(entry As String(), driverId As String) As Boolean
            Return entry(0) = DeviceType And entry(1) = driverId
        End Function

        Private Sub Store(driverId As String, name As String, value As String)
            Dim entries As List(Of String()) = Load()
            entries.RemoveAll(Function(entry) IsOf(entry, driverId) And entry(2) = name)
            entries.Add({DeviceType, driverId, name, value})
            Save(entries)
        End Sub

        Public Sub Register(driverId As String, description As String)
            Store(driverId, "", description)
        End Sub

        Public Sub Unregister(driverId As String)
            Save(Load().Where(Function(entry) Not IsOf(entry, driverId)))
        End Sub

        ''' <summary>A value of the driver's own key; subKey names none here.</summary>
        Public Function GetValue(driverId As String, name As String, subKey As String, defaultValue As String) As String
            Dim found As String() = Load().FirstOrDefault(Function(entry) IsOf(entry, driverId) And entry(2) = name)
            Return If(found Is Nothing, defaultValue, found(3))
        End Function

        Public Sub WriteValue(driverId As String, name As String, value As String)
            Store(driverId, name, value)
        End Sub

        ''' <summary>The registered drivers of DeviceType, as driver id and description.</summary>
        Friend Function RegisteredDevices() As List(Of KeyValuePair(Of String, String))
            Return Load().Where(Function(entry) entry(0) = DeviceType And entry(2) = "").Select(Function(entry) New KeyValuePair(Of String, String)(entry(1), entry(3))).ToList()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
