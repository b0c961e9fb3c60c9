Imports FenbeRex.GPS

Public Class FenbeRexTests

    <Fact>
    Public Sub DegreeParsesAndFormatsALatitude()
        Dim lat As New Degree("33°51'54""S")
        Assert.Equal(-33.865, lat.DecimalDegrees, 6)
        Assert.Equal("33°51'54""S", lat.ToSexagesimal())
    End Sub

    <Fact>
    Public Sub AzimuthNamesItsCardinalDirection()
        Assert.Equal(CardinalDirection.SouthSouthWest, New Azimuth(200).ToCardinalDirection())
    End Sub

    ' Nashville (BNA) to Los Angeles (LAX): the published great-circle figure is 2887.26 km on a
    ' 6372.8 km sphere, which is 2886.44 km on the 6371 km sphere used here; the initial bearing is
    ' 274.59 degrees.
    <Fact>
    Public Sub PositionGivesDistanceAndInitialBearingBetweenTwoPlaces()
        Dim bna As New Position("36.12N", "86.67W")
        Dim lax As New Position("33.94N", "118.40W")
        Assert.Equal(2886.44, bna.DistanceTo(lax).ToKilometers().Value, 0.5)
        Assert.Equal(274.59, bna.InitialBearingTo(lax).DecimalDegrees, 0.01)
    End Sub

    <Fact>
    Public Sub DistanceConvertsBetweenUnits()
        Assert.Equal(1.609344, New Distance(1, DistanceUnits.StatuteMiles).ToKilometers().Value, 6)
        Assert.True(New Distance("5280 ft").Equals(1, DistanceUnits.StatuteMiles))
    End Sub

    <Fact>
    Public Sub SpeedConvertsBetweenUnits()
        Assert.Equal(53.9957, New Speed(100, SpeedUnits.KilometersPerHour).ToKnots().Value, 3)
    End Sub

    <Fact>
    Public Sub DilutionOfPrecisionAndSignalToNoiseRatioAreRated()
        Assert.Equal(DilutionOfPrecisionRating.Moderate, New DilutionOfPrecision(DilutionOfPrecisionType.Horizontal, 7).Rating)
        Assert.Equal(SignalToNoiseRatioRating.Good, New SignalToNoiseRatio(35).Rating)
    End Sub

End Class
