Imports FenbeRex.Compact.Gps

Public Class CompactGpsTests

    <Fact>
    Public Sub AzimuthParsesFormatsAndNamesItsDirection()
        ' "30°6'N" reads as 30 + 6/60 = 30.1°, and the N suffix leaves the value positive.
        Dim az As Azimuth = Azimuth.Parse("30°6'N")
        Assert.Equal(30.1, az.DecimalDegrees, 6)
        ' The default text pads the degrees to three digits with one decimal place, and
        ' String.Format must produce the same text as ToString.
        Assert.Equal("030.1°", az.ToString())
        Assert.Equal("030.1°", String.Format("{0}", az))
        ' By the rule in the next test, 30.1 + 11.25 = 41.35 and 41.35 / 22.5 = 1.84, which floors
        ' to point 1, north-north-east.
        Assert.Equal(CardinalDirection.NorthNorthEast, az.ToCardinalDirection())
    End Sub

    ' The 16-point compass: point i is centred on i × 22.5° and covers 11.25° either side; a
    ' negative bearing is the same bearing plus 360°.
    <Fact>
    Public Sub AzimuthCompassPointsAreCentredOnTheirDirections()
        For Each bearing As Double In New Double() {0, 22.5, 30.1, 45, 67.5, 100, 200, 250, 337.5, 350, -30, -100}
            ' Adding 16 before Mod keeps the index non-negative, because VB's Mod takes the sign
            ' of the dividend. For -30, floor(-18.75 / 22.5) = -1 and (-1 + 16) Mod 16 = 15. For
            ' 350, floor(361.25 / 22.5) = 16, which wraps back to 0.
            Dim expected As CardinalDirection = CType((CInt(Math.Floor((bearing + 11.25) / 22.5)) + 16) Mod 16, CardinalDirection)
            Assert.Equal(expected, New Azimuth(bearing).ToCardinalDirection())
        Next
    End Sub

    ' -30.5° is -30° 30', so 15' makes -30.25°; -0.5° with 30" makes -(30' 30"); 0.7° is 42'.
    <Fact>
    Public Sub AzimuthSexagesimalPartsKeepTheSignAndWholeMinutes()
        Dim az As New Azimuth(-30.5)
        ' Setting Minutes replaces only the minutes' magnitude, so -30°30' becomes -30°15' and the
        ' value stays negative.
        az.Minutes = 15
        Assert.Equal(-30.25, az.DecimalDegrees, 9)
        az = New Azimuth(-0.5)
        ' With zero whole degrees the sign cannot come from the degree part, so it must be kept
        ' from the value itself: 30' plus 30" stays negative.
        az.Seconds = 30
        Assert.Equal(-(30 / 60 + 30 / 3600), az.DecimalDegrees, 9)
        ' hhh gives three-digit degrees, and mm and ss give two-digit minutes and seconds. 0.7 ×
        ' 60 = 42 whole minutes with nothing left for the seconds.
        Assert.Equal("030°42'00""", New Azimuth(30.7).ToString("hhh°mm'ss"""))
    End Sub

    <Fact>
    Public Sub DegreeParsesALatitudeFormatsItAndGivesRadians()
        Dim lat As Degree = Degree.Parse("33°51'54""S")
        ' 33 + 51/60 + 54/3600 = 33.865, and the S suffix makes it negative.
        Assert.Equal(-33.865, lat.DecimalDegrees, 6)
        ' The default format shows the hemisphere letter instead of a sign, and the seconds to
        ' three decimals.
        Assert.Equal("033°51'54.000""S", lat.ToString())
        Assert.Equal("033°51'54.000""S", String.Format("{0}", lat))
        Assert.Equal(-33.865 * Math.PI / 180, lat.ToRadians(), 9)
    End Sub

    <Fact>
    Public Sub DegreeParsesDecimalZeroDegreeAndFixedLayoutText()
        Assert.Equal(35.6762, Degree.Parse("35.6762N").DecimalDegrees, 9)
        ' Without separators the text is read as a fixed layout of dddmmss: 035, 18 and 23.
        Assert.Equal(35 + 18 / 60 + 23 / 3600, Degree.Parse("0351823N").DecimalDegrees, 9)
        Dim south As Degree = Degree.Parse("0°13'23""S")
        ' The degree part is 0, so only the S suffix can make this negative.
        Assert.Equal(-(13 / 60 + 23 / 3600), south.DecimalDegrees, 9)
        Assert.Equal(-(13 / 60 + 23 / 3600) * Math.PI / 180, south.ToRadians(), 9)
        Assert.Equal(0.00001, Degree.Parse("0.000010N").DecimalDegrees, 12)
    End Sub

    ' 10.000001° is 10° 0' 0.0036"; 40°25'00" must not come back as 24' 60".
    <Fact>
    Public Sub DegreeFormatsSmallFractionsAndWholeMinutes()
        ' 0.000001° × 3600 = 0.0036", which rounds to 0.004 at three decimals.
        Assert.Equal("010°00'00.004""N", New Degree(10.000001, DegreeIndicator.North).ToString())
        ' 25/60 is not exact as a Double, so formatting must carry a near-60 second into the
        ' minutes instead of printing 24'60".
        Assert.Equal("040°25'00.000""N", New Degree(Degree.Parse("40°25'00""N").DecimalDegrees, DegreeIndicator.North).ToString())
    End Sub

    <Fact>
    Public Sub DilutionOfPrecisionIsRatedByItsValue()
        Dim dop As New DilutionOfPrecision(DilutionOfPrecisionType.Horizontal, 7)
        ' ToString appends the rating in parentheses after the value.
        Assert.Equal(DilutionOfPrecisionRating.Moderate, dop.Rating)
        Assert.Equal("7 (Moderate)", dop.ToString())
    End Sub

End Class
