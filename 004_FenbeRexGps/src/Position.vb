Option Explicit On
Option Strict On
Imports System.Globalization
''' <summary>
''' A class which represents a geographical position.
''' </summary>
''' <remarks></remarks>
Public Class Position : Implements IFormattable

#Region " Members "

    ''' <summary>
    ''' Both coordinates start at 0.0. The setters skip values equal to the current ones, so
    ''' constructing at 0 raises no events.
    ''' </summary>
    Private pLatitude As New Latitude(0.0), pLongitude As New Longitude(0.0)
    ''' <summary>
    ''' Kept whenever no ellipsoid is given, which is why results of the calculation methods are
    ''' on WGS 1984.
    ''' </summary>
    Private pEllipsoidType As EllipsoidType = EllipsoidType.Wgs1984
    ''' <summary>
    ''' Set only through the Friend constructor.
    ''' </summary>
    Private pIsImmutable As Boolean

#End Region

#Region " Events and Shared Members "

    ''' <summary>
    ''' Occurs when the latitude or longitude of this position changes.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event PositionChanged As PositionEventHandler

    ''' <summary>
    ''' The position of the north pole.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly NorthPole As New Position(90.0, 0.0, True)

    ''' <summary>
    ''' The position of the south pole.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly SouthPole As New Position(-90.0, 0.0, True)

    ''' <summary>
    ''' Occurs when the latitude of this position changes.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event LatitudeChanged As LatitudeEventHandler

    ''' <summary>
    ''' Occurs when an event handler raises an error.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event ErrorOccurred As ErrorEventHandler

    ''' <summary>
    ''' Occurs when the longitude of this position changes.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event LongitudeChanged As LongitudeEventHandler

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Creates a new position object with the current system position.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates a new position object with the given latitude and longitude values.
    ''' </summary>
    ''' <param name="latitude">A latitude object.</param>
    ''' <param name="longitude">A longitude object.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal latitude As Latitude, ByVal longitude As Longitude)
        Me.Latitude = latitude
        Me.Longitude = longitude
    End Sub

    ''' <summary>
    ''' Immutability is set only after the chained constructor has assigned latitude and
    ''' longitude through the property setters. Those setters throw once pIsImmutable is True,
    ''' so setting it earlier would break any immutable construction with a non-zero coordinate,
    ''' such as the poles at 90°.
    ''' </summary>
    Friend Sub New(ByVal latitude As Double, ByVal longitude As Double, ByVal isImmutable As Boolean)
        Me.New(New Latitude(latitude, True), New Longitude(longitude, True))
        pIsImmutable = isImmutable
    End Sub

    ''' <summary>
    ''' Creates a new position object with the given latitude and longitude values, based on the given ellipsoid.
    ''' </summary>
    ''' <param name="latitude">A latitude object.</param>
    ''' <param name="longitude">A longitude object.</param>
    ''' <param name="ellipsoid">The ellipsoid upon which the latitude and longitude values should be based.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal latitude As Latitude, ByVal longitude As Longitude, ByVal ellipsoid As Ellipsoid)
        Me.New(latitude, longitude)
        SetEllipsoid(ellipsoid.Type)
    End Sub

    ''' <summary>
    ''' Creates a new position object with the given latitude and longitude values, based on the given ellipsoid.
    ''' </summary>
    ''' <param name="latitude">A latitude object.</param>
    ''' <param name="longitude">A longitude object.</param>
    ''' <param name="ellipsoidType">The type of ellipsoid upon which the latitude and longitude values should be based.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal latitude As Latitude, ByVal longitude As Longitude, ByVal ellipsoidType As EllipsoidType)
        Me.New(latitude, longitude)
        SetEllipsoid(ellipsoidType)
    End Sub

    ''' <summary>
    ''' Creates a new position object with the given latitude and longitude values.
    ''' </summary>
    ''' <param name="latitude">A string representing the latitude value.</param>
    ''' <param name="longitude">A string representing the longitude value.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal latitude As String, ByVal longitude As String)
        Me.New(New Latitude(latitude), New Longitude(longitude))
    End Sub

    ''' <summary>
    ''' Creates a new position object with the given latitude and longitude values.
    ''' </summary>
    ''' <param name="value">A string representing the latitude and longitude values.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal value As String)
        ' Parse builds a temporary Position, and only its coordinates are copied, so this
        ' instance stays on WGS 1984.
        With Parse(value)
            Me.Latitude = .Latitude
            Me.Longitude = .Longitude
        End With
    End Sub

    ''' <summary>
    ''' Creates a new position object with the given latitude and longitude values, based on the given ellipsoid.
    ''' </summary>
    ''' <param name="latitude">A string representing the latitude value.</param>
    ''' <param name="longitude">A string representing the longitude value.</param>
    ''' <param name="ellipsoid">The ellipsoid upon which the latitude and longitude values should be based.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal latitude As String, ByVal longitude As String, ByVal ellipsoid As Ellipsoid)
        Me.New(latitude, longitude)
        SetEllipsoid(ellipsoid.Type)
    End Sub

    ''' <summary>
    ''' Creates a new position object with the given latitude and longitude values.
    ''' </summary>
    ''' <param name="latitude">The latitude value.</param>
    ''' <param name="longitude">The longitude value.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal latitude As Double, ByVal longitude As Double)
        Me.Latitude = New Latitude(latitude)
        Me.Longitude = New Longitude(longitude)
    End Sub

    ''' <summary>
    ''' Creates a new position object with the given latitude and longitude values, based on the given ellipsoid.
    ''' </summary>
    ''' <param name="latitude">The latitude value.</param>
    ''' <param name="longitude">The longitude value.</param>
    ''' <param name="ellipsoidType">The type of ellipsoid upon which the latitude and longitude values should be based.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal latitude As Double, ByVal longitude As Double, ByVal ellipsoidType As EllipsoidType)
        Me.New(latitude, longitude)
        SetEllipsoid(ellipsoidType)
    End Sub

    ''' <summary>
    ''' Creates a new position object with the given latitude and longitude values, based on the given ellipsoid.
    ''' </summary>
    ''' <param name="latitude">The latitude value.</param>
    ''' <param name="longitude">The longitude value.</param>
    ''' <param name="ellipsoid">The ellipsoid upon which the latitude and longitude values should be based.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal latitude As Double, ByVal longitude As Double, ByVal ellipsoid As Ellipsoid)
        Me.New(latitude, longitude)
        SetEllipsoid(ellipsoid)
    End Sub

    ''' <summary>
    ''' Creates a new position object with the given latitude and longitude angle values.
    ''' </summary>
    ''' <param name="latitude">The latitude angle value.</param>
    ''' <param name="longitude">The longitude angle value.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal latitude As Angle, ByVal longitude As Angle)
        Me.Latitude = New Latitude(latitude.DecimalDegrees)
        Me.Longitude = New Longitude(longitude.DecimalDegrees)
    End Sub

    ''' <summary>
    ''' Creates a new position object with the given latitude and longitude angle values, based on the given ellipsoid.
    ''' </summary>
    ''' <param name="latitude">The latitude angle value.</param>
    ''' <param name="longitude">The longitude angle value.</param>
    ''' <param name="ellipsoidType">The type of ellipsoid upon which the latitude and longitude values should be based.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal latitude As Angle, ByVal longitude As Angle, ByVal ellipsoidType As EllipsoidType)
        Me.New(latitude, longitude)
        SetEllipsoid(ellipsoidType)
    End Sub

    ''' <summary>
    ''' Creates a new position object with the given latitude and longitude values.
    ''' </summary>
    ''' <param name="latitude">The latitude value.</param>
    ''' <param name="latitudeHemisphere">The latitude hemisphere.</param>
    ''' <param name="longitude">The longitude value.</param>
    ''' <param name="longitudeHemisphere">The longitude hemisphere.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal latitude As Double, ByVal latitudeHemisphere As LatitudeHemisphere, ByVal longitude As Double, ByVal longitudeHemisphere As LongitudeHemisphere)
        Me.New(New Latitude(latitude, latitudeHemisphere), New Longitude(longitude, longitudeHemisphere))
    End Sub

    ''' <summary>
    ''' Creates a new position object with the given latitude and longitude values, based on the given ellipsoid.
    ''' </summary>
    ''' <param name="latitude">The latitude value.</param>
    ''' <param name="latitudeHemisphere">The latitude hemisphere.</param>
    ''' <param name="longitude">The longitude value.</param>
    ''' <param name="longitudeHemisphere">The longitude hemisphere.</param>
    ''' <param name="ellipsoidType">The type of ellipsoid upon which the latitude and longitude values should be based.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal latitude As Double, ByVal latitudeHemisphere As LatitudeHemisphere, ByVal longitude As Double, ByVal longitudeHemisphere As LongitudeHemisphere, ByVal ellipsoidType As EllipsoidType)
        Me.New(latitude, latitudeHemisphere, longitude, longitudeHemisphere)
        SetEllipsoid(ellipsoidType)
    End Sub

    ''' <summary>
    ''' Creates a new position object with the given latitude and longitude values.
    ''' </summary>
    ''' <param name="latitudeHours">The hour value of the latitude.</param>
    ''' <param name="latitudeMinutes">The minute value of the latitude.</param>
    ''' <param name="latitudeSeconds">The second value of the latitude.</param>
    ''' <param name="LongitudeHours">The hour value of the longitude.</param>
    ''' <param name="LongitudeMinutes">The minute value of the longitude.</param>
    ''' <param name="LongitudeSeconds">The second value of the longitude.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal latitudeHours As Integer, ByVal latitudeMinutes As Integer, ByVal latitudeSeconds As Double, ByVal LongitudeHours As Integer, ByVal LongitudeMinutes As Integer, ByVal LongitudeSeconds As Double)
        Me.New(New Latitude(latitudeHours, latitudeMinutes, latitudeSeconds), New Longitude(LongitudeHours, LongitudeMinutes, LongitudeSeconds))
    End Sub

    ''' <summary>
    ''' Creates a new position object with the given latitude and longitude values.
    ''' </summary>
    ''' <param name="latitudeHours">The hour value of the latitude.</param>
    ''' <param name="latitudeMinutes">The minute value of the latitude.</param>
    ''' <param name="latitudeSeconds">The second value of the latitude.</param>
    ''' <param name="latitudeHemisphere">The latitude hemisphere.</param>
    ''' <param name="LongitudeHours">The hour value of the longitude.</param>
    ''' <param name="LongitudeMinutes">The minute value of the longitude.</param>
    ''' <param name="LongitudeSeconds">The second value of the longitude.</param>
    ''' <param name="LongitudeHemisphere">The longitude hemisphere.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal latitudeHours As Integer, ByVal latitudeMinutes As Integer, ByVal latitudeSeconds As Double, ByVal latitudeHemisphere As LatitudeHemisphere, ByVal LongitudeHours As Integer, ByVal LongitudeMinutes As Integer, ByVal LongitudeSeconds As Double, ByVal LongitudeHemisphere As LongitudeHemisphere)
        Me.New(New Latitude(latitudeHours, latitudeMinutes, latitudeSeconds, latitudeHemisphere), New Longitude(LongitudeHours, LongitudeMinutes, LongitudeSeconds, LongitudeHemisphere))
    End Sub

    ''' <summary>
    ''' Creates a new position object with the given latitude and longitude values, based on the given ellipsoid.
    ''' </summary>
    ''' <param name="latitudeHours">The hour value of the latitude.</param>
    ''' <param name="latitudeMinutes">The minute value of the latitude.</param>
    ''' <param name="latitudeSeconds">The second value of the latitude.</param>
    ''' <param name="latitudeHemisphere">The latitude hemisphere.</param>
    ''' <param name="LongitudeHours">The hour value of the longitude.</param>
    ''' <param name="LongitudeMinutes">The minute value of the longitude.</param>
    ''' <param name="LongitudeSeconds">The second value of the longitude.</param>
    ''' <param name="LongitudeHemisphere">The longitude hemisphere.</param>
    ''' <param name="ellipsoidType">The type of ellipsoid upon which the latitude and longitude values should be based.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal latitudeHours As Integer, ByVal latitudeMinutes As Integer, ByVal latitudeSeconds As Double, ByVal latitudeHemisphere As LatitudeHemisphere, ByVal LongitudeHours As Integer, ByVal LongitudeMinutes As Integer, ByVal LongitudeSeconds As Double, ByVal LongitudeHemisphere As LongitudeHemisphere, ByVal ellipsoidType As EllipsoidType)
        Me.New(latitudeHours, latitudeMinutes, latitudeSeconds, latitudeHemisphere, LongitudeHours, LongitudeMinutes, LongitudeSeconds, LongitudeHemisphere)
        SetEllipsoid(ellipsoidType)
    End Sub

    ''' <summary>
    ''' Creates a new position object with the given latitude and longitude values.
    ''' </summary>
    ''' <param name="latitudeHours">The hour value of the latitude.</param>
    ''' <param name="latitudeMinutes">The minute value of the latitude.</param>
    ''' <param name="LatitudeHemisphere">The latitude hemisphere.</param>
    ''' <param name="longitudeHours">The hour value of the longitude.</param>
    ''' <param name="longitudeMinutes">The minute value of the longitude.</param>
    ''' <param name="longitudeHemisphere">The longitude hemisphere.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal latitudeHours As Integer, ByVal latitudeMinutes As Double, ByVal LatitudeHemisphere As LatitudeHemisphere, ByVal longitudeHours As Integer, ByVal longitudeMinutes As Double, ByVal longitudeHemisphere As LongitudeHemisphere)
        Me.New(New Latitude(latitudeHours, latitudeMinutes, LatitudeHemisphere), New Longitude(longitudeHours, longitudeMinutes, longitudeHemisphere))
    End Sub

    ''' <summary>
    ''' Creates a new position object with the given latitude and longitude values, based on the given ellipsoid.
    ''' </summary>
    ''' <param name="latitudeHours">The hour value of the latitude.</param>
    ''' <param name="latitudeMinutes">The minute value of the latitude.</param>
    ''' <param name="latitudeHemisphere">The latitude hemisphere.</param>
    ''' <param name="longitudeHours">The hour value of the longitude.</param>
    ''' <param name="longitudeMinutes">The minute value of the longitude.</param>
    ''' <param name="longitudeHemisphere">The longitude hemisphere.</param>
    ''' <param name="ellipsoidType">The type of ellipsoid upon which the latitude and longitude values should be based.</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal latitudeHours As Integer, ByVal latitudeMinutes As Double, ByVal latitudeHemisphere As LatitudeHemisphere, ByVal longitudeHours As Integer, ByVal longitudeMinutes As Double, ByVal longitudeHemisphere As LongitudeHemisphere, ByVal ellipsoidType As EllipsoidType)
        Me.New(latitudeHours, latitudeMinutes, latitudeHemisphere, longitudeHours, longitudeMinutes, longitudeHemisphere)
        SetEllipsoid(ellipsoidType)
    End Sub

#End Region

#Region " Functions "

    ''' <summary>
    ''' Returns the speed between two points, based on the specified time.
    ''' </summary>
    ''' <param name="destination">The destination coordinates.</param>
    ''' <param name="time">The time.</param>
    ''' <remarks></remarks>
    Public Function SpeedTo(ByVal destination As Position, ByVal time As TimeSpan) As Speed
        Try
            Dim distance As Double = Me.DistanceTo(destination).ToMeters.Value
            ' Double division does not throw for a zero TimeSpan. The quotient is infinity, or
            ' NaN when the distance is also zero, and it is passed to Speed as is.
            Return New Speed((distance / time.TotalSeconds), SpeedUnit.MetersPerSecond)
        Catch ex As Exception
            Throw New GpsException("Error while calculating time to given destination.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the speed between two points, based on the specified time.
    ''' </summary>
    ''' <param name="start">The start coordinates.</param>
    ''' <param name="destination">The destination coordinates.</param>
    ''' <param name="time">The time.</param>
    ''' <remarks></remarks>
    Public Shared Function SpeedTo(ByVal start As Position, ByVal destination As Position, ByVal time As TimeSpan) As Speed
        ' Only GpsException is caught here; the instance method already wraps its failures in
        ' one, and it is rethrown to the caller.
        Try
            Return start.SpeedTo(destination, time)
        Catch ex As GpsException
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the time of arrival between two points, based on the current system speed.
    ''' </summary>
    ''' <param name="destination">The destination coordinates.</param>
    ''' <remarks></remarks>
    Public Function TimeTo(ByVal destination As Position) As TimeSpan
        ' Takes the speed from Receiver.Speed at the moment of the call.
        Return TimeTo(destination, Receiver.Speed)
    End Function

    ''' <summary>
    ''' Returns the time of arrival between two points, based on the specified speed.
    ''' </summary>
    ''' <param name="destination">The destination coordinates.</param>
    ''' <param name="speed">The speed.</param>
    ''' <remarks></remarks>
    Public Function TimeTo(ByVal destination As Position, ByVal speed As Speed) As TimeSpan
        Try
            Dim distance As Double = Me.DistanceTo(destination).ToMeters.Value
            Dim metersPerSecond As Double = speed.ToMetersPerSecond.Value
            ' A TimeSpan tick is 100 nanoseconds, hence ten million ticks per second. Example:
            ' 1000 m at 10 m/s is 100 s, or 1,000,000,000 ticks. A zero speed makes the
            ' quotient infinite or NaN; CLng then throws OverflowException, which surfaces
            ' wrapped in a GpsException.
            Return New TimeSpan(CLng((distance / metersPerSecond) * TimeSpan.TicksPerSecond))
        Catch ex As Exception
            Throw New GpsException("Error while calculating time to given destination.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the time of arrival between two points, based on the specified speed.
    ''' </summary>
    ''' <param name="start">The start coordinates.</param>
    ''' <param name="destination">The destination coordinates.</param>
    ''' <param name="speed">The speed.</param>
    ''' <remarks></remarks>
    Public Shared Function TimeTo(ByVal start As Position, ByVal destination As Position, ByVal speed As Speed) As TimeSpan
        Try
            Return start.TimeTo(destination, speed)
        Catch ex As GpsException
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the distance between two points.
    ''' </summary>
    ''' <param name="destination">The destination coordinates.</param>
    ''' <remarks></remarks>
    Public Function DistanceTo(ByVal destination As Position) As Distance
        Try
            Dim semiMajorAxis As Double, semiMinorAxis As Double, centralAngle As Double, radialDistance As Double
            Dim latitudeChange As Double, longitudeChange As Double, eccentricity As Double, meanLatitude As Double

            Dim firstLatitude As Double = Me.Latitude.ToRadians.Value
            Dim secondLatitude As Double = destination.Latitude.ToRadians.Value
            Dim firstLongitude As Double = Me.Longitude.ToRadians.Value
            Dim secondLongitude As Double = destination.Longitude.ToRadians.Value

            latitudeChange = Math.Abs(secondLatitude - firstLatitude)
            longitudeChange = Math.Abs(secondLongitude - firstLongitude)
            meanLatitude = (firstLatitude + secondLatitude) / 2

            ' These two values act as the semi-major and semi-minor axes in kilometers, which
            ' is why the result is built in kilometers. Together they give an eccentricity of
            ' about 0.0811.
            semiMajorAxis = 6378
            semiMinorAxis = 6357
            eccentricity = Math.Sqrt(1 - semiMinorAxis * semiMinorAxis / (semiMajorAxis * semiMajorAxis))

            Dim rho As Double = semiMajorAxis * (1 - eccentricity * eccentricity) / Math.Pow((1 - eccentricity * eccentricity * (Math.Sin(meanLatitude) * Math.Sin(meanLatitude))), 1.5)
            Dim nu As Double = semiMajorAxis / Math.Sqrt(1 - eccentricity * eccentricity * (Math.Sin(meanLatitude) * Math.Sin(meanLatitude)))

            ' Blends the meridian radius rho and the prime vertical radius nu, weighted by how
            ' much of the move is north-south and how much is east-west. A pure north-south
            ' move uses rho alone, and a pure east-west move uses nu alone. When both changes
            ' are zero the weights are 0/0, which makes the distance NaN; the check below
            ' turns that into zero.
            Dim radiusOfCurvature As Double = rho * (latitudeChange / (latitudeChange + longitudeChange)) + nu * (longitudeChange / (latitudeChange + longitudeChange))
            Dim sinHalfLatitudeChange As Double = Math.Sin(latitudeChange / 2)
            Dim sinHalfLongitudeChange As Double = Math.Sin(longitudeChange / 2)
            Dim haversine As Double = Math.Pow(sinHalfLatitudeChange, 2) + Math.Cos(firstLatitude) * Math.Cos(secondLatitude) * Math.Pow(sinHalfLongitudeChange, 2)
            ' Rounding can push the haversine term slightly above 1, and Asin returns NaN
            ' there, so Min clamps it. Example: two points 90° apart on the equator give a
            ' term of 0.5 and a central angle of π/2.
            centralAngle = 2 * Math.Asin(Math.Min(1, Math.Sqrt(haversine)))
            radialDistance = radiusOfCurvature * centralAngle
            ' Covers identical points, where the weighted radius above is 0/0.
            If Double.IsNaN(radialDistance) Then radialDistance = 0
            Return New Distance(radialDistance, DistanceUnit.Kilometers)

        Catch ex As Exception
            Throw New GpsException("Error while calculating distance.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns the distance between two points.
    ''' </summary>
    ''' <param name="start">The start coordinates.</param>
    ''' <param name="destination">The destination coordinates.</param>
    ''' <remarks></remarks>
    Public Shared Function DistanceTo(ByVal start As Position, ByVal destination As Position) As Distance
        Try
            Return start.DistanceTo(destination)
        Catch ex As GpsException
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns the distance remaining between two points, based on the specified speed.
    ''' </summary>
    ''' <param name="destination">The destination coordinates.</param>
    ''' <param name="speed">The speed.</param>
    ''' <param name="time">The time.</param>
    ''' <remarks>Returns a negative distance if the distance traveled exceeds the total distance.</remarks>
    Public Function DistanceTo(ByVal destination As Position, ByVal speed As Speed, ByVal time As TimeSpan) As Distance
        ' Both terms are in meters. Example: 5000 m to go at 10 m/s for 600 s leaves -1000 m.
        ' This overload has no handler of its own, so a GpsException from DistanceTo passes
        ' through unchanged.
        Dim distanceTraveled As Double = speed.ToMetersPerSecond.Value * time.TotalSeconds
        Dim totalDistance As Double = Me.DistanceTo(destination).ToMeters.Value
        Return New Distance(totalDistance - distanceTraveled, DistanceUnit.Meters)
    End Function

    ''' <summary>
    ''' Returns the distance remaining between two points, based on the specified speed.
    ''' </summary>
    ''' <param name="start">The start coordinates.</param>
    ''' <param name="destination">The destination coordinates.</param>
    ''' <param name="speed">The speed.</param>
    ''' <param name="time">The time.</param>
    ''' <remarks>Returns a negative distance if the distance traveled exceeds the total distance.</remarks>
    Public Shared Function DistanceTo(ByVal start As Position, ByVal destination As Position, ByVal speed As Speed, ByVal time As TimeSpan) As Distance
        Return start.DistanceTo(destination, speed, time)
    End Function

    ''' <summary>
    ''' Returns the point where the path leaving this position on the initial bearing meets the path leaving the destination on the final bearing.
    ''' </summary>
    ''' <param name="startBearing">The initial bearing.</param>
    ''' <param name="destination">The destination position.</param>
    ''' <param name="destinationBearing">The final bearing.</param>
    ''' <remarks></remarks>
    Public Function IntersectionOf(ByVal startBearing As Angle, ByVal destination As Position, ByVal destinationBearing As Angle) As Position
        ' Works on a sphere: finds the third vertex of the triangle formed by the two points
        ' and their bearings. This method has no catch, so exceptions other than the
        ' GpsException thrown below are not wrapped.
        Dim alpha1 As Double, alpha2 As Double, alpha12 As Double, bearing13 As Double, alpha21 As Double, bearing23 As Double
        Dim latitude1Degrees As Double, latitude2Degrees As Double, phi1 As Double, phi2 As Double
        Dim longitude1Degrees As Double, longitude2Degrees As Double, lambda1 As Double, lambda2 As Double, sigma12 As Double
        Dim epsilon As Double = 0.000000000000001

        latitude1Degrees = Me.Latitude.DecimalDegrees
        phi1 = Me.Latitude.ToRadians.Value
        longitude1Degrees = Me.Longitude.DecimalDegrees
        lambda1 = Me.Longitude.ToRadians.Value
        latitude2Degrees = destination.Latitude.DecimalDegrees
        phi2 = destination.Latitude.ToRadians.Value
        longitude2Degrees = destination.Longitude.DecimalDegrees
        lambda2 = destination.Longitude.ToRadians.Value

        bearing13 = startBearing.ToRadians.Value
        bearing23 = destinationBearing.ToRadians.Value

        Dim phi12 As Double
        Dim lambda12 As Double = lambda2 - lambda1 'difference in longitude
        phi12 = phi1 - phi2 'difference in latitude

        ' Angular distance between the two points in radians, using the haversine formula.
        sigma12 = 2 * Math.Asin(Math.Sqrt(Math.Sin(phi12 / 2) * Math.Sin(phi12 / 2) + Math.Cos(phi1) * Math.Cos(phi2) * Math.Sin(lambda12 / 2) * Math.Sin(lambda12 / 2)))

        'Initial/final bearings between points
        If (Math.Sin(lambda1 - lambda2) < 0) Then '0-180
            ' Acos only returns 0..π. The sign of the longitude difference decides whether the
            ' bearing from this point to the destination is taken as is or as 2π minus it.
            alpha12 = Math.Acos((Math.Sin(phi2) - Math.Sin(phi1) * Math.Cos(sigma12)) / (Math.Sin(sigma12) * Math.Cos(phi1)))
        Else               '180-360
            alpha12 = (2 * Math.PI) - Math.Acos((Math.Sin(phi2) - Math.Sin(phi1) * Math.Cos(sigma12)) / (Math.Sin(sigma12) * Math.Cos(phi1)))
        End If
        If (Math.Sin(lambda2 - lambda1) < 0) Then '0-180
            ' Same choice for the reverse bearing, from the destination back to this point.
            alpha21 = Math.Acos((Math.Sin(phi1) - Math.Sin(phi2) * Math.Cos(sigma12)) / (Math.Sin(sigma12) * Math.Cos(phi2)))
        Else               '180-360
            alpha21 = (2 * Math.PI) - Math.Acos((Math.Sin(phi1) - Math.Sin(phi2) * Math.Cos(sigma12)) / (Math.Sin(sigma12) * Math.Cos(phi2)))
        End If


        'Angles between the given bearings and the great circle through both points.
        alpha1 = ((bearing13 - alpha12 + Math.PI) Mod (2 * Math.PI) + 2 * Math.PI) Mod (2 * Math.PI) - Math.PI
        ' VB Mod on Double keeps the sign of the dividend, so a whole turn is added before the
        ' second Mod. The ±π shifts bring the angle between each given bearing and the great
        ' circle into -π..π before the sine test.
        alpha2 = ((alpha21 - bearing23 + Math.PI) Mod (2 * Math.PI) + 2 * Math.PI) Mod (2 * Math.PI) - Math.PI
        ' The threshold is Sqrt(1e-15), about 3.2e-8. A negative product means the two
        ' bearings turn to opposite sides of the great circle through both points. A product
        ' near zero means a path runs along that circle. In both cases no single meeting point
        ' is returned.
        If (Math.Sin(alpha1) * Math.Sin(alpha2) <= Math.Sqrt(epsilon)) Then Throw New GpsException("No intersection exists between these two points and the given bearings.")
        ' Only magnitudes are used from here on, because the spherical triangle formulas below
        ' take interior angles.
        alpha1 = Math.Abs(alpha1)
        alpha2 = Math.Abs(alpha2)


        'Calculate rest
        Dim alpha3 As Double = Math.Acos(Math.Sin(alpha1) * Math.Sin(alpha2) * Math.Cos(sigma12) - Math.Cos(alpha1) * Math.Cos(alpha2))
        ' Sine rule: the angular distance from this position to the intersection.
        Dim sigma01 As Double = Math.Asin(Math.Sin(alpha2) * Math.Sin(sigma12) / Math.Sin(alpha3))
        ' Destination formula: travels sigma01 from this position along startBearing.
        Dim phi01 As Double = Math.Asin(Math.Sin(phi1) * Math.Cos(sigma01) + Math.Cos(phi1) * Math.Sin(sigma01) * Math.Cos(bearing13))
        Dim lambda01 As Double = lambda1 + Math.Asin(Math.Sin(bearing13) * Math.Sin(sigma01) / Math.Cos(phi01))

        ' Wraps the longitude by whole turns after the shift by π.
        lambda01 = (lambda01 + Math.PI) Mod (2 * Math.PI) - Math.PI

        Dim intersectionLatitude As New Latitude(phi01 * 180 / Math.PI)
        Dim intersectionLongitude As New Longitude(lambda01 * 180 / Math.PI)
        ' Built without an ellipsoid, so the intersection is always on WGS 1984.
        Return New Position(intersectionLatitude, intersectionLongitude)

    End Function

    ''' <summary>
    ''' Returns the point where the path leaving the start position on the initial bearing meets the path leaving the destination on the final bearing.
    ''' </summary>
    ''' <param name="start">The start position.</param>
    ''' <param name="startBearing">The initial bearing.</param>
    ''' <param name="destination">The destination position.</param>
    ''' <param name="destinationBearing">The final bearing.</param>
    ''' <remarks></remarks>
    Public Shared Function IntersectionOf(ByVal start As Position, ByVal startBearing As Angle, ByVal destination As Position, ByVal destinationBearing As Angle) As Position
        Try
            Return start.IntersectionOf(startBearing, destination, destinationBearing)
        Catch ex As GpsException
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Converts this point into another point a given distance away from this point, based on a given bearing.
    ''' </summary>
    ''' <param name="bearing">The bearing.</param>
    ''' <param name="distance">The distance.</param>
    ''' <remarks></remarks>
    Public Sub Translate(ByVal bearing As Angle, ByVal distance As Distance)
        ' Latitude is assigned before longitude. PositionChanged subscribers can therefore see
        ' an intermediate position with the new latitude and the old longitude, and get two
        ' notifications for one translation. On an immutable instance the first assignment
        ' that differs throws ImmutableObjectException.
        With TranslateTo(bearing, distance)
            Me.Latitude = .Latitude
            Me.Longitude = .Longitude
        End With
    End Sub

    ''' <summary>
    ''' Converts this point into another point a given distance away from this point, based on a given bearing.
    ''' </summary>
    ''' <param name="bearing">The bearing value.</param>
    ''' <param name="distanceValue">The distance value.</param>
    ''' <param name="distanceUnit">The distance unit of measurement.</param>
    ''' <remarks></remarks>
    Public Sub Translate(ByVal bearing As Double, ByVal distanceValue As Double, ByVal distanceUnit As DistanceUnit)
        Translate(New Azimuth(bearing), New Distance(distanceValue, distanceUnit))
    End Sub

    ''' <summary>
    ''' Returns another point a given distance away from a given point, based on a given bearing.
    ''' </summary>
    ''' <param name="bearing">The bearing.</param>
    ''' <param name="distance">The distance.</param>
    ''' <remarks></remarks>
    Public Function TranslateTo(ByVal bearing As Angle, ByVal distance As Distance) As Position
        Try
            Dim rad As Double          'angular distance travelled, in radians.
            ' Angular distance is the arc length divided by the earth radius, both in meters.
            ' A distance equal to the radius is one radian, about 57.3°.
            rad = distance.ToMeters.Value / Distance.EarthsAverageRadius.Value
            Dim deltaLongitude As Double
            Dim startLatitude As Double, startLongitude As Double
            Dim bearingRadians As Double, finalLatitude As Double, finalLongitude As Double, finalLatitudeDegrees As Double, finalLongitudeDegrees As Double
            bearingRadians = bearing.ToRadians.Value
            startLatitude = Me.Latitude.ToRadians.Value
            startLongitude = Me.Longitude.ToRadians.Value
            ' Spherical destination formula. Example: heading 0 from the equator gives a final
            ' latitude equal to rad and a longitude change of zero.
            finalLatitude = Math.Asin((Math.Sin(startLatitude) * Math.Cos(rad)) + (Math.Cos(startLatitude) * Math.Sin(rad) * Math.Cos(bearingRadians)))
            deltaLongitude = Math.Atan2((Math.Sin(bearingRadians) * Math.Sin(rad) * Math.Cos(startLatitude)), (Math.Cos(rad) - (Math.Sin(startLatitude) * Math.Sin(finalLatitude))))
            ' Shifts by π, removes whole turns with Mod, then shifts back so that longitudes
            ' past 180° wrap around. Example: a sum of 190° becomes 370 Mod 360 = 10, giving
            ' -170°.
            finalLongitude = ((startLongitude + deltaLongitude + Math.PI) Mod (2 * Math.PI)) - Math.PI
            Dim finalLat As New Radian(finalLatitude)
            finalLatitudeDegrees = finalLat.ToAngle.DecimalDegrees
            Dim finalLong As New Radian(finalLongitude)
            finalLongitudeDegrees = finalLong.ToAngle.DecimalDegrees

            ' Created without an ellipsoid, so the result is on WGS 1984 whatever this
            ' instance uses.
            Return New Position(finalLatitudeDegrees, finalLongitudeDegrees)

        Catch ex As Exception
            Throw New GpsException("Error while calculating position based on bearing and distance.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns another point a given distance away from a given point, based on a given bearing.
    ''' </summary>
    ''' <param name="start">The start position.</param>
    ''' <param name="bearing">The bearing.</param>
    ''' <param name="distance">The distance.</param>
    ''' <remarks></remarks>
    Public Shared Function TranslateTo(ByVal start As Position, ByVal bearing As Angle, ByVal distance As Distance) As Position
        Try
            Return start.TranslateTo(bearing, distance)
        Catch ex As GpsException
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns another position based on the current position from an existing datum to a new datum.
    ''' </summary>
    ''' <param name="sourceTransformType">The source datum.</param>
    ''' <param name="targetTransformType">The target datum.</param>
    ''' <remarks></remarks>
    Public Function TranslateTo(ByVal sourceTransformType As MolodenskyTransformType, ByVal targetTransformType As MolodenskyTransformType) As Position
        Return Me.TranslateTo(Geodesy.GetMolodenskyTransform(sourceTransformType), Geodesy.GetMolodenskyTransform(targetTransformType))
    End Function

    ''' <summary>
    ''' Returns another position based on a given position from an existing datum to a new datum.
    ''' </summary>
    ''' <param name="value">The position.</param>
    ''' <param name="sourceTransformType">The source datum.</param>
    ''' <param name="targetTransformType">The target datum.</param>
    ''' <remarks></remarks>
    Public Shared Function TranslateTo(ByVal value As Position, ByVal sourceTransformType As MolodenskyTransformType, ByVal targetTransformType As MolodenskyTransformType) As Position
        Return value.TranslateTo(Geodesy.GetMolodenskyTransform(sourceTransformType), Geodesy.GetMolodenskyTransform(targetTransformType))
    End Function

    ''' <summary>
    ''' Returns another position based on a given position from an existing datum to a new datum.
    ''' </summary>
    ''' <param name="value">The position.</param>
    ''' <param name="sourceTransform">The source datum.</param>
    ''' <param name="targetTransform">The target datum.</param>
    ''' <remarks></remarks>
    Public Shared Function TranslateTo(ByVal value As Position, ByVal sourceTransform As MolodenskyTransform, ByVal targetTransform As MolodenskyTransform) As Position
        Return value.TranslateTo(sourceTransform, targetTransform)
    End Function

    ''' <summary>
    ''' Returns another position based on the current position from an existing datum to a new datum.
    ''' </summary>
    ''' <param name="sourceTransform">The source datum.</param>
    ''' <param name="targetTransform">The target datum.</param>
    ''' <remarks></remarks>
    Public Function TranslateTo(ByVal sourceTransform As MolodenskyTransform, ByVal targetTransform As MolodenskyTransform) As Position
        Try
            'converts the latitude and longitude of a point to an equivalent point using different ellipsoids.
            'code from http://www.linz.govt.nz/docs/miscellaneous/nz-map-datum-2000/coord-conversions.pdf

            Dim sourceDeltaLatitude As Double, sourceDeltaLongitude As Double, sinLatitude As Double, cosLatitude As Double, sinLongitude As Double, cosLongitude As Double, resultLatitude As Double, resultLongitude As Double
            ' Height stays zero, so the point is taken to lie on the surface of the source
            ' ellipsoid.
            Dim height As Double = 0 'ellipsoidal height
            Dim sourceSemiMajorAxis As Double, sourceFlattening As Double, sourceSquaredEccentricity As Double
            Dim deltaSemiMajorAxis As Double, deltaFlattening As Double
            Dim deltaX As Double, deltaY As Double, deltaZ As Double
            Dim resultLatitudeDegrees As Double, resultLongitudeDegrees As Double

            sourceSemiMajorAxis = sourceTransform.Datum.Ellipsoid.SemiMajorAxis.Value
            sourceFlattening = sourceTransform.Datum.Ellipsoid.Flattening
            ' Squared eccentricity from flattening, e² = 2f − f². Example: f = 1/298.257223563
            ' gives e² ≈ 0.00669438.
            sourceSquaredEccentricity = 2 * sourceFlattening - sourceFlattening * sourceFlattening
            deltaSemiMajorAxis = targetTransform.Datum.Ellipsoid.SemiMajorAxis.Value - sourceSemiMajorAxis
            deltaFlattening = targetTransform.Datum.Ellipsoid.Flattening - sourceFlattening
            ' Each shift is the difference of the two datums' offsets, negated.
            deltaX = -(targetTransform.DX - sourceTransform.DX)
            deltaY = -(targetTransform.DY - sourceTransform.DY)
            deltaZ = -(targetTransform.DZ - sourceTransform.DZ)

            Dim flatteningRatio As Double
            Dim primeVerticalRadius As Double, meridianRadius As Double
            Dim sinSquaredLatitude As Double

            'coordinate differential calculations
            sinLatitude = Math.Sin(Me.Latitude.ToRadians.Value)
            cosLatitude = Math.Cos(Me.Latitude.ToRadians.Value)
            sinLongitude = Math.Sin(Me.Longitude.ToRadians.Value)
            cosLongitude = Math.Cos(Me.Longitude.ToRadians.Value)
            sinSquaredLatitude = (sinLatitude * sinLatitude)
            ' 1/(1 − f), which equals a/b for the source ellipsoid.
            flatteningRatio = 1 / (1 - sourceFlattening)
            ' a/sqrt(1 − e² sin² lat), the prime vertical radius of curvature. It is the
            ' divisor of the longitude shift.
            primeVerticalRadius = sourceSemiMajorAxis / Math.Sqrt(1 - sourceSquaredEccentricity * sinSquaredLatitude)
            ' a(1 − e²)/(1 − e² sin² lat)^1.5, the meridian radius of curvature. It is the
            ' divisor of the latitude shift.
            meridianRadius = sourceSemiMajorAxis * (1 - sourceSquaredEccentricity) / Math.Pow(1 - sourceSquaredEccentricity * sinSquaredLatitude, 1.5)

            sourceDeltaLatitude = (-deltaX * sinLatitude * cosLongitude - deltaY * sinLatitude * sinLongitude + deltaZ * cosLatitude + deltaSemiMajorAxis * (primeVerticalRadius * sourceSquaredEccentricity * sinLatitude * cosLatitude / sourceSemiMajorAxis) + deltaFlattening * (meridianRadius * flatteningRatio + primeVerticalRadius / flatteningRatio) * sinLatitude * cosLatitude) / (meridianRadius + height)
            ' cosLatitude nears zero toward the poles, so the longitude shift grows without
            ' bound there.
            sourceDeltaLongitude = (-deltaX * sinLongitude + deltaY * cosLongitude) / ((primeVerticalRadius + height) * cosLatitude)

            ' Both shifts are in radians and are added to the source coordinates before
            ' conversion back to degrees.
            resultLatitude = sourceDeltaLatitude + Me.Latitude.ToRadians.Value
            resultLongitude = sourceDeltaLongitude + Me.Longitude.ToRadians.Value

            resultLatitudeDegrees = Radian.ToAngle(resultLatitude).DecimalDegrees
            resultLongitudeDegrees = Radian.ToAngle(resultLongitude).DecimalDegrees
            ' The result carries no ellipsoid and so defaults to WGS 1984, not the target
            ' datum's ellipsoid.
            Return New Position(resultLatitudeDegrees, resultLongitudeDegrees)
        Catch ex As Exception
            Throw New GpsException("Error while converting position to another local datum.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Converts this point into another point that is based on the new ellipsoid and the same longitude.
    ''' </summary>
    ''' <param name="ellipsoid">The ellipsoid to which to convert.</param>
    ''' <remarks></remarks>
    Public Function ToEllipsoid(ByVal ellipsoid As Ellipsoid) As Position
        Return ToEllipsoid(ellipsoid.Type)
    End Function

    ''' <summary>
    ''' Converts this point into another point that is based on the new ellipsoid and the same longitude.
    ''' </summary>
    ''' <param name="ellipsoidType">The type of ellipsoid to which to convert.</param>
    ''' <remarks></remarks>
    Public Function ToEllipsoid(ByVal ellipsoidType As EllipsoidType) As Position
        ' Computes the UTM grid on this position's ellipsoid and reads the same easting and
        ' northing back on the target ellipsoid.
        Return Me.ToUtmPosition.ToPosition(Geodesy.GetEllipsoid(ellipsoidType))
    End Function

    ''' <summary>
    ''' Converts a point into another point that is based on the new ellipsoid and the same longitude.
    ''' </summary>
    ''' <param name="value">The value.</param>
    ''' <param name="ellipsoid">The ellipsoid to which to convert.</param>
    ''' <remarks></remarks>
    Public Shared Function ToEllipsoid(ByVal value As Position, ByVal ellipsoid As Ellipsoid) As Position
        Return ToEllipsoid(value, ellipsoid.Type)
    End Function

    ''' <summary>
    ''' Converts a point into another point that is based on the new ellipsoid and the same longitude.
    ''' </summary>
    ''' <param name="value">The value.</param>
    ''' <param name="ellipsoidType">The type of ellipsoid to which to convert.</param>
    ''' <remarks></remarks>
    Public Shared Function ToEllipsoid(ByVal value As Position, ByVal ellipsoidType As EllipsoidType) As Position
        Return value.ToEllipsoid(ellipsoidType)
    End Function

    ''' <summary>
    ''' Determines whether two Latitude instances have the same value.
    ''' </summary>
    ''' <param name="latitude">The latitude.</param>
    ''' <param name="longitude">The logitude.</param>
    ''' <remarks></remarks>
    Public Overloads Function Equals(ByVal latitude As String, ByVal longitude As String) As Boolean
        ' The strings are parsed by the Latitude and Longitude constructors, so invalid text
        ' throws from there.
        Return (Me.Latitude.Equals(New Latitude(latitude), 4) And Me.Longitude.Equals(New Longitude(longitude), 4))
    End Function

    ''' <summary>
    ''' Determines whether two Latitude instances have the same value.
    ''' </summary>
    ''' <param name="latitude">The latitude.</param>
    ''' <param name="longitude">The longitude.</param>
    ''' <param name="precision">The degree of similarity required for the latitude and longitude values to be equivalent.</param>
    ''' <remarks></remarks>
    Public Overloads Function Equals(ByVal latitude As String, ByVal longitude As String, ByVal precision As Integer) As Boolean
        Return (Me.Latitude.Equals(New Latitude(latitude), precision) And Me.Longitude.Equals(New Longitude(longitude), precision))
    End Function

    ''' <summary>
    ''' Determines whether two Latitude instances have the same value.
    ''' </summary>
    ''' <param name="latitude">The latitude.</param>
    ''' <param name="longitude">The longitude.</param>
    ''' <remarks></remarks>
    Public Overloads Function Equals(ByVal latitude As Latitude, ByVal longitude As Longitude) As Boolean
        Return (Me.Latitude.Equals(latitude, 4) And Me.Longitude.Equals(longitude, 4))
    End Function

    ''' <summary>
    ''' Determines whether two Latitude instances have the same value.
    ''' </summary>
    ''' <param name="latitude">The latitude.</param>
    ''' <param name="longitude">The longitude.</param>
    ''' <param name="precision">The degree of similarity required for the latitude and longitude values to be equivalent.</param>
    ''' <remarks></remarks>
    Public Overloads Function Equals(ByVal latitude As Latitude, ByVal longitude As Longitude, ByVal precision As Integer) As Boolean
        Return (Me.Latitude.Equals(latitude, precision) And Me.Longitude.Equals(longitude, precision))
    End Function

    ''' <summary>
    ''' Determines whether two Latitude instances have the same value.
    ''' </summary>
    ''' <param name="value">The latitude.</param>
    ''' <remarks></remarks>
    Public Overloads Function Equals(ByVal value As Position) As Boolean
        ' value must not be Nothing, because its Latitude is read directly. And evaluates both
        ' comparisons even when the first is False. Precision 4 is passed on to
        ' Latitude.Equals and Longitude.Equals.
        Return (Me.Latitude.Equals(value.Latitude, 4) And Me.Longitude.Equals(value.Longitude, 4))
    End Function

    ''' <summary>
    ''' Determines whether two Latitude instances have the same value.
    ''' </summary>
    ''' <param name="value">The latitude.</param>
    ''' <param name="precision">The degree of similarity required for the latitude to be equivalent.</param>
    ''' <remarks></remarks>
    Public Overloads Function Equals(ByVal value As Position, ByVal precision As Integer) As Boolean
        Return (Me.Latitude.Equals(value.Latitude, precision) And Me.Longitude.Equals(value.Longitude, precision))
    End Function

    ''' <summary>
    ''' Determines whether two Position instances have the same value.
    ''' </summary>
    ''' <param name="value">The other Distance object.</param>
    ''' <remarks></remarks>
    Public Overrides Function Equals(ByVal value As Object) As Boolean
        ' TypeOf is False for Nothing, so Nothing and non-Position values compare unequal
        ' without throwing. The ellipsoid takes no part in equality.
        Return ((TypeOf value Is Position) AndAlso Equals(DirectCast(value, Position)))
    End Function

    ''' <summary>
    ''' Returns a value representing the hash code for this position.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function GetHashCode() As Integer
        ' Built only from latitude and longitude, matching Equals, which also ignores the
        ' ellipsoid.
        Return (Me.Latitude.GetHashCode * 90) + Me.Longitude.GetHashCode
    End Function

    ''' <summary>
    ''' Converts a given point to a standard UTM position.
    ''' </summary>
    ''' <param name="position">The world geographic position.</param>
    ''' <remarks></remarks>
    Public Shared Function ToUtmPosition(ByVal position As Position) As UtmPosition
        Return position.ToUtmPosition
    End Function

    ''' <summary>
    ''' Converts a given point to a standard UTM position.
    ''' </summary>
    ''' <param name="position">The world geographic position.</param>
    ''' <param name="ellipsoidType">The ellipsoid type.</param>
    ''' <remarks></remarks>
    Public Shared Function ToUtmPosition(ByVal position As Position, ByVal ellipsoidType As EllipsoidType) As UtmPosition
        Return position.ToUtmPosition(ellipsoidType)
    End Function

    ''' <summary>
    ''' Converts a given point to a standard UTM position.
    ''' </summary>
    ''' <param name="position">The world geographic position.</param>
    ''' <param name="ellipsoid">The ellipsoid.</param>
    ''' <remarks></remarks>
    Public Shared Function ToUtmPosition(ByVal position As Position, ByVal ellipsoid As Ellipsoid) As UtmPosition
        Return position.ToUtmPosition(ellipsoid)
    End Function

    ''' <summary>
    ''' Converts this point to a standard UTM position.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function ToUtmPosition() As UtmPosition
        ' Uses this position's ellipsoid, which is WGS 1984 unless a constructor set another.
        Return ToUtmPosition(Me.Ellipsoid)
    End Function

    ''' <summary>
    ''' Converts this point to a standard UTM position.
    ''' </summary>
    ''' <param name="ellipsoidType">The ellipsoid type.</param>
    ''' <remarks></remarks>
    Public Function ToUtmPosition(ByVal ellipsoidType As EllipsoidType) As UtmPosition
        Return ToUtmPosition(Geodesy.GetEllipsoid(ellipsoidType))
    End Function

    ''' <summary>
    ''' Converts this point to a standard UTM position.
    ''' </summary>
    ''' <param name="ellipsoid">The ellipsoid.</param>
    ''' <remarks></remarks>
    Public Function ToUtmPosition(ByVal ellipsoid As Ellipsoid) As UtmPosition
        'code from http://shoreline.noaa.gov/digitalcoast/data/trimtutorial/UTM/degrees_to_utm.html
        Dim equatorialRadius As Double = ellipsoid.EquatorialRadius.Value 'semimajor radius of the ellipsoid
        Dim eccSquared As Double = (ellipsoid.Eccentricity) ^ 2 'eccentricity squared of the ellipsoid
        Dim k0 As Double = 0.9996 'UTM scale factor = 0.9996, constant
        Dim longOrig As New Longitude() 'reference longitude of the zone

        Dim zoneNumber As Integer 'UTM zone number, east-west

        Dim utmeasting As Double 'UTM easting
        Dim utmnorthing As Double 'UTM northing
        Dim epsilonSquared As Double 'epsilon squared (calculated)
        Dim n As Double 'radius of curvature (term N in equations)
        Dim mm As Double 'mm  distance along central meridian (term M in equations)
        Dim tanLatSquared As Double 'tan 2 term in equations, which is [tan(latitude)]^2
        Dim e2cosLatSquared As Double 'term calculated for equations, which is equal to (e^2)cos^2(latitude) where e2 is epsilon squared
        Dim a As Double 'term A from equations

        Dim latRad As Double = Me.Latitude.ToRadians.Value 'latRad is the latitude in radians
        Dim longRad As Double = Me.Longitude.ToRadians.Value 'longRad is the longitude in radians
        Dim longOrigRad As Double 'longOrigRad is the reference longitude in radians

        'calculations
        'normalize the longitude to the range [-180...+180)
        Dim longTemp As Double = (Me.Longitude.DecimalDegrees + 180) - Angle.Int((Me.Longitude.DecimalDegrees + 180) / 360) * 360 - 180

        'find the UTM zone
        zoneNumber = Angle.Int((longTemp + 180) / 6) + 1
        ' Latitudes from 56 up to 64 with longitudes from 3 up to 12 are forced into zone 32,
        ' overriding the plain 6° split. Example of the plain split: longitude 10.5 gives
        ' Int(190.5 / 6) + 1 = 32.
        If ((Me.Latitude.DecimalDegrees >= 56) And (Me.Latitude.DecimalDegrees < 64)) And ((longTemp >= 3) And (longTemp < 12)) Then zoneNumber = 32
        'special zones for Svalbard
        If (Me.Latitude.DecimalDegrees >= 72) And (Me.Latitude.DecimalDegrees < 84) Then
            ' From latitude 72 up to 84 only the odd zones 31 to 37 are used, each spanning
            ' more than 6°. Longitudes outside 0 to 42 keep the plain zone.
            If (longTemp >= 0) And (longTemp < 9) Then
                zoneNumber = 31
            ElseIf (longTemp >= 9) And (longTemp < 21) Then
                zoneNumber = 33
            ElseIf (longTemp >= 21) And (longTemp < 33) Then
                zoneNumber = 35
            ElseIf (longTemp >= 33) And (longTemp < 42) Then
                zoneNumber = 37
            End If
        End If
        ' Example: zone 32 has its central meridian at 31 × 6 − 180 + 3 = 9°.
        longOrig.DecimalDegrees = ((zoneNumber - 1) * 6) - 180 + 3 'UTM zone central meridian
        longOrigRad = longOrig.ToRadians.Value

        'compute the UTM easting and northing from the latitude and the eccentricity
        epsilonSquared = eccSquared / (1 - eccSquared)
        ' Prime vertical radius of curvature at this latitude.
        n = equatorialRadius / Math.Sqrt(1 - ((eccSquared) * Math.Sin(latRad) * (Math.Sin(latRad))))
        tanLatSquared = Math.Tan(latRad) * Math.Tan(latRad)
        e2cosLatSquared = epsilonSquared * Math.Cos(latRad) * Math.Cos(latRad)
        ' Term A is the longitude offset from the zone's central meridian, in radians, scaled
        ' by cos(latitude).
        a = Math.Cos(latRad) * (longRad - longOrigRad)

        ' Meridian arc length from the equator to this latitude, as a series in e².
        mm = equatorialRadius * (((1 - (eccSquared / 4) - ((3 * eccSquared * eccSquared) / 64) - ((5 * eccSquared * eccSquared * eccSquared) / 256)) * latRad) - (((3 * eccSquared) / 8) + ((3 * eccSquared * eccSquared) / 32) + ((45 * eccSquared * eccSquared * eccSquared) / 1024)) * Math.Sin(2 * latRad) + (((15 * eccSquared * eccSquared) / 256) + ((45 * eccSquared * eccSquared * eccSquared) / 1024)) * Math.Sin(4 * latRad) - (((35 * eccSquared * eccSquared * eccSquared) / 3072) * Math.Sin(6 * latRad)))
        ' The 500,000 m false easting places the central meridian at 500 km, so eastings
        ' within a zone stay positive.
        utmeasting = (k0 * n * (a + (((1 - tanLatSquared + e2cosLatSquared) * a * a * a) / 6) + ((5 - (18 * tanLatSquared) + (tanLatSquared * tanLatSquared) + (72 * e2cosLatSquared) - (58 * epsilonSquared)) * a * a * a * a * a) / 120)) + 500000.0
        utmnorthing = k0 * (mm + n * Math.Tan(latRad) * ((a * a / 2) + ((5 - tanLatSquared + (9 * e2cosLatSquared) + (4 * e2cosLatSquared * e2cosLatSquared)) * a * a * a * a / 24) + ((61 - (58 * tanLatSquared) + (tanLatSquared * tanLatSquared) + (600 * e2cosLatSquared) - (330 * epsilonSquared)) * a * a * a * a * a * a / 720)))
        ' Southern latitudes get a 10,000,000 m false northing so that northings stay
        ' positive. The equator itself counts as northern.
        If (Me.Latitude.DecimalDegrees < 0.0) Then utmnorthing = utmnorthing + 10000000.0 'Offset for the southern hemisphere

        ' The zone text is the zone number followed by the name of the UtmZoneLetter enum
        ' member.
        Return New UtmPosition(CStr(zoneNumber) & Me.Latitude.UtmZoneLetter.ToString, New Distance(utmeasting, DistanceUnit.Meters), New Distance(utmnorthing, DistanceUnit.Meters))
    End Function

#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns a value indicating whether this instance is immutable.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property IsImmutable() As Boolean
        Get
            Return pIsImmutable
        End Get
    End Property

    ''' <summary>
    ''' Returns the bearing to the given destination from this instance's current position.
    ''' </summary>
    ''' <param name="destination">The destination coordinates.</param>
    Public Function InitialBearingTo(destination As Position) As Azimuth
        Try
            Dim y As Double = Math.Sin(Me.Longitude.ToRadians.Value - destination.Longitude.ToRadians.Value) * Math.Cos(destination.Latitude.ToRadians.Value)
            Dim x As Double = Math.Cos(Me.Latitude.ToRadians.Value) * Math.Sin(destination.Latitude.ToRadians.Value) - Math.Sin(Me.Latitude.ToRadians.Value) * Math.Cos(destination.Latitude.ToRadians.Value) * Math.Cos(Me.Longitude.ToRadians.Value - destination.Longitude.ToRadians.Value)
            ' Atan2(-y, x) undoes the reversed longitude difference in y and gives bearings
            ' clockwise from north. Adding 360 before Mod maps the result into 0 to 360.
            ' Example: from 0°,0° to 0°,10° gives 90°.
            Return New Azimuth((Math.Atan2(-y, x) * 180 / Math.PI + 360) Mod 360)
        Catch ex As Exception
            Throw New GpsException("Error while calculating initial bearing.")
        End Try
    End Function

    ''' <summary>
    ''' Returns the bearing to the given destination from the given start position.
    ''' </summary>
    ''' <param name="start">The start coordinates.</param>
    ''' <param name="destination">The destination coordinates.</param>
    Public Shared Function InitialBearingTo(ByVal start As Position, ByVal destination As Position) As Azimuth
        Return start.InitialBearingTo(destination)
    End Function

    ''' <summary>
    ''' Gets or sets the latitude.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Latitude() As Latitude
        Get
            Return pLatitude
        End Get
        Set(ByVal value As Latitude)
            ' The equality check comes before the immutability check. Assigning an equal
            ' latitude to an immutable position therefore succeeds silently and raises no
            ' events.
            If (pLatitude.Equals(value)) Then Exit Property
            If (IsImmutable) Then Throw New ImmutableObjectException()
            pLatitude = value
            Try
                ' PositionChanged fires before LatitudeChanged, and LatitudeChanged is skipped
                ' if a PositionChanged handler throws. The new value is already stored, so a
                ' handler error never rolls it back and never leaves the setter. It is
                ' reported only through ErrorOccurred.
                RaiseEvent PositionChanged(Me, New PositionEventArgs(Me))
                RaiseEvent LatitudeChanged(Me, New LatitudeEventArgs(pLatitude))
            Catch ex As Exception
                RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the longitude.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Longitude() As Longitude
        Get
            Return pLongitude
        End Get
        Set(ByVal value As Longitude)
            ' The same ordering as the latitude setter: equal values return before the
            ' immutability check and without events.
            If (pLongitude.Equals(value)) Then Exit Property
            If (IsImmutable) Then Throw New ImmutableObjectException()
            pLongitude = value
            Try
                ' PositionChanged fires before LongitudeChanged. An exception from either
                ' handler is reported through ErrorOccurred, and the stored value is kept.
                RaiseEvent PositionChanged(Me, New PositionEventArgs(Me))
                RaiseEvent LongitudeChanged(Me, New LongitudeEventArgs(pLongitude))
            Catch ex As Exception
                RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
            End Try
        End Set
    End Property

#End Region

#Region " ToString Methods "

    ''' <summary>
    ''' Returns a String containing this position value.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Function ToString() As String
        Return ToString("g", Nothing)
    End Function

    ''' <summary>
    ''' Returns a String containing this position value using the given format.
    ''' </summary>
    ''' <param name="format">The format.</param>
    ''' <remarks></remarks>
    Public Overloads Function ToString(ByVal format As String) As String
        Return ToString(format, CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Returns a String containing this position value using the given format and UI culture.
    ''' </summary>
    ''' <param name="format">The format.</param>
    ''' <param name="formatProvider">The UI culture.</param>
    ''' <remarks></remarks>
    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As IFormatProvider) As String Implements IFormattable.ToString
        ' Both coordinates are formatted with InvariantCulture, which Parse reads in any culture.
        ' The joining character is the list separator Parse splits on, that of the given culture
        ' (CurrentCulture when none is given).
        ' String.Format passes Nothing for "{0}", which means the general format.
        If format Is Nothing Then format = "g"
        Return Me.Latitude.ToString(format, CultureInfo.InvariantCulture) & If(TryCast(formatProvider, CultureInfo), CultureInfo.CurrentCulture).TextInfo.ListSeparator & Me.Longitude.ToString(format, CultureInfo.InvariantCulture)
    End Function

#End Region

#Region " Parse, Set Ellipsoid Methods "

    Public ReadOnly Property Ellipsoid() As Ellipsoid
        Get
            ' Looked up from the stored type on every read.
            Return Geodesy.GetEllipsoid(pEllipsoidType)
        End Get
    End Property

    ''' <summary>
    ''' Parses a string containing a position object.
    ''' </summary>
    ''' <param name="value">A string containing a latitude and longitude that can be parsed as a Latitude and Longitude object.</param>
    ''' <remarks></remarks>
    Public Shared Function Parse(ByVal value As String) As Position
        Dim latitudeAndLongitude(1) As String
        Try
            ' CChar takes the first character of the culture's list separator. Example: with
            ' "," the text "10,20" splits into two parts. Fewer than two parts, or a Nothing
            ' value, end in a GpsException, and any parts after the second are ignored.
            latitudeAndLongitude = value.Split(CChar(CultureInfo.CurrentCulture.TextInfo.ListSeparator))
            Return New Position(New Latitude(latitudeAndLongitude(0)), New Longitude(latitudeAndLongitude(1)))
        Catch ex As Exception
            Throw New GpsException("A new position object could not be created because the specified latitude and longitude values are missing or invalid.", ex)
        End Try
    End Function

    ''' <summary>
    ''' Changes the ellipsoid without raising events or checking immutability.
    ''' </summary>
    Protected Sub SetEllipsoid(ByVal value As EllipsoidType)
        pEllipsoidType = value
    End Sub

    Protected Sub SetEllipsoid(ByVal value As Ellipsoid)
        pEllipsoidType = value.Type
    End Sub

#End Region

    ''' <summary>
    ''' Returns a mutable clone of this position instance.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function Clone() As Position
        ' Copies the coordinates and the ellipsoid through decimal degrees. Immutability and
        ' event subscribers are not carried over, so a clone of NorthPole can be moved.
        Return New Position(Me.Latitude.DecimalDegrees, Me.Longitude.DecimalDegrees, Me.Ellipsoid.Type) 'always mutable
    End Function

#Region " Shared "

    ''' <summary>
    ''' Returns the current system users location.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared ReadOnly Property CurrentPosition() As Position
        Get
            Return Receiver.Position
        End Get
    End Property

#End Region

End Class
