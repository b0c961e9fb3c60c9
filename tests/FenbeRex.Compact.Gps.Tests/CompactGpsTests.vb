Imports FenbeRex.Compact.Gps

Public Class CompactGpsTests

    <Fact>
    Public Sub AzimuthParsesFormatsAndNamesItsDirection()
        Dim az As Azimuth = Azimuth.Parse("30°6'N")
        Assert.Equal(30.1, az.DecimalDegrees, 6)
        Assert.Equal("030.1°", az.ToString())
        Assert.Equal(CardinalDirection.NorthEast, az.ToCardinalDirection())
    End Sub

    <Fact>
    Public Sub DegreeParsesALatitudeFormatsItAndGivesRadians()
        Dim lat As Degree = Degree.Parse("33°51'54""S")
        Assert.Equal(-33.865, lat.DecimalDegrees, 6)
        Assert.Equal("033°51'54.000""S", lat.ToString())
        Assert.Equal(-33.865 * Math.PI / 180, lat.ToRadians(), 9)
    End Sub

    <Fact>
    Public Sub DilutionOfPrecisionIsRatedByItsValue()
        Dim dop As New DilutionOfPrecision(DilutionOfPrecisionType.Horizontal, 7)
        Assert.Equal(DilutionOfPrecisionRating.Moderate, dop.Rating)
        Assert.Equal("7 (Moderate)", CObj(dop).ToString())
    End Sub

End Class
