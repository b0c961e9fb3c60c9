''' <summary>
''' Great-circle jobs of Position and its collections, checked against the worked examples of
''' Ed Williams' Aviation Formulary: LAX (33°57'N 118°24'W) to JFK (40°38'N 73°47'W) is 2144 nm
''' on an initial course of 66°, and the radials 051° from REO (42.600N 117.866W) and 137° from
''' BKE (44.840N 117.806W) meet at 43.572N 116.189W.
''' </summary>
Public Class PositionTests

    Private Shared ReadOnly Lax As New Position(33, 57.0, LatitudeHemisphere.North, 118, 24.0, LongitudeHemisphere.West)
    Private Shared ReadOnly Jfk As New Position(40, 38.0, LatitudeHemisphere.North, 73, 47.0, LongitudeHemisphere.West)
    Private Const LaxToJfkMeters As Double = 2144 * 1852.0

    <Fact>
    Public Sub DistanceBearingSpeedAndTimeMatchThePublishedRoute()
        Dim distance As Distance = Lax.DistanceTo(Jfk)
        ' The method works on the ellipsoid, so allow 0.5 % against the spherical 2144 nm.
        Assert.InRange(distance.ToMeters().Value, LaxToJfkMeters * 0.995, LaxToJfkMeters * 1.005)

        Assert.Equal(65.89, Lax.InitialBearingTo(Jfk).DecimalDegrees, 2)
        Assert.Equal(CardinalDirection.EastNorthEast, Lax.InitialBearingTo(Jfk).CardinalDirection)

        ' Five hours for the leg is about 429 knots, and 429 knots takes about five hours.
        Dim speed As Speed = Lax.SpeedTo(Jfk, TimeSpan.FromHours(5))
        Assert.InRange(speed.ToMetersPerSecond().Value * 3600 / 1852, 428.8 * 0.995, 428.8 * 1.005)
        Assert.InRange(Lax.TimeTo(Jfk, New Speed(428.8, SpeedUnit.Knots)).TotalHours, 4.97, 5.03)
    End Sub

    <Fact>
    Public Sub TranslateAlongTheInitialCourseReachesTheDestination()
        Dim reached As Position = Lax.TranslateTo(New Azimuth(65.892), New Distance(2144, DistanceUnit.NauticalMiles))
        ' The formulary's earth (1' = 1 nm) is 0.07 % smaller than the mean radius: about 3 km.
        Assert.Equal(Jfk.Latitude.DecimalDegrees, reached.Latitude.DecimalDegrees, 1)
        Assert.InRange(reached.Longitude.DecimalDegrees - Jfk.Longitude.DecimalDegrees, -0.04, 0.04)

        Dim moved As Position = Lax.Clone()
        moved.Translate(65.892, 2144, DistanceUnit.NauticalMiles)
        Assert.True(moved.Equals(reached, 6))
    End Sub

    <Fact>
    Public Sub IntersectionOfTwoRadialsMatchesThePublishedFix()
        Dim reo As New Position(42.6, -117.866)
        Dim bke As New Position(44.84, -117.806)
        Dim fix As Position = reo.IntersectionOf(New Azimuth(51), bke, New Azimuth(137))
        Assert.Equal(43.572, fix.Latitude.DecimalDegrees, 3)
        Assert.Equal(-116.189, fix.Longitude.DecimalDegrees, 3)
        ' The spherical fix of the vector method (n1 × n2 of the two great circles): the angles
        ' to the great circle through both points come out negative before they are wrapped.
        Dim first As Position = New Position(0.0, 0.0).IntersectionOf(New Azimuth(10), New Position(1.0, -2.0), New Azimuth(90))
        Assert.Equal(0.99928, first.Latitude.DecimalDegrees, 5)
        Assert.Equal(0.17622, first.Longitude.DecimalDegrees, 5)
        Dim second As Position = New Position(50.0, -5.0).IntersectionOf(New Azimuth(20), New Position(51.0, -8.0), New Azimuth(100))
        Assert.Equal(50.57928, second.Latitude.DecimalDegrees, 5)
        Assert.Equal(-4.66771, second.Longitude.DecimalDegrees, 5)
        ' Two courses along the same great circle have no single meeting point.
        Assert.Throws(Of GpsException)(Function() reo.IntersectionOf(reo.InitialBearingTo(bke), bke, bke.InitialBearingTo(reo)))
    End Sub

    <Fact>
    Public Sub ParseAndFormatRoundTripSexagesimalText()
        Dim meadesRanch As Position = Position.Parse("39°13'26.686""N,98°32'30.506""W")
        Assert.Equal(39.224079, meadesRanch.Latitude.DecimalDegrees, 6)
        Assert.Equal(-98.541807, meadesRanch.Longitude.DecimalDegrees, 6)
        ' The coordinates stay invariant, which Parse reads; the given culture's list separator joins them.
        Dim german As New Globalization.CultureInfo("de-DE")
        Assert.Equal("39°13'26.69""N;98°32'30.51""W", meadesRanch.ToString("hh°mm'ss.ss""i", german))
        Assert.Equal(meadesRanch.ToString(), String.Format("{0}", meadesRanch))
        ' German groups with "." but lists with ";", which Parse splits on.
        Dim saved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = german
            Assert.True(Position.Parse(meadesRanch.ToString()).Equals(meadesRanch, 6))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = saved
        End Try
        Assert.Throws(Of GpsException)(Function() Position.Parse("39.2N"))
    End Sub

    <Fact>
    Public Sub CollectionsTotalTheirLegs()
        Dim route As New PositionCollection()
        route.Add(Lax)
        route.Add(New Position(37.0, -96.0))
        route.Add(Jfk)
        Dim legs As Double = Lax.DistanceTo(New Position(37.0, -96.0)).ToMeters().Value + New Position(37.0, -96.0).DistanceTo(Jfk).ToMeters().Value
        Assert.Equal(legs, route.TotalDistance.ToMeters().Value, 3)
        Assert.Equal(legs / 3600, route.MinimumSpeed(TimeSpan.FromHours(1)).ToMetersPerSecond().Value, 6)

        ' Two points 1 km apart on one UTM northing line, then 2 km back: 3 km in all.
        Dim grid As New UtmPositionCollection()
        grid.Add(New UtmPosition("17T", 630084, 4833438))
        grid.Add(New UtmPosition("17T", 631084, 4833438))
        grid.Add(New UtmPosition("17T", 629084, 4833438))
        Assert.InRange(grid.TotalDistance.ToMeters().Value, 2990, 3010)
    End Sub
End Class
