''' <summary>
''' A speed: a value with its unit. Conversions go through meters per second.
''' </summary>
Public NotInheritable Class Speed

    Private dValue As Double
    Private lUnits As SpeedUnit

    Public Sub New(ByVal Value As Double, ByVal Units As SpeedUnit)
        Me.Value = Value
        Me.Units = Units
    End Sub

    ''' <summary>
    ''' Returns the size of one unit in meters per second, the common unit every conversion passes
    ''' through. Any unit other than knots and km/h counts as 1, MetersPerSecond included. For
    ''' example, one knot is 1852 / 3600 ≈ 0.5144 m/s.
    ''' </summary>
    Private Shared Function MetersPerSecondPer(ByVal units As SpeedUnit) As Double
        Select Case units
            Case SpeedUnit.Knots : Return 1852.0 / 3600.0
            Case SpeedUnit.KilometersPerHour : Return 1000.0 / 3600.0
            Case Else : Return 1.0
        End Select
    End Function

    ''' <summary>
    ''' Returns this speed in the given unit.
    ''' </summary>
    Private Function ToUnits(ByVal units As SpeedUnit) As Speed
        ' When the unit already matches, a new instance is still returned, so the caller never
        ' holds a reference to this one.
        If units = lUnits Then Return New Speed(dValue, units)
        ' For example, 10 kn to km/h is 10 × 0.5144 / 0.2778 = 18.52.
        Return New Speed(dValue * MetersPerSecondPer(lUnits) / MetersPerSecondPer(units), units)
    End Function

    Public Function ToMetersPerSecond() As Speed
        Return ToUnits(SpeedUnit.MetersPerSecond)
    End Function

    ''' <summary>
    ''' Compares two speeds in this instance's unit, both rounded to the given number of decimal
    ''' places.
    ''' </summary>
    Public Overloads Function Equals(ByVal value As Speed, Optional ByVal Precision As Integer = 4) As Boolean
        If value Is Nothing Then Return False
        ' The other speed is converted into this instance's unit before both sides are rounded, so
        ' 10 kn and 18.52 km/h compare equal at the default precision of 4.
        Return Math.Round(value.ToUnits(lUnits).Value, Precision) = Math.Round(dValue, Precision)
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Calls the overload above with its default precision of 4 decimal places.
        Return TypeOf obj Is Speed AndAlso Equals(DirectCast(obj, Speed))
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashes the value after conversion to meters per second, the unit all conversions share.
        Return ToMetersPerSecond().Value.GetHashCode()
    End Function

    Public Overrides Function ToString() As String
        ' Rounds to six places first. CStr formats with the current culture, so the decimal
        ' separator can vary.
        Dim number As String = CStr(Math.Round(dValue, 6))
        Select Case lUnits
            Case SpeedUnit.Knots : Return number & "kn"
            Case SpeedUnit.KilometersPerHour : Return number & "km/h"
            Case Else : Return number & "m/s"
        End Select
    End Function

    Public Property Units() As SpeedUnit
        Get
            Return lUnits
        End Get
        Set(ByVal value As SpeedUnit)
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
