' Dispatch interface for event arguments carrying a single Position, read through DispId 1.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("DBE9A918-1FB7-4a41-A89D-6C7AE0E91BCA"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _PositionEventArgs

   <DispId(1)> ReadOnly Property Position() As Position

End Interface
End Namespace
