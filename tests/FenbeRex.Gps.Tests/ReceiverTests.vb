''' <summary>
''' The Receiver's jobs behind its licence check: data goes in through the interpreters that the
''' Receiver creates for itself, and the Receiver's readings, events and waits are checked.
''' </summary>
<Collection("Serial line")>
Public Class ReceiverTests

    <Fact>
    Public Sub GarminTextSentenceGivesTimePositionAltitudeSpeedBearingAndVerticalSpeed()
        Dim r As New Receiver()
        Dim climb As Speed = Nothing
        AddHandler r.GarminTextInterpreter.VerticalSpeedChanged, Sub(s, e) climb = e.Speed
        Dim yy As String = (Date.Now.Year Mod 100).ToString("00")
        Dim sentence As String = "@" & yy & "1215123519N4807038W01131000G015-00545E0123N0045D0150" & vbCrLf
        Assert.Equal(sentence.Length, r.GarminTextInterpreter.Parse(System.Text.Encoding.ASCII.GetBytes(sentence), False))
        Assert.Equal(New Date(2000 + CInt(yy), 12, 15, 12, 35, 19), r.UtcDateTime)
        Assert.Equal(48.1173, Receiver.Position.Latitude.DecimalDegrees, 4)
        Assert.Equal(-11.516667, Receiver.Position.Longitude.DecimalDegrees, 5)
        Assert.Equal(-545.0, Receiver.Altitude.Value, 3)
        Assert.Equal(13.0973, Receiver.Speed.ToMetersPerSecond().Value, 3)
        Assert.Equal(69.9047, Receiver.Bearing.DecimalDegrees, 3)
        Assert.Equal(-1.5, climb.Value, 3)
        ' The minutes are read with a "." whatever the culture: 48°07.038' under German settings too.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            r.GarminTextInterpreter.Parse(System.Text.Encoding.ASCII.GetBytes(sentence.Replace("N4807038", "N4707038")), False)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal(47.1173, Receiver.Position.Latitude.DecimalDegrees, 4)
    End Sub

    ' The waits' polling loops run only while Enabled, which only Start sets after the licence
    ' check; here each wait returns at once with what has been parsed so far.
    <Fact>
    Public Sub WaitsForFixAndPositionAreTrueOnlyOnceTheyHaveBeenParsed()
        Dim r As New Receiver()
        Assert.False(r.WaitForFix(300))
        Assert.False(r.WaitForPosition(300))
        NmeaInterpreterTests.Feed(r, "$GPGGA,101530.00,3352.2740,S,15112.4620,W,1,07,1.3,85.2,M,22.1,M,,*5E" & vbCrLf)
        Assert.True(r.IsPositionObtained)
        Assert.True(r.WaitForFix(300))
        Assert.True(r.WaitForPosition(300))
        ' Once the fix is held its wait is over; when the fix is lost, a WaitForFix waits again.
        NmeaInterpreterTests.Feed(r, "$GPGGA,101530.00,3352.2740,S,15112.4620,W,1,07,1.3,85.2,M,22.1,M,,*5E" & vbCrLf)
        Assert.False(r.IsWaitingForFix)
        NmeaInterpreterTests.Feed(r, "$GPGGA,101531.00,3352.2740,S,15112.4620,W,0,00,,,M,,M,,*7B" & vbCrLf)
        Assert.False(r.IsFixObtained)
        Assert.True(r.IsWaitingForFix)
        ' The first report of the regained fix ends the wait.
        NmeaInterpreterTests.Feed(r, "$GPGGA,101530.00,3352.2740,S,15112.4620,W,1,07,1.3,85.2,M,22.1,M,,*5E" & vbCrLf)
        Assert.False(r.IsWaitingForFix)
    End Sub

End Class
