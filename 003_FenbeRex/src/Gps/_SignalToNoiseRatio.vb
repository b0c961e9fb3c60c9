' Late-bound COM view of a signal-to-noise ratio. It has an integer Value, its Rating, an integer
' comparison and a text form, under DispIds 1 to 4.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("8AE0274B-C2D9-4a3f-BC6F-781C48BBEEE2"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _SignalToNoiseRatio

   <DispId(1)> Function Equals(ByVal Value As Integer) As Boolean

   <DispId(3)> Function ToString() As String

   <DispId(2)> ReadOnly Property Rating() As SignalToNoiseRatioRating

   <DispId(4)> ReadOnly Property Value() As Integer

End Interface
End Namespace
