' Models a point as a latitude Degree and a longitude Degree and computes the great-circle
' distance and initial bearing to another point. Every constructor that takes arguments ends in
' the Latitude and Longitude setters. Those setters replace the stored object only when it differs
' beyond four decimal places, and they then raise PositionChanged followed by the matching
' coordinate event. Both calculations use ToRadians, which works from the signed DecimalDegrees
' that Degree stores.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS

    <Guid("A5080FEA-7F3A-41da-B997-980B47113E2E")> _
    Public NotInheritable Class PositionEventArgs
        Inherits EventArgs
        Implements _PositionEventArgs

        Private oPosition As Position

        Friend Sub New(ByVal Position As Position)
            oPosition = Position
        End Sub

        <DispId(1)> _
        Public ReadOnly Property Position() As Position Implements _PositionEventArgs.Position
            Get
                Return oPosition
            End Get
        End Property
    End Class

    <ComSourceInterfaces(GetType(_PositionEvents)), Guid("40DD7F92-9099-460d-82FE-B47859D07B85")> _
    Public NotInheritable Class Position
        Implements _Position

        Public Event LatitudeChanged As DegreeEventHandler
        Public Event LongitudeChanged As DegreeEventHandler
        Public Event PositionChanged As PositionEventHandler

        ''' <summary>
        ''' Each instance gets its own default Degree objects at 0 N and 0 E, so the parameterless
        ''' constructor yields the point where the equator meets the prime meridian.
        ''' </summary>
        Private oLatitude As New Degree(0, DegreeIndicator.North)
        Private oLongitude As New Degree(0, DegreeIndicator.East)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' A Degree that matches the default to four places is not stored: passing 0 S keeps the
        ''' default 0 N object. No handler can be attached yet, so the events raised here reach
        ''' nobody.
        ''' </summary>
        Public Sub New(ByVal Latitude As Degree, ByVal Longitude As Degree)
            Me.Latitude = Latitude
            Me.Longitude = Longitude
        End Sub

        Public Sub New(ByVal Latitude As String, ByVal Longitude As String)
            ' Each string goes through Degree's parser, so an unreadable coordinate throws
            ' GpsException before anything is assigned.
            Me.New(New Degree(Latitude), New Degree(Longitude))
        End Sub

        Public Sub New(ByVal Latitude As Double, ByVal LatitudeIndicator As DegreeIndicator, ByVal Longitude As Double, ByVal LongitudeIndicator As DegreeIndicator)
            Me.New(New Degree(Latitude, LatitudeIndicator), New Degree(Longitude, LongitudeIndicator))
        End Sub

        Public Sub New(ByVal LatitudeHours As Integer, ByVal LatitudeMinutes As Integer, ByVal LatitudeSeconds As Double, ByVal LatitudeIndicator As DegreeIndicator, ByVal LongitudeHours As Integer, ByVal LongitudeMinutes As Integer, ByVal LongitudeSeconds As Double, ByVal LongitudeIndicator As DegreeIndicator)
            Me.New(New Degree(LatitudeHours, LatitudeMinutes, LatitudeSeconds, LatitudeIndicator), New Degree(LongitudeHours, LongitudeMinutes, LongitudeSeconds, LongitudeIndicator))
        End Sub

        Public Sub New(ByVal LatitudeHours As Integer, ByVal LatitudeMinutes As Double, ByVal LatitudeIndicator As DegreeIndicator, ByVal LongitudeHours As Integer, ByVal LongitudeMinutes As Double, ByVal LongitudeIndicator As DegreeIndicator)
            Me.New(New Degree(LatitudeHours, LatitudeMinutes, LatitudeIndicator), New Degree(LongitudeHours, LongitudeMinutes, LongitudeIndicator))
        End Sub

        <DispId(1)> _
        Public Function DistanceTo(ByVal Destination As Position) As Distance Implements _Position.DistanceTo
            Dim oResult As Distance
            Try
                Dim dHaversine, dAngle, dDistance, dDestLatitude, dDeltaLatitude, dDeltaLongitude As Double
                ' The calculation treats the Earth as a sphere with a 6371 km radius, so the
                ' result is always in kilometers.
                Dim oEarthRadius As New Distance(6371, DistanceUnits.Kilometers)
                dDestLatitude = Destination.Latitude.ToRadians()
                dDeltaLatitude = dDestLatitude - Latitude.ToRadians()
                dDeltaLongitude = Destination.Longitude.ToRadians() - Longitude.ToRadians()
                ' Haversine formula. From 0 N 0 E to 0 N 1 E, the latitude delta is 0 and the
                ' longitude delta is 0.0174533 rad, so the haversine term is sin²(0.0087266) =
                ' 0.0000761524. The angle is then 0.0174533 rad, and the distance is 6371 ×
                ' 0.0174533 ≈ 111.19 km.
                dHaversine = Math.Sin(dDeltaLatitude / 2) * Math.Sin(dDeltaLatitude / 2) + Math.Cos(Latitude.ToRadians()) * Math.Cos(dDestLatitude) * Math.Sin(dDeltaLongitude / 2) * Math.Sin(dDeltaLongitude / 2)
                dAngle = 2 * Math.Atan2(Math.Sqrt(dHaversine), Math.Sqrt(1 - dHaversine))
                dDistance = oEarthRadius.Value * dAngle
                oResult = New Distance(dDistance, DistanceUnits.Kilometers)
            Catch ex As Exception
                ' Any failure, such as a Nothing destination, becomes a GPSException that carries
                ' only a message.
                Throw New GPSException("Error while calculating distance.")
            End Try
            Return oResult
        End Function

        <DispId(2)> _
        Public Overloads Function Equals(ByVal Latitude As String, ByVal Longitude As String, Optional ByVal Precision As Integer = 4) As Boolean Implements _Position.Equals
            ' CDbl reads only plain numbers such as "-16.8308" in the current culture, and a
            ' degree sign or indicator letter makes it throw InvalidCastException. Indicators are
            ' not compared, and because And does not short-circuit, both halves are always
            ' evaluated.
            Return Me.Latitude.Equals(CDbl(Latitude), Precision) And Me.Longitude.Equals(CDbl(Longitude), Precision)
        End Function

        Public Overloads Function Equals(ByVal Latitude As Degree, ByVal Longitude As Degree, Optional ByVal Precision As Integer = 4) As Boolean
            ' Degree.Equals(Degree, Integer) compares only DecimalDegrees, so the indicators are
            ' not compared directly.
            Return Me.Latitude.Equals(Latitude, Precision) And Me.Longitude.Equals(Longitude, Precision)
        End Function

        Public Overloads Function Equals(ByVal Position As Position, Optional ByVal Precision As Integer = 4) As Boolean
            Return Latitude.Equals(Position.Latitude, Precision) And Longitude.Equals(Position.Longitude, Precision)
        End Function

        <DispId(3)> _
        Public Function InitialBearingTo(ByVal Destination As Position) As Azimuth Implements _Position.InitialBearingTo
            Dim oResult As Azimuth
            Try
                Dim dLat2, dLon2 As Double
                Dim dLat1 As Double = Latitude.ToRadians()
                Dim dLon1 As Double = Longitude.ToRadians()
                dLon2 = Destination.Longitude.ToRadians()
                dLat2 = Destination.Latitude.ToRadians()
                Dim dX As Double
                ' The sine is taken of lon1 minus lon2 and negated in Atan2, which gives
                ' sin(Δlon)·cos(lat2). From 0 N 0 E to 0 N 1 E, -dY = 0.0174524 and dX = 0, so
                ' Atan2 gives 90°. Adding 360 and taking Mod 360 maps the range -180 to 180 onto 0
                ' to 360, and due north comes out as 0, not 360. A small constant is added
                ' afterward, giving 90.0001 for this example.
                Dim dY As Double = Math.Sin(dLon1 - dLon2) * Math.Cos(dLat2)
                dX = Math.Cos(dLat1) * Math.Sin(dLat2) - Math.Sin(dLat1) * Math.Cos(dLat2) * Math.Cos(dLon1 - dLon2)
                oResult = New Azimuth((Math.Atan2(-dY, dX) * 180 / Math.PI + 360) Mod 360 + 0.0001388888888888889)
            Catch ex As Exception
                ' Any failure, such as a Nothing destination, becomes a GPSException that carries
                ' only a message.
                Throw New GPSException("Error while calculating initial bearing.")
            End Try
            Return oResult
        End Function

        <DispId(4)> _
        Public Property Latitude() As Degree Implements _Position.Latitude
            Get
                Return oLatitude
            End Get
            Set(ByVal value As Degree)
                ' Compares DecimalDegrees rounded to four places, so replacing 16.83081 with
                ' 16.83084 keeps the old object and raises nothing. A Nothing value throws from
                ' Degree.Equals. Position does not subscribe to the stored Degree's ValueChanged,
                ' so later edits to that Degree's fields raise none of these events.
                If oLatitude.Equals(value, 4) Then Exit Property
                oLatitude = value
                ' PositionChanged fires before LatitudeChanged, and both see the new object
                ' already stored.
                RaiseEvent PositionChanged(Me, New PositionEventArgs(Me))
                RaiseEvent LatitudeChanged(Me, New DegreeEventArgs(DegreeType.Latitude, oLatitude))
            End Set
        End Property

        <DispId(5)> _
        Public Property Longitude() As Degree Implements _Position.Longitude
            Get
                Return oLongitude
            End Get
            Set(ByVal value As Degree)
                ' Follows the same rules as the Latitude setter, raising LongitudeChanged second.
                If oLongitude.Equals(value, 4) Then Exit Property
                oLongitude = value
                RaiseEvent PositionChanged(Me, New PositionEventArgs(Me))
                RaiseEvent LongitudeChanged(Me, New DegreeEventArgs(DegreeType.Longitude, oLongitude))
            End Set
        End Property

        <DispId(6)> _
        Public Overrides Function ToString() As String Implements _Position.ToString
            Return Latitude.ToSexagesimal() & ", " & Longitude.ToSexagesimal()
        End Function

    End Class

End Namespace
