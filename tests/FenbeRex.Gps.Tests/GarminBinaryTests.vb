Imports System.Threading
Imports FenbeRex.Gps

''' <summary>
''' The Receiver's GarminBinaryInterpreter, Device and SerialPort talking to the stand-in Garmin
''' unit over a serial line. Before Start has passed the licence check the Device refuses to
''' send, so these tests put the host's packets on the line through the Device's SerialPort
''' themselves: the request, and an ACK for each packet the interpreter has taken.
''' </summary>
<Collection("Serial line")>
Public Class GarminBinaryTests

    Private Const DLE As Byte = &H10, ETX As Byte = &H3, ACK As Byte = &H6, NAK As Byte = &H15

    ''' <summary>DLE id size data checksum DLE ETX, with the interpreter's checksum.</summary>
    Private Shared Function Frame(ByVal id As Byte, ByVal data() As Byte) As Byte()
        Dim packet As New List(Of Byte) From {DLE, id, CByte(data.Length)}
        packet.AddRange(data)
        packet.AddRange(New Byte() {0, DLE, ETX})
        Dim output() As Byte = packet.ToArray()
        output(output.Length - 3) = GarminBinaryInterpreter.Checksum(output)
        Return output
    End Function

    ''' <summary>
    ''' The host's side of the line: starts the Receiver's Device, collects what it reads from
    ''' the port and splits it into packets.
    ''' </summary>
    Private NotInheritable Class Host
        Implements IDisposable
        Private ReadOnly Gps As Receiver
        Private ReadOnly Buffer As New List(Of Byte)
        Private ReadOnly Collect As ArrayEventHandler

        Public Sub New(ByVal gps As Receiver)
            Me.Gps = gps
            Collect = Sub(s, e)
                          SyncLock Buffer
                              Buffer.AddRange(e.Array)
                          End SyncLock
                      End Sub
            AddHandler gps.Device.DataReceived, Collect
            gps.Device.Start()
        End Sub

        ''' <summary>The next whole packet from the unit, or Nothing after 10 s.</summary>
        Public Function NextPacket() As Byte()
            Dim deadline As DateTime = DateTime.Now.AddSeconds(10)
            Do While DateTime.Now < deadline
                SyncLock Buffer
                    ' A packet ends at the first DLE ETX whose DLE is not a doubled one.
                    Dim i As Integer = 2
                    Do While i < Buffer.Count - 1
                        If Buffer(i) = DLE AndAlso Buffer(i + 1) = DLE Then
                            i += 2
                        ElseIf Buffer(i) = DLE AndAlso Buffer(i + 1) = ETX Then
                            Dim packet() As Byte = Buffer.GetRange(0, i + 2).ToArray()
                            Buffer.RemoveRange(0, i + 2)
                            Return packet
                        Else
                            i += 1
                        End If
                    Loop
                End SyncLock
                Thread.Sleep(50)
            Loop
            Return Nothing
        End Function

        ''' <summary>
        ''' Hands each packet to the Receiver's interpreter and acknowledges it, until done
        ''' returns True.
        ''' </summary>
        Public Function Converse(ByVal done As Func(Of Boolean)) As Boolean
            Do Until done()
                Dim packet() As Byte = NextPacket()
                If packet Is Nothing Then Return False
                Try
                    DirectCast(Gps.GarminBinaryInterpreter, IGpsDataInterpreter).Parse(packet, False)
                Catch ex As ParsingException
                    ' The interpreter's own ACK of a Records packet cannot go out before Start.
                End Try
                If packet(1) <> ACK AndAlso packet(1) <> NAK Then Send(ACK, packet(1), 0)
            Loop
            Return True
        End Function

        Public Sub Send(ByVal id As Byte, ByVal ParamArray data() As Byte)
            Gps.Device.SerialPort.Write(Frame(id, data))
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            RemoveHandler Gps.Device.DataReceived, Collect
        End Sub
    End Class

    <Fact>
    Public Sub GarminUnitIsIdentifiedFromProductDataAndProtocolArray()
        Using line As New SerialLine(ComPort.COM7, "garmin", "waypoints.txt"), gps As New Receiver(ComPort.COM7), host As New Host(gps)
            Dim identified As Boolean
            AddHandler gps.DeviceIdentified, Sub(s, e) identified = True
            host.Send(&HFE)   ' Product_Rqst, as GarminBinaryInterpreter.Start sends it
            Assert.True(host.Converse(Function() gps.Device.IsProtocolsIdentified))
            With gps.Device
                Assert.True(identified)
                Assert.Equal(Protocol.GarminBinary, .Protocol)
                Assert.Equal(Manufacturer.Garmin, .Manufacturer)
                Assert.Equal(DeviceType.GarmineTrexVista, .Type)
                Assert.Equal("eTrex Vista", .Name)
                Assert.Equal(3.7, CDbl(.SoftwareVersion), 2)
                Assert.Equal(LinkProtocolType.GarminL001, .LinkProtocolType)
                Assert.Equal(DeviceCommandProtocol.GarminA010, .DeviceCommandProtocol)
                Assert.Equal(WaypointType.Garmin108, .WaypointType)
                Assert.Equal(PositionVelocityTimeType.Garmin800, .PositionVelocityTimeType)
                Assert.True(.SupportsWaypoints AndAlso .SupportsPositionVelocityTime)
                Assert.False(.SupportsRoutes OrElse .SupportsTracks OrElse .SupportsAlmanac)
                Assert.True(.SupportsWaypointColor AndAlso .SupportsWaypointSymbol)
                Assert.Contains("Magenta", .GetColors())
                Assert.True(.GetSymbols().Length > 1)
                Assert.True(.GetDisplayModes().Length > 1)
            End With
        End Using
    End Sub

    <Fact>
    Public Sub WaypointsOfTheUnitReachReceiverWaypoints()
        Using line As New SerialLine(ComPort.COM8, "garmin", "waypoints.txt"), gps As New Receiver(ComPort.COM8), host As New Host(gps)
            host.Send(&HFE)
            Assert.True(host.Converse(Function() gps.Device.IsProtocolsIdentified))
            host.Send(&HA, 7, 0)   ' Cmnd_Transfer_Wpt under A010 and L001
            Assert.True(host.Converse(Function() gps.Waypoints.Count = 5))
            Dim zugspitze As Waypoint = gps.Waypoints("ZUGSPI")
            Assert.Equal(47.421111, zugspitze.Latitude.DecimalDegrees, 5)
            Assert.Equal(10.985278, zugspitze.Longitude.DecimalDegrees, 5)
            Assert.Equal(2962, zugspitze.Altitude.ToMeters().Value, 0)
            Assert.Equal("Zugspitze summit", zugspitze.Description)
            Assert.Equal(-73.985664, gps.Waypoints("NEWYRK").Longitude.DecimalDegrees, 5)
        End Using
    End Sub

    <Fact>
    Public Sub PositionVelocityTimeGivesThePositionInDegrees()
        Using line As New SerialLine(ComPort.COM9, "garmin", "waypoints.txt"), gps As New Receiver(ComPort.COM9), host As New Host(gps)
            Dim position As Position = Nothing
            AddHandler gps.PositionReceived, Sub(s, e) position = e.Position
            host.Send(&HFE)
            Assert.True(host.Converse(Function() gps.Device.IsProtocolsIdentified))
            host.Send(&HA, 49, 0)   ' Cmnd_Start_Pvt_Data
            Assert.True(host.Converse(Function() position IsNot Nothing))
            Assert.Equal(48.1173, position.Latitude.DecimalDegrees, 6)
            Assert.Equal(11.516667, position.Longitude.DecimalDegrees, 6)
        End Using
    End Sub

    ' Receiver.Parse hands the bytes to every interpreter that finds its start in them, so a
    ' packet holding "$" (0x24) reaches the NMEA interpreter too.
    <Fact>
    Public Sub PacketHoldingADollarSignLeavesTheProtocolAtGarminBinary()
        Dim gps As New Receiver()
        Dim packet() As Byte = Frame(ACK, New Byte() {&H24, 0})
        DirectCast(gps.GarminBinaryInterpreter, IGpsDataInterpreter).Parse(packet, False)
        Dim changes As Integer
        AddHandler gps.Device.ProtocolChanged, Sub(s, e) changes += 1
        Assert.True(gps.NmeaInterpreter.GetRecognizedPosition(packet).Index > -1)
        Assert.Equal(0, gps.NmeaInterpreter.Parse(packet, False))
        Assert.Equal(Protocol.GarminBinary, gps.Device.Protocol)
        Assert.Equal(0, changes)
    End Sub

    ''' <summary>A Receiver whose unit has sent a Protocol_Array of L001, A010, A100 and waypoint format D(format).</summary>
    Private Shared Function ReceiverOfWaypointFormat(ByVal format As Integer) As Receiver
        Dim gps As New Receiver()
        Dim L As Byte = AscW("L"c), A As Byte = AscW("A"c), D As Byte = AscW("D"c)
        DirectCast(gps.GarminBinaryInterpreter, IGpsDataInterpreter).Parse(Frame(&HFD, New Byte() {L, 1, 0, A, 10, 0, A, 100, 0, D, CByte(format), 0}), False)
        Return gps
    End Function

    <Fact>
    Public Sub WaypointFormatOfTheProtocolArrayDecidesNamesSymbolsAndDisplayModes()
        ' D106: class, 13-byte subclass, position (45 N, 90 E in semicircles), symbol, name, link.
        Dim d106 As New List(Of Byte)(New Byte(13) {})
        d106.AddRange(New Byte() {0, 0, 0, &H20, 0, 0, 0, &H40, 8, 0})
        d106.AddRange(System.Text.Encoding.ASCII.GetBytes("CAMP" & vbNullChar & vbNullChar))
        Dim gps As Receiver = ReceiverOfWaypointFormat(106)
        Assert.Equal(WaypointType.Garmin106, gps.Device.WaypointType)
        DirectCast(gps.GarminBinaryInterpreter, IGpsDataInterpreter).Parse(Frame(&H23, d106.ToArray()), False)
        Assert.Equal(45.0, gps.Waypoints("CAMP").Latitude.DecimalDegrees, 6)
        Assert.Equal(90.0, gps.Waypoints("CAMP").Longitude.DecimalDegrees, 6)
        ' D109: type, class, colour and display, attributes, symbol, 18-byte subclass, position,
        ' altitude, depth, proximity, state, country, time estimate, then name and comment.
        Dim d109 As New List(Of Byte) From {1, 0, &H1F, &H70, 8, 0}
        d109.AddRange(New Byte(17) {})
        d109.AddRange(New Byte() {0, 0, 0, &H20, 0, 0, 0, &H40})
        d109.AddRange(New Byte(15) {})
        d109.AddRange(New Byte() {&HFF, &HFF, &HFF, &HFF})
        d109.AddRange(System.Text.Encoding.ASCII.GetBytes("PEAK" & vbNullChar & "Summit" & New String(vbNullChar, 5)))
        gps = ReceiverOfWaypointFormat(109)
        DirectCast(gps.GarminBinaryInterpreter, IGpsDataInterpreter).Parse(Frame(&H23, d109.ToArray()), False)
        Assert.Equal("Summit", gps.Waypoints("PEAK").Description)
        ' Symbols: D107 takes the D103 set; D109, D154 and D155 the 16-bit set.
        Assert.Contains("Dot", ReceiverOfWaypointFormat(107).Device.GetSymbols())
        For Each format As Integer In New Integer() {109, 154, 155}
            Assert.Contains("WaypointDot", ReceiverOfWaypointFormat(format).Device.GetSymbols())
        Next
        ' D104 has display modes, coded into the D103 names.
        Assert.Equal(New String() {"SymbolAndName", "SymbolOnly", "SymbolAndComment"}, ReceiverOfWaypointFormat(104).Device.GetDisplayModes())
    End Sub

    <Fact>
    Public Sub ProductDataWithAStuffedDleGivesTheUnitsNameAndVersion()
        ' Product id 0x0310 (its 0x10 doubled on the line, then 0x03), version 4.60, "GPSMAP 60".
        Dim data As New List(Of Byte) From {&H10, &H3, &HCC, &H1}
        data.AddRange(System.Text.Encoding.ASCII.GetBytes("GPSMAP 60" & vbNullChar))
        Dim packet As New List(Of Byte)(Frame(&HFF, data.ToArray()))
        packet.Insert(3, DLE)
        Dim gps As New Receiver()
        Assert.Equal(packet.Count, DirectCast(gps.GarminBinaryInterpreter, IGpsDataInterpreter).Parse(packet.ToArray(), False))
        Assert.Equal("GPSMAP 60", gps.Device.Name)
        Assert.Equal(4.6, CDbl(gps.Device.SoftwareVersion), 2)
    End Sub

    <Fact>
    Public Sub PacketWithBadChecksumIsRefused()
        Using line As New SerialLine(ComPort.COM10, "garmin", "waypoints.txt"), gps As New Receiver(ComPort.COM10), host As New Host(gps)
            host.Send(&HFE)
            Dim packet() As Byte = host.NextPacket()
            If packet(1) = ACK Then packet = host.NextPacket()
            Dim damaged() As Byte = CType(packet.Clone(), Byte())
            damaged(3) = damaged(3) Xor CByte(1)   ' a bit of the product id lost on the line
            ' Refused: the interpreter goes to answer with a NAK, which an unstarted Receiver cannot send.
            Dim interpreter As IGpsDataInterpreter = gps.GarminBinaryInterpreter
            Assert.Throws(Of ParsingException)(Sub() interpreter.Parse(damaged, False))
            Assert.False(gps.Device.IsDeviceIdentified)
            interpreter.Parse(packet, False)
            Assert.True(gps.Device.IsDeviceIdentified)
        End Using
    End Sub

End Class
