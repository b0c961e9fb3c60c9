' Late-bound COM view of one satellite. It gives its PRC, Index, Azimuth, integer Elevation,
' SignalToNoiseRatio and IsFixObtained flag, plus comparison and a text form, under DispIds 1 to
' 8.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("302460D6-36BC-4c28-B007-315E10A958A9"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _Satellite

   ''' <summary>
   ''' Equality is checked against a bare integer PRC, not against another Satellite.
   ''' </summary>
   <DispId(3)> Function Equals(ByVal PRC As Integer) As Boolean

   <DispId(8)> Function ToString() As String

   <DispId(1)> ReadOnly Property Azimuth() As Azimuth

   <DispId(2)> ReadOnly Property Elevation() As Integer

   <DispId(4)> ReadOnly Property Index() As Integer

   <DispId(5)> ReadOnly Property IsFixObtained() As Boolean

   <DispId(6)> ReadOnly Property PRC() As Integer

   <DispId(7)> ReadOnly Property SignalToNoiseRatio() As SignalToNoiseRatio

End Interface
End Namespace
