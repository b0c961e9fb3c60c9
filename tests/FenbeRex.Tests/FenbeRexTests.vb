Imports FenbeRex.GPS

Public Class FenbeRexTests

    <Fact>
    Public Sub DegreeParsesAndFormatsALatitude()
        ' 33°51'54" is 33 + 51/60 + 54/3600 = 33.865, which the S makes negative. ToSexagesimal
        ' gives back the same text.
        Dim lat As New Degree("33°51'54""S")
        Assert.Equal(-33.865, lat.DecimalDegrees, 6)
        Assert.Equal("33°51'54""S", lat.ToSexagesimal())
    End Sub

    ' The 16-point compass: point i is centred on i × 22.5° and covers 11.25° either side.
    <Fact>
    Public Sub AzimuthCompassPointsAreCentredOnTheirDirections()
        For Each bearing As Double In New Double() {0, 22.5, 30.1, 45, 67.5, 100, 200, 250, 337.5, 350}
            ' Example: 30.1 + 11.25 = 41.35, and 41.35 / 22.5 = 1.84 floors to point 1. For 350
            ' the sum is 361.25, giving 16, and Mod 16 wraps it back to point 0.
            Dim expected As CardinalDirection = CType(CInt(Math.Floor((bearing + 11.25) / 22.5)) Mod 16, CardinalDirection)
            Assert.Equal(expected, New Azimuth(bearing).ToCardinalDirection())
        Next
    End Sub

    <Fact>
    Public Sub DegreeParsesDecimalAndZeroDegreeText()
        Assert.Equal(35.6762, New Degree("35.6762N").DecimalDegrees, 9)
        Assert.Equal(-0.1278, New Degree("0.1278W").DecimalDegrees, 9)
        ' With zero whole degrees, the sign comes from the S alone: -(0.216667 + 0.006389).
        Assert.Equal(-(13 / 60 + 23 / 3600), New Degree("0°13'23""S").DecimalDegrees, 9)
    End Sub

    <Fact>
    Public Sub DegreeFormatsDecimalDegreesAndWholeMinutes()
        ' The expected number is formatted in the current culture, so the test holds whatever
        ' decimal separator the machine uses.
        Assert.Equal((33.8586).ToString() & "°S", New Degree("33.8586S").ToDecimalDegrees())
        ' Seconds are written without padding, so 00 comes back as 0.
        Assert.Equal("40°25'0""N", New Degree("40°25'00""N").ToSexagesimal())
    End Sub

    <Fact>
    Public Sub DegreeRaisesValueChangedForANewValue()
        Dim lon As New Degree(10.5, DegreeIndicator.East)
        Dim changes As New List(Of DegreeEventArgs)
        AddHandler lon.ValueChanged, Sub(sender, e) changes.Add(e)
        ' Setting the same value a second time raises nothing, so only one change is counted.
        lon.DecimalDegrees = 20.25
        lon.DecimalDegrees = 20.25
        Assert.Equal(1, changes.Count)
        Assert.Same(lon, changes(0).Degree)
        ' The East indicator given at construction makes this degree a longitude.
        Assert.Equal(DegreeType.Longitude, changes(0).DegreeType)
    End Sub

    ' Nashville (BNA) to Los Angeles (LAX): the published great-circle figure is 2887.26 km on a
    ' 6372.8 km sphere, which is 2886.44 km on the 6371 km sphere used here; the initial bearing is
    ' 274.59 degrees.
    <Fact>
    Public Sub PositionGivesDistanceAndInitialBearingBetweenTwoPlaces()
        Dim bna As New Position("36.12N", "86.67W")
        Dim lax As New Position("33.94N", "118.40W")
        ' The 2887.26 km figure scaled by 6371 / 6372.8 gives 2886.44. The double third argument
        ' is a tolerance, ±0.5 km here and ±0.01° below.
        Assert.Equal(2886.44, bna.DistanceTo(lax).ToKilometers().Value, 0.5)
        Assert.Equal(274.59, bna.InitialBearingTo(lax).DecimalDegrees, 0.01)
    End Sub

    <Fact>
    Public Sub PositionEqualsTextToTheGivenPrecision()
        Dim sydney As New Position("33.8688S", "151.2093E")
        ' At two decimals -33.8688 and -33.87 agree, but at four they differ: -33.8688 against
        ' -33.8700.
        Assert.True(sydney.Equals("-33.8688", "151.2093", 2))
        Assert.True(sydney.Equals("-33.87", "151.21", 2))
        Assert.False(sydney.Equals("-33.87", "151.21", 4))
    End Sub

    <Fact>
    Public Sub DistanceConvertsBetweenUnits()
        Assert.Equal(1.609344, New Distance(1, DistanceUnits.StatuteMiles).ToKilometers().Value, 6)
        ' 5280 ft is one statute mile, and the foot unit is read from the text.
        Assert.True(New Distance("5280 ft").Equals(1, DistanceUnits.StatuteMiles))
    End Sub

    ' Text from ToString parses back in the same culture, also where the decimal separator is a
    ' comma: one and a half kilometres stays 1.5 km.
    <Fact>
    Public Sub DistanceTextRoundTripsInACommaCulture()
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            ' Under German settings, ToString writes the value with a decimal comma, and the
            ' constructor reads it back in the same culture.
            Dim parsed As New Distance(New Distance(1.5, DistanceUnits.Kilometers).ToString())
            Assert.Equal(1.5, parsed.Value)
            Assert.Equal(DistanceUnits.Kilometers, parsed.Units)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub SpeedConvertsBetweenUnits()
        ' 100 km/h is 100000 m / 1852 m per nautical mile = 53.9957 knots.
        Assert.Equal(53.9957, New Speed(100, SpeedUnits.KilometersPerHour).ToKnots().Value, 3)
    End Sub

    ' The twelve channels are fixed: Clear is refused, and every channel stays reachable.
    <Fact>
    Public Sub SatellitesCannotBeCleared()
        Dim channels As New Satellites()
        Assert.Throws(Of GPSException)(Sub() channels.Clear())
        Assert.Equal(12, channels.Count)
        ' The channels are indexed from 0, so 11 is the twelfth and last.
        Assert.NotNull(channels(11))
    End Sub

    <Fact>
    Public Sub DilutionOfPrecisionAndSignalToNoiseRatioAreRated()
        Assert.Equal(DilutionOfPrecisionRating.Moderate, New DilutionOfPrecision(DilutionOfPrecisionType.Horizontal, 7).Rating)
        Assert.Equal(SignalToNoiseRatioRating.Good, New SignalToNoiseRatio(35).Rating)
    End Sub

End Class
