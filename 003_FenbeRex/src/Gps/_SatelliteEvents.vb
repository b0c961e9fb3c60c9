' Declares six per-satellite callbacks in (sender, e) form, each passing SatelliteEventArgs. They
' cover changes in PRC, azimuth, elevation and signal-to-noise ratio, and a fix being gained or
' lost.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("BC1348F1-6472-4b6e-AFD7-E91EAAAFA4DE"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _SatelliteEvents

   ''' <summary>
   ''' DispIds 1 to 6 fix the binding here. The collection-level interface repeats these names
   ''' without ids.
   ''' </summary>
   <DispId(1)> Sub PRCChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs)

   <DispId(2)> Sub AzimuthChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs)

   <DispId(3)> Sub ElevationChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs)

   <DispId(4)> Sub SignalToNoiseRatioChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs)

   <DispId(5)> Sub FixObtained(ByVal sender As Object, ByVal e As SatelliteEventArgs)

   <DispId(6)> Sub FixLost(ByVal sender As Object, ByVal e As SatelliteEventArgs)

End Interface
End Namespace
