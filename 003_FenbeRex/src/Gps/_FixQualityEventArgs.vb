' Dispatch interface for event arguments that expose one read-only FixQuality value under DispId
' 1.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("390D4219-3358-4b43-A7FF-15D2F6B4B3A6"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _FixQualityEventArgs

   <DispId(1)> ReadOnly Property FixQuality() As FixQuality

End Interface
End Namespace
