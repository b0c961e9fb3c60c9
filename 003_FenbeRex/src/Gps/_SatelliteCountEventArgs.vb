' Dispatch interface for count event arguments: an integer Count tagged with a SatelliteCountType.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("7A11C086-1DDC-453c-B088-FB08D21A2E51"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _SatelliteCountEventArgs

   <DispId(1)> ReadOnly Property Count() As Integer

   <DispId(2)> ReadOnly Property CountType() As SatelliteCountType

End Interface
End Namespace
