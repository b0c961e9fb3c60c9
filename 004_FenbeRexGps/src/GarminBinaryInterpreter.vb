' Decodes Garmin binary packets from a receiver, raises the interpreter events for time, position,
' fix, device identity and waypoints, and writes commands and acknowledgements back through
' Receiver.Device. IGpsDataInterpreter_Parse cuts each DLE-framed packet out of the incoming
' bytes, collapses doubled DLEs and hands the frame to ParsePacket. ParsePacket handles ACK and
' NACK, checks the checksum and dispatches on a record type decoded for the current link protocol.
' Identification is a chain: Start or Identify requests product data, ParseProductData then
' requests the protocol list, and ParseTransferDeviceProtocols stores the link protocol, command
' protocol and data formats that later sending and parsing depend on.
Imports System.Text
Imports System.Globalization
Imports System.Threading

''' <summary>
''' SendAndWait and ParsePacket coordinate through IsWaitingForResponse and
''' IsAcknowledgementReceived. Send leaves LastSentPacket for ParsePacket to resend on a NACK, and
''' it arms IsWaitingForFirstWaypoint for ParseWaypoint. Dispose releases the watchdog timer through
''' Stop.
''' </summary>
Friend Class GarminBinaryInterpreter
    Implements IGpsDataInterpreter, IDisposable

#Region " Events "

    ''' <summary>
    ''' Raised with each D800 packet's horizontal error in meters, read from the float at offset 11.
    ''' </summary>
    Public Event HorizontalErrorChanged As PositionErrorEventHandler Implements IGpsDataInterpreter.HorizontalErrorChanged

    ''' <summary>
    ''' Raised by ParseCurrentPosition and by each decoded D800 packet, with the location converted
    ''' from radians to degrees.
    ''' </summary>
    Public Event PositionReceived As PositionEventHandler Implements IGpsDataInterpreter.PositionReceived

    ''' <summary>
    ''' Raised by ParseWaypoint on the first waypoint packet after Send issued TransferWaypoints,
    ''' before that waypoint's own WaypointDownloaded.
    ''' </summary>
    Public Event WaypointDownloadBegins As EventHandler Implements IGpsDataInterpreter.WaypointDownloadBegins

    ''' <summary>
    ''' Raised with each D800 packet's error figure read from the float at offset 7, labelled
    ''' PositionErrorType.Mean.
    ''' </summary>
    Public Event PositionErrorChanged As PositionErrorEventHandler Implements IGpsDataInterpreter.PositionErrorChanged

    ''' <summary>
    ''' Raised by ParseTransferComplete when the finished command decodes as TransferWaypoints.
    ''' </summary>
    Public Event WaypointDownloadEnds As EventHandler Implements IGpsDataInterpreter.WaypointDownloadEnds

    ''' <summary>
    ''' The type-specific parse methods raise this instead of throwing when a packet cannot be
    ''' decoded, and then return the Function default of False.
    ''' </summary>
    Public Event ParsingErrorOccurred As ParsingErrorEventHandler Implements IGpsDataInterpreter.ParsingErrorOccurred

    Public Event WaypointDownloaded As WaypointEventHandler Implements IGpsDataInterpreter.WaypointDownloaded

    ''' <summary>
    ''' Binary packets carry no sentence text, so each recognized packet is reported with a
    ''' descriptive text in parentheses instead.
    ''' </summary>
    Public Event SentenceReceived As SentenceEventHandler Implements IGpsDataInterpreter.SentenceReceived

    Public Event FixQualityChanged As FixQualityEventHandler Implements IGpsDataInterpreter.FixQualityChanged

    ''' <summary>
    ''' Raised on every D800 packet whose fix code is 2 to 5, not only when a fix is first gained.
    ''' </summary>
    Public Event FixObtained As EventHandler Implements IGpsDataInterpreter.FixObtained

    Public Event VerticalErrorChanged As PositionErrorEventHandler Implements IGpsDataInterpreter.VerticalErrorChanged

    Public Event FixModeChanged As FixModeEventHandler Implements IGpsDataInterpreter.FixModeChanged

    Public Event UtcDateTimeChanged As DateTimeEventHandler Implements IGpsDataInterpreter.UtcDateTimeChanged

    Public Event FixMethodChanged As FixMethodEventHandler Implements IGpsDataInterpreter.FixMethodChanged

    ''' <summary>
    ''' Raised when the device sends a NACK and when an incoming packet fails its checksum.
    ''' </summary>
    Public Event UnrecognizedSentenceReceived As SentenceEventHandler Implements IGpsDataInterpreter.UnrecognizedSentenceReceived

    Public Event FixLost As EventHandler Implements IGpsDataInterpreter.FixLost

    ''' <summary>
    ''' Raised when a SentenceReceived or WaypointDownloaded handler throws inside one of the
    ''' guarded blocks, so the exception is not reported as a parsing error and the packet still
    ''' counts as parsed; WatchDog also uses it.
    ''' </summary>
    Public Event ErrorOccurred As ErrorEventHandler Implements IGpsDataInterpreter.ErrorOccurred
    Public Event AltitudeChanged As DistanceEventHandler Implements IGpsDataInterpreter.AltitudeChanged
    Public Event BearingChanged As AzimuthEventHandler Implements IGpsDataInterpreter.BearingChanged
    Public Event SpeedChanged As SpeedEventHandler Implements IGpsDataInterpreter.SpeedChanged
    Public Event VerticalSpeedChanged As SpeedEventHandler Implements IGpsDataInterpreter.VerticalSpeedChanged


#End Region

#Region " Private data "
    ''' <summary>
    ''' Framing bytes: each packet starts with DLE and ends with DLE ETX, a DLE inside the packet
    ''' body is sent doubled, and ACK or NACK in byte 1 marks a packet as an acknowledgement or a
    ''' rejection.
    ''' </summary>
    Private Const DLE As Integer = &H10
    Private Const ETX As Integer = &H3
    Private Const ACK As Integer = &H6
    Private Const NACK As Integer = &H15

    'Link protocol layer
    Private pReceiver As Receiver

    'Application protocol layer
    Private IsWaitingForFirstWaypoint As Boolean
    Private IsWaitingForFirstRoute As Boolean
    Private IsWaitingForFirstTrackLog As Boolean
    Private IsWaitingForWaypoints As Boolean
    ''' <summary>
    ''' Set by SendAndWait before sending and cleared by ParsePacket on ACK or NACK, or by
    ''' WaitForResponse on timeout; MonitorWaitForResponse polls it.
    ''' </summary>
    Private IsWaitingForResponse As Boolean
    ''' <summary>
    ''' Reset to False at the start of every ParsePacket call and set True only by an ACK, so it
    ''' reflects the most recently parsed packet, not a particular command.
    ''' </summary>
    Private IsAcknowledgementReceived As Boolean
    ''' <summary>
    ''' Holds the last frame built by Send so a NACK can be answered by resending it; an ACK clears
    ''' it, and SendAndWait and the acknowledgement senders never store a frame here.
    ''' </summary>
    Private LastSentPacket() As Byte
    ''' <summary>
    ''' A new thread is created for every WaitForResponse call that finds a response still pending.
    ''' </summary>
    Private WaitForResponseThread As Thread
    ''' <summary>
    ''' Set by the format-specific waypoint parsers so ParseWaypoint can raise WaypointDownloaded
    ''' with the decoded item.
    ''' </summary>
    Private CurrentWaypoint As Waypoint
    ''' <summary>
    ''' Replaced by a new instance in Start and set to Nothing by Stop.
    ''' </summary>
    Private WatchDogTimerState As New TimerState
    ''' <summary>
    ''' Created by Start to call WatchDog every second and disposed by Stop; Start creates it only
    ''' when it is Nothing.
    ''' </summary>
    Private WatchDogTimer As Threading.Timer

#End Region

#Region " Public interface "

    ''' <summary>
    ''' Only stores the receiver; nothing is sent to the device until Start or Identify runs.
    ''' </summary>
    Public Sub New(ByVal gpsReceiver As Receiver)
        Me.Receiver = gpsReceiver
    End Sub

#Region " Methods "

    ''' <summary>
    ''' Works on a whole frame or on a frame still being built. When present, a leading DLE and a
    ''' trailing DLE ETX are trimmed, and the loop stops one byte short of the new end, so the byte
    ''' just before DLE ETX, where the checksum sits, is excluded. The bytes summed are the record
    ''' id, size and payload, and a doubled DLE counts once. Example for an 8-byte command frame
    ''' with id 10, size 2 and code 7: 10 + 2 + 7 + 0 = 19, so the checksum is 256 - 19 = 237.
    ''' </summary>
    Friend Shared Function Checksum(ByVal data() As Byte) As Byte
        Try
            Dim total As Integer
            Dim index As Integer = 0
            If data(index) = DLE Then index += 1
            Dim lastIndex As Integer = data.Length - 1
            If data(lastIndex) = ETX Then lastIndex -= 1
            If data(lastIndex) = DLE Then lastIndex -= 1
            For i As Integer = index To lastIndex - 1
                total += data(i)    'Sum all bytes
                ' The second DLE of a doubled pair is skipped by moving the loop variable, so a
                ' data byte sent as DLE DLE adds its value once.
                If data(i) = DLE And data(i + 1) = DLE Then
                    i += 1
                End If
            Next
            ' And binds looser than subtraction, so this is (256 - total) And 255, which keeps the
            ' result in 0 to 255 when total exceeds 256: a total of 300 gives -44 And 255 = 212,
            ' and 300 + 212 is a multiple of 256.
            Checksum = CByte(256 - total And 255)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Runs on the thread started by WaitForResponse and ends once IsWaitingForResponse is cleared,
    ''' noticing the change up to 300 ms late.
    ''' </summary>
    Private Sub MonitorWaitForResponse()
        While (IsWaitingForResponse = True)
            Threading.Thread.Sleep(300)
        End While
    End Sub

    ''' <summary>
    ''' Starts the polling thread and blocks until it ends or the timeout passes; a timeout
    ''' clears IsWaitingForResponse, which ends the poll.
    ''' </summary>
    Friend Function WaitForResponse(ByVal millisecondsTimeout As Integer) As Boolean
        ' If an ACK or NACK already cleared the flag before this call, no thread is started and
        ' the method returns at once.
        If IsWaitingForResponse Then
            Try
                WaitForResponseThread = New Thread(New ThreadStart(AddressOf MonitorWaitForResponse))
                With WaitForResponseThread
                    .Start()
                    If Not .Join(millisecondsTimeout) Then IsWaitingForResponse = False
                End With
            Catch ex As Exception
                Throw New GpsException("Error while starting a thread which waits for a response from a Garmin® device.", ex)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Expects one frame with doubled DLEs already collapsed: byte 0 DLE, byte 1 packet id, byte 2
    ''' payload size, payload from byte 3, then checksum, DLE and ETX. ACK and NACK packets are
    ''' handled before any checksum test, and every other packet must match its checksum before it
    ''' is dispatched. NACKs and Records, Track and TrackHeader packets leave the result at the
    ''' Function default of False.
    ''' </summary>
    Public Function ParsePacket(ByVal data() As Byte, ByVal parsePartial As Boolean) As Boolean
        Dim id As GarminRecordType
        Try
            IsAcknowledgementReceived = False
            ' Any framed packet, even an acknowledgement, marks the device as speaking the Garmin
            ' binary protocol.
            Receiver.Device.SetProtocol(Protocol.GarminBinary)
            Select Case data(1)
                Case ACK
                    IsAcknowledgementReceived = True
                    IsWaitingForResponse = False
                    LastSentPacket = Nothing
                    ' Byte 3 of an acknowledgement holds the id of the acknowledged packet,
                    ' decoded for the current link protocol; an id with no mapping decodes to the
                    ' enum's zero value.
                    RaiseEvent SentenceReceived(Me, New SentenceEventArgs("(Garmin binary acknowledgement of " & GetRecordType(data(3)).ToString & " command)", SentenceType.Recognized))
                    ParsePacket = True
                Case NACK
                    IsAcknowledgementReceived = False
                    IsWaitingForResponse = False
                    RaiseEvent UnrecognizedSentenceReceived(Me, New SentenceEventArgs("(Garmin " & GetRecordType(data(3)).ToString & " type was not acknowledged, resending)", SentenceType.Unrecognized))
                    ' Only Send stores a frame here, so a NACK resends the most recent Send frame
                    ' not yet cleared by an ACK, or nothing at all.
                    If Not LastSentPacket Is Nothing Then
                        Receiver.Device.Send(LastSentPacket)
                    End If
                Case Else
                    ' Before the protocol list is parsed the link protocol is unidentified, and
                    ' only &HFD, &HFE and &HFF decode to a known type.
                    id = GetRecordType(data(1))
                    ' After RemoveDoubleDle the checksum sits third from the end, just before DLE
                    ' ETX.
                    If Checksum(data) = data(data.Length - 3) Then
                        Receiver.Device.SetProtocol(Protocol.GarminBinary)
                        Select Case id
                            Case GarminRecordType.Almanac
                                ParsePacket = ParseAlmanac(data)
                            Case GarminRecordType.DateTime
                                ParsePacket = ParseDateTime(data)
                            Case GarminRecordType.Position
                                ParsePacket = ParseCurrentPosition(data)
                            Case GarminRecordType.ProductData
                                ParsePacket = ParseProductData(data)
                            Case GarminRecordType.PositionVelocityTime
                                ParsePacket = ParsePositionVelocityTime(data)
                            Case GarminRecordType.Records
                                ' A Records packet is only acknowledged; the records that follow
                                ' arrive as packets of their own.
                                CommandAcknowledge(GarminRecordType.Records)
                            Case GarminRecordType.TransferDeviceProtocols
                                ParsePacket = ParseTransferDeviceProtocols(data)
                            Case GarminRecordType.Waypoint
                                ParsePacket = ParseWaypoint(data, False)
                            Case GarminRecordType.TransferComplete
                                ParsePacket = ParseTransferComplete(data)
                            Case GarminRecordType.Track
                            Case GarminRecordType.TrackHeader
                            Case Else
                                ParsePacket = True
                        End Select
                    Else
                        ' A failed checksum is answered with a NACK for the same record id, which
                        ' asks the device to send the packet again.
                        CommandNotAcknowledged(id)
                        RaiseEvent UnrecognizedSentenceReceived(Me, New SentenceEventArgs("(Garmin record " & id.ToString & " failed checksum, resending)", SentenceType.Unrecognized))
                        ParsePacket = True
                    End If
            End Select
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Collapses each DLE DLE pair into one DLE by stepping the loop variable over the second byte,
    ''' growing the output one byte at a time. Example: DLE, &amp;H22, DLE, DLE, 5 becomes DLE,
    ''' &amp;H22, DLE, 5. The closing DLE ETX is kept because its DLE is not followed by another
    ''' DLE.
    ''' </summary>
    Private Function RemoveDoubleDle(ByVal data() As Byte) As Byte()
        Dim count As Integer
        Dim i As Integer
        Dim output(0) As Byte
        For i = 0 To data.Length - 1
            If data(i) = DLE AndAlso i < data.Length - 1 AndAlso data(i + 1) = DLE Then
                i = i + 1
            End If
            ReDim Preserve output(count)
            output(output.Length - 1) = data(i)
            count += 1
        Next
        RemoveDoubleDle = output
    End Function

    ''' <summary>
    ''' Uses a five-second timeout.
    ''' </summary>
    Friend Function SendAndWait(ByVal data() As Byte) As Boolean
        Return SendAndWait(data, 5000)
    End Function

    Friend Function SendAndWait(ByVal data() As Byte, ByVal millisecondsTimeout As Integer) As Boolean
        ' IsWaitingForResponse is set before Send, so an ACK or NACK that arrives at once still
        ' clears it; ParsePacket clears it when one arrives.
        IsWaitingForResponse = True
        Receiver.Device.Send(data)
        WaitForResponse(millisecondsTimeout)
        ' The flag is read after the wait, so a timeout, a NACK or a later non-ACK packet all
        ' leave the result False.
        Return IsAcknowledgementReceived
    End Function

    ''' <summary>
    ''' Translates a command into the record code for the device's command protocol, frames it with
    ''' a checksum and sends it, keeping the frame in LastSentPacket. With the command protocol
    ''' still unidentified, only the abort, the position-velocity-time start and stop, and the two
    ''' identification requests can be sent; anything else throws a GpsException whose message
    ''' depends on the manufacturer and the current protocol. Under A011 an unlisted command also
    ''' throws.
    ''' </summary>
    Friend Sub Send(ByVal commandType As GarminCommandType)
        Dim recordType As Byte
        Dim data() As Byte
        Select Case Receiver.Device.DeviceCommandProtocol
            Case DeviceCommandProtocol.Unidentified
                Select Case commandType
                    Case GarminCommandType.AbortTransfer : recordType = &H0
                    Case GarminCommandType.StartPositionVelocityTimeData : recordType = &H31
                    Case GarminCommandType.StopPositionVelocityTimeData : recordType = &H32
                    Case GarminCommandType.TransferDeviceInformation : recordType = &HFE
                    Case GarminCommandType.TransferDeviceProtocols : recordType = &HFD
                    Case Else
                        If Receiver.Device.Manufacturer = Manufacturer.Garmin Then
                            If Receiver.Device.Protocol <> Protocol.GarminBinary Then
                                Throw New GpsException("The device must be set to the Garmin® binary protocol in order to send commands.")
                            Else
                                Throw New GpsException("The Garmin® device must be identified before issuing this command because the command varies depending on the device.")
                            End If
                        Else
                            Throw New GpsException("This command is only supported by Garmin® devices at this time.  Please contact technical support to request further support.")
                        End If
                End Select
            Case DeviceCommandProtocol.GarminA010
                Select Case commandType
                    Case GarminCommandType.AbortTransfer : recordType = &H0
                    Case GarminCommandType.StartPositionVelocityTimeData : recordType = &H31
                    Case GarminCommandType.StopPositionVelocityTimeData : recordType = &H32
                    Case GarminCommandType.TransferAlmanac : recordType = &H1
                    Case GarminCommandType.TransferDateTime : recordType = &H5
                    Case GarminCommandType.TransferPosition : recordType = &H2
                    Case GarminCommandType.TransferProximityWaypoints : recordType = &H3
                    Case GarminCommandType.TransferRoutes : recordType = &H4
                    Case GarminCommandType.TransferTracks : recordType = &H6
                    Case GarminCommandType.TransferWaypoints : recordType = &H7
                    Case GarminCommandType.TurnOffPower : recordType = &H8
                    Case GarminCommandType.TransferDeviceInformation : recordType = &HFE
                    Case GarminCommandType.TransferDeviceProtocols : recordType = &HFD
                End Select
            Case DeviceCommandProtocol.GarminA011
                Select Case commandType
                    Case GarminCommandType.AbortTransfer : recordType = &H0
                    Case GarminCommandType.TransferAlmanac : recordType = &H4
                    Case GarminCommandType.TransferRoutes : recordType = &H8
                    Case GarminCommandType.TransferDateTime : recordType = &H14
                    Case GarminCommandType.TransferWaypoints : recordType = &H15
                    Case GarminCommandType.TurnOffPower : recordType = &H1A
                    Case GarminCommandType.TransferDeviceInformation : recordType = &HFE
                    Case GarminCommandType.TransferDeviceProtocols : recordType = &HFD
                    Case Else
                        Throw New GpsException("Command is not supported by this device.")
                End Select
        End Select
        ' The two identification requests go out as their own 6-byte packets: DLE, id, size 0,
        ' checksum, DLE, ETX. The command packet's id depends on a link protocol that is not known
        ' until the protocol list arrives. Example: &HFE with size 0 sums to 254, giving checksum
        ' 2.
        Select Case commandType
            Case GarminCommandType.TransferDeviceInformation, GarminCommandType.TransferDeviceProtocols
                ReDim data(5)
                data(0) = DLE
                data(1) = recordType
                data(2) = 0
                data(4) = DLE
                data(5) = ETX
                data(3) = GetChecksum(data)
            Case Else
                ' Every other command is a Command packet with a 2-byte payload holding the code
                ' low byte first. The packet id is &HA under L001 and &HB under L002, matching
                ' GetRecordType, and stays 0 when the link protocol is unidentified.
                ReDim data(7)
                data(0) = DLE
                Select Case Receiver.Device.LinkProtocolType
                    Case LinkProtocolType.GarminL001
                        data(1) = &HA
                    Case LinkProtocolType.GarminL002
                        data(1) = &HB
                End Select
                data(2) = &H2
                data(3) = recordType
                data(4) = 0
                data(6) = DLE
                data(7) = ETX
                ' DLE and ETX are placed first so Checksum can trim them and leave out the
                ' checksum position. Example: L002 with A011 TransferWaypoints sums &HB + 2 + &H15
                ' + 0 = 34, giving 222.
                data(5) = GetChecksum(data)
        End Select
        Try
            ' Cleared before sending so an ACK parsed earlier is not taken as the answer to this
            ' command.
            IsAcknowledgementReceived = False
            ' Stored before the send so that a NACK answering this frame can be resent by
            ' ParsePacket.
            LastSentPacket = data
            Receiver.Device.Send(data)
        Catch ex As GpsException
            ' A GpsException passes through as is; any other failure is wrapped in one.
            Throw ex
        Catch ex As Exception
            Throw New GpsException("Unable to send Garmin binary command.", ex)
        End Try
        ' Arming the flag after a successful send makes the next waypoint packet raise
        ' WaypointDownloadBegins.
        Select Case commandType
            Case GarminCommandType.TransferWaypoints
                IsWaitingForFirstWaypoint = True
        End Select
    End Sub

    ''' <summary>
    ''' Maps a record type to the packet id used by the given device's link protocol. Before
    ''' identification only ProductData and TransferDeviceProtocols have ids. L002 has no id for
    ''' Track, TrackHeader, RouteLink, ProximityWaypoint or PositionVelocityTime, and any unmapped
    ''' pair returns the Function default of 0.
    ''' </summary>
    Friend Shared Function GetRecordType(ByVal recordType As GarminRecordType, ByVal gpsDevice As Device) As Byte
        Select Case gpsDevice.LinkProtocolType
            Case LinkProtocolType.Unidentified
                Select Case recordType
                    Case GarminRecordType.ProductData : Return &HFF
                    Case GarminRecordType.TransferDeviceProtocols : Return &HFD
                End Select
            Case LinkProtocolType.GarminL001
                Select Case recordType
                    Case GarminRecordType.Almanac : Return &H1F
                    Case GarminRecordType.Command : Return &HA
                    Case GarminRecordType.DateTime : Return &HE
                    Case GarminRecordType.Event : Return &HD
                    Case GarminRecordType.Position : Return &H11
                    Case GarminRecordType.PositionVelocityTime : Return &H33
                    Case GarminRecordType.ProductData : Return &HFF
                    Case GarminRecordType.ProximityWaypoint : Return &H13
                    Case GarminRecordType.Records : Return &H1B
                    Case GarminRecordType.RouteHeader : Return &H1D
                    Case GarminRecordType.RouteLink : Return &H62
                    Case GarminRecordType.RouteWaypoint : Return &H1E
                    Case GarminRecordType.Track : Return &H22
                    Case GarminRecordType.TrackHeader : Return &H63
                    Case GarminRecordType.TransferComplete : Return &HC
                    Case GarminRecordType.TransferDeviceProtocols : Return &HFD
                    Case GarminRecordType.Waypoint : Return &H23
                End Select
            Case LinkProtocolType.GarminL002
                Select Case recordType
                    Case GarminRecordType.Almanac : Return &H4
                    Case GarminRecordType.Command : Return &HB
                    Case GarminRecordType.DateTime : Return &H14
                    Case GarminRecordType.Event : Return &HD
                    Case GarminRecordType.Position : Return &H18
                    Case GarminRecordType.ProductData : Return &HFF
                    Case GarminRecordType.Records : Return &H23
                    Case GarminRecordType.RouteHeader : Return &H25
                    Case GarminRecordType.RouteWaypoint : Return &H27
                    Case GarminRecordType.TransferDeviceProtocols : Return &HFD
                    Case GarminRecordType.TransferComplete : Return &HC
                    Case GarminRecordType.Waypoint : Return &H2B
                End Select
        End Select
    End Function

    ''' <summary>
    ''' Uses the interpreter's own device, so results change once ParseTransferDeviceProtocols sets
    ''' the link protocol.
    ''' </summary>
    Friend Function GetRecordType(ByVal recordType As GarminRecordType) As Byte
        Return GetRecordType(recordType, Receiver.Device)
    End Function

    ''' <summary>
    ''' Sends an 8-byte ACK packet: DLE, ACK, size 2, the acknowledged packet id, 0, checksum, DLE,
    ''' ETX. Example: acknowledging an L001 waypoint, id &amp;H23, sums 6 + 2 + 35 + 0 = 43, giving
    ''' checksum 213.
    ''' </summary>
    Private Sub CommandAcknowledge(ByVal recordType As GarminRecordType)
        Dim id As Byte = GetRecordType(recordType)
        Dim data(7) As Byte
        Select Case recordType
            ' These four types always get ACK in byte 1, even before the link protocol is known,
            ' which is when product data and the protocol list arrive.
            Case GarminRecordType.Records, GarminRecordType.Waypoint, GarminRecordType.ProductData, GarminRecordType.TransferDeviceProtocols
                data(0) = DLE
                data(1) = ACK
                data(2) = &H2
                data(3) = id
                data(4) = 0
                ' The checksum is taken before DLE and ETX are written. The trailing bytes are
                ' still 0, so Checksum sums them in without changing the total, and the result
                ' matches the other branch.
                data(5) = GetChecksum(data)
                data(6) = DLE
                data(7) = ETX
            Case Else
                data(0) = DLE
                Select Case Receiver.Device.LinkProtocolType
                    ' Both link protocols acknowledge with the ACK id (6). With an unidentified
                    ' link protocol, byte 1 stays 0.
                    Case LinkProtocolType.GarminL001 : data(1) = ACK
                    Case LinkProtocolType.GarminL002 : data(1) = ACK
                End Select
                data(2) = &H2
                data(3) = id
                data(4) = 0
                data(5) = GetChecksum(data)
                data(6) = DLE
                data(7) = ETX
        End Select
        Receiver.Device.Send(data)
    End Sub

#End Region

#End Region

#Region " Private interface "

    ''' <summary>
    ''' Linear search from start; returns -1 when the value is absent or when start is already past
    ''' the end.
    ''' </summary>
    Private Shared Function IndexOf(ByVal buffer() As Byte, ByVal start As Integer, ByVal value As Byte) As Integer
        For i As Integer = start To buffer.Length - 1
            If buffer(i) = value Then Return i
        Next i
        Return -1
    End Function

    ''' <summary>
    ''' Reads a 4-byte float and advances index by 4; a stored value of exactly 1.0E+25 is returned
    ''' as 0.
    ''' </summary>
    Private Function GetAltitudeOrDepth(ByVal data() As Byte, ByRef index As Integer) As Double
        index += 4
        Dim output As Single = BitConverter.ToSingle(data, index - 4)
        If (output = 1.0E+25F) Then
            Return 0
        Else
            Return output
        End If
    End Function

#Region " Parse value types "
    ''' <summary>
    ''' Each reader in this region takes the position through index ByRef and advances it by the
    ''' width read, so consecutive calls walk a record field by field. Passing a literal or an
    ''' expression such as index + 10 gives VB a temporary, so the caller's variable does not move.
    ''' </summary>
    Private Function GetByte(ByVal data() As Byte, ByRef index As Integer) As Integer
        index += 1
        Return data(index - 1)
    End Function

    Private Function GetBytes(ByVal data() As Byte, ByRef index As Integer, ByVal count As Integer) As Byte()
        Dim output(count - 1) As Byte
        Array.Copy(data, index, output, 0, count)
        index += count
        Return output
    End Function

    ''' <summary>
    ''' Signed 16-bit read in host byte order through BitConverter; values of &amp;H8000 and up come
    ''' back negative.
    ''' </summary>
    Private Function GetInt(ByVal data() As Byte, ByRef index As Integer) As Integer
        index += 2
        Return BitConverter.ToInt16(data, index - 2)
    End Function

    ''' <summary>
    ''' Signed 32-bit read; calls whose result is discarded only skip 4 bytes.
    ''' </summary>
    Private Function GetLongWord(ByVal data() As Byte, ByRef index As Integer) As Integer
        index += 4
        Return BitConverter.ToInt32(data, index - 4)
    End Function

    ''' <summary>
    ''' Reads a 4-byte single and widens it to Double.
    ''' </summary>
    Private Function GetFloat(ByVal data() As Byte, ByRef index As Integer) As Double
        index += 4
        Return BitConverter.ToSingle(data, index - 4)
    End Function

    Private Function GetDouble(ByVal data() As Byte, ByRef index As Integer) As Double
        index += 8
        Return BitConverter.ToDouble(data, index - 8)
    End Function

    ''' <summary>
    ''' Reads a zero-terminated ASCII string and moves index past the terminator. Example: bytes
    ''' 'A', 'B', 0 at index 10 give "AB" and leave index at 13. Without a terminator IndexOf
    ''' returns -1, the count goes negative and GetString throws, which the calling parser reports
    ''' as a parsing error.
    ''' </summary>
    Private Function GetString(ByVal data() As Byte, ByRef index As Integer) As String
        Dim terminator As Integer
        terminator = IndexOf(data, index, 0)
        Dim output As String = Encoding.ASCII.GetString(data, index, terminator - index)
        index += terminator - index + 1
        Return output
    End Function

    ''' <summary>
    ''' Reads a fixed-width field; padding stays in the result, which is why some callers Trim it.
    ''' </summary>
    Private Function GetString(ByVal data() As Byte, ByRef index As Integer, ByVal maxBytes As Integer) As String
        Dim output As String = Encoding.ASCII.GetString(data, index, maxBytes)
        index += maxBytes
        Return output
    End Function
#End Region

#Region " Parse packet "
    ''' <summary>
    ''' Decodes a received packet id for the current link protocol. Before identification both
    ''' &amp;HFE and &amp;HFF are taken as product data, and an unmapped id returns the enum's zero
    ''' value.
    ''' </summary>
    Friend Function GetRecordType(ByVal recordType As Byte) As GarminRecordType
        Select Case Receiver.Device.LinkProtocolType
            Case LinkProtocolType.Unidentified
                Select Case recordType
                    Case &HFE, &HFF : Return GarminRecordType.ProductData
                    Case &HFD : Return GarminRecordType.TransferDeviceProtocols
                End Select
            Case LinkProtocolType.GarminL001
                Select Case recordType
                    Case &HA : Return GarminRecordType.Command
                    Case &HD : Return GarminRecordType.Event
                    Case &HC : Return GarminRecordType.TransferComplete
                    Case &HE : Return GarminRecordType.DateTime
                    Case &H11 : Return GarminRecordType.Position
                    Case &H13 : Return GarminRecordType.ProximityWaypoint
                    Case &H1B : Return GarminRecordType.Records
                    Case &H1D : Return GarminRecordType.RouteHeader
                    Case &H1E : Return GarminRecordType.RouteWaypoint
                    Case &H1F : Return GarminRecordType.Almanac
                    Case &H22 : Return GarminRecordType.Track
                    Case &H23 : Return GarminRecordType.Waypoint
                    Case &H33 : Return GarminRecordType.PositionVelocityTime
                    Case &H62 : Return GarminRecordType.RouteLink
                    Case &H63 : Return GarminRecordType.TrackHeader
                    Case &HFD : Return GarminRecordType.TransferDeviceProtocols
                    Case &HFF : Return GarminRecordType.ProductData
                End Select
            Case LinkProtocolType.GarminL002
                Select Case recordType
                    Case &H4 : Return GarminRecordType.Almanac
                    Case &HB : Return GarminRecordType.Command
                    Case &HD : Return GarminRecordType.Event
                    Case &HC : Return GarminRecordType.TransferComplete
                    Case &H14 : Return GarminRecordType.DateTime
                    Case &H18 : Return GarminRecordType.Position
                    Case &H23 : Return GarminRecordType.Records
                    Case &H25 : Return GarminRecordType.RouteHeader
                    Case &H27 : Return GarminRecordType.RouteWaypoint
                    Case &H2B : Return GarminRecordType.Waypoint
                    Case &HFD : Return GarminRecordType.TransferDeviceProtocols
                    Case &HFF : Return GarminRecordType.ProductData
                End Select
        End Select
    End Function

#Region " Date and time "
    ''' <summary>
    ''' Reads month at byte 3, day at 4, a 16-bit year at 5, a 16-bit hour at 7, minute at 9 and
    ''' second at 10; the offsets are literals, so no cursor moves. Values the DateTime constructor
    ''' rejects throw, which ends in ParsingErrorOccurred with no acknowledgement sent.
    ''' </summary>
    Private Function ParseDateTime(ByVal data() As Byte) As Boolean
        Try
            Dim utcDateTime As DateTime
            Dim year, day, month, hour As Integer
            Dim minute As Byte
            month = data(3)
            day = data(4)
            year = GetInt(data, 5)
            hour = GetInt(data, 7)
            minute = data(9)
            Dim second As Byte = data(10)
            utcDateTime = New DateTime(year, month, day, hour, minute, second)
            RaiseEvent UtcDateTimeChanged(Me, New DateTimeEventArgs(utcDateTime))
            ' The acknowledgement goes out only after the UtcDateTimeChanged handlers return
            ' without throwing.
            CommandAcknowledge(GarminRecordType.DateTime)
            RaiseEvent SentenceReceived(Me, New SentenceEventArgs("(Garmin binary date/time update)", SentenceType.Recognized))
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary position data was received.", ex)))
        End Try
    End Function
#End Region

#Region " Position and velocity "
    ''' <summary>
    ''' Two doubles in radians at bytes 3 and 11 are turned into degrees; for example, 0.5 radians
    ''' becomes about 28.65 degrees.
    ''' </summary>
    Private Function ParseCurrentPosition(ByVal data() As Byte) As Boolean
        Try
            Dim latitude As Double = BitConverter.ToDouble(data, 3) * 180 / Math.PI
            Dim longitude As Double = BitConverter.ToDouble(data, 11) * 180 / Math.PI
            RaiseEvent PositionReceived(Me, New PositionEventArgs(New Position(latitude, longitude)))
            ' As in ParseDateTime, the ACK is sent only if the PositionReceived handlers do not
            ' throw.
            CommandAcknowledge(GarminRecordType.Position)
            RaiseEvent SentenceReceived(Me, New SentenceEventArgs("(Garmin binary position update)", SentenceType.Recognized))
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary position data was received.", ex)))
        End Try
    End Function
#End Region

#Region " Device information "
    ''' <summary>
    ''' Reads the low byte of the product id at 3, the software version at 5 and the description
    ''' from 7 up to the first zero byte, and stores them on the device. It then acknowledges and
    ''' requests the protocol list, which continues identification in ParseTransferDeviceProtocols.
    ''' </summary>
    Private Function ParseProductData(ByVal data() As Byte) As Boolean
        Try
            Dim productId As Integer

            Receiver.Device.IsDeviceIdentified = True

            Dim softwareVersion As Double
            ' The 16-bit version is in hundredths and / gives a Double, so 250 becomes 2.5.
            softwareVersion = GetInt(data, 5) / 100
            Receiver.Device.SetSoftwareVersion(softwareVersion)

            Dim asciiDescriptionStart As Integer = 7
            Const asciiDescriptionEnd As Integer = 0

            Dim index As Integer = IndexOf(data, asciiDescriptionStart, asciiDescriptionEnd)
            ' Without a zero byte after byte 7, SetName is not called.
            If index > -1 Then
                Receiver.Device.SetName(Encoding.ASCII.GetString(data, asciiDescriptionStart, index - asciiDescriptionStart))
            End If

            productId = data(3)
            Receiver.Device.SetGarminProductID(productId)

            CommandAcknowledge(GarminRecordType.ProductData)

            ' Requesting the protocol list from inside the parser lets identification proceed
            ' without further calls from the application.
            Me.Send(GarminCommandType.TransferDeviceProtocols)

            ' Handler exceptions are reported through ErrorOccurred, so the packet still counts as
            ' parsed and True is returned.
            Try
                RaiseEvent SentenceReceived(Me, New SentenceEventArgs("(Garmin binary GPS device identification information)", SentenceType.Recognized))
            Catch ex As Exception
                RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
            End Try
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary device identification data was received.", ex)))
        End Try
    End Function

    ''' <summary>
    ''' The payload is a list of 3-byte entries, a tag letter followed by a 16-bit number, and the
    ''' count comes from the size byte: a size of 12 gives 4 entries. Each entry is rebuilt as a
    ''' name such as L001 or A010 and mapped onto a device setting. Names with no case or an empty
    ''' case are ignored.
    ''' </summary>
    Private Function ParseTransferDeviceProtocols(ByVal data() As Byte) As Boolean
        Try
            Dim i As Integer
            Dim count As Integer
            Dim index As Integer
            Dim protocolName As String
            Dim protocolCode As String
            Dim protocolCodeNumeric As Integer

            Receiver.Device.IsProtocolsIdentified = True

            count = data(2) \ 3
            With Receiver.Device
                For i = 1 To count
                    ' index starts at 0 and is advanced before each read, so the first entry's tag
                    ' is at byte 3, the second at 6, and so on.
                    index += 3
                    ' Convert.ToChar turns the tag byte into its character, so 76 becomes 'L'.
                    protocolCode = Convert.ToChar(data(index))
                    ' The expression index + 1 is passed ByRef as a temporary, so the loop's own
                    ' step of 3 is the only thing that moves index.
                    protocolCodeNumeric = GetInt(data, index + 1)
                    ' The number is padded to three digits, so tag 'L' followed by bytes 1, 0
                    ' gives L001; a number above 999 yields four digits and matches no case.
                    protocolName = protocolCode & protocolCodeNumeric.ToString("000", CultureInfo.InvariantCulture)
                    Select Case protocolName
                        Case "P000"
                        Case "L000"
                        Case "L001"
                            .SetLinkProtocol(LinkProtocolType.GarminL001)
                        Case "L002"
                            .SetLinkProtocol(LinkProtocolType.GarminL002)
                        ' Several entries of the same kind each call their setter, so the order of
                        ' the entries decides which value is passed last.
                        Case "D100"
                            .SetWaypointType(WaypointType.Garmin100)
                        Case "D101"
                            .SetWaypointType(WaypointType.Garmin101)
                        Case "D102"
                            .SetWaypointType(WaypointType.Garmin102)
                        Case "D103"
                            .SetWaypointType(WaypointType.Garmin103)
                        Case "D104"
                            .SetWaypointType(WaypointType.Garmin104)
                        Case "D105"
                            .SetWaypointType(WaypointType.Garmin105)
                        Case "D106"
                            .SetWaypointType(WaypointType.Garmin106)
                        Case "D107"
                            .SetWaypointType(WaypointType.Garmin107)
                        Case "D108"
                            .SetWaypointType(WaypointType.Garmin108)
                        Case "D109"
                            .SetWaypointType(WaypointType.Garmin109)
                        Case "D150"
                            .SetWaypointType(WaypointType.Garmin150)
                        Case "D151"
                            .SetWaypointType(WaypointType.Garmin151)
                        Case "D152"
                            .SetWaypointType(WaypointType.Garmin152)
                        Case "D154"
                            .SetWaypointType(WaypointType.Garmin154)
                        Case "D155"
                            .SetWaypointType(WaypointType.Garmin155)
                        Case "D200"
                            .SetRouteHeaderType(RouteHeaderType.Garmin200)
                        Case "D201"
                            .SetRouteHeaderType(RouteHeaderType.Garmin201)
                        Case "D202"
                            .SetRouteHeaderType(RouteHeaderType.Garmin202)
                        Case "D210"
                        Case "D500"
                            .SetAlmanacType(AlmanacType.Garmin500)
                        Case "D501"
                            .SetAlmanacType(AlmanacType.Garmin501)
                        Case "D550"
                            .SetAlmanacType(AlmanacType.Garmin550)
                        Case "D551"
                            .SetAlmanacType(AlmanacType.Garmin551)
                        Case "D600"
                        Case "D700"
                        Case "D800"
                            .SetPositionVelocityTimeType(PositionVelocityTimeType.Garmin800)
                        Case "D802"
                            .SetPositionVelocityTimeType(PositionVelocityTimeType.Garmin802)
                        Case "A010"
                            .SetDeviceCommandProtocol(DeviceCommandProtocol.GarminA010)
                        Case "A011"
                            .SetDeviceCommandProtocol(DeviceCommandProtocol.GarminA011)
                        Case "A100"
                            .SetSupportsWaypoints(True)
                        Case "A200"
                            .SetSupportsRoutes(True)
                        Case "A201"
                            .SetSupportsRoutes(True)
                        Case "A300"
                            .SetSupportsTracks(True)
                        Case "A301"
                            .SetSupportsTracks(True)
                        Case "A400"
                            .SetSupportsProximityWaypoints(True)
                        Case "A500"
                            .SetSupportsAlmanac(True)
                        Case "A600"
                            .SetSupportsDateTime(True)
                        Case "A800"
                            .SetSupportsPositionVelocityTime(True)
                    End Select
                Next i
            End With
            ' The ACK is sent after the loop, so GetRecordType already sees any link protocol just
            ' set; &HFD is the id under every link protocol anyway.
            CommandAcknowledge(GarminRecordType.TransferDeviceProtocols)
            Me.Receiver.Device.SetIsIdentified(True)

            Try
                RaiseEvent SentenceReceived(Me, New SentenceEventArgs("(Garmin binary GPS device protocol information)", SentenceType.Recognized))
            Catch ex As Exception
                RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
            End Try
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary device capability data was received.", ex)))
        End Try
    End Function

#End Region

#Region " Almanac "
    ''' <summary>
    ''' Needs the almanac format from the protocol list; without it the device is asked to refresh,
    ''' and False is returned with no acknowledgement.
    ''' </summary>
    Private Function ParseAlmanac(ByVal data() As Byte) As Boolean
        Try
            If Receiver.Device.AlmanacType = AlmanacType.Unidentified Then
                Me.Receiver.Device.Refresh()
                Return False
            End If

            Me.Receiver.Device.IsAlmanacReceived = True

            Select Case Receiver.Device.AlmanacType
                Case AlmanacType.Garmin500
                    Return ParseD500Almanac(data)
                Case AlmanacType.Garmin501
                    Return ParseD501Almanac(data)
                Case AlmanacType.Garmin550
                    Return ParseD550Almanac(data)
                Case AlmanacType.Garmin551
                    Return ParseD551Almanac(data)
                Case Else
                    CommandAcknowledge(GarminRecordType.Almanac)
                    Try
                        RaiseEvent SentenceReceived(Me, New SentenceEventArgs("(Garmin binary almanac information)", SentenceType.Recognized))
                    Catch ex As Exception
                        RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
                    End Try
                    Return True
            End Select
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary device capability data was received.", ex)))
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Only the D800 format is decoded. Any other format stops the position-velocity-time stream by
    ''' command, raises ParsingErrorOccurred and still returns True.
    ''' </summary>
    Private Function ParsePositionVelocityTime(ByVal data() As Byte) As Boolean
        Me.Receiver.Device.IsPvtDataEnabled = True
        Select Case Me.Receiver.Device.PositionVelocityTimeType
            Case PositionVelocityTimeType.Garmin800
                Return ParseD800PositionVelocityTime(data)
            Case Else
                Me.Send(GarminCommandType.StopPositionVelocityTimeData)
                RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Position/velocity/time data is in an unrecognized packet type.  This packet may be in a format newer than those documented by Garmin® International.")))
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Reads fixed offsets: a float at 3 into velocity, error floats in meters at 7, 11 and 15, a
    ''' 16-bit fix code at 19, a double at 21 into altitude, latitude and longitude doubles at 29
    ''' and 37, and a float at 37 into trueCourse. Events are raised as each value is read, so a
    ''' failure part way through leaves the earlier events already raised.
    ''' </summary>
    Private Function ParseD800PositionVelocityTime(ByVal data() As Byte) As Boolean
        Try
            Dim altitude As Double
            Dim mean As Distance
            Dim zrms As Distance
            Dim hrms As Distance
            Dim location As Position
            Dim trueCourse As Double
            Dim velocity As Double

            mean = New Distance(GetFloat(data, 7), DistanceUnit.Meters)
            RaiseEvent PositionErrorChanged(Me, New PositionErrorEventArgs(New PositionError(PositionErrorType.Mean, mean)))
            hrms = New Distance(GetFloat(data, 11), DistanceUnit.Meters)
            RaiseEvent HorizontalErrorChanged(Me, New PositionErrorEventArgs(New PositionError(PositionErrorType.Horizontal, hrms)))
            zrms = New Distance(GetFloat(data, 15), DistanceUnit.Meters)
            RaiseEvent VerticalErrorChanged(Me, New PositionErrorEventArgs(New PositionError(PositionErrorType.Vertical, zrms)))

            ' Fix codes 1 to 5 map to no fix, 2D, 3D, differential 2D and differential 3D; any
            ' other code raises no fix events.
            Select Case GetInt(data, 19)
                Case 1  'GpsFix.NoFix
                    RaiseEvent FixQualityChanged(Me, New FixQualityEventArgs(FixQuality.NoFix))
                Case 2  'GpsFix.Fix2D
                    RaiseEvent FixObtained(Me, EventArgs.Empty)
                    RaiseEvent FixMethodChanged(Me, New FixMethodEventArgs(FixMethod.Fix2D))
                    RaiseEvent FixQualityChanged(Me, New FixQualityEventArgs(FixQuality.GpsFix))
                Case 3  'GpsFix.Fix3D
                    RaiseEvent FixObtained(Me, EventArgs.Empty)
                    RaiseEvent FixMethodChanged(Me, New FixMethodEventArgs(FixMethod.Fix3D))
                    RaiseEvent FixQualityChanged(Me, New FixQualityEventArgs(FixQuality.GpsFix))
                Case 4  'GpsFix.DifferentialFix2D
                    RaiseEvent FixObtained(Me, EventArgs.Empty)
                    RaiseEvent FixMethodChanged(Me, New FixMethodEventArgs(FixMethod.Fix2D))
                    RaiseEvent FixQualityChanged(Me, New FixQualityEventArgs(FixQuality.DifferentialGpsFix))
                Case 5  'GpsFix.DifferentialFix3D
                    RaiseEvent FixObtained(Me, EventArgs.Empty)
                    RaiseEvent FixMethodChanged(Me, New FixMethodEventArgs(FixMethod.Fix3D))
                    RaiseEvent FixQualityChanged(Me, New FixQualityEventArgs(FixQuality.DifferentialGpsFix))
            End Select

            altitude = GetDouble(data, 21)
            location = ParsePositionDouble(data, 29)
            RaiseEvent PositionReceived(Me, New PositionEventArgs(location))
            trueCourse = GetFloat(data, 37)
            velocity = GetFloat(data, 3)


            ' Handler exceptions go to ErrorOccurred, so the packet still returns True.
            Try
                RaiseEvent SentenceReceived(Me, New SentenceEventArgs("(Garmin binary almanac information)", SentenceType.Recognized))
            Catch ex As Exception
                RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
            End Try
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary device capability data was received.", ex)))
        End Try
    End Function

    ''' <summary>
    ''' Needs the waypoint format from the protocol list. Without it the device is refreshed,
    ''' Receiver.Waypoints.Refresh(True) is called, and False is returned with no acknowledgement.
    ''' Otherwise the format-specific parser fills CurrentWaypoint, the packet is acknowledged
    ''' unless it is a route waypoint, and the waypoint is announced.
    ''' </summary>
    Private Function ParseWaypoint(ByVal data() As Byte, ByVal IsRouteWaypoint As Boolean) As Boolean
        Try
            Dim output As Boolean

            If Me.Receiver.Device.WaypointType = WaypointType.Unidentified Then
                Me.Receiver.Device.Refresh()
                Me.Receiver.Waypoints.Refresh(True)
                Return False
            End If

            ' The flag is cleared on use, so WaypointDownloadBegins fires once per
            ' TransferWaypoints command.
            If IsWaitingForFirstWaypoint Then
                IsWaitingForFirstWaypoint = False
                Me.Receiver.Device.IsWaypointsReceived = True
                RaiseEvent WaypointDownloadBegins(Me, EventArgs.Empty)
            End If

            Select Case Receiver.Device.WaypointType
                Case WaypointType.Garmin100
                    output = ParseD100Waypoint(data, IsRouteWaypoint)
                Case WaypointType.Garmin101
                    output = ParseD101Waypoint(data, IsRouteWaypoint)
                Case WaypointType.Garmin102
                    output = ParseD102Waypoint(data, IsRouteWaypoint)
                Case WaypointType.Garmin103
                    output = ParseD103Waypoint(data, IsRouteWaypoint)
                Case WaypointType.Garmin104
                    output = ParseD104Waypoint(data, IsRouteWaypoint)
                Case WaypointType.Garmin105
                    output = ParseD105Waypoint(data, IsRouteWaypoint)
                Case WaypointType.Garmin106
                    output = ParseD106Waypoint(data, IsRouteWaypoint)
                Case WaypointType.Garmin107
                    output = ParseD107Waypoint(data, IsRouteWaypoint)
                Case WaypointType.Garmin108
                    output = ParseD108Waypoint(data, IsRouteWaypoint)
                Case WaypointType.Garmin109
                    output = ParseD109Waypoint(data, IsRouteWaypoint)
                Case WaypointType.Garmin150
                    output = ParseD150Waypoint(data, IsRouteWaypoint)
                Case WaypointType.Garmin151
                    output = ParseD151Waypoint(data, IsRouteWaypoint)
                Case WaypointType.Garmin152
                    output = ParseD152Waypoint(data, IsRouteWaypoint)
                Case WaypointType.Garmin154
                    output = ParseD154Waypoint(data, IsRouteWaypoint)
                Case WaypointType.Garmin155
                    output = ParseD155Waypoint(data, IsRouteWaypoint)
            End Select
            If Not IsRouteWaypoint Then
                CommandAcknowledge(GarminRecordType.Waypoint)
            End If
            Try
                RaiseEvent SentenceReceived(Me, New SentenceEventArgs("(Garmin binary waypoint information)", SentenceType.Recognized))
                RaiseEvent WaypointDownloaded(Me, New WaypointEventArgs(CurrentWaypoint))
            Catch ex As Exception
                RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
            End Try
            ' output is False when the format parser reported a parsing error, or when the format
            ' has no case.
            Return output
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary device capability data was received.", ex)))
        End Try
    End Function

#Region " Waypoints "

    ''' <summary>
    ''' Layout from byte 3: a 6-byte name, an 8-byte semicircle position, 4 skipped bytes and a
    ''' 40-byte comment. The name, untrimmed and padding included, is the key passed to
    ''' GetExistingOrNewItem, and SetIsDirty(False) marks the item as matching the device.
    ''' </summary>
    Private Function ParseD100Waypoint(ByVal data() As Byte, ByVal IsRouteWaypoint As Boolean) As Boolean
        Try
            Dim index As Integer = 3
            Dim item As Waypoint
            Dim location As Position
            item = Receiver.Waypoints.GetExistingOrNewItem(GetString(data, index, 6))
            With item
                location = GetSemicircle(data, index)
                .Latitude = location.Latitude
                .Longitude = location.Longitude
                GetLongWord(data, index)  'Altitude
                .Description = GetString(data, index, 40).Trim
                .SetIsDirty(False)
                .Device = Receiver.Device
            End With
            CurrentWaypoint = item
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary D100 waypoint was received.", ex)))
        End Try
    End Function
    ''' <summary>
    ''' Same as D100, followed by a skipped 4-byte float and an 8-bit symbol.
    ''' </summary>
    Private Function ParseD101Waypoint(ByVal data() As Byte, ByVal IsRouteWaypoint As Boolean) As Boolean
        Try
            Dim index As Integer = 3
            Dim item As Waypoint
            Dim location As Position
            item = Receiver.Waypoints.GetExistingOrNewItem(GetString(data, index, 6))
            With item
                location = GetSemicircle(data, index)
                .Latitude = location.Latitude
                .Longitude = location.Longitude
                GetLongWord(data, index)  'Altitude
                .Description = GetString(data, index, 40).Trim
                GetFloat(data, index)
                .SetGarminSymbol8Bit(GetByte(data, index))
                .SetIsDirty(False)
                .Device = Receiver.Device
            End With
            CurrentWaypoint = item
            Try
                RaiseEvent WaypointDownloaded(Me, New WaypointEventArgs(item))
            Catch ex As Exception
                RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
            End Try
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary D100 waypoint was received.", ex)))
        End Try
    End Function
    ''' <summary>
    ''' D100 layout plus a skipped float and a 16-bit symbol.
    ''' </summary>
    Private Function ParseD102Waypoint(ByVal data() As Byte, ByVal IsRouteWaypoint As Boolean) As Boolean
        Try
            Dim index As Integer = 3
            Dim item As Waypoint
            Dim location As Position
            item = Receiver.Waypoints.GetExistingOrNewItem(GetString(data, index, 6))
            With item
                location = GetSemicircle(data, index)
                .Latitude = location.Latitude
                .Longitude = location.Longitude
                GetLongWord(data, index)  'Altitude
                .Description = GetString(data, index, 40).Trim
                GetFloat(data, index)
                .SetGarminSymbol16Bit(GetInt(data, index))
                .SetIsDirty(False)
                .Device = Receiver.Device
            End With
            CurrentWaypoint = item
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary D100 waypoint was received.", ex)))
        End Try
    End Function
    ''' <summary>
    ''' D100 layout followed directly by an 8-bit symbol and a display byte, with no float between.
    ''' </summary>
    Private Function ParseD103Waypoint(ByVal data() As Byte, ByVal IsRouteWaypoint As Boolean) As Boolean
        Try
            Dim index As Integer = 3
            Dim item As Waypoint
            Dim location As Position
            item = Receiver.Waypoints.GetExistingOrNewItem(GetString(data, index, 6))
            With item
                location = GetSemicircle(data, index)
                .Latitude = location.Latitude
                .Longitude = location.Longitude
                GetLongWord(data, index)  'Altitude
                .Description = GetString(data, index, 40).Trim
                .SetGarminD103Symbol(GetByte(data, index))
                .SetGarminD103DisplayMode(GetByte(data, index))
                .SetIsDirty(False)
                .Device = Receiver.Device
            End With
            CurrentWaypoint = item
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary D100 waypoint was received.", ex)))
        End Try
    End Function
    ''' <summary>
    ''' D100 layout plus a skipped float, a 16-bit symbol and a display byte.
    ''' </summary>
    Private Function ParseD104Waypoint(ByVal data() As Byte, ByVal IsRouteWaypoint As Boolean) As Boolean
        Try
            Dim index As Integer = 3
            Dim item As Waypoint
            Dim location As Position
            item = Receiver.Waypoints.GetExistingOrNewItem(GetString(data, index, 6))
            With item
                location = GetSemicircle(data, index)
                .Latitude = location.Latitude
                .Longitude = location.Longitude
                GetLongWord(data, index)    'Altitude
                .Description = GetString(data, index, 40).Trim
                GetFloat(data, index)
                .SetGarminSymbol16Bit(GetInt(data, index))
                .SetGarminD104DisplayMode(GetByte(data, index))
                .SetIsDirty(False)
                .Device = Receiver.Device
            End With
            CurrentWaypoint = item
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary D100 waypoint was received.", ex)))
        End Try
    End Function
    ''' <summary>
    ''' The name is null-terminated and comes after the 8-byte position and the 2-byte symbol, hence
    ''' index + 10. The expression leaves index at 3, so position and symbol are then read from the
    ''' start.
    ''' </summary>
    Private Function ParseD105Waypoint(ByVal data() As Byte, ByVal IsRouteWaypoint As Boolean) As Boolean
        Try
            Dim index As Integer = 3
            Dim item As Waypoint
            Dim location As Position
            item = Receiver.Waypoints.GetExistingOrNewItem(GetString(data, index + 10))
            With item
                location = GetSemicircle(data, index)
                .Latitude = location.Latitude
                .Longitude = location.Longitude
                .SetGarminSymbol16Bit(GetInt(data, index))
                .SetIsDirty(False)
                .Device = Receiver.Device
            End With
            CurrentWaypoint = item
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary D100 waypoint was received.", ex)))
        End Try
    End Function
    Private Function ParseD106Waypoint(ByVal data() As Byte, ByVal IsRouteWaypoint As Boolean) As Boolean
        Try
            Dim index As Integer = 3
            Dim item As Waypoint
            Dim location As Position
            ' Like D105 and D108, the offset is passed as an expression, so index is not moved
            ' by this read. The name follows the class, 13-byte subclass, position and symbol:
            ' 1 + 13 + 8 + 2 = 24 bytes.
            item = Receiver.Waypoints.GetExistingOrNewItem(GetString(data, index + 24))
            With item
                .SetGarminD106Class(GetByte(data, index))
                .SubClass = GetBytes(data, index, 13)
                location = GetSemicircle(data, index)
                .Latitude = location.Latitude
                .Longitude = location.Longitude
                .SetGarminSymbol16Bit(GetInt(data, index))
                ' The cursor now sits on the name already read above, so this call only steps past
                ' it before the link string.
                GetString(data, index)
                .Link = GetString(data, index)
                .SetIsDirty(False)
                .Device = Receiver.Device
            End With
            CurrentWaypoint = item
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary D100 waypoint was received.", ex)))
        End Try
    End Function
    ''' <summary>
    ''' D103 layout plus a skipped float and a color byte.
    ''' </summary>
    Private Function ParseD107Waypoint(ByVal data() As Byte, ByVal IsRouteWaypoint As Boolean) As Boolean
        Try
            Dim index As Integer = 3
            Dim item As Waypoint
            Dim location As Position
            item = Receiver.Waypoints.GetExistingOrNewItem(GetString(data, index, 6))
            With item
                location = GetSemicircle(data, index)
                .Latitude = location.Latitude
                .Longitude = location.Longitude
                GetLongWord(data, index)    'Altitude
                .Description = GetString(data, index, 40).Trim
                .SetGarminD103Symbol(GetByte(data, index))
                .SetGarminD103DisplayMode(GetByte(data, index))
                GetFloat(data, index)
                .SetGarminD107Color(GetByte(data, index))
                .SetIsDirty(False)
                .Device = Receiver.Device
            End With
            CurrentWaypoint = item
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary D100 waypoint was received.", ex)))
        End Try
    End Function
    Private Function ParseD108Waypoint(ByVal data() As Byte, ByVal IsRouteWaypoint As Boolean) As Boolean
        Try
            Dim index As Integer = 3
            Dim item As Waypoint
            Dim location As Position
            ' The name starts 48 bytes in: class, color, display and one more byte make 4, then
            ' symbol 2, subclass 18, position 8, altitude, depth and proximity 12, and state and
            ' country 4.
            item = Receiver.Waypoints.GetExistingOrNewItem(GetString(data, index + 48))
            With item
                .SetGarminD108Class(GetByte(data, index))
                .SetGarminD108Color(GetByte(data, index))
                .SetGarminD108DisplayMode(GetByte(data, index))
                GetByte(data, index) 'Weak
                .SetGarminSymbol16Bit(GetInt(data, index))
                .SubClass = GetBytes(data, index, 18)
                location = GetSemicircle(data, index)
                .Latitude = location.Latitude
                .Longitude = location.Longitude
                ' GetAltitudeOrDepth turns the value 1.0E+25 into 0 before it is wrapped as
                ' meters.
                .Altitude = New Distance(GetAltitudeOrDepth(data, index), DistanceUnit.Meters)
                .Depth = New Distance(GetAltitudeOrDepth(data, index), DistanceUnit.Meters)
                GetFloat(data, index) 'Proximity
                .State = GetString(data, index, 2)
                .Country = GetString(data, index, 2)
                ' The cursor has reached byte 51, the name read above, so this call only skips it;
                ' the zero-terminated strings after it are read in sequence.
                GetString(data, index)
                .Description = GetString(data, index)
                .Facility = GetString(data, index)
                .City = GetString(data, index)
                .Address = GetString(data, index)
                .IntersectingRoad = GetString(data, index)
                .SetIsDirty(False)
                .Device = Receiver.Device
            End With
            CurrentWaypoint = item
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary D108 waypoint was received.", ex)))
        End Try
    End Function
    Private Function ParseD109Waypoint(ByVal data() As Byte, ByVal IsRouteWaypoint As Boolean) As Boolean
        Try
            Dim index As Integer = 3
            Dim item As Waypoint
            Dim location As Position
            ' The name follows 48 bytes of fields laid out as in D108 and a 4-byte time estimate.
            item = Receiver.Waypoints.GetExistingOrNewItem(GetString(data, index + 52))
            With item
                ' One leading byte is skipped before the class, which shifts every D108-style
                ' field by one.
                GetByte(data, index)
                .SetGarminD108Class(GetByte(data, index))
                ' The same byte is handed to both the color setter and the display-mode setter.
                Dim displayColorMode As Byte = GetByte(data, index)
                .SetGarminD109Color(displayColorMode)
                .SetGarminD109DisplayMode(displayColorMode)
                GetByte(data, index) 'Weak
                .SetGarminSymbol16Bit(GetInt(data, index))
                .SubClass = GetBytes(data, index, 18)
                location = GetSemicircle(data, index)
                .Latitude = location.Latitude
                .Longitude = location.Longitude
                .Altitude = New Distance(GetAltitudeOrDepth(data, index), DistanceUnit.Meters)
                .Depth = New Distance(GetAltitudeOrDepth(data, index), DistanceUnit.Meters)
                GetFloat(data, index)   'Proximity
                .State = GetString(data, index, 2)
                .Country = GetString(data, index, 2)
                ' The 4-byte value that the name offset accounts for is skipped here, bringing the
                ' cursor to the name at byte 55.
                GetLongWord(data, index)
                GetString(data, index)
                .Description = GetString(data, index)
                .Facility = GetString(data, index)
                .City = GetString(data, index)
                .Address = GetString(data, index)
                .IntersectingRoad = GetString(data, index)
                .SetIsDirty(False)
                .Device = Receiver.Device
                CommandAcknowledge(GarminRecordType.Waypoint)
            End With
            CurrentWaypoint = item
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary D108 waypoint was received.", ex)))
        End Try
    End Function
    ''' <summary>
    ''' Layout: a 6-byte name, a 2-byte country, a class byte, the position, a 16-bit altitude, then
    ''' city 24, state 2, facility 30 and comment 40 bytes, none of them trimmed.
    ''' </summary>
    Private Function ParseD150Waypoint(ByVal data() As Byte, ByVal IsRouteWaypoint As Boolean) As Boolean
        Try
            Dim index As Integer = 3
            Dim item As Waypoint
            Dim location As Position
            item = Receiver.Waypoints.GetExistingOrNewItem(GetString(data, index, 6))
            With item
                .Country = GetString(data, index, 2)
                .SetGarminD150Class(GetByte(data, index))
                location = GetSemicircle(data, index)
                .Latitude = location.Latitude
                .Longitude = location.Longitude
                ' Altitude here is a signed 16-bit value taken as meters.
                .Altitude = New Distance(GetInt(data, index), DistanceUnit.Meters)
                .City = GetString(data, index, 24)
                .State = GetString(data, index, 2)
                .Facility = GetString(data, index, 30)
                .Description = GetString(data, index, 40)
                .SetIsDirty(False)
                .Device = Receiver.Device
            End With
            CurrentWaypoint = item
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary D100 waypoint was received.", ex)))
        End Try
    End Function
    ''' <summary>
    ''' D151 and D152 share a layout: name, position, 4 skipped bytes, a 40-byte comment, a skipped
    ''' float, facility 30, city 24, state 2, a 16-bit altitude, country 2, one skipped byte and the
    ''' class byte.
    ''' </summary>
    Private Function ParseD151Waypoint(ByVal data() As Byte, ByVal IsRouteWaypoint As Boolean) As Boolean
        Try
            Dim index As Integer = 3
            Dim item As Waypoint
            Dim location As Position
            item = Receiver.Waypoints.GetExistingOrNewItem(GetString(data, index, 6))
            With item
                location = GetSemicircle(data, index)
                .Latitude = location.Latitude
                .Longitude = location.Longitude
                GetLongWord(data, index) 'Altitude
                .Description = GetString(data, index, 40)
                GetFloat(data, index)
                .Facility = GetString(data, index, 30)
                .City = GetString(data, index, 24)
                .State = GetString(data, index, 2)
                ' The 16-bit altitude is the one kept; the 4-byte field read earlier is discarded.
                .Altitude = New Distance(GetInt(data, index), DistanceUnit.Meters)
                .Country = GetString(data, index, 2)
                GetByte(data, index)    'Weak
                .SetGarminD151Class(GetByte(data, index))
                .SetIsDirty(False)
                .Device = Receiver.Device
            End With
            CurrentWaypoint = item
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary D100 waypoint was received.", ex)))
        End Try
    End Function
    Private Function ParseD152Waypoint(ByVal data() As Byte, ByVal IsRouteWaypoint As Boolean) As Boolean
        Try
            Dim index As Integer = 3
            Dim item As Waypoint
            Dim location As Position
            item = Receiver.Waypoints.GetExistingOrNewItem(GetString(data, index, 6))
            With item
                location = GetSemicircle(data, index)
                .Latitude = location.Latitude
                .Longitude = location.Longitude
                GetLongWord(data, index) 'Altitude
                .Description = GetString(data, index, 40)
                GetFloat(data, index)
                .Facility = GetString(data, index, 30)
                .City = GetString(data, index, 24)
                .State = GetString(data, index, 2)
                .Altitude = New Distance(GetInt(data, index), DistanceUnit.Meters)
                .Country = GetString(data, index, 2)
                GetByte(data, index)    'Weak
                .SetGarminD152Class(GetByte(data, index))
                .SetIsDirty(False)
                .Device = Receiver.Device
            End With
            CurrentWaypoint = item
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary D100 waypoint was received.", ex)))
        End Try
    End Function
    ''' <summary>
    ''' D152 layout plus a 16-bit symbol.
    ''' </summary>
    Private Function ParseD154Waypoint(ByVal data() As Byte, ByVal IsRouteWaypoint As Boolean) As Boolean
        Try
            Dim index As Integer = 3
            Dim item As Waypoint
            Dim location As Position
            item = Receiver.Waypoints.GetExistingOrNewItem(GetString(data, index, 6))
            With item
                location = GetSemicircle(data, index)
                .Latitude = location.Latitude
                .Longitude = location.Longitude
                GetLongWord(data, index) 'Altitude
                .Description = GetString(data, index, 40)
                GetFloat(data, index)
                .Facility = GetString(data, index, 30)
                .City = GetString(data, index, 24)
                .State = GetString(data, index, 2)
                .Altitude = New Distance(GetInt(data, index), DistanceUnit.Meters)
                .Country = GetString(data, index, 2)
                GetByte(data, index)    'Weak
                .SetGarminD154Class(GetByte(data, index))
                .SetGarminSymbol16Bit(GetInt(data, index))
                .SetIsDirty(False)
                .Device = Receiver.Device
            End With
            CurrentWaypoint = item
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary D100 waypoint was received.", ex)))
        End Try
    End Function
    ''' <summary>
    ''' D154 layout plus a display byte.
    ''' </summary>
    Private Function ParseD155Waypoint(ByVal data() As Byte, ByVal IsRouteWaypoint As Boolean) As Boolean
        Try
            Dim index As Integer = 3
            Dim item As Waypoint
            Dim location As Position
            item = Receiver.Waypoints.GetExistingOrNewItem(GetString(data, index, 6))
            With item
                location = GetSemicircle(data, index)
                .Latitude = location.Latitude
                .Longitude = location.Longitude
                GetLongWord(data, index) 'Altitude
                .Description = GetString(data, index, 40)
                GetFloat(data, index) 'Proximity
                .Facility = GetString(data, index, 30)
                .City = GetString(data, index, 24)
                .State = GetString(data, index, 2)
                .Altitude = New Distance(GetInt(data, index), DistanceUnit.Meters)
                .Country = GetString(data, index, 2)
                GetByte(data, index)    'Weak
                .SetGarminD155Class(GetByte(data, index))
                .SetGarminSymbol16Bit(GetInt(data, index))
                .SetGarminD155DisplayMode(GetByte(data, index))
                .SetIsDirty(False)
                .Device = Receiver.Device
            End With
            CurrentWaypoint = item
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin binary D100 waypoint was received.", ex)))
        End Try
    End Function

#End Region

#Region " Almanac "

    Private Function ParseD500Almanac(ByVal data() As Byte) As Boolean
    End Function

    Private Function ParseD501Almanac(ByVal data() As Byte) As Boolean
    End Function

    Private Function ParseD550Almanac(ByVal data() As Byte) As Boolean
    End Function

    Private Function ParseD551Almanac(ByVal data() As Byte) As Boolean
    End Function

#End Region

#End Region

#End Region

#Region " Conversion routines "

    ''' <summary>
    ''' Copies four bytes and converts them, which throws if fewer than four bytes remain after
    ''' startIndex.
    ''' </summary>
    Private Function GetWord(ByVal data() As Byte, ByVal startIndex As Integer) As Integer
        Dim word(3) As Byte
        Array.Copy(data, startIndex, word, 0, 4)
        Return BitConverter.ToInt32(word, 0)
    End Function

    ''' <summary>
    ''' Converts two signed 32-bit semicircle values to degrees, latitude first, and advances Index
    ''' by 8. One semicircle is 180 / 2^31 degrees, so 2^30 becomes 90 and -2^30 becomes -90.
    ''' </summary>
    Private Function GetSemicircle(ByVal data() As Byte, ByRef Index As Integer) As Position
        Try
            Dim latitude As Double = GetWord(data, Index) * (180 / (2 ^ 31))
            Index += 4
            Dim longitude As Double = GetWord(data, Index) * (180 / (2 ^ 31))
            Index += 4
            Return New Position(latitude, longitude)
        Catch ex As Exception
            Throw New ParsingException("Unable to convert byte  As Byte() into waypoint latitude and longitude.", ex)
        End Try
    End Function

    Private Function ParsePositionDouble(ByVal data() As Byte, ByVal startIndex As Integer) As Position
        Try
            ' A D800 position is two doubles in radians, latitude then longitude. GetDouble
            ' moves startIndex on by 8, so the second call reads the longitude.
            Dim latitude As Double = GetDouble(data, startIndex) * (180 / Math.PI)
            Dim longitude As Double = GetDouble(data, startIndex) * (180 / Math.PI)
            Return New Position(latitude, longitude)
        Catch ex As Exception
            Throw New ParsingException("Unable to convert byte  As Byte() into waypoint latitude and longitude.", ex)
        End Try
    End Function

#Region " Process position data "

    ''' <summary>
    ''' Acknowledges first, then works out from data(3) which command the device has finished.
    ''' ParsePacket calls this only when byte 1 decodes to TransferComplete, which is &amp;HC under
    ''' both link protocols. As a result id comes out as Command, and the command protocol decides
    ''' how data(3) is read.
    ''' </summary>
    Private Function ParseTransferComplete(ByVal data() As Byte) As Boolean
        Dim id As GarminRecordType
        Dim commandType As GarminCommandType
        Try
            CommandAcknowledge(GarminRecordType.TransferComplete)

            Dim recordTypeId As Byte = data(1)

            'Get record type for command transmissions so we can determine whether or not the command was determined by waiting for the complete message
            Select Case Receiver.Device.LinkProtocolType
                Case LinkProtocolType.GarminL001
                    Select Case recordTypeId
                        ' A transfer-complete record ends a command; its data holds the command code.
                        Case &HC : id = GarminRecordType.Command
                        Case &H1F : id = GarminRecordType.Almanac
                        Case &HA : id = GarminRecordType.Command
                        Case &HE : id = GarminRecordType.DateTime
                        Case &H11 : id = GarminRecordType.Position
                        Case &H33 : id = GarminRecordType.PositionVelocityTime
                        Case &H13 : id = GarminRecordType.ProximityWaypoint
                        Case &H1D : id = GarminRecordType.RouteHeader
                        Case &H62 : id = GarminRecordType.RouteLink
                        Case &H1E : id = GarminRecordType.RouteWaypoint
                        Case &H22 : id = GarminRecordType.Track
                        Case &H63 : id = GarminRecordType.TrackHeader
                        Case &H23 : id = GarminRecordType.Waypoint
                    End Select
                Case LinkProtocolType.GarminL002
                    Select Case recordTypeId
                        Case &HC : id = GarminRecordType.Command
                        Case &H4 : id = GarminRecordType.Almanac
                        Case &HB : id = GarminRecordType.Command
                        Case &H14 : id = GarminRecordType.DateTime
                        Case &H18 : id = GarminRecordType.Position
                        Case &H25 : id = GarminRecordType.RouteHeader
                        Case &H27 : id = GarminRecordType.RouteWaypoint
                        Case &H2B : id = GarminRecordType.Waypoint
                    End Select
            End Select

            Select Case id
                Case GarminRecordType.Command
                    Select Case Receiver.Device.DeviceCommandProtocol
                        Case DeviceCommandProtocol.GarminA010
                            ' Under A010 the codes mirror Send's table; for example, code 7 is
                            ' TransferWaypoints.
                            Select Case data(3)
                                Case &H1 : commandType = GarminCommandType.TransferAlmanac
                                Case &H5 : commandType = GarminCommandType.TransferDateTime
                                Case &H2 : commandType = GarminCommandType.TransferPosition
                                Case &H3 : commandType = GarminCommandType.TransferProximityWaypoints
                                Case &H4 : commandType = GarminCommandType.TransferRoutes
                                Case &H6 : commandType = GarminCommandType.TransferTracks
                                Case &H7 : commandType = GarminCommandType.TransferWaypoints
                            End Select
                        Case DeviceCommandProtocol.GarminA011
                            ' Under A011 only &H15, the waypoint transfer, is recognized.
                            Select Case data(3)
                                Case &H15 : commandType = GarminCommandType.TransferWaypoints
                            End Select
                    End Select
            End Select

            'Complete waypoint download
            Select Case commandType
                Case GarminCommandType.StartPositionVelocityTimeData
                Case GarminCommandType.TransferWaypoints
                    IsWaitingForWaypoints = False
                    RaiseEvent WaypointDownloadEnds(Me, EventArgs.Empty)
            End Select
            Return True
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Unable to acknowledge notification of completed data from Garmin Receiver.Device.", ex)))
        End Try
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Sends a NACK packet with the same layout as CommandAcknowledge but with NACK in byte 1; both
    ''' branches yield the same bytes. Example: rejecting an L001 position, id &amp;H11, sums 21 + 2
    ''' + 17 + 0 = 40, giving checksum 216.
    ''' </summary>
    Private Sub CommandNotAcknowledged(ByVal recordType As GarminRecordType)
        Dim id As Byte = GetRecordType(recordType)
        Dim data(7) As Byte
        Select Case recordType
            Case GarminRecordType.Records, GarminRecordType.Waypoint, GarminRecordType.ProductData, GarminRecordType.TransferDeviceProtocols
                data(0) = DLE
                data(1) = NACK
                data(2) = &H2
                data(3) = id
                data(4) = 0
                data(5) = GetChecksum(data)
                data(6) = DLE
                data(7) = ETX
            Case Else
                data(0) = DLE
                data(1) = NACK
                data(2) = &H2
                data(3) = id
                data(4) = 0
                data(6) = DLE
                data(7) = ETX
                data(5) = GetChecksum(data)
        End Select
        Receiver.Device.Send(data)
    End Sub

#Region " IGpsDataInterpreter Implementation "

    ''' <summary>
    ''' Does nothing while the receiver is disabled; otherwise it starts the identification chain by
    ''' requesting product data.
    ''' </summary>
    Public Sub Identify()
        If Not Receiver.Enabled Then Exit Sub
        Send(GarminCommandType.TransferDeviceInformation)   'Request device information
    End Sub

    ''' <summary>
    ''' Finds the first DLE ETX pair and returns a marker at the DLE's index, or -1 when the buffer
    ''' holds no complete packet end. The bound of Length - 2 keeps data(i + 1) in range.
    ''' </summary>
    Public Function GetRecognizedPosition(ByVal data() As Byte) As ProtocolMarker Implements IGpsDataInterpreter.GetRecognizedPosition
        Dim i As Integer
        For i = 0 To data.Length - 2
            If data(i) = DLE And data(i + 1) = ETX Then
                Return New ProtocolMarker(Me, Protocol.GarminBinary, i)
            End If
        Next i
        Return New ProtocolMarker(Me, Protocol.GarminBinary, -1)
    End Function

    ''' <summary>
    ''' Returns how many leading bytes were consumed. index moves past each complete frame, so a
    ''' trailing partial frame is left for the next call, and a buffer with no complete frame
    ''' returns 0. Each iteration finds a start DLE and the closing DLE ETX, copies that span,
    ''' collapses doubled DLEs and passes it to ParsePacket, whose return value is not used.
    ''' </summary>
    Private Function IGpsDataInterpreter_Parse(ByVal data() As Byte, ByVal parsePartial As Boolean) As Integer Implements IGpsDataInterpreter.Parse
        Dim output() As Byte
        Dim index As Integer
        Dim i As Integer
        Dim j As Integer
        Dim n As Integer

        Do While index < data.Length
            Try
                'get start of the packet
                i = IndexOf(data, i, DLE)  'Look for start of packet
                ' A DLE whose first following ETX comes right after it closes the previous frame,
                ' so the search moves on to the next DLE.
                While i <> -1 AndAlso IndexOf(data, i, ETX) = i + 1
                    i = IndexOf(data, i + 1, DLE)  'Look for start of packet
                    If i = -1 Then Exit While
                End While
                If i = -1 Then
                    Exit Do
                End If
                'get end of packet
                j = IndexOf(data, i + 1, DLE)  'Look for end of packet
                If j = -1 Then
                    Exit Do
                End If
                ' n is the first ETX from j; when it is not right after j, the DLE at j belongs to
                ' the body.
                n = IndexOf(data, j, ETX)  'Look for end of packet
                If n = -1 Then
                    Exit Do
                End If

                If n = j + 1 Then   'No double DLEs
                Else   'Double DLE
                    ' Example: DLE, &H33, 2, DLE, DLE, 5, c, DLE, ETX. j starts at 3 and n at 8;
                    ' the doubled pair moves j to 4, the next DLE is at 7, and n = 8 = j + 1 ends
                    ' the search.
                    While n <> j + 1 And n <> -1   'Find the first DLE that is followed by ETX
                        ' A doubled DLE stands for one data byte, so the search goes on after it.
                        If data(j + 1) = DLE Then j += 1
                        j = IndexOf(data, j + 1, DLE)  'Look for start of packet
                        If j = -1 Then Exit While
                        n = IndexOf(data, j, ETX)  'Look for end of packet
                    End While
                End If

                'Get packet
                ReDim output(n - i)
                Array.Copy(data, i, output, 0, output.Length)
                output = RemoveDoubleDle(output)

                ParsePacket(output, False)
                ' The next search starts after this ETX, and index records the bytes consumed so
                ' far.
                i = n + 1
                index = i
            Catch ex As Exception
                ' Any exception, including one rethrown by ParsePacket, is replaced by a
                ' ParsingException with no inner exception.
                Throw New ParsingException("Unable to isolate Garmin binary packet for processing.  Data is invalid or unrecognized.")
            End Try
        Loop

        Return index
    End Function

    ''' <summary>
    ''' Exposes the shared Checksum through the interface.
    ''' </summary>
    Public Function GetChecksum(ByVal data() As Byte) As Byte Implements IGpsDataInterpreter.GetChecksum
        Return Checksum(data)
    End Function

    ''' <summary>
    ''' Every method reaches the device through this property; reassigning it does not reset the
    ''' response, waypoint or watchdog fields.
    ''' </summary>
    Public Property Receiver() As Receiver Implements IGpsDataInterpreter.Receiver
        Get
            Return pReceiver
        End Get
        Set(ByVal Value As Receiver)
            pReceiver = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting both fields to Nothing lets a later Start create a fresh timer.
    ''' </summary>
    Public Sub [Stop]() Implements IGpsDataInterpreter.[Stop]
        If Not Me.WatchDogTimer Is Nothing Then Me.WatchDogTimer.Dispose()
        WatchDogTimer = Nothing
        WatchDogTimerState = Nothing
    End Sub

    ''' <summary>
    ''' Gives command to device to set up for Garmin binary protocol.
    ''' </summary>
    Public Sub Start() Implements IGpsDataInterpreter.Start
        ' If Send throws, the timer is not created. The first tick comes after one second and then
        ' repeats every second.
        Try
            Send(GarminCommandType.TransferDeviceInformation)
            If WatchDogTimer Is Nothing Then
                WatchDogTimerState = New TimerState
                WatchDogTimer = New Threading.Timer(AddressOf Me.WatchDog, WatchDogTimerState, 1000, 1000)
            End If
        Catch ex As GpsException
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Called on thread-pool threads by WatchDogTimer every second; returns at once while the
    ''' receiver is disabled.
    ''' </summary>
    Private Sub WatchDog(ByVal state As Object)
        If Not Receiver.Enabled Then Exit Sub
        Try
        Catch ex As GpsException
            RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(ex))
        Catch ex As Exception
            RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("An error occurred while trying to identify the GPS device.", ex)))
        End Try
    End Sub

    ''' <summary>
    ''' Releases the watchdog timer through Stop before suppressing finalization.
    ''' </summary>
    Public Sub Dispose() Implements IGpsDataInterpreter.Dispose
        [Stop]()
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
