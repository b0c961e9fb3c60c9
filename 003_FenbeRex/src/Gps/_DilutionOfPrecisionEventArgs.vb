' Dispatch interface for event arguments that carry one DilutionOfPrecision object to late-bound
' handlers through DispId 1.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("B82B8646-B270-463b-9134-0F17AF8412CC"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _DilutionOfPrecisionEventArgs

   <DispId(1)> ReadOnly Property DilutionOfPrecision() As DilutionOfPrecision

End Interface
End Namespace
