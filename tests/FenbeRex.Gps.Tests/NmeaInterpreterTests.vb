''' <summary>
''' NMEA-0183 sentences fed to the NmeaInterpreter that a Receiver creates for itself (its
''' NmeaInterpreter field), as the Receiver's own parse path calls it; the Receiver's readings and
''' events are then checked. Receiver keeps many readings in Shared fields, so every class that
''' makes a Receiver joins the one collection (named for the serial-line tests) and none run at once.
''' </summary>
<Collection("Serial line")>
Public Class NmeaInterpreterTests

    Friend Shared Function Feed(ByVal r As Receiver, ByVal text As String) As Integer
        ' The text is encoded as ASCII and parsed without partial parsing. The result is the
        ' number of bytes consumed.
        Return r.NmeaInterpreter.Parse(System.Text.Encoding.ASCII.GetBytes(text), False)
    End Function

    <Fact>
    Public Sub GgaGivesPositionAltitudeFixQualityHdopAndDifferentialGps()
        ' Position, Altitude, Speed and the dilution readings are read through the class, so they
        ' carry over between tests. Each test asserts only values its own sentences set.
        Dim r As New Receiver()
        Dim recognized As String = Nothing
        AddHandler r.SentenceReceived, Sub(s, e) recognized = e.Sentence
        ' Latitude 3352.2740 S gives -(33 + 52.274/60) = -33.87123, and 15112.4620 W gives -(151 +
        ' 12.462/60) = -151.2077. Then come fix quality 2, 7 satellites, HDOP 1.3, altitude 85.2
        ' m, separation 22.1 m, a 4.0 correction age and station 0301.
        Const gga As String = "$GPGGA,101530.00,3352.2740,S,15112.4620,W,2,07,1.3,85.2,M,22.1,M,4.0,0301*75"
        Feed(r, gga & vbCrLf)
        ' The reported sentence carries no trailing CR LF.
        Assert.Equal(gga, recognized)
        Assert.Equal(-33.87123, Receiver.Position.Latitude.DecimalDegrees, 5)
        Assert.Equal(-151.2077, Receiver.Position.Longitude.DecimalDegrees, 4)
        Assert.Equal(85.2, Receiver.Altitude.Value, 3)
        ' 85.2 + 22.1 = 107.3.
        Assert.Equal(107.3, Receiver.AltitudeAboveWgs1984.Value, 3)
        Assert.Equal(FixQuality.DifferentialGpsFix, r.FixQuality)
        Assert.True(r.IsFixObtained)
        Assert.Equal(7, r.Satellites.ActiveCount)
        Assert.Equal(1.3, Receiver.HorizontalDilutionOfPrecision.Value, 3)
        Assert.True(r.DifferentialGps.IsActive)
        ' The station field "0301" is read as the integer 301.
        Assert.Equal(301, r.DifferentialGps.StationId)
    End Sub

    <Fact>
    Public Sub RmcGivesDateTimeSpeedBearingAndMagneticVariation()
        Dim r As New Receiver()
        ' Time 083559 with date 070324 (ddmmyy) gives 7 March 2024 08:35:59. 4717.1130 N gives 47
        ' + 17.113/60 = 47.28522. Then come 12.5 knots, a true course of 231.8 and a variation of
        ' 2.4 E.
        Feed(r, "$GPRMC,083559.00,A,4717.1130,N,00833.9150,E,012.5,231.8,070324,002.4,E,A*3E" & vbCrLf)
        Assert.Equal(New Date(2024, 3, 7, 8, 35, 59), r.UtcDateTime)
        Assert.True(r.IsFixObtained)
        Assert.Equal(47.28522, Receiver.Position.Latitude.DecimalDegrees, 5)
        Assert.Equal(12.5, Receiver.Speed.Value, 3)
        Assert.Equal(SpeedUnit.Knots, Receiver.Speed.Units)
        Assert.Equal(231.8, Receiver.Bearing.DecimalDegrees, 3)
        Assert.Equal(2.4, r.MagneticVariation.DecimalDegrees, 3)
        Assert.Equal(LongitudeHemisphere.East, r.MagneticVariation.Hemisphere)
        ' Magnetic is true less an easterly variation, plus a westerly one.
        Assert.Equal(229.4, Receiver.MagneticBearing.DecimalDegrees, 3)
        ' The sample log's VTG gives the magnetic course beside RMC's true course and 3.1° W.
        Feed(r, "$GPRMC,123519.00,A,4807.0380,N,01131.0000,E,022.4,084.4,151226,003.1,W,D*20" & vbCrLf & _
                "$GPVTG,084.4,T,087.5,M,022.4,N,041.5,K,D*20" & vbCrLf)
        ' VTG's 087.5 M and RMC's 84.4 + 3.1 W both give 87.5.
        Assert.Equal(87.5, Receiver.MagneticBearing.DecimalDegrees, 3)
    End Sub

    <Fact>
    Public Sub RmcWithVoidStatusLosesTheFixAndTakesNoPosition()
        Dim r As New Receiver()
        Feed(r, "$GPRMC,083559.00,A,4717.1130,N,00833.9150,E,012.5,231.8,070324,002.4,E,A*3E" & vbCrLf)
        ' Status V marks the fix as void, so the 10°N 10°E in this sentence is ignored and the
        ' earlier position stays.
        Feed(r, "$GPRMC,083600.00,V,1000.0000,N,01000.0000,E,,,070324,,,N*49" & vbCrLf)
        Assert.False(r.IsFixObtained)
        Assert.Equal(47.28522, Receiver.Position.Latitude.DecimalDegrees, 5)
    End Sub

    <Fact>
    Public Sub GllGivesPosition()
        Dim r As New Receiver()
        ' 5130.4380 N gives 51 + 30.438/60 = 51.5073, and 00007.6490 W gives -(7.649/60) =
        ' -0.127483.
        Feed(r, "$GPGLL,5130.4380,N,00007.6490,W,115923.00,A,A*72" & vbCrLf)
        Assert.Equal(51.5073, Receiver.Position.Latitude.DecimalDegrees, 4)
        Assert.Equal(-0.127483, Receiver.Position.Longitude.DecimalDegrees, 5)
    End Sub

    <Fact>
    Public Sub VtgGivesBearingAndSpeed()
        Dim r As New Receiver()
        ' Speed is taken from the knots field (8.6), not the km/h field, and Units is not asserted
        ' here.
        Feed(r, "$GPVTG,147.3,T,150.1,M,008.6,N,015.9,K,A*24" & vbCrLf)
        Assert.Equal(147.3, Receiver.Bearing.DecimalDegrees, 3)
        Assert.Equal(8.6, Receiver.Speed.Value, 3)
    End Sub

    <Fact>
    Public Sub GsvFillsSatellitesAndGsaMarksThoseInTheFix()
        Dim r As New Receiver()
        ' Each GSV carries the message count, the message number, the number in view (6) and up to
        ' four groups of PRN, elevation, azimuth and SNR. PRN 30 has an empty SNR. GSA gives mode
        ' M, 2-D, the PRNs used (03, 07, 11, 22), and then PDOP, HDOP and VDOP.
        Feed(r, "$GPGSV,2,1,06,03,67,041,45,07,23,112,38,11,48,268,41,19,08,305,22*76" & vbCrLf & _
                "$GPGSV,2,2,06,22,35,175,40,30,12,020,*7C" & vbCrLf & _
                "$GPGSA,M,2,03,07,11,22,,,,,,,,,2.6,1.9,1.8*3E" & vbCrLf)
        Assert.Equal(6, r.Satellites.TrackedCount)
        ' Satellites are indexed from 0 in GSV order, so index 2 is PRN 11.
        Dim s As Satellite = r.Satellites(2)
        Assert.Equal(11, s.PseudoRandomCode)
        Assert.Equal(48.0, s.Elevation.DecimalDegrees, 3)
        Assert.Equal(268.0, s.Azimuth.DecimalDegrees, 3)
        Assert.Equal(41, s.SignalToNoiseRatio.Value)
        Assert.Equal(30, r.Satellites(5).PseudoRandomCode)
        Assert.Equal(0, r.Satellites(5).SignalToNoiseRatio.Value)
        ' Index 4 is PRN 22, which GSA lists. Index 3 is PRN 19, which it does not list.
        Assert.True(r.Satellites(4).IsFixObtained)
        Assert.False(r.Satellites(3).IsFixObtained)
        Assert.Equal(4, r.Satellites.FixedCount)
        Assert.Equal(FixMode.Manual, r.FixMode)
        Assert.Equal(FixMethod.Fix2D, r.FixMethod)
        Assert.Equal(2.6, Receiver.MeanDilutionOfPrecision.Value, 3)
        Assert.Equal(1.9, Receiver.HorizontalDilutionOfPrecision.Value, 3)
        Assert.Equal(1.8, Receiver.VerticalDilutionOfPrecision.Value, 3)
    End Sub

    <Fact>
    Public Sub LastGsvMessageEmptiesSlotsOfSatellitesNoLongerInView()
        Dim r As New Receiver()
        Feed(r, "$GPGSV,2,1,06,03,67,041,45,07,23,112,38,11,48,268,41,19,08,305,22*76" & vbCrLf & _
                "$GPGSV,2,2,06,22,35,175,40,30,12,020,*7C" & vbCrLf)
        ' This is message 1 of 1 and so the last of its series. Only two satellites remain in
        ' view, and the other four slots are removed.
        Feed(r, "$GPGSV,1,1,02,03,67,041,45,07,23,112,38*72" & vbCrLf)
        Assert.Equal(2, r.Satellites.TrackedCount)
        Assert.Equal(2, r.Satellites.Items.Count)
    End Sub

    <Fact>
    Public Sub RmbGivesCrossTrackErrorWaypointsAndArrival()
        Dim r As New Receiver()
        Dim arrived As Waypoint = Nothing
        AddHandler r.DestinationWaypointArrivalAlarm, Sub(s, e) arrived = e.Waypoint
        ' The fields are: status A, a cross-track error of 1.25 nm, steer R, origin START and
        ' destination HARBR. 5208.1200 N gives 52 + 8.12/60 = 52.13533 and 00421.5500 E gives 4 +
        ' 21.55/60 = 4.359167. Then come range, bearing and closing velocity, and an arrival flag
        ' of A, which raises the alarm.
        Feed(r, "$GPRMB,A,1.25,R,START,HARBR,5208.1200,N,00421.5500,E,000.1,270.0,003.2,A,A*51" & vbCrLf)
        Assert.Equal(1.25, r.CrossTrackError.Value, 3)
        Assert.Equal(DistanceUnit.NauticalMiles, r.CrossTrackError.Units)
        Assert.Equal(RecommendedSteeringDirection.Right, r.CrossTrackError.RecommendedSteeringDirection)
        Assert.Equal("START", r.OriginWaypoint.Name)
        Assert.Equal("HARBR", r.DestinationWaypoint.Name)
        Assert.Equal(52.13533, r.DestinationWaypoint.Latitude.DecimalDegrees, 5)
        Assert.Equal(4.359167, r.DestinationWaypoint.Longitude.DecimalDegrees, 5)
        Assert.Equal("HARBR", arrived.Name)
    End Sub

    <Fact>
    Public Sub PgrmeGivesHorizontalVerticalAndMeanPositionError()
        Dim r As New Receiver()
        ' The three values are the horizontal, vertical and overall position errors, each in
        ' metres.
        Feed(r, "$PGRME,7.3,M,11.2,M,13.4,M*2E" & vbCrLf)
        Assert.Equal(7.3, r.HorizontalPositionError.Value.Value, 3)
        Assert.Equal(11.2, r.VerticalPositionError.Value.Value, 3)
        Assert.Equal(13.4, r.PositionError.Value.Value, 3)
    End Sub

    <Fact>
    Public Sub SentenceWithWrongChecksumIsNotTakenAndRaisesParsingError()
        Dim r As New Receiver()
        Dim errors As New List(Of ParsingErrorEventArgs)
        AddHandler r.ParsingErrorOccurred, Sub(s, e) errors.Add(e)
        Feed(r, "$GPVTG,147.3,T,150.1,M,008.6,N,015.9,K,A*24" & vbCrLf)
        Dim bad As String = "$GPVTG,033.0,T,035.8,M,004.1,N,007.6,K,A*00"
        ' Nothing is consumed for a bad sentence alone; one before a good sentence goes with it.
        Assert.Equal(0, Feed(r, bad & vbCrLf))
        ' The bearing still holds the earlier good VTG's 147.3, so the bad sentence changed
        ' nothing.
        Assert.Equal(147.3, Receiver.Bearing.DecimalDegrees, 3)
        ' One ParsingErrorOccurred is raised for the one bad sentence, carrying its text without
        ' CR LF.
        Assert.Equal(1, errors.Count)
        Assert.Equal(bad, errors(0).ParsingException.Sentence)
        Dim good As String = "$GPGLL,5130.4380,N,00007.6490,W,115923.00,A,A*72" & vbCrLf
        ' The count is the bad sentence, its 2-byte CR LF and the whole good sentence, consumed in
        ' one call.
        Assert.Equal(bad.Length + 2 + good.Length, Feed(r, bad & vbCrLf & good))
    End Sub

    <Fact>
    Public Sub TruncatedSentenceIsLeftUnconsumedAndParsedOnceComplete()
        Dim r As New Receiver()
        Dim first As String = "$PGRME,7.3,M,11.2,M,13.4,M*2E" & vbCrLf
        Dim gll As String = "$GPGLL,5130.4380,N,00007.6490,W,115923.00,A,A*72" & vbCrLf
        ' Receiver.Parse orders the interpreters by where each finds its first sentence.
        Assert.Equal(2, r.NmeaInterpreter.GetRecognizedPosition(System.Text.Encoding.ASCII.GetBytes(vbCrLf & gll)).Index)
        ' The first 20 characters of the GLL are incomplete. Consumption stops at the end of the
        ' PGRME, leaving the fragment for the caller to resend once it is complete.
        Dim consumed As Integer = Feed(r, first & gll.Substring(0, 20))
        Assert.Equal(first.Length, consumed)
        Assert.Equal(gll.Length, Feed(r, gll))
        Assert.Equal(51.5073, Receiver.Position.Latitude.DecimalDegrees, 4)
        ' Receiver.Parse asks for partial parsing: a last sentence complete up to its checksum is taken.
        Dim vtg As String = "$GPVTG,033.0,T,035.8,M,004.1,N,007.6,K,A*29"
        ' There is no trailing CR LF here, yet with partial parsing on, the checksummed sentence
        ' is consumed in full.
        Assert.Equal(vtg.Length, r.NmeaInterpreter.Parse(System.Text.Encoding.ASCII.GetBytes(vtg), True))
        Assert.Equal(33.0, Receiver.Bearing.DecimalDegrees, 3)
    End Sub

    <Fact>
    Public Sub UnrecognizedSentenceIsReportedAsSuch()
        Dim r As New Receiver()
        Dim unrecognized As SentenceEventArgs = Nothing
        Dim recognized As Integer
        AddHandler r.UnrecognizedSentenceReceived, Sub(s, e) unrecognized = e
        AddHandler r.SentenceReceived, Sub(s, e) recognized += 1
        ' HDT is not among the recognised types. It is reported only through
        ' UnrecognizedSentenceReceived, and SentenceReceived is not raised.
        Feed(r, "$GPHDT,274.07,T*03" & vbCrLf)
        Assert.Equal("$GPHDT,274.07,T*03", unrecognized.Sentence)
        Assert.Equal(SentenceType.Unrecognized, unrecognized.SentenceType)
        Assert.Equal(0, recognized)
    End Sub

End Class
