' Late-bound COM view of a dilution-of-precision value. It has an integer Value, its Rating and
' Type, a comparison against an integer, and a text form.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("FAB5E6E9-FC1C-4311-A432-F46A03D52CF2"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _DilutionOfPrecision

   ''' <summary>
   ''' DispIds are tied to each member, not to the order of declaration. Clients bind to these
   ''' numbers, so renumbering breaks compiled callers.
   ''' </summary>
   <DispId(5)> ReadOnly Property Value() As Integer

   <DispId(2)> ReadOnly Property Rating() As DilutionOfPrecisionRating

   <DispId(4)> ReadOnly Property Type() As DilutionOfPrecisionType

   <DispId(1)> Function Equals(ByVal Value As Integer) As Boolean

   <DispId(3)> Function ToString() As String

End Interface
End Namespace
