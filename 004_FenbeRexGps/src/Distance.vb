''' <summary>
''' A distance: a value with its unit. Conversions go through meters. CrossTrackError inherits
''' this class.
''' </summary>
Public Class Distance

    ''' <summary>
    ''' Magnitude expressed in lUnits; the Value property reads and writes it raw, with no
    ''' conversion.
    ''' </summary>
    Private dValue As Double
    ''' <summary>
    ''' The Units property can overwrite this without rescaling dValue, so changing it relabels the
    ''' number rather than converting it.
    ''' </summary>
    Private lUnits As DistanceUnit

    ''' <summary>
    ''' Meters in one of each unit; MetersPer picks from these, and meters itself is the implicit
    ''' factor 1.
    ''' </summary>
    Private Const MetersPerKilometer As Double = 1000
    Private Const MetersPerStatuteMile As Double = 1609.344
    Private Const MetersPerFoot As Double = 0.3048
    Private Const MetersPerInch As Double = 0.0254
    Private Const MetersPerNauticalMile As Double = 1852

    Private Const InvalidValueError As String = "Distance measurement is an invalid or unknown measurement type."
    Private Const InvalidUnitsError As String = "Distance unit type is invalid."
    Private Const InvalidFormatError As String = "Invalid string-based distance measurement format."

    ''' <summary>
    ''' The mean radius of the Earth, (2a + b) / 3 of WGS 1984 as the IUGG publishes it: 6,371,008.8 m.
    ''' </summary>
    Public Shared ReadOnly Property EarthsAverageRadius() As Distance
        Get
            ' A new instance is built on each read, so a caller that changes its Value or Units
            ' does not alter later reads.
            Return New Distance(6371008.8, DistanceUnit.Meters)
        End Get
    End Property

    ''' <summary>
    ''' Fields keep their defaults: 0 and DistanceUnit value 0, which is Kilometers.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal Value As Double, ByVal Units As DistanceUnit)
        dValue = Value
        lUnits = Units
    End Sub

    ''' <summary>
    ''' Reads a number followed by a unit, such as "12.5 km", "300m" or "6 ft".
    ''' </summary>
    Public Sub New(ByVal Value As String)
        Dim iIndex As Integer
        Try
            ' Upper-casing lets ParseUnits match without regard to case. A null argument fails
            ' here, inside the Try, so it also ends up as a GpsException.
            Value = Value.ToUpper(Globalization.CultureInfo.InvariantCulture).Trim()
            ' The number ends at the last digit; the rest is the unit.
            iIndex = Value.LastIndexOfAny("0123456789".ToCharArray()) + 1
            Try
                ' Example: for "12.5 KM" the last digit is at index 3, so iIndex is 4, "12.5" is
                ' parsed and " KM" is left. With no digits, iIndex is 0, the empty string fails to
                ' parse, and the outer Catch wraps the InvalidValueError exception in an
                ' InvalidFormatError one.
                dValue = Double.Parse(Value.Substring(0, iIndex), Globalization.CultureInfo.CurrentCulture)
            Catch ex As Exception
                Throw New GpsException(InvalidValueError, ex)
            End Try
            ' The remainder may start with spaces, as in " KM"; ParseUnits trims them.
            lUnits = ParseUnits(Value.Substring(iIndex))
        Catch ex As Exception
            Throw New GpsException(InvalidFormatError, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Maps a unit name, abbreviation or symbol to a DistanceUnit, ignoring case and surrounding
    ''' spaces; anything else throws a GpsException.
    ''' </summary>
    Private Shared Function ParseUnits(ByVal units As String) As DistanceUnit
        Select Case units.ToUpper(Globalization.CultureInfo.InvariantCulture).Trim()
            Case "M", "METERS", "METRES", "METRE", "METER"
                Return DistanceUnit.Meters
            Case "KM", "KILOMETERS", "KILOMETRES", "KILOMETRE", "KILOMETER"
                Return DistanceUnit.Kilometers
            Case "MI", "MILE", "MILES", "STATUTE MILES"
                Return DistanceUnit.StatuteMiles
            Case "NM", "NMI", "NAUTICAL MILE", "NAUTICAL MILES"
                Return DistanceUnit.NauticalMiles
            ' A double quote stands for inches and an apostrophe for feet.
            Case "IN", """", "INCHES", "INCH"
                Return DistanceUnit.Inches
            Case "FT", "'", "FEET", "FOOT"
                Return DistanceUnit.Feet
            Case Else
                Throw New GpsException(InvalidUnitsError)
        End Select
    End Function

    ''' <summary>
    ''' Returns meters per one of the given unit, with 1 for Meters and any other unlisted value.
    ''' </summary>
    Private Shared Function MetersPer(ByVal units As DistanceUnit) As Double
        Select Case units
            Case DistanceUnit.Kilometers : Return MetersPerKilometer
            Case DistanceUnit.StatuteMiles : Return MetersPerStatuteMile
            Case DistanceUnit.NauticalMiles : Return MetersPerNauticalMile
            Case DistanceUnit.Feet : Return MetersPerFoot
            Case DistanceUnit.Inches : Return MetersPerInch
            Case Else : Return 1
        End Select
    End Function

    ''' <summary>
    ''' Returns this distance in the given unit.
    ''' </summary>
    Private Function ToUnits(ByVal units As DistanceUnit) As Distance
        ' The same unit is copied without multiplying and dividing, so the value is not disturbed
        ' by floating-point rounding.
        If units = lUnits Then Return New Distance(dValue, units)
        ' Example: 2 mi to km is 2 × 1609.344 / 1000 = 3.218688 km.
        Return New Distance(dValue * MetersPer(lUnits) / MetersPer(units), units)
    End Function

    Public Function ToMeters() As Distance
        Return ToUnits(DistanceUnit.Meters)
    End Function

    ''' <summary>
    ''' Compares two distances in this instance's unit, both rounded to the given number of
    ''' decimal places.
    ''' </summary>
    Public Overloads Function Equals(ByVal Distance As Distance, Optional ByVal Precision As Integer = 4) As Boolean
        If Distance Is Nothing Then Return False
        ' Example: if this is 1 km and the argument is 1000.04 m, the argument becomes 1.00004 km,
        ' which rounds to 1.0000 and so is equal. At 1000.4 m the rounded value is 1.0004, so they
        ' are not equal.
        Return Math.Round(Distance.ToUnits(lUnits).Value, Precision) = Math.Round(dValue, Precision)
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Uses the default precision of four decimals in this instance's unit.
        Return TypeOf obj Is Distance AndAlso Equals(DirectCast(obj, Distance))
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The hash comes from the value in meters, not from the stored unit.
        Return ToMeters().Value.GetHashCode()
    End Function

    Public Overrides Function ToString() As String
        Return ToString("g", Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Formats the value with the given numeric format ("g" gives up to six decimals) and
    ''' appends the unit's abbreviation.
    ''' </summary>
    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As IFormatProvider) As String
        Dim number As String
        ' Example: 3.2186880000001 km is rounded to six decimals and printed as "3.218688km".
        If format Is Nothing OrElse format.ToUpper(Globalization.CultureInfo.InvariantCulture) = "G" Then
            number = Math.Round(dValue, 6).ToString(formatProvider)
        Else
            ' Any other format string goes straight to Double.ToString.
            number = dValue.ToString(format, formatProvider)
        End If
        ' The suffix is appended with no space, giving text such as "12.5km" that the string
        ' constructor reads back.
        Select Case lUnits
            Case DistanceUnit.Inches : Return number & "in"
            Case DistanceUnit.Feet : Return number & "ft"
            Case DistanceUnit.Kilometers : Return number & "km"
            Case DistanceUnit.StatuteMiles : Return number & "mi"
            Case DistanceUnit.NauticalMiles : Return number & "nm"
            Case Else : Return number & "m"
        End Select
    End Function

    Public Property Units() As DistanceUnit
        Get
            Return lUnits
        End Get
        Set(ByVal value As DistanceUnit)
            ' Only the label changes; use ToMeters or a new Distance to get a converted value.
            lUnits = value
        End Set
    End Property

    Public Property Value() As Double
        Get
            Return dValue
        End Get
        Set(ByVal value As Double)
            dValue = value
        End Set
    End Property
End Class
