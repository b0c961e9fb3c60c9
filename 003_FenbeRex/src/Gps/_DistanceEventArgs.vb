' Dispatch interface for event arguments carrying a single Distance, read through DispId 1.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("FC3F13A7-2391-4f61-BCBB-8A3D7842C77C"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _DistanceEventArgs

   <DispId(1)> ReadOnly Property Distance() As Distance

End Interface
End Namespace
