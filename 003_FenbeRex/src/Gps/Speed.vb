' Stores a speed as a Double and a unit, and converts between six units by multiplying by fixed
' factors. Each To* method picks a factor from the current Units and returns a new Speed, leaving
' this one unchanged. Equals and ToString are built on those conversions. The Units and Value
' setters raise UnitsChanged or ValueChanged only when the stored field actually changes, passing
' this instance in SpeedEventArgs. Units and Value are independent: changing Units relabels the
' number rather than converting it.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<ComSourceInterfaces(GetType(_SpeedEvents))> _
<Guid("65F01096-5EC6-4849-81FF-0376D180C37C")> _
Public NotInheritable Class Speed : Implements _Speed
  ''' <summary>
  ''' Both events are raised by the property setters after the field is updated, so handlers read
  ''' the new state through the event args.
  ''' </summary>
  Public Event UnitsChanged As SpeedEventHandler
  Public Event ValueChanged As SpeedEventHandler

#Region "Private Constants"
  ''' <summary>
  ''' dValue is interpreted in lUnits. Neither setter converts the other field, so callers must set
  ''' both consistently.
  ''' </summary>
  Private dValue As Double
  Private lUnits As SpeedUnits

  'Factors converting x[SpeedUnit] to knots
  Private Const StatuteMPHPerKnot As Double = 0.869
  ''' <summary>
  ''' Each name reads source unit Per target unit: a value in the first unit times the constant
  ''' gives the second. For example, 100 km/h × 0.5399568 = 53.99568 knots.
  ''' </summary>
  Private Const KPHPerKnot As Double = 0.5399568
  Private Const FPSPerKnot As Double = 0.5924838
  Private Const MPSPerKnot As Double = 1.943845
  Private Const KPSPerKnot As Double = 1943.845

  'Factors converting x[SpeedUnit] to StatuteMPH
  Private Const KnotsPerStatuteMPH As Double = 1.150779
  Private Const KPHPerStatuteMPH As Double = 0.6213712
  Private Const FPSPerStatuteMPH As Double = 0.6818182
  Private Const MPSPerStatuteMPH As Double = 2.236936
  Private Const KPSPerStatuteMPH As Double = 2236.936

  'Factors converting x[SpeedUnit] to KPH
  Private Const KnotsPerKPH As Double = 1.852
  Private Const StatuteMPHPerKPH As Double = 1.609
  Private Const FPSPerKPH As Double = 1.09728
  Private Const MPSPerKPH As Double = 3.6
  Private Const KPSPerKPH As Double = 3600

  'Factors converting x[SpeedUnit] to KPS
  Private Const KnotsPerKPS As Double = 0.0005144444
  Private Const StatuteMPHPerKPS As Double = 0.000447
  Private Const FPSPerKPS As Double = 0.0003048
  Private Const MPSPerKPS As Double = 0.001
  Private Const KPHPerKPS As Double = 0.0002777778

  'Factors converting x[SpeedUnit] to FPS
  Private Const KnotsPerFPS As Double = 1.68781
  Private Const StatuteMPHPerFPS As Double = 1.467
  Private Const KPHPerFPS As Double = 0.9113444
  Private Const MPSPerFPS As Double = 3.28084
  Private Const KPSPerFPS As Double = 3280.84

  'Factors converting x[SpeedUnit] to MPS
  Private Const KnotsPerMPS As Double = 0.5144444
  Private Const StatuteMPHPerMPS As Double = 0.447
  Private Const FPSPerMPS As Double = 0.3048
  ''' <summary>
  ''' The factors are rounded decimals, so opposite pairs are only approximately reciprocal. For
  ''' example, 10 m/s × 3.6 = 36 km/h, but 36 × 0.2777778 = 10.0000008 m/s. This is why Equals
  ''' compares rounded values.
  ''' </summary>
  Private Const KPHPerMPS As Double = 0.2777778
  Private Const KPSPerMPS As Double = 1000
#End Region

#Region " Class New() "
  Public Sub New()
  End Sub
  ''' <summary>
  ''' Assigns through the properties, so the change events fire, but nothing can be subscribed to a
  ''' Speed that is still being constructed.
  ''' </summary>
  Public Sub New(ByVal Value As Double, ByVal Units As SpeedUnits)
    Me.Value = Value
    Me.Units = Units
  End Sub
#End Region

#Region " Methods "
  <DispId(1)> _
  Public Function Equals(ByVal Value As Double, ByVal Units As SpeedUnits, _
                         Optional ByVal Precision As Integer = 4) As Boolean Implements _Speed.Equals
    ' Wraps the raw pair in a temporary Speed so the comparison logic lives in one overload.
    Return Equals(New Speed(Value, Units), Precision)
  End Function
  Public Function Equals(ByVal Speed As Speed, Optional ByVal Precision As Integer = 4) As Boolean
    ' Test is the value of this instance expressed in the other speed's units. It stays 0 if the
    ' other's Units matches none of the six cases.
    Dim Test As Double
    ' Same units need no conversion, which avoids factor rounding error.
    If Speed.Units = Units Then
      Test = Value
    Else
      Select Case Speed.Units
        Case SpeedUnits.FeetPerSecond : Test = ToFeetPerSecond.Value
        Case SpeedUnits.KilometersPerHour : Test = ToKilometersPerHour.Value
        Case SpeedUnits.KilometersPerSecond : Test = ToKilometersPerSecond.Value
        Case SpeedUnits.Knots : Test = ToKnots.Value
        Case SpeedUnits.MetersPerSecond : Test = ToMetersPerSecond.Value
        Case SpeedUnits.StatuteMilesPerHour : Test = ToStatuteMilesPerHour.Value
      End Select
    End If
    ' Both sides are rounded to Precision decimal places. Math.Round rounds midpoints to even and
    ' rejects Precision outside 0 to 15. For example, 36 km/h against 10 m/s gives Test =
    ' 10.0000008, which rounds to 10.0 at 4 places, so the result is True.
    Return (Math.Round(Test, Precision) = Math.Round(Speed.Value, Precision))
  End Function
  ''' <remarks>A new instance of Speed.  This method does not affect the original Speed.</remarks>
  <DispId(2)> _
  Public Function ToFeetPerSecond() As Speed Implements _Speed.ToFeetPerSecond
    ' Each To* method follows this pattern. A Units value outside the six listed cases matches no
    ' branch, and the function returns Nothing.
    Select Case Units
      Case SpeedUnits.StatuteMilesPerHour : Return New Speed(Value * StatuteMPHPerFPS, SpeedUnits.FeetPerSecond)
      Case SpeedUnits.KilometersPerHour : Return New Speed(Value * KPHPerFPS, SpeedUnits.FeetPerSecond)
      Case SpeedUnits.KilometersPerSecond : Return New Speed(Value * KPSPerFPS, SpeedUnits.FeetPerSecond)
      Case SpeedUnits.FeetPerSecond : Return New Speed(Value, SpeedUnits.FeetPerSecond)
      Case SpeedUnits.MetersPerSecond : Return New Speed(Value * MPSPerFPS, SpeedUnits.FeetPerSecond)
      Case SpeedUnits.Knots : Return New Speed(Value * KnotsPerFPS, SpeedUnits.FeetPerSecond)
    End Select
  End Function
  ''' <remarks>A new instance of Speed.  This method does not affect the original Speed.</remarks>
  <DispId(3)> _
  Public Function ToKilometersPerHour() As Speed Implements _Speed.ToKilometersPerHour
    ' For example, 10 m/s × 3.6 = 36 km/h.
    Select Case Units
      Case SpeedUnits.StatuteMilesPerHour : Return New Speed(Value * StatuteMPHPerKPH, SpeedUnits.KilometersPerHour)
      Case SpeedUnits.KilometersPerHour : Return New Speed(Value, SpeedUnits.KilometersPerHour)
      Case SpeedUnits.FeetPerSecond : Return New Speed(Value * FPSPerKPH, SpeedUnits.KilometersPerHour)
      Case SpeedUnits.MetersPerSecond : Return New Speed(Value * MPSPerKPH, SpeedUnits.KilometersPerHour)
      Case SpeedUnits.Knots : Return New Speed(Value * KnotsPerKPH, SpeedUnits.KilometersPerHour)
      Case SpeedUnits.KilometersPerSecond : Return New Speed(Value * KPSPerKPH, SpeedUnits.KilometersPerHour)
    End Select
  End Function
  ''' <remarks>A new instance of Speed.  This method does not affect the original Speed.</remarks>
  <DispId(4)> _
  Public Function ToKilometersPerSecond() As Speed Implements _Speed.ToKilometersPerSecond
    ' For example, 3600 km/h × 0.0002777778 = 1.00000008 km/s.
    Select Case Units
      Case SpeedUnits.StatuteMilesPerHour : Return New Speed(Value * StatuteMPHPerKPS, SpeedUnits.KilometersPerSecond)
      Case SpeedUnits.KilometersPerHour : Return New Speed(Value * KPHPerKPS, SpeedUnits.KilometersPerSecond)
      Case SpeedUnits.KilometersPerSecond : Return New Speed(Value, SpeedUnits.KilometersPerSecond)
      Case SpeedUnits.FeetPerSecond : Return New Speed(Value * FPSPerKPS, SpeedUnits.KilometersPerSecond)
      Case SpeedUnits.MetersPerSecond : Return New Speed(Value * MPSPerKPS, SpeedUnits.KilometersPerSecond)
      Case SpeedUnits.Knots : Return New Speed(Value * KnotsPerKPS, SpeedUnits.KilometersPerSecond)
    End Select
  End Function
  ''' <remarks>A new instance of Speed.  This method does not affect the original Speed.</remarks>
  <DispId(5)> _
  Public Function ToKnots() As Speed Implements _Speed.ToKnots
    ' For example, 10 mph × 0.869 = 8.69 knots.
    Select Case Units
      Case SpeedUnits.StatuteMilesPerHour : Return New Speed(Value * StatuteMPHPerKnot, SpeedUnits.Knots)
      Case SpeedUnits.KilometersPerHour : Return New Speed(Value * KPHPerKnot, SpeedUnits.Knots)
      Case SpeedUnits.KilometersPerSecond : Return New Speed(Value * KPSPerKnot, SpeedUnits.Knots)
      Case SpeedUnits.FeetPerSecond : Return New Speed(Value * FPSPerKnot, SpeedUnits.Knots)
      Case SpeedUnits.MetersPerSecond : Return New Speed(Value * MPSPerKnot, SpeedUnits.Knots)
      Case SpeedUnits.Knots : Return New Speed(Value, SpeedUnits.Knots)
    End Select
  End Function
  ''' <remarks>A new instance of Speed.  This method does not affect the original Speed.</remarks>
  <DispId(6)> _
  Public Function ToMetersPerSecond() As Speed Implements _Speed.ToMetersPerSecond
    ' For example, 1 km/s × 1000 = 1000 m/s.
    Select Case Units
      Case SpeedUnits.StatuteMilesPerHour : Return New Speed(Value * StatuteMPHPerMPS, SpeedUnits.MetersPerSecond)
      Case SpeedUnits.KilometersPerHour : Return New Speed(Value * KPHPerMPS, SpeedUnits.MetersPerSecond)
      Case SpeedUnits.KilometersPerSecond : Return New Speed(Value * KPSPerMPS, SpeedUnits.MetersPerSecond)
      Case SpeedUnits.FeetPerSecond : Return New Speed(Value * FPSPerMPS, SpeedUnits.MetersPerSecond)
      Case SpeedUnits.MetersPerSecond : Return New Speed(Value, SpeedUnits.MetersPerSecond)
      Case SpeedUnits.Knots : Return New Speed(Value * KnotsPerMPS, SpeedUnits.MetersPerSecond)
    End Select
  End Function
  ''' <remarks>A new instance of Speed.  This method does not affect the original Speed.</remarks>
  <DispId(7)> _
  Public Function ToStatuteMilesPerHour() As Speed Implements _Speed.ToStatuteMilesPerHour
    ' For example, 10 knots × 1.150779 = 11.50779 MPH.
    Select Case Units
      Case SpeedUnits.StatuteMilesPerHour : Return New Speed(Value, SpeedUnits.StatuteMilesPerHour)
      Case SpeedUnits.KilometersPerHour : Return New Speed(Value * KPHPerStatuteMPH, SpeedUnits.StatuteMilesPerHour)
      Case SpeedUnits.KilometersPerSecond : Return New Speed(Value * KPSPerStatuteMPH, SpeedUnits.StatuteMilesPerHour)
      Case SpeedUnits.FeetPerSecond : Return New Speed(Value * FPSPerStatuteMPH, SpeedUnits.StatuteMilesPerHour)
      Case SpeedUnits.MetersPerSecond : Return New Speed(Value * MPSPerStatuteMPH, SpeedUnits.StatuteMilesPerHour)
      Case SpeedUnits.Knots : Return New Speed(Value * KnotsPerStatuteMPH, SpeedUnits.StatuteMilesPerHour)
    End Select
  End Function
  <DispId(8)> _
  Public Overrides Function ToString() As String Implements _Speed.ToString
    ' Converts to the current units, which is an identity copy, then rounds to 6 decimals before
    ' adding the unit label. For example, 12.3456789 knots gives "12.345679 knots".
    Select Case Units
      Case SpeedUnits.FeetPerSecond : Return Math.Round(ToFeetPerSecond.Value, 6) & " ft/s"
      Case SpeedUnits.KilometersPerHour : Return Math.Round(ToKilometersPerHour.Value, 6) & " km/h"
      Case SpeedUnits.KilometersPerSecond : Return Math.Round(ToKilometersPerSecond.Value, 6) & " km/s"
      Case SpeedUnits.Knots : Return Math.Round(ToKnots.Value, 6) & " knots"
      Case SpeedUnits.MetersPerSecond : Return Math.Round(ToMetersPerSecond.Value, 6) & " m/s"
      Case SpeedUnits.StatuteMilesPerHour : Return Math.Round(ToStatuteMilesPerHour.Value, 6) & " MPH"
    End Select
  End Function
#End Region

#Region " Properties "
  ''' <summary>
  ''' Gets or sets the speed units.
  ''' </summary>
  ''' <remarks></remarks>
  <DispId(9)> _
  Public Property Units() As SpeedUnits Implements _Speed.Units
    Get
      Return lUnits
    End Get
    Set(ByVal Value As SpeedUnits)
      ' Only relabels. 10 knots set to KilometersPerHour reads as 10 km/h, not 18.52.
      If lUnits = Value Then Exit Property
      lUnits = Value
      RaiseEvent UnitsChanged(Me, New SpeedEventArgs(Me))
    End Set
  End Property
  ''' <summary>
  ''' Gets or sets the value of this speed instance.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  <DispId(10)> _
  Public Property Value() As Double Implements _Speed.Value
    Get
      Return dValue
    End Get
    Set(ByVal Value As Double)
      ' An exact Double comparison, so any tiny difference raises ValueChanged. Because NaN never
      ' equals itself, assigning NaN raises ValueChanged every time.
      If dValue = Value Then Exit Property
      dValue = Value
      RaiseEvent ValueChanged(Me, New SpeedEventArgs(Me))
    End Set
  End Property
#End Region
End Class
End Namespace
