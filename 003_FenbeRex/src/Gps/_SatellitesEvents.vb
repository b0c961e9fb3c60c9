' Repeats the six per-satellite callbacks and adds three count callbacks carrying
' SatelliteCountEventArgs, so one interface delivers both kinds of change. No member has a DispId
' attribute, so the runtime assigns dispatch ids. Reordering or inserting members can therefore
' change what a compiled client binds to.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("250A81B1-9C16-46f5-827F-D03130D30F0F"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _SatellitesEvents

   Sub PRCChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs)

   Sub AzimuthChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs)

   Sub ElevationChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs)

   Sub SignalToNoiseRatioChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs)

   Sub FixObtained(ByVal sender As Object, ByVal e As SatelliteEventArgs)

   Sub FixLost(ByVal sender As Object, ByVal e As SatelliteEventArgs)

   ''' <summary>
   ''' The three count callbacks share one args type and differ only by name, and by the CountType
   ''' inside the args.
   ''' </summary>
   Sub FixedCountChanged(ByVal sender As Object, ByVal e As SatelliteCountEventArgs)

   Sub ActiveCountChanged(ByVal sender As Object, ByVal e As SatelliteCountEventArgs)

   Sub TrackedCountChanged(ByVal sender As Object, ByVal e As SatelliteCountEventArgs)

End Interface
End Namespace
