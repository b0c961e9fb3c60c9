' Dispatch interface for event arguments carrying a single SignalToNoiseRatio, read through DispId
' 1.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("3E677B94-F0E0-49ae-AF96-ACCAEC07AD06"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _SignalToNoiseRatioEventArgs

   <DispId(1)> ReadOnly Property SignalToNoiseRatio() As SignalToNoiseRatio

End Interface
End Namespace
