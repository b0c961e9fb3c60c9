' Late-bound COM view of a speed. It has a read-write Value and Units pair, six conversions that
' each return a Speed, and a comparison against a raw value in given units.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("37D5771D-B17E-44cc-AD6C-31BE7E40191D"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _Speed

   ''' <summary>
   ''' Precision is 4 when a COM caller omits it. DispIds 1 through 10 are all taken, so a new
   ''' member would need 11.
   ''' </summary>
   <DispId(1)> Function Equals(ByVal Value As Double, ByVal Units As SpeedUnits, Optional ByVal Precision As Integer = 4) As Boolean

   <DispId(2)> Function ToFeetPerSecond() As Speed

   <DispId(3)> Function ToKilometersPerHour() As Speed

   <DispId(4)> Function ToKilometersPerSecond() As Speed

   <DispId(5)> Function ToKnots() As Speed

   <DispId(6)> Function ToMetersPerSecond() As Speed

   <DispId(7)> Function ToStatuteMilesPerHour() As Speed

   <DispId(8)> Function ToString() As String

   <DispId(9)> Property Units() As SpeedUnits

   <DispId(10)> Property Value() As Double

End Interface
End Namespace
