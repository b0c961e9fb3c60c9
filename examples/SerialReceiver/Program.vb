Imports System.Threading
Imports FenbeRex.Gps

''' <summary>
''' Starts a Receiver on a serial port and prints position, speed, bearing and satellites as
''' the events arrive. When the unit speaks Garmin binary it also prints the unit's identity
''' and lists its waypoints.
''' Usage: SerialReceiver.exe COM3|auto [seconds] [poweroff]
''' </summary>
Module Program

    Private WithEvents Gps As Receiver

    <STAThread()>
    Function Main(ByVal args() As String) As Integer
        Dim port As String = If(args.Length > 0, args(0), "COM3")
        Dim seconds As Integer = If(args.Length > 1, CInt(args(1)), 15)
        If port.ToLowerInvariant() = "auto" Then
            Gps = New Receiver(New DeviceSettings(ComPort.Automatic))
        Else
            Gps = New Receiver(CType([Enum].Parse(GetType(ComPort), port, True), ComPort), BaudRate.Baud4800)
        End If
        Gps.Start()
        Thread.Sleep(seconds * 1000)
        If args.Length > 2 AndAlso args(2) = "poweroff" Then
            Console.WriteLine("Powering off the unit")
            Gps.Device.PowerOff()
        End If
        Gps.Stop()
        Gps.Dispose()
        Return 0
    End Function

    Private Sub Gps_Connected(ByVal sender As Object, ByVal e As EventArgs) Handles Gps.Connected
        Console.WriteLine("Connected on {0} at {1} baud", Gps.Device.Settings.ComPort, CInt(Gps.Device.Settings.BaudRate))
    End Sub

    Private Sub Gps_PositionReceived(ByVal sender As Object, ByVal e As PositionEventArgs) Handles Gps.PositionReceived
        Console.WriteLine("Position  {0}", e.Position)
    End Sub

    Private Sub Gps_SpeedChanged(ByVal sender As Object, ByVal e As SpeedEventArgs) Handles Gps.SpeedChanged
        Console.WriteLine("Speed     {0}", e.Speed)
    End Sub

    Private Sub Gps_BearingChanged(ByVal sender As Object, ByVal e As AzimuthEventArgs) Handles Gps.BearingChanged
        Console.WriteLine("Bearing   {0}", e.Azimuth)
    End Sub

    Private Sub Gps_SatelliteTrackedCountChanged(ByVal sender As Object, ByVal e As SatelliteCountEventArgs) Handles Gps.SatelliteTrackedCountChanged
        Console.WriteLine("Satellites tracked: {0}", e.Count)
    End Sub

    Private Sub Gps_SatelliteFixedCountChanged(ByVal sender As Object, ByVal e As SatelliteCountEventArgs) Handles Gps.SatelliteFixedCountChanged
        Console.WriteLine("Satellites in fix: {0}", e.Count)
    End Sub

    Private Sub Gps_DeviceIdentified(ByVal sender As Object, ByVal e As DeviceEventArgs) Handles Gps.DeviceIdentified
        Dim unit As Device = Gps.Device
        Console.WriteLine("Device    {0} {1}, software {2}", unit.Manufacturer, unit.Name, unit.SoftwareVersion)
        ' Waypoints can be asked for once the protocol array has told which commands the unit takes.
        If unit.IsIdentified AndAlso unit.SupportsWaypoints Then Gps.Waypoints.Refresh()
    End Sub

    Private Sub Gps_WaypointDownloadEnds(ByVal sender As Object, ByVal e As EventArgs) Handles Gps.WaypointDownloadEnds
        Console.WriteLine("Waypoints ({0}):", Gps.Waypoints.Count)
        For i As Integer = 0 To Gps.Waypoints.Count - 1
            Dim w As Waypoint = Gps.Waypoints(i)
            Console.WriteLine("  {0,-8} {1}  {2}", w.Name, New Position(w.Latitude, w.Longitude), w.Description)
        Next
    End Sub

    Private Sub Gps_Timeout(ByVal sender As Object, ByVal e As EventArgs) Handles Gps.Timeout
        Console.WriteLine("The unit does not answer")
    End Sub

    Private Sub Gps_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles Gps.Disconnected
        Console.WriteLine("Disconnected")
    End Sub

End Module
