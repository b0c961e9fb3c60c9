' Declares two (sender, e) callbacks carrying SpeedEventArgs, bound by DispIds 1 and 2.
' UnitsChanged covers a change of units and ValueChanged a change of value.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("D58FF2CA-C45B-4785-B6A3-5867C235EE71"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _SpeedEvents

   <DispId(1)> Sub UnitsChanged(ByVal sender As Object, ByVal e As SpeedEventArgs)

   <DispId(2)> Sub ValueChanged(ByVal sender As Object, ByVal e As SpeedEventArgs)

End Interface
End Namespace
