' Exposes one ValueChanged notification as an IDispatch interface. Late-bound clients receive it
' through DispId 1, with no sender and no arguments.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("CC9DE8CE-7680-4c66-AC35-AA5D50A4C8BA"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _DegreeEvents

   <DispId(1)> Sub ValueChanged()

End Interface
End Namespace
