Imports System.Threading
Imports FenbeRex.Gps

''' <summary>
''' Starts a Receiver on a serial port and prints position, speed, bearing and satellites as
''' the events arrive. When the unit speaks Garmin binary it also prints the unit's identity
''' and lists its waypoints.
''' Usage: SerialReceiver.exe COM3|auto [seconds] [poweroff]   (poweroff: turn a Garmin unit off
''' once its waypoints are in)
''' </summary>
Module Program

    Private WithEvents Gps As Receiver
    Private PowerOffAfterWaypoints As Boolean

    <STAThread()>
    Function Main(ByVal args() As String) As Integer
        Dim port As String = If(args.Length > 0, args(0), "COM3")
        Dim seconds As Integer = If(args.Length > 1, CInt(args(1)), 15)
        PowerOffAfterWaypoints = args.Length > 2 AndAlso args(2) = "poweroff"
        If port.ToLowerInvariant() = "auto" Then
            Gps = New Receiver(New DeviceSettings(ComPort.Automatic))
        Else
            Gps = New Receiver(CType([Enum].Parse(GetType(ComPort), port, True), ComPort), BaudRate.Baud4800)
        End If
        Try
            Gps.Start()
        Catch ex As GpsException
            Console.WriteLine("Cannot start: {0}", ex.Message)
            Return 1
        End Try
        Thread.Sleep(seconds * 1000)
        Gps.Stop()
        Gps.Dispose()
        Return 0
    End Function

    ' Device.Settings keeps what was asked for (Automatic detects again on each reconnect); the
    ' Connecting event carries the port and baud rate actually opened.
    Private Opening As DeviceSettings

    Private Sub Gps_Connecting(ByVal sender As Object, ByVal e As DeviceSettingsEventArgs) Handles Gps.Connecting
        Opening = e.DeviceSettings
    End Sub

    Private Sub Gps_Connected(ByVal sender As Object, ByVal e As EventArgs) Handles Gps.Connected
        Console.WriteLine("Connected on {0} at {1} baud", Opening.ComPort, CInt(Opening.BaudRate))
    End Sub

    Private Sub Gps_DeviceDetected(ByVal sender As Object, ByVal e As DeviceSettingsEventArgs) Handles Gps.DeviceDetected
        Console.WriteLine("Detected  {0}", e.DeviceSettings)
    End Sub

    Private Sub Gps_PositionReceived(ByVal sender As Object, ByVal e As PositionEventArgs) Handles Gps.PositionReceived
        Console.WriteLine("Position  {0}", e.Position.ToString())
    End Sub

    Private Sub Gps_SpeedChanged(ByVal sender As Object, ByVal e As SpeedEventArgs) Handles Gps.SpeedChanged
        Console.WriteLine("Speed     {0}", e.Speed.ToString())
    End Sub

    Private Sub Gps_BearingChanged(ByVal sender As Object, ByVal e As AzimuthEventArgs) Handles Gps.BearingChanged
        Console.WriteLine("Bearing   {0}", e.Azimuth.ToString())
    End Sub

    Private Sub Gps_SatelliteTrackedCountChanged(ByVal sender As Object, ByVal e As SatelliteCountEventArgs) Handles Gps.SatelliteTrackedCountChanged
        Console.WriteLine("Satellites tracked: {0}", e.Count)
    End Sub

    Private Sub Gps_SatelliteFixedCountChanged(ByVal sender As Object, ByVal e As SatelliteCountEventArgs) Handles Gps.SatelliteFixedCountChanged
        Console.WriteLine("Satellites in fix: {0}", e.Count)
    End Sub

    Private Sub Gps_DeviceIdentified(ByVal sender As Object, ByVal e As DeviceEventArgs) Handles Gps.DeviceIdentified
        Dim unit As Device = Gps.Device
        ' Raised once the product data names the model, and again when the protocol array is in.
        If Not unit.IsIdentified Then Exit Sub
        Console.WriteLine("Device    {0} {1}, software {2}", unit.Manufacturer, unit.Name, unit.SoftwareVersion)
        ' The protocol array has told which commands the unit takes, so waypoints can be asked for.
        If unit.SupportsWaypoints Then Gps.Waypoints.Refresh()
    End Sub

    Private Sub Gps_WaypointDownloadBegins(ByVal sender As Object, ByVal e As EventArgs) Handles Gps.WaypointDownloadBegins
        Console.WriteLine("Downloading waypoints")
    End Sub

    Private Sub Gps_WaypointDownloadEnds(ByVal sender As Object, ByVal e As EventArgs) Handles Gps.WaypointDownloadEnds
        Console.WriteLine("Waypoints ({0}):", Gps.Waypoints.Count)
        For i As Integer = 0 To Gps.Waypoints.Count - 1
            Dim w As Waypoint = Gps.Waypoints(i)
            Console.WriteLine("  {0,-8} {1}  {2}", w.Name, New Position(w.Latitude, w.Longitude).ToString(), w.Description)
        Next
        If PowerOffAfterWaypoints Then
            Console.WriteLine("Powering off the unit")
            Gps.Device.PowerOff()
        End If
    End Sub

    Private Sub Gps_PoweredOff(ByVal sender As Object, ByVal e As EventArgs) Handles Gps.PoweredOff
        Console.WriteLine("Powered off")
    End Sub

    Private Sub Gps_Timeout(ByVal sender As Object, ByVal e As EventArgs) Handles Gps.Timeout
        Console.WriteLine("The unit does not answer")
    End Sub

    Private Sub Gps_ErrorOccurred(ByVal sender As Object, ByVal e As ErrorEventArgs) Handles Gps.ErrorOccurred
        Console.WriteLine("Error     {0}", e.GpsException.Message)
    End Sub

    Private Sub Gps_ParsingErrorOccurred(ByVal sender As Object, ByVal e As ParsingErrorEventArgs) Handles Gps.ParsingErrorOccurred
        Console.WriteLine("Error     {0}", e.ParsingException.Message)
    End Sub

    Private Sub Gps_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles Gps.Disconnected
        Console.WriteLine("Disconnected")
    End Sub

End Module
