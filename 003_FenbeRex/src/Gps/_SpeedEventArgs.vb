' Dispatch interface for event arguments carrying a single Speed, read through DispId 1.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("EF8FE572-1024-4ec2-8819-BDF59CAB61B3"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _SpeedEventArgs

   <DispId(1)> ReadOnly Property Speed() As Speed

End Interface
End Namespace
