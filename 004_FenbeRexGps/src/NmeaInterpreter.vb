Imports System.Globalization
Imports System.Text
''' <summary>
''' Reads NMEA-0183 sentences: "$", a talker and sentence id, comma-separated fields, "*", two
''' hex digits of checksum and CR LF (a bare CR or LF also ends a sentence). Only this interpreter
''' fills Receiver.Satellites and Receiver.DifferentialGps.
''' </summary>
Friend Class NmeaInterpreter
    Implements IGpsDataInterpreter

    Public Event AltitudeChanged As DistanceEventHandler Implements IGpsDataInterpreter.AltitudeChanged
    Public Event AltitudeAboveWgs1984Changed As DistanceEventHandler
    Public Event BearingChanged As AzimuthEventHandler Implements IGpsDataInterpreter.BearingChanged
    Public Event SpeedChanged As SpeedEventHandler Implements IGpsDataInterpreter.SpeedChanged
    Public Event VerticalSpeedChanged As SpeedEventHandler Implements IGpsDataInterpreter.VerticalSpeedChanged
    Public Event UtcDateTimeChanged As DateTimeEventHandler Implements IGpsDataInterpreter.UtcDateTimeChanged
    Public Event PositionReceived As PositionEventHandler Implements IGpsDataInterpreter.PositionReceived
    Public Event UtmPositionReceived As UtmPositionEventHandler
    Public Event FixObtained As EventHandler Implements IGpsDataInterpreter.FixObtained
    Public Event FixLost As EventHandler Implements IGpsDataInterpreter.FixLost
    Public Event FixMethodChanged As FixMethodEventHandler Implements IGpsDataInterpreter.FixMethodChanged
    Public Event FixModeChanged As FixModeEventHandler Implements IGpsDataInterpreter.FixModeChanged
    Public Event FixQualityChanged As FixQualityEventHandler Implements IGpsDataInterpreter.FixQualityChanged
    Public Event MeanDilutionOfPrecisionChanged As DilutionOfPrecisionEventHandler
    Public Event HorizontalDilutionOfPrecisionChanged As DilutionOfPrecisionEventHandler
    Public Event VerticalDilutionOfPrecisionChanged As DilutionOfPrecisionEventHandler
    Public Event PositionErrorChanged As PositionErrorEventHandler Implements IGpsDataInterpreter.PositionErrorChanged
    Public Event HorizontalErrorChanged As PositionErrorEventHandler Implements IGpsDataInterpreter.HorizontalErrorChanged
    Public Event VerticalErrorChanged As PositionErrorEventHandler Implements IGpsDataInterpreter.VerticalErrorChanged
    Public Event MagneticVariationChanged As LongitudeEventHandler
    Public Event CrossTrackErrorChanged As CrossTrackErrorEventHandler
    Public Event OriginWaypointChanged As WaypointEventHandler
    Public Event DestinationWaypointChanged As WaypointEventHandler
    Public Event DestinationWaypointArrivalAlarm As WaypointEventHandler
    Public Event WaypointDownloadBegins As EventHandler Implements IGpsDataInterpreter.WaypointDownloadBegins
    Public Event WaypointDownloadEnds As EventHandler Implements IGpsDataInterpreter.WaypointDownloadEnds
    Public Event WaypointDownloaded As WaypointEventHandler Implements IGpsDataInterpreter.WaypointDownloaded
    Public Event SentenceReceived As SentenceEventHandler Implements IGpsDataInterpreter.SentenceReceived
    Public Event UnrecognizedSentenceReceived As SentenceEventHandler Implements IGpsDataInterpreter.UnrecognizedSentenceReceived
    Public Event ErrorOccurred As ErrorEventHandler Implements IGpsDataInterpreter.ErrorOccurred
    Public Event ParsingErrorOccurred As ParsingErrorEventHandler Implements IGpsDataInterpreter.ParsingErrorOccurred

    Public Sub New(ByVal receiver As Receiver)
        Me.Receiver = receiver
    End Sub

    Private pReceiver As Receiver
    Public Property Receiver() As Receiver Implements IGpsDataInterpreter.Receiver
        Get
            Return pReceiver
        End Get
        Set(ByVal Value As Receiver)
            pReceiver = Value
        End Set
    End Property

    Public Function GetRecognizedPosition(ByVal data() As Byte) As ProtocolMarker Implements IGpsDataInterpreter.GetRecognizedPosition
        Return New ProtocolMarker(Me, Protocol.Nmea, Array.IndexOf(data, CByte(36)))
    End Function

    ''' <summary>
    ''' XOR of the bytes between "$" and "*" (both excluded).
    ''' </summary>
    Public Function GetChecksum(ByVal data() As Byte) As Byte Implements IGpsDataInterpreter.GetChecksum
        Dim sum As Byte = 0
        For i As Integer = 0 To data.Length - 1
            If data(i) = 42 Then Exit For
            If data(i) <> 36 Then sum = sum Xor data(i)
        Next
        Return sum
    End Function

    Dim pLastProcessedSentence As String
    ''' <summary>
    ''' Returns how many bytes were consumed: up to the line end of the last complete sentence
    ''' whose checksum is right, so a sentence still missing its line end stays for the next call,
    ''' and bytes holding no good sentence (another protocol, a wrong baud rate) count as nothing.
    ''' With parsePartial, a last sentence that has its "*hh" but no line end yet is taken too.
    ''' The device's protocol becomes Nmea only when a sentence is taken.
    ''' </summary>
    Public Function Parse(ByVal data() As Byte, ByVal parsePartial As Boolean) As Integer Implements IGpsDataInterpreter.Parse
        Dim DataAsString As String = ASCIIEncoding.ASCII.GetString(data, 0, data.Length)

        Try
            Dim lastSuccessfullyParsed As Integer
            Dim searchPos As Integer
            While True
                Dim beginSentence As Integer = DataAsString.IndexOf("$", searchPos)
                If beginSentence = -1 Then Return lastSuccessfullyParsed

                Dim endSentence As Integer = DataAsString.IndexOfAny(New Char() {ControlChars.Cr, ControlChars.Lf}, beginSentence)
                If endSentence = -1 Then
                    Dim star As Integer = DataAsString.IndexOf("*", beginSentence)
                    If Not parsePartial OrElse star = -1 OrElse DataAsString.Length - star <> 3 Then Return lastSuccessfullyParsed
                    endSentence = DataAsString.Length
                End If
                ' A "$" inside the line means the sentence before it was cut off; only the last
                ' one is read.
                beginSentence = DataAsString.LastIndexOf("$", endSentence - 1, endSentence - beginSentence)
                pLastProcessedSentence = DataAsString.Substring(beginSentence, endSentence - beginSentence)

                Dim taken As Boolean = ParseSentence(pLastProcessedSentence)

                searchPos = endSentence
                If searchPos < DataAsString.Length AndAlso DataAsString.Chars(searchPos) = ControlChars.Cr Then searchPos += 1
                If searchPos < DataAsString.Length AndAlso DataAsString.Chars(searchPos) = ControlChars.Lf Then searchPos += 1
                If taken Then
                    Receiver.Device.SetProtocol(Protocol.Nmea)
                    lastSuccessfullyParsed = searchPos
                End If
            End While
        Catch ex As Exception
            Throw New ParsingException("Error while parsing raw data from the GPS device.", ex, pLastProcessedSentence)
        End Try
    End Function

    ''' <summary>
    ''' Checks the checksum, then hands the fields to the reader for the sentence type. A wrong or
    ''' missing checksum raises ParsingErrorOccurred and the sentence is not taken (False).
    ''' </summary>
    Private Function ParseSentence(ByVal sentence As String) As Boolean
        Dim star As Integer = sentence.IndexOf("*")
        Dim sum As Integer
        If star = -1 OrElse sentence.Length < star + 3 OrElse Not Integer.TryParse(sentence.Substring(star + 1, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, sum) OrElse sum <> GetChecksum(ASCIIEncoding.ASCII.GetBytes(sentence)) Then
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("The NMEA sentence has a missing or wrong checksum.", Nothing, sentence)))
            Return False
        End If
        Dim f() As String = sentence.Substring(1, star - 1).Split(","c)
        Dim id As String = f(0)
        If Not id.StartsWith("P") AndAlso id.Length = 5 Then id = id.Substring(2)
        Try
            Select Case id
                Case "GGA" : ParseGga(f)
                Case "RMC" : ParseRmc(f)
                Case "GLL" : ParseGll(f)
                Case "VTG" : ParseVtg(f)
                Case "GSA" : ParseGsa(f)
                Case "GSV" : ParseGsv(f)
                Case "RMB" : ParseRmb(f)
                Case "PGRME" : ParsePgrme(f)
                Case Else
                    RaiseEvent UnrecognizedSentenceReceived(Me, New SentenceEventArgs(sentence, SentenceType.Unrecognized))
                    Return True
            End Select
        Catch ex As Exception
            RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt NMEA " & id & " information was received.", ex, sentence)))
            Return True
        End Try
        RaiseEvent SentenceReceived(Me, New SentenceEventArgs(sentence, SentenceType.Recognized))
        Return True
    End Function

    ''' <summary>The field as a number, or Nothing when it is absent or empty.</summary>
    Private Shared Function Num(ByVal f() As String, ByVal i As Integer) As Nullable(Of Double)
        If i >= f.Length OrElse f(i).Length = 0 Then Return Nothing
        Return Double.Parse(f(i), NumberStyles.Float, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Field(ByVal f() As String, ByVal i As Integer) As String
        If i >= f.Length Then Return ""
        Return f(i)
    End Function

    ''' <summary>
    ''' Reads "ddmm.mmmm",N/S and "dddmm.mmmm",E/W at f(i) to f(i + 3); Nothing if empty.
    ''' </summary>
    Private Shared Function ReadPosition(ByVal f() As String, ByVal i As Integer) As Position
        If Field(f, i).Length = 0 OrElse Field(f, i + 2).Length = 0 Then Return Nothing
        Dim lat As Double = Num(f, i).Value
        Dim lon As Double = Num(f, i + 2).Value
        Dim latHemisphere As LatitudeHemisphere = LatitudeHemisphere.North
        If Field(f, i + 1) = "S" Then latHemisphere = LatitudeHemisphere.South
        Dim lonHemisphere As LongitudeHemisphere = LongitudeHemisphere.East
        If Field(f, i + 3) = "W" Then lonHemisphere = LongitudeHemisphere.West
        Return New Position(New Latitude(CInt(Math.Floor(lat / 100)), lat - Math.Floor(lat / 100) * 100, latHemisphere), _
            New Longitude(CInt(Math.Floor(lon / 100)), lon - Math.Floor(lon / 100) * 100, lonHemisphere))
    End Function

    Private Sub RaisePosition(ByVal value As Position)
        If value Is Nothing Then Exit Sub
        RaiseEvent PositionReceived(Me, New PositionEventArgs(value))
    End Sub

    ''' <summary>"hhmmss.ss" as a time of day.</summary>
    Private Shared Function ReadTime(ByVal value As String) As TimeSpan
        Return New TimeSpan(0, CInt(value.Substring(0, 2)), CInt(value.Substring(2, 2)), 0) + _
            TimeSpan.FromSeconds(Double.Parse(value.Substring(4), NumberStyles.Float, CultureInfo.InvariantCulture))
    End Function

    ''' <summary>
    ''' GGA: time, position, fix quality, satellites used, HDOP, altitude, geoid separation, DGPS
    ''' age and station.
    ''' </summary>
    Private Sub ParseGga(ByVal f() As String)
        RaisePosition(ReadPosition(f, 2))
        If Field(f, 6).Length > 0 Then
            Dim quality As Integer = CInt(f(6))
            Select Case quality
                Case 0 : RaiseEvent FixQualityChanged(Me, New FixQualityEventArgs(FixQuality.NoFix))
                Case 2 : RaiseEvent FixQualityChanged(Me, New FixQualityEventArgs(FixQuality.DifferentialGpsFix))
                Case 6 : RaiseEvent FixQualityChanged(Me, New FixQualityEventArgs(FixQuality.Estimated))
                Case Else : RaiseEvent FixQualityChanged(Me, New FixQualityEventArgs(FixQuality.GpsFix))
            End Select
            If quality = 0 Then
                RaiseEvent FixLost(Me, EventArgs.Empty)
            Else
                RaiseEvent FixObtained(Me, EventArgs.Empty)
            End If
        End If
        If Field(f, 7).Length > 0 Then Receiver.Satellites.SetActiveCount(CInt(f(7)))
        If Field(f, 8).Length > 0 Then RaiseEvent HorizontalDilutionOfPrecisionChanged(Me, New DilutionOfPrecisionEventArgs(New DilutionOfPrecision(DilutionOfPrecisionType.Horizontal, Num(f, 8).Value)))
        If Field(f, 9).Length > 0 Then
            RaiseEvent AltitudeChanged(Me, New DistanceEventArgs(New Distance(Num(f, 9).Value, DistanceUnit.Meters)))
            ' The height above the ellipsoid is the height above sea level plus the geoid separation.
            If Field(f, 11).Length > 0 Then RaiseEvent AltitudeAboveWgs1984Changed(Me, New DistanceEventArgs(New Distance(Num(f, 9).Value + Num(f, 11).Value, DistanceUnit.Meters)))
        End If
        With Receiver.DifferentialGps
            If Field(f, 13).Length > 0 Then
                Dim utc As Date = Receiver.UtcDateTime.Date
                If Field(f, 1).Length >= 6 Then utc = utc.Add(ReadTime(f(1)))
                .SetAge(utc, TimeSpan.FromSeconds(Num(f, 13).Value))
                If Field(f, 14).Length > 0 Then .SetStationId(CInt(f(14)))
                .SetIsActive(True)
            Else
                .SetIsActive(False)
            End If
        End With
    End Sub

    ''' <summary>
    ''' RMC: time, status, position, speed (knots), course, date, magnetic variation.
    ''' </summary>
    Private Sub ParseRmc(ByVal f() As String)
        If Field(f, 1).Length >= 6 AndAlso Field(f, 9).Length = 6 Then
            Dim year As Integer = CInt(f(9).Substring(4, 2))
            year += If(year < 80, 2000, 1900)
            Dim utc As New Date(year, CInt(f(9).Substring(2, 2)), CInt(f(9).Substring(0, 2)), 0, 0, 0, DateTimeKind.Utc)
            RaiseEvent UtcDateTimeChanged(Me, New DateTimeEventArgs(utc.Add(ReadTime(f(1)))))
        End If
        If Field(f, 2) = "A" Then
            RaiseEvent FixObtained(Me, EventArgs.Empty)
            RaisePosition(ReadPosition(f, 3))
            If Field(f, 7).Length > 0 Then RaiseEvent SpeedChanged(Me, New SpeedEventArgs(New Speed(Num(f, 7).Value, SpeedUnit.Knots)))
            If Field(f, 8).Length > 0 Then RaiseEvent BearingChanged(Me, New AzimuthEventArgs(New Azimuth(Num(f, 8).Value)))
        ElseIf Field(f, 2) = "V" Then
            RaiseEvent FixLost(Me, EventArgs.Empty)
        End If
        If Field(f, 10).Length > 0 Then
            Dim hemisphere As LongitudeHemisphere = LongitudeHemisphere.East
            If Field(f, 11) = "W" Then hemisphere = LongitudeHemisphere.West
            RaiseEvent MagneticVariationChanged(Me, New LongitudeEventArgs(New Longitude(Num(f, 10).Value, hemisphere)))
        End If
    End Sub

    ''' <summary>
    ''' GLL: position, time and (from NMEA 2.0) status; a "V" status means the position is not valid.
    ''' </summary>
    Private Sub ParseGll(ByVal f() As String)
        If Field(f, 6) <> "V" Then RaisePosition(ReadPosition(f, 1))
    End Sub

    ''' <summary>
    ''' VTG: true course ("T"), magnetic course ("M"), speed in knots ("N") and in km/h ("K").
    ''' </summary>
    Private Sub ParseVtg(ByVal f() As String)
        If Field(f, 1).Length > 0 Then RaiseEvent BearingChanged(Me, New AzimuthEventArgs(New Azimuth(Num(f, 1).Value)))
        If Field(f, 5).Length > 0 Then
            RaiseEvent SpeedChanged(Me, New SpeedEventArgs(New Speed(Num(f, 5).Value, SpeedUnit.Knots)))
        ElseIf Field(f, 7).Length > 0 Then
            RaiseEvent SpeedChanged(Me, New SpeedEventArgs(New Speed(Num(f, 7).Value, SpeedUnit.KilometersPerHour)))
        End If
    End Sub

    ''' <summary>
    ''' GSA: fix mode (M/A), fix method (1 none, 2 2D, 3 3D), up to twelve satellites used in the
    ''' fix, then PDOP, HDOP and VDOP.
    ''' </summary>
    Private Sub ParseGsa(ByVal f() As String)
        If Field(f, 1) = "M" Then RaiseEvent FixModeChanged(Me, New FixModeEventArgs(FixMode.Manual))
        If Field(f, 1) = "A" Then RaiseEvent FixModeChanged(Me, New FixModeEventArgs(FixMode.Automatic))
        Select Case Field(f, 2)
            Case "1" : RaiseEvent FixMethodChanged(Me, New FixMethodEventArgs(FixMethod.NoFix))
            Case "2" : RaiseEvent FixMethodChanged(Me, New FixMethodEventArgs(FixMethod.Fix2D))
            Case "3" : RaiseEvent FixMethodChanged(Me, New FixMethodEventArgs(FixMethod.Fix3D))
        End Select
        pSatellitesInFix.Clear()
        For i As Integer = 3 To 14
            If Field(f, i).Length > 0 Then pSatellitesInFix.Add(CInt(f(i)))
        Next
        For i As Integer = 0 To 15
            Dim s As Satellite = Receiver.Satellites(i)
            s.SetIsFixObtained(s.PseudoRandomCode > 0 AndAlso pSatellitesInFix.Contains(s.PseudoRandomCode))
        Next
        Receiver.Satellites.SetFixedCount(pSatellitesInFix.Count)
        If Field(f, 15).Length > 0 Then RaiseEvent MeanDilutionOfPrecisionChanged(Me, New DilutionOfPrecisionEventArgs(New DilutionOfPrecision(DilutionOfPrecisionType.Mean, Num(f, 15).Value)))
        If Field(f, 16).Length > 0 Then RaiseEvent HorizontalDilutionOfPrecisionChanged(Me, New DilutionOfPrecisionEventArgs(New DilutionOfPrecision(DilutionOfPrecisionType.Horizontal, Num(f, 16).Value)))
        If Field(f, 17).Length > 0 Then RaiseEvent VerticalDilutionOfPrecisionChanged(Me, New DilutionOfPrecisionEventArgs(New DilutionOfPrecision(DilutionOfPrecisionType.Vertical, Num(f, 17).Value)))
    End Sub

    ''' <summary>PRNs of the last GSA; GSV marks a satellite it places in a slot as in the fix or not.</summary>
    Private pSatellitesInFix As New ArrayList

    ''' <summary>
    ''' GSV: message count, message number, satellites in view, then up to four satellites of PRN,
    ''' elevation, azimuth and SNR. Message n fills slots (n - 1) * 4 to (n - 1) * 4 + 3; the last
    ''' message empties the slots past the satellites in view.
    ''' </summary>
    Private Sub ParseGsv(ByVal f() As String)
        Dim total As Integer = CInt(f(1))
        Dim number As Integer = CInt(f(2))
        Dim inView As Integer = CInt(f(3))
        For j As Integer = 0 To 3
            Dim slot As Integer = (number - 1) * 4 + j
            If slot > 15 OrElse Field(f, 4 + j * 4).Length = 0 Then Exit For
            Dim s As Satellite = Receiver.Satellites(slot)
            s.SetPseudoRandomCode(CInt(f(4 + j * 4)))
            s.SetElevation(If(Num(f, 5 + j * 4), 0))
            s.SetAzimuth(If(Num(f, 6 + j * 4), 0))
            s.SetSignalToNoiseRatio(CInt(If(Num(f, 7 + j * 4), 0)))
            s.SetIsFixObtained(pSatellitesInFix.Contains(s.PseudoRandomCode))
        Next
        If number = total Then
            For slot As Integer = Math.Min(inView, 16) To 15
                With Receiver.Satellites(slot)
                    .SetPseudoRandomCode(0)
                    .SetSignalToNoiseRatio(0)
                    .SetIsFixObtained(False)
                End With
            Next
        End If
        Receiver.Satellites.SetTrackedCount(inView)
    End Sub

    ''' <summary>
    ''' RMB: status, cross-track error (nautical miles), direction to steer, origin and destination
    ''' ids, destination position, range, bearing, closing speed and arrival status ("A" arrived).
    ''' </summary>
    Private Sub ParseRmb(ByVal f() As String)
        If Field(f, 1) <> "A" Then Exit Sub
        Dim steer As RecommendedSteeringDirection = RecommendedSteeringDirection.None
        If Field(f, 3) = "L" Then steer = RecommendedSteeringDirection.Left
        If Field(f, 3) = "R" Then steer = RecommendedSteeringDirection.Right
        If Field(f, 2).Length > 0 Then RaiseEvent CrossTrackErrorChanged(Me, New CrossTrackErrorEventArgs(New CrossTrackError(Num(f, 2).Value, DistanceUnit.NauticalMiles, steer)))
        If Field(f, 4).Length > 0 Then
            Dim origin As New Waypoint(New Position(0, 0))
            origin.Name = f(4)
            RaiseEvent OriginWaypointChanged(Me, New WaypointEventArgs(origin))
        End If
        Dim destinationPosition As Position = ReadPosition(f, 6)
        If destinationPosition Is Nothing Then Exit Sub
        Dim destination As New Waypoint(destinationPosition)
        destination.Name = Field(f, 5)
        RaiseEvent DestinationWaypointChanged(Me, New WaypointEventArgs(destination))
        If Field(f, 13) = "A" Then RaiseEvent DestinationWaypointArrivalAlarm(Me, New WaypointEventArgs(destination))
    End Sub

    ''' <summary>
    ''' Garmin $PGRME: estimated horizontal, vertical and overall (spherical) position error, each
    ''' followed by its unit "M".
    ''' </summary>
    Private Sub ParsePgrme(ByVal f() As String)
        If Field(f, 1).Length > 0 Then RaiseEvent HorizontalErrorChanged(Me, New PositionErrorEventArgs(New PositionError(PositionErrorType.Horizontal, New Distance(Num(f, 1).Value, DistanceUnit.Meters))))
        If Field(f, 3).Length > 0 Then RaiseEvent VerticalErrorChanged(Me, New PositionErrorEventArgs(New PositionError(PositionErrorType.Vertical, New Distance(Num(f, 3).Value, DistanceUnit.Meters))))
        If Field(f, 5).Length > 0 Then RaiseEvent PositionErrorChanged(Me, New PositionErrorEventArgs(New PositionError(PositionErrorType.Mean, New Distance(Num(f, 5).Value, DistanceUnit.Meters))))
    End Sub

    Public Sub Start() Implements IGpsDataInterpreter.Start

    End Sub

    Public Sub [Stop]() Implements IGpsDataInterpreter.Stop

    End Sub

    Public Sub Dispose() Implements IGpsDataInterpreter.Dispose

    End Sub
End Class
