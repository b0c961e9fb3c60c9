''' <summary>
''' Angles, ratings and the cross-track error. Meades Ranch, the origin of the North American
''' Datum of 1927, is 39°13'26.686"N 98°32'30.506"W.
''' </summary>
Public Class ValueTypeTests

    <Fact>
    Public Sub LatitudeAndLongitudeParseSexagesimalAndDecimalText()
        Dim latitude As New Latitude("39°13'26.686""N")
        Dim longitude As New Longitude("98°32'30.506""W")
        ' 39°13'26.686" is 39 + 13/60 + 26.686/3600 = 39.224079, and 98°32'30.506" is 98.541807,
        ' which the West hemisphere turns negative.
        Assert.Equal(39.224079, latitude.DecimalDegrees, 6)
        Assert.Equal(-98.541807, longitude.DecimalDegrees, 6)
        Assert.Equal(LongitudeHemisphere.West, longitude.Hemisphere)

        ' A trailing S and a leading minus both mark the south, so both texts give the same
        ' negative value.
        Assert.Equal(-33.8568, New Latitude("33.8568S").DecimalDegrees, 4)
        Assert.Equal(-33.8568, New Latitude("-33.8568").DecimalDegrees, 4)
        Assert.Equal(LatitudeHemisphere.South, New Latitude("-33.8568").Hemisphere)
        ' Degrees and decimal minutes separated by spaces: 151 + 12.918/60 = 151.2153.
        Assert.Equal(151.2153, New Longitude("151 12.918 E").DecimalDegrees, 4)
        ' A signed degree carries its sign over the minutes and seconds.
        Assert.Equal(-(33 + 51 / 60.0 + 54 / 3600.0), Latitude.Parse("-33 51 54").DecimalDegrees, 9)
        Assert.Equal(-(104 + 14 / 60.0 + 3.48 / 3600.0), Longitude.Parse("-104 14 3.48").DecimalDegrees, 9)
        ' The packed form is dddmm.mmmm.
        Assert.Equal(-(104 + 14.058 / 60.0), Longitude.Parse("10414.0580 W").DecimalDegrees, 9)
        ' A West letter in a latitude's text is refused rather than read as a hemisphere.
        Assert.Throws(Of ArgumentException)(Function() New Latitude("98°32'30""W"))
    End Sub

    <Fact>
    Public Sub AnglesFormatWithTheDocumentedLetters()
        Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Dim latitude As New Latitude(39, 13, 26.686, LatitudeHemisphere.North)
        Dim longitude As New Longitude(98, 32, 30.506, LongitudeHemisphere.West)
        ' Repeated letters set the width. "hh" prints 39, "hhh" pads to 098, and the number of s
        ' after the point sets the decimals.
        Assert.Equal("39°13'26.686""N", latitude.ToString("hh°mm'ss.sss""i", culture))
        Assert.Equal("098°32'30.506""W", longitude.ToString("hhh°mm'ss.sss""i", culture))
        ' The minutes carry the seconds as a fraction: 32 + 30.506/60 = 32.5084. "III" spells out
        ' the hemisphere, while a single "i" or "I" gives its letter.
        Assert.Equal("098°32.5084' West", longitude.ToString("hhh°mm.mmmm' III", culture))
        Assert.Equal("98.5418 W", longitude.ToString("d.dddd I", culture))
        ' Rounding carries into the next unit instead of showing 60 seconds.
        Assert.Equal("10°01'00.0""", New Angle(10.0166666).ToString("hh°mm'ss.s""", culture))
        ' A negative angle keeps its sign in front of the degrees.
        Assert.Equal("-10°30'", New Angle(-10.5).ToString("hh°mm'", culture))
    End Sub

    <Fact>
    Public Sub NormalizeWrapsIntoRange()
        ' A latitude past a pole folds back: 100 becomes 180 - 100 = 80, and 200 lies 20° beyond
        ' the antimeridian on the southern side, so it becomes -20.
        Assert.Equal(80.0, Latitude.Normalize(100.0))
        Assert.Equal(-20.0, Latitude.Normalize(200.0))
        ' 0.3° short of a whole turn.
        Assert.Equal(-0.3, Latitude.Normalize(359.7), 9)
        ' Longitudes wrap by whole turns: 190 - 360 = -170 and 725 - 720 = 5.
        Assert.Equal(-170.0, Longitude.Normalize(190.0))
        Assert.Equal(5.0, Longitude.Normalize(725.0))
    End Sub

    <Fact>
    Public Sub AzimuthGivesCardinalDirectionsAndParsesThem()
        ' 65.89° lies in the east-north-east band, and 355° is within half a point of north.
        Assert.Equal(CardinalDirection.EastNorthEast, New Azimuth(65.89).CardinalDirection)
        Assert.Equal(CardinalDirection.North, New Azimuth(355.0).CardinalDirection)
        Dim parser As New Azimuth()
        ' A compass abbreviation and sexagesimal text both parse: 65 + 53/60 + 24/3600 = 65.89.
        Assert.Equal(315.0, parser.Parse("NW").DecimalDegrees)
        Assert.Equal(65.89, parser.Parse("65°53'24""").DecimalDegrees, 4)
        ' The shared compass points and meridians are constants.
        Assert.Throws(Of ImmutableObjectException)(Sub() Azimuth.North.DecimalDegrees = 10)
        Assert.Throws(Of ImmutableObjectException)(Sub() Longitude.PrimeMeridian.DecimalDegrees = 10)
        Assert.Throws(Of ImmutableObjectException)(Sub() Latitude.NorthPole.DecimalDegrees = 10)
        ' The hemisphere setters of the shared constants are refused too, not only the value.
        Assert.Throws(Of ImmutableObjectException)(Sub() Longitude.PrimeMeridian.Hemisphere = LongitudeHemisphere.West)
        Assert.Throws(Of ImmutableObjectException)(Sub() Latitude.Equator.Hemisphere = LatitudeHemisphere.South)
    End Sub

    <Fact>
    Public Sub RadianConvertsToAnAngle()
        Assert.Equal(90.0, New Radian(Math.PI / 2).ToAngle().DecimalDegrees, 10)
        ' -π gives -180 and is not wrapped to +180.
        Assert.Equal(-180.0, Radian.ToAngle(-Math.PI).DecimalDegrees, 10)
        Assert.Equal(Math.PI / 4, New Angle(45.0).ToRadians().Value, 12)
    End Sub

    <Fact>
    Public Sub RatingsFollowTheirBands()
        ' A DOP of 1 and a lower 0.8 both rate Ideal.
        Assert.Equal(DilutionOfPrecisionRating.Ideal, New DilutionOfPrecision(DilutionOfPrecisionType.Horizontal, 1).Rating)
        Assert.Equal(DilutionOfPrecisionRating.Ideal, New DilutionOfPrecision(DilutionOfPrecisionType.Horizontal, 0.8).Rating)
        ' A reading outside 0..50 is taken as 50, "unknown".
        Dim unknown As New DilutionOfPrecision(DilutionOfPrecisionType.Horizontal, -3)
        Assert.Equal(50.0, unknown.Value)
        Assert.Equal(DilutionOfPrecisionRating.Poor, unknown.Rating)
        ' 2.5 rates Excellent, and 7 Moderate. The bands are the same for the Mean and Vertical
        ' kinds, where 25 rates Poor.
        Assert.Equal(DilutionOfPrecisionRating.Excellent, New DilutionOfPrecision(DilutionOfPrecisionType.Horizontal, 2.5).Rating)
        Assert.Equal(DilutionOfPrecisionRating.Moderate, New DilutionOfPrecision(DilutionOfPrecisionType.Mean, 7).Rating)
        Assert.Equal(DilutionOfPrecisionRating.Poor, New DilutionOfPrecision(DilutionOfPrecisionType.Vertical, 25).Rating)

        ' A zero ratio means no signal. 15, 35 and 45 fall in rising bands.
        Assert.Equal(SignalToNoiseRatioRating.None, New SignalToNoiseRatio(0).Rating)
        Assert.Equal(SignalToNoiseRatioRating.Poor, New SignalToNoiseRatio(15).Rating)
        Assert.Equal(SignalToNoiseRatioRating.Good, New SignalToNoiseRatio(35).Rating)
        Assert.Equal(SignalToNoiseRatioRating.Excellent, New SignalToNoiseRatio(45).Rating)
    End Sub

    <Fact>
    Public Sub CrossTrackErrorReadsItsUnitAndSteering()
        ' The unit is read from the text: 0.25 × 1852 m = 463 m.
        Dim xte As New CrossTrackError("0.25 nm", RecommendedSteeringDirection.Left)
        Assert.Equal(463.0, xte.ToMeters().Value, 6)
        Assert.Equal(RecommendedSteeringDirection.Left, xte.RecommendedSteeringDirection)

        Dim reported As RecommendedSteeringDirection = RecommendedSteeringDirection.None
        ' The event's arguments carry the cross-track error itself, so the handler reads the new
        ' direction from it.
        AddHandler xte.RecommendedSteeringDirectionChanged, Sub(sender, e) reported = e.CrossTrackError.RecommendedSteeringDirection
        xte.SetRecommendedSteeringDirection(RecommendedSteeringDirection.Right)
        Assert.Equal(RecommendedSteeringDirection.Right, reported)
    End Sub
End Class
