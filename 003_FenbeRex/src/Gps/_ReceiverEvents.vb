' Declares the notifications a GPS receiver reports to a late-bound COM client, bound by DispIds 1
' through 27 with none skipped. Three carry no arguments: Acquiring, FixObtained and FixLost.
' Every other one uses the (sender, e) form with a typed args object. DilutionOfPrecisionEventArgs
' serves the horizontal, position and vertical callbacks. SatelliteEventArgs serves six
' per-satellite callbacks, and SatelliteCountEventArgs serves the three count callbacks.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("95DC9A2E-504A-4dea-BE39-3BBCF2ED0A02"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _ReceiverEvents

   ''' <summary>
   ''' Takes no arguments, so a handler learns only that the callback fired and must read the
   ''' receiver for anything else.
   ''' </summary>
   <DispId(1)> Sub Acquiring()

   <DispId(2)> Sub AltitudeChanged(ByVal sender As Object, ByVal e As DistanceEventArgs)

   <DispId(3)> Sub BearingChanged(ByVal sender As Object, ByVal e As AzimuthEventArgs)

   <DispId(4)> Sub ErrorOccurred(ByVal sender As Object, ByVal e As ErrorEventArgs)

   <DispId(5)> Sub FixObtained()

   <DispId(6)> Sub FixLost()

   <DispId(7)> Sub FixMethodChanged(ByVal sender As Object, ByVal e As FixMethodEventArgs)

   <DispId(8)> Sub FixModeChanged(ByVal sender As Object, ByVal e As FixModeEventArgs)

   <DispId(9)> Sub FixQualityChanged(ByVal sender As Object, ByVal e As FixQualityEventArgs)

   <DispId(10)> Sub HorizontalDilutionOfPrecisionChanged(ByVal sender As Object, ByVal e As DilutionOfPrecisionEventArgs)

   <DispId(11)> Sub MagneticVariationChanged(ByVal sender As Object, ByVal e As DegreeEventArgs)

   <DispId(12)> Sub PositionChanged(ByVal sender As Object, ByVal e As PositionEventArgs)

   <DispId(13)> Sub PositionDilutionOfPrecisionChanged(ByVal sender As Object, ByVal e As DilutionOfPrecisionEventArgs)

   <DispId(14)> Sub SpeedChanged(ByVal sender As Object, ByVal e As SpeedEventArgs)

   <DispId(15)> Sub SatellitePRCChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs)

   <DispId(16)> Sub SatelliteAzimuthChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs)

   <DispId(17)> Sub SatelliteElevationChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs)

   <DispId(18)> Sub SatelliteSignalToNoiseRatioChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs)

   <DispId(19)> Sub SatelliteFixObtained(ByVal sender As Object, ByVal e As SatelliteEventArgs)

   <DispId(20)> Sub SatelliteFixLost(ByVal sender As Object, ByVal e As SatelliteEventArgs)

   ''' <summary>
   ''' The fixed, active and tracked count callbacks share one args type. A handler wired to more
   ''' than one can tell them apart by its CountType.
   ''' </summary>
   <DispId(21)> Sub SatelliteFixedCountChanged(ByVal sender As Object, ByVal e As SatelliteCountEventArgs)

   <DispId(22)> Sub SatelliteActiveCountChanged(ByVal sender As Object, ByVal e As SatelliteCountEventArgs)

   <DispId(23)> Sub SatelliteTrackedCountChanged(ByVal sender As Object, ByVal e As SatelliteCountEventArgs)

   ''' <summary>
   ''' Both sentence callbacks share SentenceEventArgs, which carries the sentence text and its
   ''' SentenceType.
   ''' </summary>
   <DispId(24)> Sub SentenceReceived(ByVal sender As Object, ByVal e As SentenceEventArgs)

   <DispId(25)> Sub UnrecognizedSentenceReceived(ByVal sender As Object, ByVal e As SentenceEventArgs)

   <DispId(26)> Sub UTCDateTimeChanged(ByVal sender As Object, ByVal e As DateTimeEventArgs)

   <DispId(27)> Sub VerticalDilutionOfPrecisionChanged(ByVal sender As Object, ByVal e As DilutionOfPrecisionEventArgs)

End Interface
End Namespace
