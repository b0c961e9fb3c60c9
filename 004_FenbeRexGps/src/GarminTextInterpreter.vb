' Reads Garmin text-format GPS output, where each sentence starts with "@" and ends with CR LF,
' and turns its fixed-width fields into interpreter events. Parse decodes the raw bytes as ASCII
' and marks the receiver's device as using the Garmin text protocol. It then cuts out each
' complete sentence, hands it to ParseSentence, and returns the offset where the caller should
' resume. ParseSentence reads the date and time, position, altitude, horizontal velocity and
' vertical speed from fixed character columns. It skips any field filled with underscores and
' reports a bad field through ParsingErrorOccurred instead of throwing.
Imports System.Globalization
Imports System.Text
Friend Class GarminTextInterpreter
    Implements IGpsDataInterpreter

    Public Event VerticalSpeedChanged(ByVal sender As Object, ByVal e As SpeedEventArgs) Implements IGpsDataInterpreter.VerticalSpeedChanged
    Public Event SentenceReceived(ByVal sender As Object, ByVal e As SentenceEventArgs) Implements IGpsDataInterpreter.SentenceReceived
    Public Event SpeedChanged(ByVal sender As Object, ByVal e As SpeedEventArgs) Implements IGpsDataInterpreter.SpeedChanged
    Public Event BearingChanged(ByVal sender As Object, ByVal e As AzimuthEventArgs) Implements IGpsDataInterpreter.BearingChanged
    Public Event UnrecognizedSentenceReceived(ByVal sender As Object, ByVal e As SentenceEventArgs) Implements IGpsDataInterpreter.UnrecognizedSentenceReceived 'doesn't do anything at the moment
    Public Event ErrorOccurred(ByVal sender As Object, ByVal e As ErrorEventArgs) Implements IGpsDataInterpreter.ErrorOccurred
    Public Event UtcDateTimeChanged(ByVal sender As Object, ByVal e As DateTimeEventArgs) Implements IGpsDataInterpreter.UtcDateTimeChanged
    Public Event PositionReceived(ByVal sender As Object, ByVal e As PositionEventArgs) Implements IGpsDataInterpreter.PositionReceived
    Public Event AltitudeChanged(ByVal sender As Object, ByVal e As DistanceEventArgs) Implements IGpsDataInterpreter.AltitudeChanged
    Public Event ParsingErrorOccurred(ByVal sender As Object, ByVal e As ParsingErrorEventArgs) Implements IGpsDataInterpreter.ParsingErrorOccurred
    Public Event FixLost As EventHandler Implements IGpsDataInterpreter.FixLost
    Public Event FixMethodChanged As FixMethodEventHandler Implements IGpsDataInterpreter.FixMethodChanged
    Public Event FixModeChanged As FixModeEventHandler Implements IGpsDataInterpreter.FixModeChanged
    Public Event FixObtained As EventHandler Implements IGpsDataInterpreter.FixObtained
    Public Event FixQualityChanged As FixQualityEventHandler Implements IGpsDataInterpreter.FixQualityChanged
    Public Event HorizontalErrorChanged As PositionErrorEventHandler Implements IGpsDataInterpreter.HorizontalErrorChanged
    Public Event PositionErrorChanged As PositionErrorEventHandler Implements IGpsDataInterpreter.PositionErrorChanged
    Public Event VerticalErrorChanged As PositionErrorEventHandler Implements IGpsDataInterpreter.VerticalErrorChanged
    Public Event WaypointDownloadBegins As EventHandler Implements IGpsDataInterpreter.WaypointDownloadBegins
    Public Event WaypointDownloadEnds As EventHandler Implements IGpsDataInterpreter.WaypointDownloadEnds
    Public Event WaypointDownloaded As WaypointEventHandler Implements IGpsDataInterpreter.WaypointDownloaded
    Public Sub New(ByVal receiver As Receiver)
        Me.Receiver = receiver
    End Sub
    ''' <summary>
    ''' Expects these columns: 1–12 hold YYMMDDhhmmss, 13–29 position, 34–39 signed altitude, 40–49
    ''' east/west and north/south velocity, and 50–54 vertical speed. Each block checks the length
    ''' first, so a short sentence simply skips the later fields. Each block has its own Try, so one
    ''' corrupt field does not stop the others. The function always returns True.
    ''' </summary>
    Private Function ParseSentence(ByVal sentence As String) As Boolean
        Dim Year As Integer
        Dim Day As Integer
        Dim Month As Integer
        Dim Hour As Integer
        Dim Minute As Integer
        Dim Second As Integer
        ' Twelve underscores mean the receiver has no time yet. The two-digit year is read as 2000
        ' plus its value. A month or day out of range makes the DateTime constructor throw, and
        ' that is reported as a parsing error.
        If sentence.Length > 12 AndAlso sentence.Substring(1, 12) <> "____________" Then
            Try
                Year = Convert.ToInt32(sentence.Substring(1, 2), CultureInfo.InvariantCulture)
                Month = Convert.ToInt32(sentence.Substring(3, 2), CultureInfo.InvariantCulture)
                Day = Convert.ToInt32(sentence.Substring(5, 2), CultureInfo.InvariantCulture)
                Hour = Convert.ToInt32(sentence.Substring(7, 2), CultureInfo.InvariantCulture)
                Minute = Convert.ToInt32(sentence.Substring(9, 2), CultureInfo.InvariantCulture)
                Second = Convert.ToInt32(sentence.Substring(11, 2), CultureInfo.InvariantCulture)
                RaiseEvent UtcDateTimeChanged(Me, New DateTimeEventArgs(New DateTime(2000 + Year, Month, Day, Hour, Minute, Second)))
            Catch ex As Exception
                RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin date/time information was received.", ex, sentence)))
            End Try
        End If
        Dim LatDirection As String
        Dim LatString As string
        Dim LatDegrees As Integer
        Dim LatMinutes As Double
        Dim LonDirection As String
        Dim LonString As String
        Dim LonDegrees As Integer
        Dim LonMinutes As Double
        ' Column 13 is the latitude hemisphere, 14–20 are DDMMmmm, 21 is the longitude hemisphere,
        ' and 22–29 are DDDMMmmm. For example, "N4530123" gives 45 degrees and 30.123 minutes.
        If sentence.Length > 29 AndAlso sentence.Substring(13, 17) <> "_________________" Then
            Try
                LatDirection = sentence.Substring(13, 1)
                LatString = sentence.Substring(14, 7)
                LonDirection = sentence.Substring(21, 1)
                LonString = sentence.Substring(22, 8)
                LatDegrees = Convert.ToInt32(LatString.Substring(0, 2), CultureInfo.InvariantCulture)
                ' The minutes carry no decimal point in the sentence. The invariant separator is
                ' inserted after the two whole-minute digits, so "30123" becomes "30.123".
                ' Longitude does the same after its three degree digits, so "12205500" gives 122
                ' degrees and 5.5 minutes.
                LatMinutes = Convert.ToDouble(LatString.Substring(2, 2) & CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator & LatString.Substring(4), CultureInfo.InvariantCulture)
                LonDegrees = Convert.ToInt32(LonString.Substring(0, 3), CultureInfo.InvariantCulture)
                LonMinutes = Convert.ToDouble(LonString.Substring(3, 2) & CultureInfo.InvariantCulture.NumberFormat.NumberDecimalSeparator & LonString.Substring(5), CultureInfo.InvariantCulture)
                ' Latitude and Longitude are built from text such as degrees, "°", minutes,
                ' "'", direction, with the "." that their parsing takes for decimals.
                RaiseEvent PositionReceived(Me, New PositionEventArgs(New Position(New Latitude(LatDegrees & "°" & LatMinutes.ToString(CultureInfo.InvariantCulture) & "'" & LatDirection), New Longitude(LonDegrees & "°" & LonMinutes.ToString(CultureInfo.InvariantCulture) & "'" & LonDirection))))
            Catch ex As Exception
                RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin position information was received.", ex, sentence)))
            End Try
        End If
        Dim Altitude As Integer
        Dim AltitudeSign As String
        Dim AltitudeString As String
        ' Column 34 holds the sign and 35–39 the whole metres. Columns 31–33 are read but do not
        ' affect the value.
        If sentence.Length > 39 AndAlso sentence.Substring(31, 9) <> "_________" Then
            Try
                AltitudeString = sentence.Substring(31, 3)
                AltitudeSign = sentence.Substring(34, 1)
                Altitude = Convert.ToInt32(Receiver.ToLocalCulture(sentence.Substring(35, 5)), CultureInfo.InvariantCulture)
                ' Math.Abs keeps the result negative even if the digits themselves already carried
                ' a minus sign.
                If AltitudeSign = "-" Then Altitude = -Math.Abs(Altitude)
                Dim NewAlt As New Distance(CDbl(Receiver.ToLocalCulture(Altitude)), DistanceUnit.Meters)
                RaiseEvent AltitudeChanged(Me, New DistanceEventArgs(NewAlt))
            Catch ex As Exception
                RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin altitude information was received.", ex, sentence)))
            End Try
        End If
        Dim EastWest As String
        Dim EastWestVelocity As Double
        Dim NorthSouth As String
        Dim NorthSouthVelocity As Double
        Dim Speed As Speed
        Dim EastBearing As Azimuth
        Dim WestBearing As Azimuth
        ' Columns 40 and 45 hold the E/W and N/S letters. Each is followed by four digits in
        ' tenths of a metre per second, which is why the value is divided by 10.
        If sentence.Length > 49 AndAlso sentence.Substring(40, 10) <> "__________" Then
            Try
                EastWest = sentence.Substring(40, 1)
                EastWestVelocity = Convert.ToDouble(Receiver.ToLocalCulture(sentence.Substring(41, 4)), CultureInfo.InvariantCulture) / 10
                NorthSouth = sentence.Substring(45, 1)
                NorthSouthVelocity = Convert.ToDouble(Receiver.ToLocalCulture(sentence.Substring(46, 4)), CultureInfo.InvariantCulture) / 10
                ' Ground speed is the length of the velocity vector. For example, "E0030N0040"
                ' gives 3.0 and 4.0 m/s, so the speed is sqrt(9 + 16) = 5 m/s. It is raised before
                ' the signs are applied, because squaring makes the signs irrelevant.
                Speed = New Speed(Math.Sqrt(Math.Pow(EastWestVelocity, 2) + Math.Pow(NorthSouthVelocity, 2)), SpeedUnit.MetersPerSecond)
                RaiseEvent SpeedChanged(Me, New SpeedEventArgs(Speed))
                ' West and south become negative here, so x points east and y points north for the
                ' bearing formula below.
                If EastWest.ToUpper(CultureInfo.InvariantCulture) = "W" Then EastWestVelocity = -EastWestVelocity
                If NorthSouth.ToUpper(CultureInfo.InvariantCulture) = "S" Then NorthSouthVelocity = -NorthSouthVelocity
                ' With x = 3 and y = 4, the bearing is 90 − atan(4/3) in degrees, which is 90 −
                ' 53.13 = 36.87°. With x = −3 and y = 4, the west branch gives 270 − (−53.13) =
                ' 323.13°. When x is 0, neither branch runs and no BearingChanged is raised.
                If EastWestVelocity > 0 Then
                    'if x is positive:
                    'bearing = 90 - arctan ( y / x ) * 180 / PI
                    EastBearing = New Azimuth(90 - Math.Atan(NorthSouthVelocity / EastWestVelocity) * 180 / Math.PI)
                    RaiseEvent BearingChanged(Me, New AzimuthEventArgs(EastBearing))
                ElseIf EastWestVelocity < 0 Then
                    'if x is negative:
                    'bearing = 270 - arctan ( y / x ) * 180 / PI
                    WestBearing = New Azimuth(270 - Math.Atan(NorthSouthVelocity / EastWestVelocity) * 180 / Math.PI)
                    RaiseEvent BearingChanged(Me, New AzimuthEventArgs(WestBearing))
                End If
            Catch ex As Exception
                RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin speed information was received.", ex, sentence)))
            End Try
        End If
        Dim VerticalSpeedDirection As String
        Dim VerticalSpeedMeterPerSecond As Double
        Dim UpwardSpeed As Speed
        Dim DownwardSpeed As Speed
        ' Column 50 is U or D, and 51–54 are hundredths of a metre per second. For example,
        ' "D0125" gives −1.25 m/s. Any other letter raises nothing.
        If sentence.Length > 54 AndAlso sentence.Substring(50, 5) <> "_____" Then
            Try
                VerticalSpeedDirection = sentence.Substring(50, 1)
                VerticalSpeedMeterPerSecond = Convert.ToDouble(Receiver.ToLocalCulture(sentence.Substring(51, 4)), CultureInfo.InvariantCulture) / 100
                Select Case VerticalSpeedDirection.ToUpper(CultureInfo.InvariantCulture)
                    Case "U"
                        UpwardSpeed = New Speed(VerticalSpeedMeterPerSecond, SpeedUnit.MetersPerSecond)
                        RaiseEvent VerticalSpeedChanged(Me, New SpeedEventArgs(UpwardSpeed))
                    Case "D"
                        DownwardSpeed = New Speed(-VerticalSpeedMeterPerSecond, SpeedUnit.MetersPerSecond)
                        RaiseEvent VerticalSpeedChanged(Me, New SpeedEventArgs(DownwardSpeed))
                End Select
            Catch ex As Exception
                RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(New ParsingException("Invalid or corrupt Garmin speed and bearing information was received.", ex, sentence)))
            End Try
        End If
        ' This is raised for every sentence, including ones whose fields were blank or failed to
        ' parse.
        RaiseEvent SentenceReceived(Me, New SentenceEventArgs(sentence, SentenceType.Recognized))
        Return True
    End Function
    Public Function GetChecksum(ByVal data() As Byte) As Byte Implements IGpsDataInterpreter.GetChecksum
        Return 0
    End Function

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
        ' A sentence opens with "@" and its two-digit year, so the search uses the last two digits
        ' of the local clock's current year. IndexOf yields −1 when no such text is present.
        Dim StartString As String = "@" & DateTime.Now.Year.ToString(CultureInfo.InvariantCulture).Substring(2, 2)
        Dim StartIndex As Integer = ASCIIEncoding.ASCII.GetString(data, 0, data.Length).IndexOf(StartString)
        Return New ProtocolMarker(Me, Protocol.Nmea, StartIndex)
    End Function

    Public Sub [Stop]() Implements IGpsDataInterpreter.Stop

    End Sub

    Public Sub Start() Implements IGpsDataInterpreter.Start

    End Sub

    Public Sub Dispose() Implements IGpsDataInterpreter.Dispose
    End Sub

    ''' <summary>
    ''' Holds the most recent sentence cut out, and is kept across calls, so the ParsingException
    ''' thrown from Parse can carry it as context.
    ''' </summary>
    Dim pLastProcessedSentence As String
    ''' <summary>
    ''' Because ASCII decoding gives one character per byte, string indexes here are also byte
    ''' offsets into data. The returned value is the offset from which unconsumed data begins.
    ''' </summary>
    Public Function Parse(ByVal data() As Byte, ByVal parsePartial As Boolean) As Integer Implements IGpsDataInterpreter.Parse
        Dim DataAsString As String = ASCIIEncoding.ASCII.GetString(data, 0, data.Length)
        Receiver.Device.SetProtocol(Protocol.GarminText)

        Try
            Dim lastSuccessfullyParsed As Integer
            Dim searchPos As Integer
            While True
                Dim beginSentence As Integer = DataAsString.IndexOf("@", searchPos)
                ' When no further "@" exists, the result is the offset just past the last CR LF
                ' handled. It is 0 if this call found no complete sentence.
                If beginSentence = -1 Then Return lastSuccessfullyParsed

                Dim endSentence As Integer = DataAsString.IndexOf(vbCrLf, beginSentence)
                ' A sentence without its closing CR LF is incomplete. The function returns its
                ' start so the caller can keep those bytes and retry once more data arrives.
                If endSentence = -1 Then Return beginSentence
                pLastProcessedSentence = DataAsString.Substring(beginSentence, endSentence - beginSentence)

                ParseSentence(pLastProcessedSentence)

                ' This skips the two characters of CR LF so the next search starts at the
                ' following sentence.
                searchPos = endSentence + 2
                lastSuccessfullyParsed = searchPos
            End While
        Catch ex As Exception
            ' ParseSentence reports field errors through events itself. So anything caught here
            ' comes from the scanning, the device call or an event handler, and it is wrapped
            ' together with the last sentence processed.
            Throw New ParsingException("Error while parsing raw data from the GPS device.", ex, pLastProcessedSentence)
        End Try
    End Function
End Class
