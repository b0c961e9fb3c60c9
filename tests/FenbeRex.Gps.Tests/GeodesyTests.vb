''' <summary>
''' UTM conversion, ellipsoid change and datum shift, checked against published values:
''' the CN Tower (43°38'33.24"N 79°23'13.7"W, WGS 1984) is at 17T 630084 4833438; Snyder's
''' worked example (Map Projections: A Working Manual, USGS 1987, p. 269) puts 40°30'N 73°30'W
''' on Clarke 1866 at 127106.5 m east of the 75°W meridian and 4484124.4 m north; and NGS gives
''' Meades Ranch as 39°13'26.686"N 98°32'30.506"W on NAD 1927 and 39°13'26.71220"N
''' 98°32'31.74540"W on NAD 1983 (within a meter of WGS 1984).
''' </summary>
Public Class GeodesyTests

    Private Shared ReadOnly CnTower As New Position(43, 38, 33.24, LatitudeHemisphere.North, 79, 23, 13.7, LongitudeHemisphere.West)

    <Fact>
    Public Sub PositionConvertsToUtmAndBack()
        Dim utm As UtmPosition = CnTower.ToUtmPosition()
        Assert.Equal("17T", utm.Zone)
        ' The published grid values are whole meters.
        Assert.InRange(utm.Easting.ToMeters().Value, 630083.5, 630085.0)
        Assert.InRange(utm.Northing.ToMeters().Value, 4833437.5, 4833439.0)

        ' The published whole meters lie within a meter (0.00001°) of the tower.
        Dim back As Position = New UtmPosition("17T", 630084, 4833438).ToPosition()
        Assert.InRange(back.Latitude.DecimalDegrees - CnTower.Latitude.DecimalDegrees, -0.00001, 0.00001)
        Assert.InRange(back.Longitude.DecimalDegrees - CnTower.Longitude.DecimalDegrees, -0.00001, 0.00001)
        Assert.True(utm.ToPosition().Equals(CnTower, 7))
        ' Zone 18T holds the same grid values 6° further east.
        Assert.False(utm.Equals(New UtmPosition("18T", utm.Easting, utm.Northing)))
        Assert.True(utm.Equals(UtmZone.T, utm.Easting.Value, utm.Northing.Value))
        Assert.Equal(UtmZone.T, New UtmPosition(UtmZone.T, 630084, 4833438).ZoneLetter)
        Dim moved As UtmPosition = utm.Clone()
        moved.ZoneNumber = 18
        Assert.Equal("18T", moved.Zone)

        ' Southern latitudes get the 10,000 km false northing.
        Dim south As UtmPosition = New Position(-33.8568, 151.2153).ToUtmPosition()
        Assert.Equal("56H", south.Zone)
        Assert.Equal(-33.8568, south.ToPosition().Latitude.DecimalDegrees, 5)
    End Sub

    <Fact>
    Public Sub UtmOnAnotherEllipsoidMatchesSnydersExample()
        Dim onClarke As New Position(40.5, -73.5, EllipsoidType.Clarke1866)
        Dim utm As UtmPosition = onClarke.ToUtmPosition(EllipsoidType.Clarke1866)
        Assert.Equal(627106.5, utm.Easting.ToMeters().Value, 1)
        Assert.Equal(4484124.4, utm.Northing.ToMeters().Value, 1)

        ' ToEllipsoid keeps the grid coordinates and reads them on the new ellipsoid.
        Dim onWgs As Position = onClarke.ToEllipsoid(EllipsoidType.Wgs1984)
        Assert.False(onWgs.Equals(onClarke, 6))
        Dim regrid As UtmPosition = onWgs.ToUtmPosition(EllipsoidType.Wgs1984)
        Assert.Equal(627106.5, regrid.Easting.ToMeters().Value, 1)
        Assert.Equal(4484124.4, regrid.Northing.ToMeters().Value, 1)
    End Sub

    <Fact>
    Public Sub MolodenskyShiftsNad27ToWgs84()
        Dim nad27 As New Position(39, 13, 26.686, LatitudeHemisphere.North, 98, 32, 30.506, LongitudeHemisphere.West)
        Dim expectedLatitude As Double = 39 + 13 / 60.0 + 26.7122 / 3600
        Dim expectedLongitude As Double = -(98 + 32 / 60.0 + 31.7454 / 3600)

        Dim byType As Position = nad27.TranslateTo(MolodenskyTransformType.NorthAmerican1927ContinentalUS, MolodenskyTransformType.Wgs1984)
        ' The mean CONUS shift is good to about 5 m: 0.0001° is 11 m north-south, 9 m east-west.
        Assert.Equal(expectedLatitude, byType.Latitude.DecimalDegrees, 4)
        Assert.Equal(expectedLongitude, byType.Longitude.DecimalDegrees, 4)

        Dim byObject As Position = nad27.TranslateTo(Geodesy.GetMolodenskyTransform(MolodenskyTransformType.NorthAmerican1927ContinentalUS), Geodesy.GetMolodenskyTransform(MolodenskyTransformType.Wgs1984))
        Assert.True(byObject.Equals(byType, 9))
        Assert.Equal(DatumType.NorthAmerican1927, Geodesy.GetDatum("nas").Type)
        ' A datum made by the caller is its own kind, not WGS 1984.
        Assert.False(New Datum("Local", "LOC", EllipsoidType.Clarke1866).Equals(Geodesy.GetDatum(DatumType.Wgs1984)))
        Assert.Equal(EllipsoidType.Clarke1866, Geodesy.GetMolodenskyTransform(MolodenskyTransformType.NorthAmerican1927ContinentalUS).Datum.Ellipsoid.Type)
    End Sub

    ' The standard Molodensky formulas (DMA TR 8350.2) for Clarke 1866 to WGS 1984 with the
    ' shift (-8, 160, 176) put 40°N 100°W at 40.0000094676, -100.0004176089.
    <Fact>
    Public Sub UserDefinedDatumShiftsLikeTheBuiltInOne()
        Dim mine As New MolodenskyTransform("My shift", "MYD", New Datum("My datum", "MYD", EllipsoidType.Clarke1866), -8, 160, 176, 0, 0, 0, 0)
        Dim shifted As Position = New Position(40.0, -100.0).TranslateTo(mine, Geodesy.GetMolodenskyTransform(MolodenskyTransformType.Wgs1984))
        Assert.Equal(40.0000094676, shifted.Latitude.DecimalDegrees, 9)
        Assert.Equal(-100.0004176089, shifted.Longitude.DecimalDegrees, 9)
    End Sub

    <Fact>
    Public Sub UtmTextParsesBackToTheSamePosition()
        Dim north As New UtmPosition("32U", 500000.25, 5500000.5)
        Dim back As UtmPosition = UtmPosition.Parse(north.ToString())
        Assert.Equal("32U", back.Zone)
        Assert.Equal(500000.25, back.Easting.ToMeters().Value, 6)
        Assert.Equal(5500000.5, back.Northing.ToMeters().Value, 6)
        Assert.Equal(north.ToString(), String.Format("{0}", north))
        ' German writes the decimal point as ",".
        Dim german As New Globalization.CultureInfo("de-DE")
        Assert.Equal("32U 500000,250 5500000,500", north.ToString("g", german))
        Dim saved As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Try
            Threading.Thread.CurrentThread.CurrentCulture = german
            Assert.Equal("32U 500000,250 5500000,500", north.ToString())
            Assert.True(UtmPosition.Parse(north.ToString()).Equals(north))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = saved
        End Try
        ' Band M lies south of the equator: 1000 km short of the false northing is about 9°S.
        Dim south As UtmPosition = UtmPosition.Parse(New UtmPosition("33M", 500000, 9000000).ToString())
        Assert.Equal("33M", south.Zone)
        Assert.InRange(south.ToPosition().Latitude.DecimalDegrees, -9.1, -9.0)
        Assert.Equal(12345.0, UtmPosition.Parse("S12 012345 054321").Easting.ToMeters().Value)
        Assert.Equal(5500000.0, UtmPosition.Parse("32U 500000m 5500000 metres").Northing.ToMeters().Value)
    End Sub
End Class
