' Declares three (sender, e) callbacks, bound by DispIds 1 to 3. One covers the whole position
' with PositionEventArgs, and latitude and longitude each have their own, carrying
' DegreeEventArgs.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("F9C02C35-835F-4d2c-B44D-1BA72A2E063F"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _PositionEvents

   <DispId(1)> Sub PositionChanged(ByVal sender As Object, ByVal e As PositionEventArgs)

   <DispId(2)> Sub LatitudeChanged(ByVal sender As Object, ByVal e As DegreeEventArgs)

   <DispId(3)> Sub LongitudeChanged(ByVal sender As Object, ByVal e As DegreeEventArgs)

End Interface
End Namespace
