''' <summary>
''' A speed: a value with its unit. Conversions go through meters per second.
''' </summary>
Public NotInheritable Class Speed

    Public Event UnitsChanged As SpeedEventHandler
    Public Event ValueChanged As SpeedEventHandler

    Private dValue As Double
    Private lUnits As SpeedUnit

    Public Sub New()
    End Sub

    Public Sub New(ByVal Value As Double, ByVal Units As SpeedUnit)
        Me.Value = Value
        Me.Units = Units
    End Sub

    Private Shared Function MetersPerSecondPer(ByVal units As SpeedUnit) As Double
        Select Case units
            Case SpeedUnit.Knots : Return 1852.0 / 3600.0
            Case SpeedUnit.StatuteMilesPerHour : Return 1609.344 / 3600.0
            Case SpeedUnit.KilometersPerHour : Return 1000.0 / 3600.0
            Case SpeedUnit.KilometersPerSecond : Return 1000.0
            Case SpeedUnit.FeetPerSecond : Return 0.3048
            Case Else : Return 1.0
        End Select
    End Function

    ''' <summary>
    ''' Returns this speed in the given unit.
    ''' </summary>
    Private Function ToUnits(ByVal units As SpeedUnit) As Speed
        If units = lUnits Then Return New Speed(dValue, units)
        Return New Speed(dValue * MetersPerSecondPer(lUnits) / MetersPerSecondPer(units), units)
    End Function

    Public Function ToKnots() As Speed
        Return ToUnits(SpeedUnit.Knots)
    End Function

    Public Function ToStatuteMilesPerHour() As Speed
        Return ToUnits(SpeedUnit.StatuteMilesPerHour)
    End Function

    Public Function ToKilometersPerHour() As Speed
        Return ToUnits(SpeedUnit.KilometersPerHour)
    End Function

    Public Function ToKilometersPerSecond() As Speed
        Return ToUnits(SpeedUnit.KilometersPerSecond)
    End Function

    Public Function ToFeetPerSecond() As Speed
        Return ToUnits(SpeedUnit.FeetPerSecond)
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
        Return Math.Round(value.ToUnits(lUnits).Value, Precision) = Math.Round(dValue, Precision)
    End Function

    Public Overloads Function Equals(ByVal Value As Double, ByVal Units As SpeedUnit, Optional ByVal Precision As Integer = 4) As Boolean
        Return Equals(New Speed(Value, Units), Precision)
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Return TypeOf obj Is Speed AndAlso Equals(DirectCast(obj, Speed))
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return ToMetersPerSecond().Value.GetHashCode()
    End Function

    Public Overrides Function ToString() As String
        Dim number As String = CStr(Math.Round(dValue, 6))
        Select Case lUnits
            Case SpeedUnit.Knots : Return number & "kn"
            Case SpeedUnit.StatuteMilesPerHour : Return number & "mph"
            Case SpeedUnit.KilometersPerHour : Return number & "km/h"
            Case SpeedUnit.KilometersPerSecond : Return number & "km/s"
            Case SpeedUnit.FeetPerSecond : Return number & "ft/s"
            Case Else : Return number & "m/s"
        End Select
    End Function

    Public Property Units() As SpeedUnit
        Get
            Return lUnits
        End Get
        Set(ByVal value As SpeedUnit)
            If lUnits = value Then Exit Property
            lUnits = value
            RaiseEvent UnitsChanged(Me, New SpeedEventArgs(Me))
        End Set
    End Property

    Public Property Value() As Double
        Get
            Return dValue
        End Get
        Set(ByVal value As Double)
            If dValue = value Then Exit Property
            dValue = value
            RaiseEvent ValueChanged(Me, New SpeedEventArgs(Me))
        End Set
    End Property
End Class
