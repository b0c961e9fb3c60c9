Imports System.IO
Imports System.Threading
Imports FenbeRex.Gps

''' <summary>
''' A serial line for one test: socat makes a pseudo-terminal pair, the stand-in unit
''' (stubs/GpsDevice) talks on one end, and FENBEREX_COMn names the other end for libcoredll.so
''' (stubs/coredll), so the Receiver's port COMn reaches the unit. Without a mode the line stays
''' silent. Dispose ends both processes.
''' </summary>
Friend NotInheritable Class SerialLine
    Implements IDisposable

    ''' <summary>
    ''' Shared by every line in the process. Together with the process id in the stem, it gives each
    ''' line its own temporary paths.
    ''' </summary>
    Private Shared Counter As Integer
    ''' <summary>
    ''' Unit stays Nothing when no mode is given, and Dispose skips it in that case.
    ''' </summary>
    Private ReadOnly Socat, Unit As Process
    Private ReadOnly Stem As String
    Public ReadOnly Port As ComPort

    Public Sub New(ByVal port As ComPort, Optional ByVal mode As String = Nothing, Optional ByVal dataFile As String = Nothing)
        Me.Port = port
        ' For example, process 1234's first line gets a stem of fenberex-1234-1 in the temp
        ' folder, and the ends are that path plus -A and -B.
        Stem = Path.Combine(Path.GetTempPath(), "fenberex-" & Process.GetCurrentProcess().Id & "-" & Interlocked.Increment(Counter))
        ' socat links Stem-A and Stem-B to the two ends of a pseudo-terminal pair. raw,echo=0
        ' passes bytes through unchanged and sends nothing back.
        Socat = Process.Start(New ProcessStartInfo("socat", String.Format("pty,raw,echo=0,link={0}-A pty,raw,echo=0,link={0}-B", Stem)) With {.UseShellExecute = False})
        Dim deadline As DateTime = DateTime.Now.AddSeconds(5)
        ' socat creates the links asynchronously, so the loop polls every 50 ms for up to 5 s.
        ' This keeps the unit and the Receiver from opening a path that does not exist yet.
        Do Until File.Exists(Stem & "-A") AndAlso File.Exists(Stem & "-B")
            If DateTime.Now > deadline Then Throw New TimeoutException("socat made no pseudo-terminals")
            Thread.Sleep(50)
        Loop
        If mode IsNot Nothing Then
            Dim here As String = AppDomain.CurrentDomain.BaseDirectory
            Dim start As New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}-B"" ""{3}"" 200",
                Path.Combine(here, "GpsDevice.exe"), mode, Stem, Path.Combine(here, "data", dataFile))) With {.UseShellExecute = False, .RedirectStandardOutput = True}
            Unit = Process.Start(start)
            ' Reading the redirected output keeps the unit from stalling on a full pipe.
            Unit.BeginOutputReadLine()   ' its log is read and dropped
        End If
        ' This is set only after both ends exist. For COM3 the variable is FENBEREX_COM3, and it
        ' holds the A end.
        Environment.SetEnvironmentVariable("FENBEREX_" & port.ToString(), Stem & "-A")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Cleared first, so nothing that looks up the port afterwards finds a link that is about
        ' to be deleted.
        Environment.SetEnvironmentVariable("FENBEREX_" & Port.ToString(), Nothing)
        ' The unit is stopped before socat. Entries that are Nothing are skipped, and each wait is
        ' capped at 3 s.
        For Each p As Process In New Process() {Unit, Socat}
            If p IsNot Nothing AndAlso Not p.HasExited Then p.Kill() : p.WaitForExit(3000)
        Next
        File.Delete(Stem & "-A")
        File.Delete(Stem & "-B")
    End Sub

    ''' <summary>
    ''' Collects what the Receiver's Device reads from the port and hands it to one of the
    ''' Receiver's interpreters, as the Receiver's parse thread does once Start has passed the
    ''' licence check, until done returns True or the time runs out.
    ''' </summary>
    Public Shared Function Pump(ByVal gps As Receiver, ByVal interpreter As IGpsDataInterpreter, ByVal done As Func(Of Boolean), Optional ByVal seconds As Integer = 10) As Boolean
        ' The DataReceived handler and the loop below both touch this buffer, so every access is
        ' under SyncLock buffer.
        Dim buffer As New List(Of Byte)
        Dim collect As ArrayEventHandler = Sub(s, e)
                                               SyncLock buffer
                                                   buffer.AddRange(e.Array)
                                               End SyncLock
                                           End Sub
        AddHandler gps.Device.DataReceived, collect
        Try
            Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
            ' done is checked before the deadline, so a condition that is met on the last round
            ' still returns True. The buffer is parsed every 100 ms.
            Do Until done()
                If DateTime.Now > deadline Then Return False
                Thread.Sleep(100)
                SyncLock buffer
                    ' Parse returns the number of bytes it consumed. Removing only those leaves an
                    ' incomplete sentence in the buffer to be finished by later reads.
                    If buffer.Count > 0 Then buffer.RemoveRange(0, interpreter.Parse(buffer.ToArray(), False))
                End SyncLock
            Loop
            Return True
        Finally
            ' Detaching the handler keeps a later Pump on the same Receiver from collecting every
            ' byte twice.
            RemoveHandler gps.Device.DataReceived, collect
        End Try
    End Function
End Class

''' <summary>
''' Tests in this collection never run at once, so the shared environment variables and the
''' Receiver's Shared readings are not disturbed.
''' </summary>
<Collection("Serial line")>
Public Class DeviceTests

    <Fact>
    Public Sub ReceiverOnPortOfNmeaUnitConnectsAndReportsPositionSpeedAndSatellites()
        ' The line is built first, so its environment variable exists before the Receiver opens
        ' COM3. Using disposes the Receiver before the line.
        Using line As New SerialLine(ComPort.COM3, "nmea", "sample.nmea"), gps As New Receiver(ComPort.COM3, BaudRate.Baud4800)
            Dim connected, disconnected As Boolean
            Dim position As Position = Nothing
            Dim speed As Speed = Nothing
            Dim tracked As Integer
            ' The handlers are attached before Start, and Connected is asserted straight after
            ' Start returns.
            AddHandler gps.Device.Connected, Sub(s, e) connected = True
            AddHandler gps.Device.Disconnected, Sub(s, e) disconnected = True
            AddHandler gps.PositionReceived, Sub(s, e) position = e.Position
            AddHandler gps.SpeedChanged, Sub(s, e) speed = e.Speed
            AddHandler gps.SatelliteTrackedCountChanged, Sub(s, e) tracked = e.Count
            gps.Device.Start()
            Assert.True(connected)
            ' Pump returns once a position, a speed and a non-zero tracked count have all arrived.
            Assert.True(SerialLine.Pump(gps, gps.NmeaInterpreter, Function() position IsNot Nothing AndAlso speed IsNot Nothing AndAlso tracked > 0))
            Assert.Equal(48.1173, position.Latitude.DecimalDegrees, 4)
            Assert.Equal(11.516667, position.Longitude.DecimalDegrees, 4)
            ' 22.4 knots × 1852 m / 3600 s ≈ 11.52 m/s.
            Assert.Equal(22.4 * 1852 / 3600, speed.ToMetersPerSecond().Value, 2)
            Assert.Equal(10, tracked)
            gps.Device.Stop()
            ' Stop raises Disconnected and clears Enabled.
            Assert.True(disconnected)
            Assert.False(gps.Device.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub SilentUnitRaisesTimeout()
        ' No mode is given, so no unit runs and the line stays silent.
        Using line As New SerialLine(ComPort.COM4), gps As New Receiver(ComPort.COM4)
            Dim timedOut As New ManualResetEvent(False)
            AddHandler gps.Timeout, Sub(s, e) timedOut.Set()
            gps.Device.Start()
            ' As Start does: the device is expected to speak within the timeout.
            gps.Device.IsTimeoutEnabled = True
            ' Waits at most 8 s for the Timeout event.
            Assert.True(timedOut.WaitOne(8000))
            gps.Device.Stop()
        End Using
    End Sub

    <Fact>
    Public Sub PortWithNoDeviceCannotBeOpened()
        ' No SerialLine is made for COM17, so no FENBEREX_COM17 variable points it at a
        ' pseudo-terminal.
        Using gps As New Receiver(ComPort.COM17)
            Dim disconnected As Boolean
            AddHandler gps.Device.Disconnected, Sub(s, e) disconnected = True
            Dim ex As GpsException = Assert.Throws(Of GpsException)(Sub() gps.Device.Start())
            Assert.Equal("The serial port could not be opened.", ex.Message)
            ' A failed Start still raises Disconnected and leaves the device disabled.
            Assert.True(disconnected)
            Assert.False(gps.Device.Enabled)
        End Using
    End Sub

    ' The detector keeps each device's settings as this text and reads them back with Parse.
    <Fact>
    Public Sub SettingsTextParsesBackToTheSameSettings()
        ' The fields are the port, baud rate, data bits, parity letter and stop bits, where 1.5
        ' maps to Bit1Point5.
        Dim settings As DeviceSettings = DeviceSettings.Parse("COM2,57600,7,E,1.5")
        Assert.Equal(BaudRate.Baud57600, settings.BaudRate)
        Assert.Equal(StopBit.Bit1Point5, settings.StopBits)
        Assert.Equal("COM2,57600,7,E,1.5", settings.ToString())
        ' Settings built with only a port and baud rate must also survive ToString followed by
        ' Parse.
        Assert.Equal(BaudRate.Baud14400, DeviceSettings.Parse(New DeviceSettings(ComPort.COM1, BaudRate.Baud14400).ToString()).BaudRate)
    End Sub

#Disable Warning BC40000 ' GetAvailableComPorts is obsolete
    <Fact>
    Public Sub AvailableComPortsAreThoseWithALine()
        Using line As New SerialLine(ComPort.COM6), gps As New Receiver(ComPort.COM6)
            ' During this test only this line's variable is set, so COM6 is the only port listed.
            Assert.Equal(New Integer() {6}, gps.Device.GetAvailableComPorts())
        End Using
    End Sub
#Enable Warning BC40000

End Class
