' Declares one ValueChanged callback in (sender, e) form. It has no DispId attribute, so the
' runtime assigns its dispatch id.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("E6A6D083-DEC5-4436-953B-5A421EE392B0"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _SignalToNoiseRatioEvents

   Sub ValueChanged(ByVal sender As Object, ByVal e As SignalToNoiseRatioEventArgs)

End Interface
End Namespace
