' Stand-in GPS unit on a serial line, for the tests and the README runs (started by ../gps-device.sh).
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Collections.Concurrent
Imports System.Globalization
Imports System.Linq

''' <summary>
''' Stand-in for a GPS unit on a serial line (the far end of a pseudo-terminal pair, see
''' stubs/gps-device.sh).
''' "nmea" mode replays an NMEA-0183 log line by line, one burst of sentences per interval.
''' "garmin" mode plays a Garmin unit speaking Garmin binary over the serial link protocol of
''' Garmin's device interface specification: it answers Product_Rqst with Product_Data and the
''' Protocol_Array, Cmnd_Transfer_Wpt with Records, one D108 waypoint packet per waypoint of its
''' data file and Xfer_Cmplt, Cmnd_Transfer_Posn with D700, Cmnd_Transfer_Time with D600,
''' Cmnd_Start_Pvt_Data with a D800 packet each second, and Cmnd_Turn_Off_Pwr by going silent.
''' It acknowledges each good packet, NAKs a bad checksum, and resends an unacknowledged packet.
''' </summary>
Module GpsDevice

    Const DLE As Byte = &H10, ETX As Byte = &H3, ACK As Byte = &H6, NAK As Byte = &H15
    Const PidCommand As Byte = 10, PidXferCmplt As Byte = 12, PidDateTime As Byte = 14
    Const PidPosition As Byte = 17, PidRecords As Byte = 27, PidWaypoint As Byte = 35
    Const PidPvt As Byte = 51, PidProtocolArray As Byte = 253, PidProductRqst As Byte = 254, PidProductData As Byte = 255
    Const ResendAfterMs As Integer = 2000, Attempts As Integer = 3

    Private Output As FileStream
    Private ReadOnly Inc As CultureInfo = CultureInfo.InvariantCulture

    Function Main(ByVal args() As String) As Integer
        If args.Length < 3 OrElse (args(0) <> "nmea" AndAlso args(0) <> "garmin") Then
            Console.Error.WriteLine("usage: GpsDevice.exe nmea|garmin <port path> <data file> [interval ms] [once]")
            Return 2
        End If
        Dim interval As Integer = If(args.Length > 3, Integer.Parse(args(3), Inc), 1000)
        Output = New FileStream(args(1), FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        If args(0) = "nmea" Then
            ReplayNmea(File.ReadAllLines(args(2)), interval, args.Length > 4 AndAlso args(4) = "once")
        Else
            PlayGarmin(New FileStream(args(1), FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1), GarminData.Load(args(2)))
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Sends each line with CR LF. A line that starts the same sentence as the first line of
    ''' the log begins a new second, so the replay waits one interval before it.
    ''' </summary>
    Sub ReplayNmea(ByVal lines() As String, ByVal interval As Integer, ByVal once As Boolean)
        lines = Array.FindAll(lines, Function(l) l.StartsWith("$"))
        Dim first As String = lines(0).Split(","c)(0)
        Do
            For i As Integer = 0 To lines.Length - 1
                If i > 0 AndAlso lines(i).Split(","c)(0) = first Then Thread.Sleep(interval)
                Write(Encoding.ASCII.GetBytes(lines(i) & vbCrLf))
                Console.WriteLine(lines(i))
            Next
            Thread.Sleep(interval)
        Loop Until once
        Console.WriteLine("(log replayed)")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Sub Write(ByVal bytes() As Byte)
        SyncLock Output
            Output.Write(bytes, 0, bytes.Length)
            Output.Flush()
        End SyncLock
    End Sub

#Region " Garmin link layer "

    ''' <summary>A packet as received: id, unstuffed data, and whether its checksum held.</summary>
    Class Packet
        Public Id As Byte
        Public Data() As Byte
        Public ChecksumOk As Boolean
    End Class

    Function Checksum(ByVal id As Byte, ByVal data() As Byte) As Byte
        Dim sum As Integer = id + data.Length
        For Each b As Byte In data
            sum += b
        Next
        Return CByte((256 - (sum And 255)) And 255)
    End Function

    ''' <summary>DLE id size data checksum DLE ETX, with each DLE in size, data and checksum doubled.</summary>
    Function Frame(ByVal id As Byte, ByVal data() As Byte) As Byte()
        Dim body As New List(Of Byte)
        body.Add(CByte(data.Length))
        body.AddRange(data)
        body.Add(Checksum(id, data))
        Dim output As New List(Of Byte) From {DLE, id}
        For Each b As Byte In body
            output.Add(b)
            If b = DLE Then output.Add(DLE)
        Next
        output.Add(DLE)
        output.Add(ETX)
        Return output.ToArray()
    End Function

    ''' <summary>Splits the incoming byte stream into packets and queues them.</summary>
    Sub ReadPackets(ByVal input As Stream, ByVal packets As BlockingCollection(Of Packet))
        Dim raw As New List(Of Byte)
        Dim inPacket As Boolean, afterDle As Boolean
        Do
            Dim b As Integer = input.ReadByte()
            If b < 0 Then Thread.Sleep(50) : Continue Do
            If Not inPacket Then
                ' Bytes outside a packet are line noise until a DLE that is not a trailer.
                If b = DLE Then inPacket = True : afterDle = False : raw.Clear()
                Continue Do
            End If
            If afterDle Then
                afterDle = False
                If b = DLE Then
                    raw.Add(DLE)
                ElseIf b = ETX Then
                    inPacket = False
                    If raw.Count >= 3 Then
                        Dim p As New Packet With {.Id = raw(0), .Data = raw.GetRange(2, raw.Count - 3).ToArray()}
                        p.ChecksumOk = raw(1) = p.Data.Length AndAlso Checksum(p.Id, p.Data) = raw(raw.Count - 1)
                        packets.Add(p)
                    End If
                Else
                    raw.Clear() : raw.Add(CByte(b)) ' a lone DLE started a new packet
                End If
            ElseIf b = DLE Then
                afterDle = True
            Else
                raw.Add(CByte(b))
            End If
        Loop
    End Sub

#End Region

#Region " Garmin application layer "

    ''' <summary>
    ''' Runs the unit: acknowledges what it receives, answers commands, and sends its own
    ''' packets one at a time, each waiting for the host's ACK.
    ''' </summary>
    Sub PlayGarmin(ByVal input As Stream, ByVal unit As GarminData)
        Dim packets As New BlockingCollection(Of Packet)
        Dim reader As New Thread(Sub() ReadPackets(input, packets)) With {.IsBackground = True}
        reader.Start()
        Dim pending As New Queue(Of Byte())
        Dim inFlight() As Byte = Nothing
        Dim tries As Integer
        Dim deadline As DateTime
        Dim nextPvt As DateTime = DateTime.MaxValue
        Do
            If inFlight Is Nothing AndAlso pending.Count > 0 Then
                inFlight = pending.Dequeue() : tries = 1 : deadline = DateTime.UtcNow.AddMilliseconds(ResendAfterMs)
                Write(inFlight)
            End If
            Dim wakeAt As DateTime = If(inFlight Is Nothing, nextPvt, If(deadline < nextPvt, deadline, nextPvt))
            Dim wait As Integer = CInt(Math.Max(0, Math.Min(1000, (wakeAt - DateTime.UtcNow).TotalMilliseconds)))
            Dim p As Packet = Nothing
            If packets.TryTake(p, wait) Then
                If p.Id = ACK Then
                    If inFlight IsNot Nothing AndAlso p.Data.Length > 0 AndAlso p.Data(0) = inFlight(1) Then inFlight = Nothing
                ElseIf p.Id = NAK Then
                    If inFlight IsNot Nothing Then Write(inFlight)
                ElseIf Not p.ChecksumOk Then
                    Console.WriteLine("bad checksum on packet {0}: NAK", p.Id)
                    Write(Frame(NAK, New Byte() {p.Id, 0}))
                Else
                    Write(Frame(ACK, New Byte() {p.Id, 0}))
                    Select Case p.Id
                        Case PidProductRqst
                            Console.WriteLine("Product_Rqst")
                            pending.Enqueue(Frame(PidProductData, unit.ProductData()))
                            pending.Enqueue(Frame(PidProtocolArray, unit.ProtocolArray()))
                        Case PidCommand
                            Dim command As Integer = If(p.Data.Length >= 2, BitConverter.ToInt16(p.Data, 0), -1)
                            Console.WriteLine("command {0}", command)
                            Select Case command
                                Case 0 ' Cmnd_Abort_Transfer
                                    pending.Clear() : inFlight = Nothing
                                Case 2 ' Cmnd_Transfer_Posn
                                    pending.Enqueue(Frame(PidPosition, unit.D700()))
                                Case 5 ' Cmnd_Transfer_Time
                                    pending.Enqueue(Frame(PidDateTime, unit.D600(DateTime.UtcNow)))
                                Case 7 ' Cmnd_Transfer_Wpt
                                    pending.Enqueue(Frame(PidRecords, BitConverter.GetBytes(CShort(unit.Waypoints.Count))))
                                    For Each w As Waypoint In unit.Waypoints
                                        pending.Enqueue(Frame(PidWaypoint, w.D108()))
                                    Next
                                    pending.Enqueue(Frame(PidXferCmplt, BitConverter.GetBytes(CShort(command))))
                                Case 8 ' Cmnd_Turn_Off_Pwr
                                    Console.WriteLine("power off")
                                    Return
                                Case 49 ' Cmnd_Start_Pvt_Data
                                    nextPvt = DateTime.UtcNow
                                Case 50 ' Cmnd_Stop_Pvt_Data
                                    nextPvt = DateTime.MaxValue
                            End Select
                        Case Else
                            Console.WriteLine("host packet {0} acknowledged", p.Id)
                    End Select
                End If
            End If
            If inFlight IsNot Nothing AndAlso DateTime.UtcNow >= deadline Then
                If tries < Attempts Then
                    tries += 1 : deadline = DateTime.UtcNow.AddMilliseconds(ResendAfterMs)
                    Console.WriteLine("packet {0} not acknowledged: sent again", inFlight(1))
                    Write(inFlight)
                Else
                    Console.WriteLine("packet {0} never acknowledged", inFlight(1))
                    inFlight = Nothing
                End If
            End If
            ' PVT data streams without acknowledgements, once a second.
            If DateTime.UtcNow >= nextPvt Then
                Write(Frame(PidPvt, unit.D800(DateTime.UtcNow)))
                nextPvt = DateTime.UtcNow.AddSeconds(1)
            End If
        Loop
    End Sub

#End Region

End Module

''' <summary>
''' The unit described by a data file: one "product", "protocols" and "position" line, then
''' one "waypoint" line per waypoint (name, latitude, longitude, altitude in metres, comment).
''' </summary>
Class GarminData
    Public ProductId As Short
    Public SoftwareVersion As Double
    Public Description As String
    Public Protocols As New List(Of String)
    Public Latitude, Longitude, Altitude As Double
    Public Waypoints As New List(Of Waypoint)

    Shared Function Load(ByVal path As String) As GarminData
        Dim inc As CultureInfo = CultureInfo.InvariantCulture
        Dim d As New GarminData
        For Each line As String In File.ReadAllLines(path)
            line = line.Trim()
            If line = "" OrElse line.StartsWith("#") Then Continue For
            Dim f() As String = line.Split(New Char() {" "c, ChrW(9)}, StringSplitOptions.RemoveEmptyEntries)
            Select Case f(0)
                Case "product"
                    d.ProductId = Short.Parse(f(1), inc)
                    d.SoftwareVersion = Double.Parse(f(2), inc)
                    d.Description = String.Join(" ", f, 3, f.Length - 3)
                Case "protocols"
                    d.Protocols.AddRange(f.Skip(1))
                Case "position"
                    d.Latitude = Double.Parse(f(1), inc) : d.Longitude = Double.Parse(f(2), inc) : d.Altitude = Double.Parse(f(3), inc)
                Case "waypoint"
                    d.Waypoints.Add(New Waypoint With {.Name = f(1), .Latitude = Double.Parse(f(2), inc),
                        .Longitude = Double.Parse(f(3), inc), .Altitude = Single.Parse(f(4), inc),
                        .Comment = String.Join(" ", f, 5, f.Length - 5)})
                Case Else
                    Throw New InvalidDataException("Unknown line in " & path & ": " & line)
            End Select
        Next
        Return d
    End Function

    ''' <summary>Product_Data: product id, software version x 100, description, NUL.</summary>
    Function ProductData() As Byte()
        Dim b As New List(Of Byte)
        b.AddRange(BitConverter.GetBytes(ProductId))
        b.AddRange(BitConverter.GetBytes(CShort(Math.Round(SoftwareVersion * 100))))
        b.AddRange(Encoding.ASCII.GetBytes(Description))
        b.Add(0)
        Return b.ToArray()
    End Function

    ''' <summary>Protocol_Array: a tag character and a 16-bit number per protocol, e.g. "A010".</summary>
    Function ProtocolArray() As Byte()
        Dim b As New List(Of Byte)
        For Each p As String In Protocols
            b.Add(CByte(AscW(p(0))))
            b.AddRange(BitConverter.GetBytes(Short.Parse(p.Substring(1), CultureInfo.InvariantCulture)))
        Next
        Return b.ToArray()
    End Function

    ''' <summary>D700: latitude and longitude as doubles in radians.</summary>
    Function D700() As Byte()
        Return BitConverter.GetBytes(Latitude * Math.PI / 180).Concat(BitConverter.GetBytes(Longitude * Math.PI / 180)).ToArray()
    End Function

    ''' <summary>D600: month, day, year (16 bits), hour (16 bits), minute, second.</summary>
    Function D600(ByVal t As DateTime) As Byte()
        Dim b As New List(Of Byte) From {CByte(t.Month), CByte(t.Day)}
        b.AddRange(BitConverter.GetBytes(CShort(t.Year)))
        b.AddRange(BitConverter.GetBytes(CShort(t.Hour)))
        b.Add(CByte(t.Minute))
        b.Add(CByte(t.Second))
        Return b.ToArray()
    End Function

    ''' <summary>
    ''' D800: alt, epe, eph, epv (floats), fix (16 bits, 3 = 3D), time of week (double),
    ''' position in radians (two doubles), east, north, up velocity, mean sea level height
    ''' (floats), leap seconds (16 bits), week number days (32 bits).
    ''' </summary>
    Function D800(ByVal t As DateTime) As Byte()
        Dim gpsEpoch As New DateTime(1980, 1, 6, 0, 0, 0, DateTimeKind.Utc)
        Dim days As Integer = CInt(Math.Floor((t - gpsEpoch).TotalDays))
        Dim weekStart As Integer = days - days Mod 7
        Dim b As New List(Of Byte)
        b.AddRange(BitConverter.GetBytes(CSng(Altitude)))
        b.AddRange(BitConverter.GetBytes(5.0F))
        b.AddRange(BitConverter.GetBytes(4.0F))
        b.AddRange(BitConverter.GetBytes(3.0F))
        b.AddRange(BitConverter.GetBytes(CShort(3)))
        b.AddRange(BitConverter.GetBytes((t - gpsEpoch.AddDays(weekStart)).TotalSeconds))
        b.AddRange(D700())
        b.AddRange(BitConverter.GetBytes(0.0F))
        b.AddRange(BitConverter.GetBytes(0.0F))
        b.AddRange(BitConverter.GetBytes(0.0F))
        b.AddRange(BitConverter.GetBytes(0.0F))
        b.AddRange(BitConverter.GetBytes(CShort(18)))
        b.AddRange(BitConverter.GetBytes(weekStart))
        Return b.ToArray()
    End Function
End Class

Class Waypoint
    Public Name, Comment As String
    Public Latitude, Longitude As Double
    Public Altitude As Single

    Shared Function Semicircles(ByVal degrees As Double) As Integer
        Return CInt(Math.Round(degrees * 2147483648.0 / 180))
    End Function

    ''' <summary>
    ''' D108: class, color, display, attributes (0x60), symbol (16 bits), subclass (18 bytes),
    ''' latitude and longitude in semicircles, altitude, depth, proximity (floats; 1.0E25 means
    ''' none), state and country codes (2 bytes each), then ident, comment, facility, city,
    ''' address and cross road, each NUL-terminated.
    ''' </summary>
    Function D108() As Byte()
        Dim b As New List(Of Byte) From {0, 255, 0, &H60}
        b.AddRange(BitConverter.GetBytes(CShort(18)))   ' symbol: waypoint dot
        b.AddRange(New Byte() {0, 0, 0, 0, 0, 0})
        b.AddRange(Enumerable.Repeat(CByte(255), 12))
        b.AddRange(BitConverter.GetBytes(Semicircles(Latitude)))
        b.AddRange(BitConverter.GetBytes(Semicircles(Longitude)))
        b.AddRange(BitConverter.GetBytes(Altitude))
        b.AddRange(BitConverter.GetBytes(1.0E+25F))
        b.AddRange(BitConverter.GetBytes(1.0E+25F))
        b.AddRange(Encoding.ASCII.GetBytes("    "))
        For Each s As String In New String() {Name, Comment, "", "", "", ""}
            b.AddRange(Encoding.ASCII.GetBytes(s))
            b.Add(0)
        Next
        Return b.ToArray()
    End Function
End Class
