' Late-bound COM view of a position. It holds read-write Latitude and Longitude as Degree objects,
' gives the distance and initial bearing to another Position, and offers comparison and a text
' form.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("460B5292-BA2B-4d12-99C1-C3A4B7A968AB"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _Position

   <DispId(1)> Function DistanceTo(ByVal Destination As Position) As Distance

   ''' <summary>
   ''' Unlike the Degree properties, this comparison takes latitude and longitude as strings.
   ''' Precision is 4 when omitted.
   ''' </summary>
   <DispId(2)> Function Equals(ByVal Latitude As String, ByVal Longitude As String, Optional ByVal Precision As Integer = 4) As Boolean

   <DispId(3)> Function InitialBearingTo(ByVal Destination As Position) As Azimuth

   <DispId(6)> Function ToString() As String

   <DispId(4)> Property Latitude() As Degree

   <DispId(5)> Property Longitude() As Degree

End Interface
End Namespace
