Imports System.Globalization

''' <summary>
''' Represents a UTM position.
''' </summary>
Public Class UtmPosition
  Implements IFormattable

#Region "Constructors..."
  ''' <summary>
  ''' Creates a new instance of a UTM position.
  ''' </summary>
  Public Sub New()
    MyBase.New()
  End Sub
  ''' <summary>
  ''' Creates a new instance of a UTM position.
  ''' </summary>
  ''' <param name="zone">The UTM zone.</param>
  ''' <param name="easting">The easting in meters.</param>
  ''' <param name="northing">The northing in meters.</param>
  Public Sub New(ByVal zone As String, ByVal easting As Double, ByVal northing As Double)
    MyBase.New()
    ' The property setters run here so that values are normalized to meters. No handler can be
    ' attached yet, so their events go unseen.
    Me.Northing = New Distance(northing, DistanceUnit.Meters)
    Me.Easting = New Distance(easting, DistanceUnit.Meters)
    Me.Zone = zone
  End Sub
  ''' <summary>
  ''' Creates a new instance of a UTM position.
  ''' </summary>
  ''' <param name="zone">The UTM zone.</param>
  ''' <param name="easting">The easting in meters.</param>
  ''' <param name="northing">The northing in meters.</param>
  Public Sub New(ByVal zone As UtmZone, ByVal easting As Double, ByVal northing As Double)
    MyBase.New()
    Me.Northing = New Distance(northing, DistanceUnit.Meters)
    Me.Easting = New Distance(easting, DistanceUnit.Meters)
    Me.Zone = zone.ToString
  End Sub
  ''' <summary>
  ''' Creates a new instance of a UTM position.
  ''' </summary>
  ''' <param name="zone">The UTM zone.</param>
  ''' <param name="easting">The easting in meters.</param>
  ''' <param name="northing">The northing in meters.</param>
  Public Sub New(ByVal zone As Integer, ByVal easting As Double, ByVal northing As Double)
    MyBase.New()
    Me.Northing = New Distance(northing, DistanceUnit.Meters)
    Me.Easting = New Distance(easting, DistanceUnit.Meters)
    Me.Zone = zone.ToString
  End Sub
  ''' <summary>
  ''' Creates a new instance of a UTM position.
  ''' </summary>
  ''' <param name="zone">The UTM zone.</param>
  ''' <param name="easting">The easting.</param>
  ''' <param name="northing">The northing.</param>
  Public Sub New(ByVal zone As String, ByVal easting As Distance, ByVal northing As Distance)
    MyBase.New()
    Me.Northing = northing
    Me.Easting = easting
    Me.Zone = zone
  End Sub
  ''' <summary>
  ''' Creates a new instance of a UTM position.
  ''' </summary>
  ''' <param name="zone">The UTM zone.</param>
  ''' <param name="easting">The easting.</param>
  ''' <param name="northing">The northing.</param>
  ''' <param name="ellipsoidType">The ellipsoid type.</param>
  Public Sub New(ByVal zone As String, ByVal easting As Distance, ByVal northing As Distance, ByVal ellipsoidType As EllipsoidType)
    ' Zone and coordinates are set by the chained constructor first. Only the ellipsoid type is
    ' then stored.
    Me.New(zone, easting, northing)
    Me.pEllipsoidType = ellipsoidType
  End Sub
  ''' <summary>
  ''' Creates a new instance of a UTM position.
  ''' </summary>
  ''' <param name="zone">The UTM zone.</param>
  ''' <param name="easting">The easting.</param>
  ''' <param name="northing">The northing.</param>
  ''' <param name="ellipsoid">The ellipsoid.</param>
  Public Sub New(ByVal zone As String, ByVal easting As Distance, ByVal northing As Distance, ByVal ellipsoid As Ellipsoid)
    Me.New(zone, easting, northing)
    Me.pEllipsoidType = ellipsoid.Type
  End Sub
  ''' <summary>
  ''' Creates a new instance of a UTM position.
  ''' </summary>
  ''' <param name="value">A UTM position value.</param>
  Public Sub New(ByVal value As String)
    ' Only zone, easting and northing are taken from the parsed value. The ellipsoid stays at
    ' the Wgs1984 default.
    Dim utmValue As UtmPosition
    utmValue = UtmPosition.Parse(value)
    Me.Northing = utmValue.Northing
    Me.Easting = utmValue.Easting
    Me.Zone = utmValue.Zone
  End Sub
#End Region

#Region "Public Shared Members..."
  ''' <summary>
  ''' A new instance is zone "0N" at easting 0 and northing 0 on WGS 1984, until the constructors
  ''' overwrite these.
  ''' </summary>
  Private pNorthing As New Distance(0, DistanceUnit.Meters)
  Private pEasting As New Distance(0, DistanceUnit.Meters)
  Private pZoneNumber As Integer = 0
  Private pZoneLetter As UtmZone = UtmZone.N
  Private pZone As String = "0N"
  Private pEllipsoidType As EllipsoidType = EllipsoidType.Wgs1984

  ''' <summary>
  ''' Occurs when the Zone has been changed.
  ''' This could be due to the reassignment of valid UTM coordinates or through some form of recalculation.  
  ''' This event is not raised  
  ''' (1) if assigning the same value that already exists or  
  ''' (2) during instance construction.
  ''' </summary>
  Public Event ZoneChanged As UtmPositionEventHandler
  ''' <summary>
  ''' Occurs when the Northing has been changed.
  ''' This could be due to the reassignment of valid UTM coordinates or through some form of recalculation.  
  ''' This event is not raised  
  ''' (1) if assigning the same value that already exists or  
  ''' (2) during instance construction.
  ''' </summary>
  Public Event NorthingChanged As UtmPositionEventHandler
  ''' <summary>
  ''' Occurs when the Easting has been changed.
  ''' This could be due to the reassignment of valid UTM coordinates or through some form of recalculation.  
  ''' This event is not raised  
  ''' (1) if assigning the same value that already exists or  
  ''' (2) during instance construction.
  ''' </summary>
  Public Event EastingChanged As UtmPositionEventHandler

  ''' <summary>
  ''' Gets the current UTM position.
  ''' </summary>
  Public Shared ReadOnly Property CurrentPosition() As UtmPosition
    Get
      Return Receiver.UtmPosition
    End Get
  End Property

  ''' <summary>
  ''' Gets or sets a reference ellipsoid.
  ''' </summary>
  Public Property Ellipsoid() As Ellipsoid
    Get
      Return Geodesy.GetEllipsoid(Me.pEllipsoidType)
    End Get
    Set(ByVal value As Ellipsoid)
      ' Only the type is kept. The getter returns whatever Geodesy.GetEllipsoid supplies for
      ' that type.
      Me.pEllipsoidType = value.Type
    End Set
  End Property
  ''' <summary>
  ''' Returns a copy of the current position.
  ''' </summary>
  Public Function Clone() As UtmPosition
    ' The copy keeps the ellipsoid type as well as zone, easting and northing.
    Return New UtmPosition(Me.Zone, Me.Easting, Me.Northing, Me.Ellipsoid.Type)
  End Function
  ''' <summary>
  ''' Calculates the approximate speed based on travel between the current position and a destination position.
  ''' </summary>
  ''' <param name="destination">The destination position.</param>
  ''' <param name="time">The travel time.</param>
  Public Function SpeedTo(ByVal destination As UtmPosition, ByVal time As TimeSpan) As Speed
    ' Both ends are converted to latitude and longitude, each on its own ellipsoid, before the
    ' Position math runs.
    Return Position.SpeedTo(Me.ToPosition, destination.ToPosition, time)
  End Function
  ''' <summary>
  ''' Calculates the approximate speed based on travel between the start and destination positions.
  ''' </summary>
  ''' <param name="start">The start position.</param>
  ''' <param name="destination">The destination position.</param>
  ''' <param name="time">The travel time.</param>
  Public Shared Function SpeedTo(ByVal start As UtmPosition, ByVal destination As UtmPosition, ByVal time As TimeSpan) As Speed
    Return start.SpeedTo(destination, time)
  End Function
  ''' <summary>
  ''' Calculates the approximate travel time to a given destination using a user-specified speed.
  ''' </summary>
  ''' <param name="destination">The destination position.</param>
  ''' <param name="speed">The speed.</param>
  Public Function TimeTo(ByVal destination As UtmPosition, ByVal speed As Speed) As TimeSpan
    Return Position.TimeTo(Me.ToPosition, destination.ToPosition, speed)
  End Function
  ''' <summary>
  ''' Calculates the approximate travel time between a start and destination position given a specified speed.
  ''' </summary>
  ''' <param name="start">The start position.</param>
  ''' <param name="destination">The destination position.</param>
  ''' <param name="speed">The speed.</param>
  Public Shared Function TimeTo(ByVal start As UtmPosition, ByVal destination As UtmPosition, ByVal speed As Speed) As TimeSpan
    Return start.TimeTo(destination, speed)
  End Function

  ''' <summary>
  ''' Calculates the distance between the current position and a destination position.
  ''' </summary>
  ''' <param name="destination">The destination position.</param>
  Public Function DistanceTo(ByVal destination As UtmPosition) As Distance
    Return Position.DistanceTo(Me.ToPosition, destination.ToPosition)
  End Function
  ''' <summary>
  ''' Calculates the distance between two UTM positions.
  ''' </summary>
  ''' <param name="start">The start position.</param>
  ''' <param name="destination">The destination position.</param>
  Public Shared Function DistanceTo(ByVal start As UtmPosition, ByVal destination As UtmPosition) As Distance
    Return start.DistanceTo(destination)
  End Function
  ''' <summary>
  ''' Calculates the distance between the current position and a destination position using a given speed and travel time.
  ''' </summary>
  ''' <param name="destination">The destination position.</param>
  ''' <param name="speed">The speed.</param>
  ''' <param name="time">The travel time.</param>
  Public Function DistanceTo(ByVal destination As UtmPosition, ByVal speed As Speed, ByVal time As TimeSpan) As Distance
    Return Position.DistanceTo(Me.ToPosition, destination.ToPosition, speed, time)
  End Function
  ''' <summary>
  ''' Calculates the distance between two positions using a specified speed and travel time.
  ''' </summary>
  ''' <param name="start">The start position.</param>
  ''' <param name="destination">The destination position.</param>
  ''' <param name="speed">The speed.</param>
  ''' <param name="time">The travel time.</param>
  Public Shared Function DistanceTo(ByVal start As UtmPosition, ByVal destination As UtmPosition, ByVal speed As Speed, ByVal time As TimeSpan) As Distance
    Return start.DistanceTo(destination, speed, time)
  End Function
  ''' <summary>
  ''' Calculate a position given a distance and bearing from a start position.
  ''' </summary>
  ''' <param name="start">The start position.</param>
  ''' <param name="bearing">The bearing angle.</param>
  ''' <param name="distance">The distance.</param>
  Public Shared Function TranslateTo(ByVal start As UtmPosition, ByVal bearing As Azimuth, ByVal distance As Distance) As UtmPosition
    Return start.TranslateTo(bearing, distance)
  End Function
  ''' <summary>
  ''' Calculate a position given a distance and bearing from the start position.
  ''' </summary>
  ''' <param name="bearing">The bearing angle.</param>
  ''' <param name="distance">The distance.</param>
  Public Function TranslateTo(ByVal bearing As Angle, ByVal distance As Distance) As UtmPosition
    Return Position.TranslateTo(Me.ToPosition, bearing, distance).ToUtmPosition()
  End Function
  ''' <summary>
  ''' Converts a datum from one type to another.  
  ''' Position information is translated by directly converting longitude and latitude values.
  ''' </summary>
  ''' <param name="value">The value to convert.</param>
  ''' <param name="sourceTransformType">The source transform type.</param>
  ''' <param name="targetTransformType">The target transform type.</param>
  Public Shared Function TranslateTo(ByVal value As UtmPosition, ByVal sourceTransformType As MolodenskyTransformType, ByVal targetTransformType As MolodenskyTransformType) As UtmPosition
    Return value.TranslateTo(Geodesy.GetMolodenskyTransform(sourceTransformType), Geodesy.GetMolodenskyTransform(targetTransformType))
  End Function
  ''' <summary>
  ''' Converts a datum from one type to another.  
  ''' Position information is translated by directly converting longitude and latitude values.
  ''' </summary>
  ''' <param name="value">The value to convert.</param>
  ''' <param name="sourceTransform">The source transform type.</param>
  ''' <param name="targetTransform">The target transform type.</param>
  Public Shared Function TranslateTo(ByVal value As UtmPosition, ByVal sourceTransform As MolodenskyTransform, ByVal targetTransform As MolodenskyTransform) As UtmPosition
    Return value.TranslateTo(sourceTransform, targetTransform)
  End Function
  ''' <summary>
  ''' Converts a datum from one type to another.  
  ''' Position information is translated by directly converting longitude and latitude values.
  ''' </summary>
  ''' <param name="sourceTransform">The source transform.</param>
  ''' <param name="targetTransform">The target transform.</param>
  Public Function TranslateTo(ByVal sourceTransform As MolodenskyTransform, ByVal targetTransform As MolodenskyTransform) As UtmPosition
    Return Position.TranslateTo(Me.ToPosition, sourceTransform, targetTransform).ToUtmPosition
  End Function
  ''' <summary>
  ''' Converts a datum from one type to another.  
  ''' Position information is translated by directly converting longitude and latitude values.
  ''' </summary>
  ''' <param name="sourceTransformType">The source transform type.</param>
  ''' <param name="targetTransformType">The target transform type.</param>
  Public Function TranslateTo(ByVal sourceTransformType As MolodenskyTransformType, ByVal targetTransformType As MolodenskyTransformType) As UtmPosition
    Return Position.TranslateTo(Me.ToPosition, Geodesy.GetMolodenskyTransform(sourceTransformType), Geodesy.GetMolodenskyTransform(targetTransformType)).ToUtmPosition
  End Function
  ''' <summary>
  ''' Calculate a position given a distance and bearing from the current position.
  ''' </summary>
  ''' <param name="bearing">The bearing angle.</param>
  ''' <param name="distance">The distance.</param>
  Public Sub Translate(ByVal bearing As Angle, ByVal distance As Distance)
    ' Northing, Easting and Zone are assigned one at a time. A NorthingChanged handler therefore
    ' still sees the old easting and zone, while the ellipsoid is kept as it was.
    With Position.TranslateTo(Me.ToPosition, bearing, distance).ToUtmPosition
      Me.Northing = .Northing
      Me.Easting = .Easting
      Me.Zone = .Zone
    End With
  End Sub
  ''' <summary>
  ''' Calculate a position given a distance and bearing from the current position.
  ''' </summary>
  ''' <param name="bearing">The bearing angle.</param>
  ''' <param name="distanceValue">The distance.</param>
  ''' <param name="distanceUnit">The distance unit.</param>
  Public Sub Translate(ByVal bearing As Double, ByVal distanceValue As Double, ByVal distanceUnit As DistanceUnit)
    Me.Translate(New Azimuth(bearing), New Distance(distanceValue, distanceUnit))
  End Sub
  ''' <summary>
  ''' Calculates the point of intersection given an offset of the current position and a destination point.
  ''' </summary>
  ''' <param name="start">The start position.</param>
  ''' <param name="startBearing">The start bearing.</param>
  ''' <param name="destination">The destination position.</param>
  ''' <param name="destinationBearing">The destinatio bearing.</param>
  Public Shared Function IntersectionOf(ByVal start As UtmPosition, ByVal startBearing As Azimuth, ByVal destination As UtmPosition, ByVal destinationBearing As Azimuth) As UtmPosition
    Return start.IntersectionOf(startBearing, destination, destinationBearing)
  End Function
  ''' <summary>
  ''' Calculates the point of intersection given an offset of the current position and a destination point.
  ''' </summary>
  ''' <param name="startBearing">The start bearing.</param>
  ''' <param name="destination">The destination position.</param>
  ''' <param name="destinationBearing">The destinatio bearing.</param>
  Public Function IntersectionOf(ByVal startBearing As Angle, ByVal destination As UtmPosition, ByVal destinationBearing As Angle) As UtmPosition
    Return Position.IntersectionOf(Me.ToPosition, startBearing, destination.ToPosition, destinationBearing).ToUtmPosition()
  End Function
  ''' <summary>
  ''' Calculate the initial bearing (forward azimuth) of the shortest path between two UTM points.
  ''' </summary>
  ''' <param name="start">The start position.</param>
  ''' <param name="destination">The destination position.</param>
  Public Shared Function InitialBearingTo(ByVal start As UtmPosition, ByVal destination As UtmPosition) As Azimuth
    Return start.InitialBearingTo(destination)
  End Function
  ''' <summary>
  ''' Calculate the initial bearing (forward azimuth) of the shortest path between two UTM points.
  ''' </summary>
  ''' <param name="destination">The destination position.</param>
  Public Function InitialBearingTo(ByVal destination As UtmPosition) As Azimuth
    ' The bearing is measured on the flat grid from the raw easting and northing differences,
    ' clockwise from grid north. Zones and the ellipsoid are not used.
    Dim radianTheta As New Radian
    Dim deltaEasting As Double
    Dim deltaNorthing As Double

    deltaEasting = destination.Easting.Value - Me.Easting.Value
    deltaNorthing = destination.Northing.Value - Me.Northing.Value
    ' With no easting change the bearing is 0 (due north), or π when the target is south.
    ' Identical points also give 0.
    If deltaEasting = 0 Then
      If deltaNorthing < 0 Then
        radianTheta.Value = Math.PI
      End If
    Else
      ' For example, deltaEasting = 100 and deltaNorthing = 100 gives -atan(1) + π/2 = π/4,
      ' which is 45 degrees.
      radianTheta.Value = -Math.Atan(deltaNorthing / deltaEasting) + Math.PI / 2
    End If
    ' Atan only covers half a turn, so westward targets are moved into the other half. For
    ' example, -100/100 gives 3π/4 + π = 7π/4, which is 315 degrees.
    If deltaEasting < 0 Then
      radianTheta.Value += (Math.PI)
    End If
    Return New Azimuth(radianTheta.ToAngle)
  End Function
#End Region

#Region "Public Members..."
  ''' <summary>
  ''' Gets or sets the northing.
  ''' </summary>
  Public Property Northing() As Distance
    Get
      Return pNorthing
    End Get
    Set(ByVal value As Distance)
      ' Values are stored in meters, so code reading .Value elsewhere gets meters. Converting
      ' before the comparison also means the same length given in another unit raises no event.
      value = value.ToMeters
      If pNorthing.Equals(value) Then Return
      pNorthing = value
      ' Raised after the field is stored, so handlers already see the new northing.
      RaiseEvent NorthingChanged(Me, New UtmPositionEventArgs(Me))
    End Set
  End Property
  ''' <summary>
  ''' Gets or sets the easting.
  ''' </summary>
  Public Property Easting() As Distance
    Get
      Return pEasting
    End Get
    Set(ByVal value As Distance)
      value = value.ToMeters
      If pEasting.Equals(value) Then Return
      pEasting = value
      ' Raised after the field is stored, so handlers already see the new easting.
      RaiseEvent EastingChanged(Me, New UtmPositionEventArgs(Me))
    End Set
  End Property
  ''' <summary>
  ''' Gets or sets the zone number.
  ''' </summary>
  Public Property ZoneNumber() As Integer
    Get
      Return pZoneNumber
    End Get
    Set(ByVal value As Integer)
      If pZoneNumber = value Then Return
      pZoneNumber = value
      pZone = pZoneNumber & pZoneLetter.ToString
    End Set
  End Property
  ''' <summary>
  ''' Gets or sets the zone.
  ''' </summary>
  Public Property Zone() As String
    Get
      Return pZone
    End Get
    Set(ByVal value As String)
      ' A Nothing zone fails on ToUpper before the blank check runs.
      value = value.ToUpper(CultureInfo.InvariantCulture).Trim
      If value = "" Then Throw New ArgumentNullException("Zone", "The Zone of a UTM Position cannot be a blank value.")
      Dim x As Integer
      Dim ZoneLetterIdFlag As Boolean = False
      Dim ZoneLetterId As String = ""
      Dim ZoneNumberId As Integer
      Dim ZoneNumberAsString As String
      Dim sb As New System.Text.StringBuilder
      ZoneNumberId = 0
      ' Each character must be a letter or a digit, with at most one letter anywhere. So "N30"
      ' and "30N" are both accepted.
      For x = 0 To value.Length - 1
        If Char.IsLetter(value.Chars(x)) Then 'zone letter 
          If ZoneLetterIdFlag Then
            Throw New FormatException("Duplicate zone identifiers are not allowed.")
          Else
            ZoneLetterIdFlag = True
            ZoneLetterId = value.Substring(x, 1).ToUpper(CultureInfo.InvariantCulture)
          End If
        Else
          'must be the zone number 
          If Char.IsNumber(value, x) Then
            sb.Append(value.Substring(x, 1))
          Else
            Throw New ArgumentException("Invalid UTM zone characters were encountered.  Only one character is allowed for a zone letter.")
          End If
        End If
      Next
      ZoneNumberAsString = sb.ToString
      If ZoneNumberAsString = "" And ZoneLetterId = "" Then Throw New ArgumentException("No zone number could be extracted during parsing.  A UtmPosition cannot be created.")
      ' A letter alone, as from a UtmZone, leaves the zone number 0.
      If ZoneNumberAsString <> "" Then ZoneNumberId = CInt(ZoneNumberAsString)
      Select Case ZoneLetterId
        Case "C" : pZoneLetter = UtmZone.C
        Case "D" : pZoneLetter = UtmZone.D
        Case "E" : pZoneLetter = UtmZone.E
        Case "F" : pZoneLetter = UtmZone.F

        Case "G" : pZoneLetter = UtmZone.G
        Case "H" : pZoneLetter = UtmZone.H
        Case "J" : pZoneLetter = UtmZone.J
        Case "K" : pZoneLetter = UtmZone.K

        Case "L" : pZoneLetter = UtmZone.L
        Case "M" : pZoneLetter = UtmZone.M
        Case "N" : pZoneLetter = UtmZone.N
        Case "P" : pZoneLetter = UtmZone.P

        Case "Q" : pZoneLetter = UtmZone.Q
        Case "R" : pZoneLetter = UtmZone.R
        Case "S" : pZoneLetter = UtmZone.S
        Case "T" : pZoneLetter = UtmZone.T

        Case "U" : pZoneLetter = UtmZone.U
        Case "V" : pZoneLetter = UtmZone.V
        Case "W" : pZoneLetter = UtmZone.W
        Case "X" : pZoneLetter = UtmZone.X
      End Select
      pZoneNumber = ZoneNumberId
      ' Rebuilt as number then letter, so "u32" is stored as "32U", and "05N" as "5N" because
      ' CInt drops the leading zero.
      pZone = pZoneNumber & ZoneLetterId
    End Set
  End Property
  ''' <summary>
  ''' Gets or sets the zone letter value.
  ''' </summary>
  Public Property ZoneLetter() As UtmZone
    Get
      Return pZoneLetter
    End Get
    Set(ByVal value As UtmZone)
      If pZoneLetter = value Then Return
      pZoneLetter = value
      pZone = pZoneNumber & pZoneLetter.ToString
    End Set
  End Property

  ''' <summary>
  ''' Returns a UTM position based on the current position that is based on another ellipsoid.
  ''' </summary>
  ''' <param name="ellipsoid">The ellipsoid.</param>
  Public Function ToEllipsoid(ByVal ellipsoid As Ellipsoid) As UtmPosition
    Return Me.ToEllipsoid(ellipsoid.Type)
  End Function
  ''' <summary>
  ''' Returns a UTM position based on the current position that is based on another ellipsoid.
  ''' </summary>
  ''' <param name="ellipsoidType">The ellipsoid.</param>
  Public Function ToEllipsoid(ByVal ellipsoidType As EllipsoidType) As UtmPosition
    ' Converts to latitude and longitude on this position's ellipsoid, then projects back onto
    ' the target ellipsoid.
    Return Me.ToPosition.ToUtmPosition(Geodesy.GetEllipsoid(ellipsoidType))
  End Function
  ''' <summary>
  ''' Returns a UTM position based on a given position that is based on another ellipsoid.
  ''' </summary>
  ''' <param name="value">The value to convert.</param>
  ''' <param name="ellipsoid">The ellipsoid.</param>
  Public Shared Function ToEllipsoid(ByVal value As UtmPosition, ByVal ellipsoid As Ellipsoid) As UtmPosition
    Return UtmPosition.ToEllipsoid(value, ellipsoid.Type)
  End Function
  ''' <summary>
  ''' Returns a UTM position based on a given position that is based on another ellipsoid.
  ''' </summary>
  ''' <param name="value">The value to convert.</param>
  ''' <param name="ellipsoidType">The ellipsoid.</param>
  Public Shared Function ToEllipsoid(ByVal value As UtmPosition, ByVal ellipsoidType As EllipsoidType) As UtmPosition
    Return value.ToEllipsoid(ellipsoidType)
  End Function
  ''' <summary>
  ''' Returns a Position (longitude/latitude) based on the current UTM position.
  ''' </summary>
  Public Function ToPosition() As Position
    Return Me.ToPosition(Me.Ellipsoid)
  End Function
  ''' <summary>
  ''' Returns a Position (longitude/latitude) based on the current UTM position.
  ''' </summary>
  ''' <param name="ellipsoidType">The ellipsoid.</param>
  Public Function ToPosition(ByVal ellipsoidType As EllipsoidType) As Position
    Return Me.ToPosition(Geodesy.GetEllipsoid(ellipsoidType))
  End Function
  ''' <summary>
  ''' Returns a Position (longitude/latitude) based on another ellipsoid.
  ''' </summary>
  ''' <param name="ellipsoid">The ellipsoid.</param>
  Public Function ToPosition(ByVal ellipsoid As Ellipsoid) As Position
    Dim scaleFactor As Double
    Dim semiMajor As Double
    Dim eccenSquared As Double
    Dim eccenSquaredPrime As Double
    Dim e1 As Double

    ' The UTM scale factor on the central meridian. Northing is divided by it before the
    ' meridian arc is inverted, and the easting offset is divided by it below.
    scaleFactor = 0.9996
    semiMajor = ellipsoid.EquatorialRadius.Value
    eccenSquared = ellipsoid.EccentricitySquared
    ' A series term from the eccentricity, used in the footprint latitude series on the next
    ' lines. A sphere (eccentricity 0) gives e1 = 0, and phi1Rad then equals d.
    e1 = (1 - Math.Sqrt(1 - eccenSquared)) / (1 + Math.Sqrt(1 - eccenSquared))

    Dim cmerid As Double
    Dim zoneDesignator As String
    Dim phi1Rad, n1, meridianArc, meridianRadius, t1, c1 As Double
    Dim distanceFromEquator As Radian
    Dim d As Double
    Dim longitude As Radian
    Dim cm As Integer
    Dim x, y, latValue, longValue As Double
    Dim isNorthernHemisphere As Integer
    zoneDesignator = Me.ZoneLetter.ToString
    ' Subtracts the 500000 m false easting so that x is the signed offset from the central
    ' meridian. For example, an easting of 521232 gives x = 21232 m east, and 480000 gives
    ' -20000 m.
    x = Me.Easting.Value - 500000
    y = Me.Northing.Value
    cm = Me.ZoneNumber
    ' Bands N through X are north of the equator. Every other letter, including the band C to M
    ' letters, is treated as southern.
    Select Case zoneDesignator
      Case "N" : isNorthernHemisphere = 1
      Case "P" : isNorthernHemisphere = 1
      Case "Q" : isNorthernHemisphere = 1
      Case "R" : isNorthernHemisphere = 1
      Case "S" : isNorthernHemisphere = 1
      Case "T" : isNorthernHemisphere = 1
      Case "U" : isNorthernHemisphere = 1
      Case "V" : isNorthernHemisphere = 1
      Case "W" : isNorthernHemisphere = 1
      Case "X" : isNorthernHemisphere = 1
      Case Else : isNorthernHemisphere = 0 'is southern hemisphere
        ' Southern bands carry a 10000000 m false northing, so y becomes negative south of the
        ' equator. For example, a northing of 8000000 in band K gives y = -2000000.
        y -= 10000000
    End Select
    ' Central meridian in degrees for the zone number: zones are 6 degrees wide, counted from
    ' 180 degrees west. For example, zone 30 gives (29 * 6) - 180 + 3 = -3, and zone 1 gives
    ' -177.
    cmerid = ((cm - 1) * 6) - 180 + 3
    eccenSquaredPrime = eccenSquared / (1 - eccenSquared)
    meridianArc = y / scaleFactor
    ' Turns the meridian arc length into the rectifying angle (radians), using the first terms
    ' of the eccentricity series.
    d = meridianArc / (semiMajor * (1 - eccenSquared / 4 - 3 * eccenSquared * eccenSquared / 64 - 5 * eccenSquared * eccenSquared * eccenSquared / 256))
    ' Footprint latitude in radians: the latitude on the central meridian whose arc length
    ' equals the northing.
    phi1Rad = d + ((3 * e1 / 2) - (27 * e1 * e1 * e1 / 32)) * Math.Sin(2 * d) + ((21 * e1 * e1 / 16) - (55 * e1 * e1 * e1 * e1 / 32)) * Math.Sin(4 * d) + 151 * e1 * e1 * e1 / 96 * Math.Sin(6 * d)
    Dim tmpPhi1 As New Radian(phi1Rad)
    latValue = tmpPhi1.ToAngle.DecimalDegrees
    ' Prime vertical radius of curvature at the footprint latitude.
    n1 = semiMajor / Math.Sqrt(1 - eccenSquared * Math.Sin(phi1Rad) * Math.Sin(phi1Rad))
    t1 = Math.Tan(phi1Rad) * Math.Tan(phi1Rad)
    c1 = eccenSquaredPrime * Math.Cos(phi1Rad) * Math.Cos(phi1Rad)
    ' Meridian radius of curvature a(1-e²)/(1-e² sin²φ)^1.5.
    meridianRadius = semiMajor * (1 - eccenSquared) / Math.Pow(1 - eccenSquared * Math.Sin(phi1Rad) * Math.Sin(phi1Rad), 1.5)
    ' d is reused here. It now holds the easting offset scaled by n1 and the scale factor, not
    ' the rectifying angle.
    d = x / (n1 * scaleFactor)
    distanceFromEquator = New Radian(phi1Rad - (n1 * Math.Tan(phi1Rad) / meridianRadius) * (d * d / 2 - (5 + 3 * t1 + 10 * c1 - 4 * c1 * c1 - 9 * eccenSquaredPrime) * d * d * d * d / 24 + (61 + 90 * t1 + 298 * c1 + 45 * t1 * t1 - 252 * eccenSquaredPrime - 3 * c1 * c1) * d * d * d * d * d * d / 720))
    latValue = distanceFromEquator.ToAngle.DecimalDegrees
    ' Longitude offset from the central meridian, in radians. Dividing by Cos(phi1Rad) makes
    ' this grow without bound as the footprint latitude nears a pole.
    longitude = New Radian((d - (1 + 2 * t1 + c1) * d * d * d / 6 + (5 - 2 * c1 + 28 * t1 - 3 * c1 * c1 + 8 * eccenSquaredPrime + 24 * t1 * t1) * d * d * d * d * d / 120) / Math.Cos(phi1Rad))
    ' The offset is added in degrees to the zone's central meridian. Zone 0, the default, gives
    ' a central meridian of -183.
    longValue = cmerid + longitude.ToAngle.DecimalDegrees
    ' The result carries the ellipsoid used for the conversion, not necessarily this instance's
    ' own.
    Return New Position(latValue, longValue, ellipsoid)
  End Function
  ''' <summary>
  ''' Returns a Position (longitude/latitude) based on a given UTM position.
  ''' </summary>
  ''' <param name="value">The value to convert.</param>
  Public Shared Function ToPosition(ByVal value As UtmPosition) As Position
    Return value.ToPosition
  End Function
  ''' <summary>
  ''' Returns a Position (longitude/latitude) based on a given UTM position.
  ''' </summary>
  ''' <param name="value">The value to convert.</param>
  ''' <param name="ellipsoidType">The ellipsoid.</param>
  Public Shared Function ToPosition(ByVal value As UtmPosition, ByVal ellipsoidType As EllipsoidType) As Position
    Return value.ToPosition(Geodesy.GetEllipsoid(ellipsoidType))
  End Function

  ''' <summary>
  ''' Determines whether the UTM position equals another position.
  ''' </summary>
  ''' <param name="value">The value to compare against.</param>
  Public Overloads Function Equals(ByVal value As String) As Boolean
    Return Me.Equals(New UtmPosition(value))
  End Function
  ''' <summary>
  ''' Determines whether the UTM position equals another position.
  ''' </summary>
  ''' <param name="zoneLetter">The zone letter.</param>
  ''' <param name="easting">The easting.</param>
  ''' <param name="northing">The northing.</param>
  Public Overloads Function Equals(ByVal zoneLetter As UtmZone, ByVal easting As Double, ByVal northing As Double) As Boolean
    ' The default precision is 4, which is passed on to Distance.Equals for both coordinates.
    Return Me.Equals(zoneLetter, easting, northing, 4)
  End Function
  ''' <summary>
  ''' Determines whether the UTM position equals another position.
  ''' </summary>
  ''' <param name="zoneLetter">The zone letter.</param>
  ''' <param name="easting">The easting.</param>
  ''' <param name="northing">The northing.</param>
  ''' <param name="precision">The precision.</param>
  Public Overloads Function Equals(ByVal zoneLetter As UtmZone, ByVal easting As Double, ByVal northing As Double, ByVal precision As Integer) As Boolean
    ' A letter names no zone number, so this position's own is taken.
    Return Me.Equals(New UtmPosition(Me.ZoneNumber & zoneLetter.ToString, easting, northing), precision)
  End Function
  ''' <summary>
  ''' Determines whether the UTM position equals another position.
  ''' </summary>
  ''' <param name="value">The value to compare against.</param>
  Public Overloads Function Equals(ByVal value As UtmPosition) As Boolean
    ' Northing and easting are compared to 4 through Distance.Equals.
    Return (Me.ZoneNumber = value.ZoneNumber) And (Me.ZoneLetter = value.ZoneLetter) And (Me.Northing.Equals(value.Northing, 4)) And (Me.Easting.Equals(value.Easting, 4))
  End Function
  ''' <summary>
  ''' Determines whether the UTM position equals another position.
  ''' </summary>
  ''' <param name="value">The value to compare against.</param>
  ''' <param name="precision">The precision.</param>
  Public Overloads Function Equals(ByVal value As UtmPosition, ByVal precision As Integer) As Boolean
    Return (Me.ZoneNumber = value.ZoneNumber) And (Me.ZoneLetter = value.ZoneLetter) And (Me.Northing.Equals(value.Northing, precision)) And (Me.Easting.Equals(value.Easting, precision))
  End Function
  ''' <summary>
  ''' Determines whether the UTM position equals another position.
  ''' </summary>
  ''' <param name="value">The value to compare against.</param>
  Public Overloads Overrides Function Equals(ByVal value As Object) As Boolean
    If TypeOf value Is UtmPosition Then Return Me.Equals(CType(value, UtmPosition))
    Return False
  End Function
  ''' <summary>
  ''' Serves as a hash function for this type.
  ''' </summary>
  Public Overrides Function GetHashCode() As Integer
    Return Me.ZoneLetter.GetHashCode Xor Me.Easting.ToMeters.Value.GetHashCode Xor Me.Northing.ToMeters.Value.GetHashCode
  End Function

  ''' <summary>
  ''' Converts a UTM value to its equivalent UtmPosition class representation.
  ''' </summary>
  ''' <param name="value">The UTM position.</param>
  ''' <remarks>
  ''' The original structure separator must be used for parsing.  In other words, if the original string was created with a #yourDecimalSeparator# (#zone# #easting# #northing#, then you have to parse using that same decimal separator.
  ''' ToString() writes the general format with the current culture's decimal separator, so its text parses back in the same culture.
  ''' It is recommended that you inspect all user input values and convert to specific cultures if necessary before attempting a Parse.
  ''' </remarks>
  Public Shared Function Parse(ByVal value As String) As UtmPosition
    'From what I have read about GPS standards there are no hard and fast parsing rules like we normally run into in the United States.  It all depends on the country orientation, and what is "cool" with the locals.
    'That said, I chose a simplified approach to parsing a UTM position
    'Expected parsing formats
    '30 521,232,87 1,232,456   : with the spaces and the commas
    '30 521232 1232456   : with just spaces
    '30 52123287 1232456 : which is legit
    '30 5212328 71232456 : WRONG
    '30 5212328 1232456  : which is legit
    '34 4 5 : which is legit
    'no hard and fast rule here for order of the pieces.  could be zone, northing, easting or zone, easting, northing.
    'we normalize to a culture invariant upper case value
    'i'd recommend that the developer parse something generated with the ToString(GeneralFormat) otherwise they will make things harder on themselves for parsing
    If value Is Nothing Or value = "" Then Throw New ArgumentNullException("value", "The Parse method requires a decimal or sexagesimal measurement.")
    ' A null or empty value has already thrown ArgumentNullException before this point,
    ' unwrapped. Everything after this is wrapped in GpsException with the cause as the inner
    ' exception.
    Try
      Dim x As Integer
      Dim UtmPositionQualifierString As String = ""
      Dim UtmPositionZoneId As Integer = 0
      Dim ZoneLetterId As String = ""
      Dim ZoneNumberAsString As String = ""
      Dim UtmPositionZoneString As String = ""
      Dim ZoneLetterIdFlag As Boolean = False
      Dim ZoneNumberIdFlag As Boolean = False
      Dim EastingAndNorthingFound As Boolean = False 'flag allows meters not to show directional N or E
      'we can use the easting flag to track which part of the string we are working on
      Dim EastingFlag As Boolean = False 'here we use the position of the E or N to track which value is easting or northing so we can handle order
      Dim Easting As New Distance(0, DistanceUnit.Meters)
      Dim Northing As New Distance(0, DistanceUnit.Meters)
      ' Commas become spaces, so they act as word separators, except where the culture writes
      ' its decimal point as a comma, as ToString does there. Double spaces are collapsed once
      ' before the split below. A metre "M" is dropped from the coordinates below, because M is
      ' also a zone letter.
      value = value.ToUpper(CultureInfo.InvariantCulture).Replace(",", If(CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator = ",", ",", " ")).Replace("METERS", "").Replace("METRES", "").Replace("ZONE", "").Replace("  ", " ").Trim
      'a letter standing alone joins the word after it (S 12 gives S12, E 521232 gives E521232); a letter ending a word (32U) stays apart
      value = System.Text.RegularExpressions.Regex.Replace(value, "(^| )([A-Z]) ", "$1$2")
      'should be down to the zone letter, zone number and actual sexagesimal pieces
      Dim DistanceArray() As String = value.Split(" "c)
      'leave us with an array
      If DistanceArray.Length >= 4 Then Throw New ArgumentException("Only three individual words are allowed during UTM parsing.  Use a three-word format such as ""S12 012345 012345"".")
      Dim sb As New System.Text.StringBuilder
      For Each itm As String In DistanceArray
        UtmPositionQualifierString = itm
        ' Word length alone decides the role. One character is ignored, two or three are zone
        ' information, and four or more are a coordinate. So "34 4 5" yields zone 34 with both
        ' coordinates left at 0.
        Select Case UtmPositionQualifierString.Length
          Case 1
          Case 2, 3 'either the ZoneId separated from the zone number or just the zone id and number together
            ' A second zone word is rejected rather than overwriting the first.
            If ZoneNumberIdFlag Then Throw New ArgumentException("Zone information can only be specified once in a UTM coordinate")
            For x = 0 To UtmPositionQualifierString.Length - 1 'zone letter 
              If Char.IsLetter(UtmPositionQualifierString.Chars(x)) Then
                If ZoneLetterIdFlag Then
                  Throw New ArgumentException("Invalid UTM zone information was encountered.")
                Else
                  ZoneLetterIdFlag = True
                  ZoneLetterId = UtmPositionQualifierString.Substring(x, 1)
                End If
              ElseIf Char.IsNumber(UtmPositionQualifierString, x) Then 'zone id
                sb.Append(UtmPositionQualifierString.Substring(x, 1))
              Else
                Throw New ArgumentException("Invalid UTM zone characters were encountered.  Only one character is allowed for a zone letter.")
              End If
            Next
            ZoneNumberAsString = sb.ToString
            If ZoneNumberAsString = "" Then Throw New ArgumentException("No zone number could be extracted during parsing.  A UtmPosition cannot be created.")
            UtmPositionZoneId = CInt(ZoneNumberAsString)
            UtmPositionZoneString = ZoneLetterId & UtmPositionZoneId
            ZoneNumberIdFlag = True 'if we get a success, then we know we already have this value
          Case Else 'handles the rest
            'this whole section assumes the use of the E and N to indicate easting and northing
            'if they exist, then we use the first to indicate which is easting and which is northings
            'althought it is technically possibly to specify meters without E or N
            'i take the first one to be easting BY DEFAULT
            'we'll count the other one as the one which hasnt been allocated yet based on the order in which it appears
            If UtmPositionQualifierString.IndexOf("E") <> -1 Then
              EastingFlag = True
            ElseIf UtmPositionQualifierString.IndexOf("N") <> -1 Then
              EastingFlag = False
            ElseIf EastingAndNorthingFound Then
              EastingFlag = False
            Else
              EastingFlag = True
            End If
            ' The tags are stripped before CDbl, which reads the number with the current
            ' culture's separators. This is why the remarks ask for the same decimal separator
            ' when parsing.
            UtmPositionQualifierString = UtmPositionQualifierString.Replace("N", "").Replace("E", "").Replace("M", "")
            If EastingFlag Then
              Easting = New Distance(CDbl(UtmPositionQualifierString), DistanceUnit.Meters)
              EastingAndNorthingFound = True
            Else
              Northing = New Distance(CDbl(UtmPositionQualifierString), DistanceUnit.Meters)
            End If
        End Select
      Next
      ' The zone is passed letter-first (for example "U32"). The Zone setter reorders it into
      ' number-then-letter form.
      Return New UtmPosition(UtmPositionZoneString, Easting, Northing)
    Catch ex As Exception
      Throw New GpsException("A new UTM position object could not be created because the specified value was invalid.", ex)
    End Try
  End Function
  ''' <summary>
  ''' Converts the value of this instance to its equivalent string representation using the formatting rules of the current system locale.
  ''' </summary>
  ''' <remarks>
  ''' The value is converted as follows:
  ''' ZZZ EEEEEE.EEE NNNNNN.NNN
  ''' </remarks>
  Public Overloads Overrides Function ToString() As String
    Return ToString("g")
  End Function
  ''' <summary>
  ''' Converts the value of this instance to its equivalent string representation using the formatting rules of the current system locale and given the specified format string.
  ''' </summary>
  ''' <param name="format">The format string.</param>
  Public Overloads Function ToString(ByVal format As String) As String
    Return ToString(format, CultureInfo.CurrentCulture)
  End Function
  ''' <summary>
  ''' Converts the value of this instance to its equivalent string representation using the specified format and culture-specific format information.
  ''' </summary>
  ''' <param name="format">The format string.</param>
  ''' <param name="formatProvider">A IFormatProvider instance or nothing to use the current system locale.</param>
  ''' <remarks>
  ''' Supported format strings are:<br/>
  ''' G = ZZZ EEEEEE.EEE NNNNNN.NNN (coordinate positions in meters!)<br/>
  ''' Z = Zone information<br/>
  ''' E = Easting (in meters)<br/>
  ''' N = Northing (in meters)<br/>
  ''' -OR-<br/>
  ''' a user defined format string<br/>
  ''' For decimal measurements in meters (also used for easting and northing), 0 = Digit placeholder and . = Decimal separator (culture-specific)
  ''' </remarks>
  Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As IFormatProvider) As String Implements IFormattable.ToString
    Try
      Dim intIndex As Integer 'position in string where detected directive is found
      Dim intLastIndex As Integer 'position in string where detected directive is found
      Dim strFindDirective As String 'found directive
      Dim strReplaceDirective As String 'the new value to be filled in
      Dim strCurrentDirective As String 'found zone directive
      ' String.Format passes Nothing for "{0}", which means the general format.
      If format Is Nothing Then format = "g"
      format = format.ToUpper(CultureInfo.InvariantCulture).Trim
      ' In a numeric format "." is the decimal point, which formatProvider (or CurrentCulture
      ' when it is Nothing) writes with its own decimal separator.
      If format = "G" Then format = "ZZZ EEEEEE.EEE NNNNNN.NNN"
      ' Easting and northing are replaced before the zone. A zone such as "32N" or "31E"
      ' inserted first would otherwise be caught as a northing or easting directive.
      intIndex = format.IndexOf("E")
      If intIndex > -1 Then 'easting
        intLastIndex = format.LastIndexOf("E")
        ' The directive runs from the first E to the last E, so any literal text between them
        ' becomes part of the numeric format string.
        strFindDirective = format.Substring(intIndex, intLastIndex - intIndex + 1)
        strReplaceDirective = strFindDirective.Replace("E", "0")
        ' For example, an easting of 521232.87 with the directive "EEEEEE.EEE" becomes the
        ' format "000000.000", giving "521232.870".
        format = format.Replace(strFindDirective, Me.Easting.ToMeters.Value.ToString(strReplaceDirective, formatProvider))
      End If
      intIndex = format.IndexOf("N")
      If intIndex > -1 Then 'northing
        intLastIndex = format.LastIndexOf("N")
        strFindDirective = format.Substring(intIndex, intLastIndex - intIndex + 1)
        strReplaceDirective = strFindDirective.Replace("N", "0")
        format = format.Replace(strFindDirective, Me.Northing.ToMeters.Value.ToString(strReplaceDirective, formatProvider))
      End If
      intIndex = format.IndexOf("Z")
      If intIndex > -1 Then 'we have zone information
        intLastIndex = format.LastIndexOf("Z")
        strCurrentDirective = format.Substring(intIndex, intLastIndex - intIndex + 1)
        ' Every character from the first Z to the last Z is replaced by the whole Zone string.
        format = format.Replace(strCurrentDirective, Me.Zone)
      End If
      Return format '...plus any left over text
    Catch ex As Exception
      Throw New FormatException("The UTM position information could not be formatted into a string value.", ex)
    End Try
  End Function
#End Region

End Class
