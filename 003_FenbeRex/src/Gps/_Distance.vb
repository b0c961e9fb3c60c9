' Late-bound COM view of a distance. It has a read-write Value and Units pair, conversions that
' each return a Distance, and a comparison against a raw value in given units.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("C60C9D49-1BF4-40af-8B19-5D7FCAF4D90E"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _Distance

   ''' <summary>
   ''' Precision is 4 when a COM caller omits it. DispIds 1 through 9 are all taken, so a new member
   ''' would need 10.
   ''' </summary>
   <DispId(1)> Function Equals(ByVal Value As Double, ByVal Units As DistanceUnits, Optional ByVal Precision As Integer = 4) As Boolean

   <DispId(2)> Function ToFeet() As Distance

   <DispId(3)> Function ToInches() As Distance

   <DispId(4)> Function ToKilometers() As Distance

   <DispId(5)> Function ToMeters() As Distance

   <DispId(6)> Function ToStatuteMiles() As Distance

   <DispId(7)> Function ToString() As String

   <DispId(8)> Property Units() As DistanceUnits

   <DispId(9)> Property Value() As Double

End Interface
End Namespace
