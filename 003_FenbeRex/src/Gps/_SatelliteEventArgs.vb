' Dispatch interface for event arguments carrying a single Satellite, read through DispId 1.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("575F68C4-4963-4dbc-867C-A460753EEA18"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _SatelliteEventArgs

   <DispId(1)> ReadOnly Property Satellite() As Satellite

End Interface
End Namespace
