' Dispatch interface for event arguments that expose one read-only FixMode value under DispId 1.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("492D8654-E56A-43a7-9662-849EC1B706B8"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _FixModeEventArgs

   <DispId(1)> ReadOnly Property FixMode() As FixMode

End Interface
End Namespace
