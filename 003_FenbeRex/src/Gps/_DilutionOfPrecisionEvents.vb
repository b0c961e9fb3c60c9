' Declares DilutionOfPrecisionChanged in (sender, e) form, so an IDispatch client that implements
' it is called through DispId 1.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("52FBC13F-7E26-4b7d-A72E-CB19224DF707"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _DilutionOfPrecisionEvents

   <DispId(1)> Sub DilutionOfPrecisionChanged(ByVal sender As Object, ByVal e As DilutionOfPrecisionEventArgs)

End Interface
End Namespace
