' Declares ValueChanged in (sender, e) form with DistanceEventArgs, called on IDispatch clients
' through DispId 1.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("8ED08607-10EF-4994-8ADF-327E9BCCD06D"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _DistanceEvents

   <DispId(1)> Sub ValueChanged(ByVal sender As Object, ByVal e As DistanceEventArgs)

End Interface
End Namespace
