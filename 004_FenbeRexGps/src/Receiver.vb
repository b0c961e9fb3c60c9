Option Explicit On
Option Strict On
Imports System.Globalization
Imports System.Threading

''' <summary>
''' Provides data from and controls a global positioning system receiver.
''' </summary>
''' <remarks>To create a new GPS receiver instance, use the Receiver.New method.</remarks>
Public NotInheritable Class Receiver
  Implements IDisposable

  Private Const EssentialFixError As String = "Error while parsing essential fix information."
  Private Const SatellitePositionError As String = "Error while parsing satellite position information."
  Private Const SatelliteFixError As String = "Error while parsing satellite fix information."
  Private Const RecommendedMinimumInfoError As String = "Error while parsing recommended minimum position information."

  Private Const NoDeviceError As String = "No device was found on COM port.  Check connections and batteries and try again."
  Private Const CannotBlockError As String = "Cannot begin blocking because the GPS device is unavailable or not responding."
  Private Const ThreadFailedError As String = "Cannot wait for information because the waiting thread would not start."
  Private Const NoLicenseError As String = "Please click on the ""Try"" button on the nag screen to continue, or click on ""Buy Now"" to view pricing.  Purchasing GPS.NET will get rid of all of the nag screens!"

  Private ParseThread As Thread
  Private WaitForDataThread As Thread
  Private WaitForFixThread As Thread
  Private WaitForPositionThread As Thread
  Private WaitForWaypointsThread As Thread
  Private WaitForRoutesThread As Thread
  Private WaitForTrackLogThread As Thread

  Private bCancelWaitingForData As Boolean
  Private bCancelWaitingForFix As Boolean
  Private bCancelWaitingForPosition As Boolean
  Private bCancelWaitingForWaypoints As Boolean

  Private bIsWaitingForData As Boolean
  Private bIsWaitingForFix As Boolean
  Private bIsWaitingForPosition As Boolean
  Private bIsWaitingForWaypoints As Boolean

  Private bIsParsing As Boolean
  Private UnprocessedBuffer() As Byte
  ''' <summary>
  ''' Held while UnprocessedBuffer is resized, so the parse thread's trim and the device thread's
  ''' append cannot interleave.
  ''' </summary>
  Private ReadOnly UnprocessedBufferLock As New Object
  Private pBufferPosition As Integer

  Private bEnabled As Boolean
  Private pDateTime As Date
  ''' <summary>
  ''' Position, UtmPosition, Altitude, bearing, speed, magnetic variation, the three dilutions of
  ''' precision, WGS 1984 altitude and vertical speed are Shared. Every Receiver instance reads
  ''' and writes the same objects, while fix state, errors and waypoints belong to each instance.
  ''' </summary>
  Private Shared oPosition As New Position(0, 0)
  Private Shared oUtmPosition As New UtmPosition("0", 0, 0)
  Private Shared oAltitude As New Distance(0, DistanceUnit.Meters)
  Private bIsFixObtained As Boolean
  Private bIsPositionObtained As Boolean
  ''' <summary>
  ''' This is Shared, so once one instance accepts the trial screen or a key, no instance shows
  ''' the dialog again for the life of the process.
  ''' </summary>
  Private Shared bIsValid As Boolean = False
  Private Shared pAzimuth As New Azimuth(CardinalDirection.North)
  Private lFixMethod As FixMethod
  Private lFixMode As FixMode
  Private lFixQuality As FixQuality
  Private lFixLikelihood As FixLikelihood
  Private Shared oSpeed As New Speed(0, SpeedUnit.Knots)
  Private Shared oMagneticVariation As New Longitude(0)
  Private pDifferentialGps As DifferentialGps
  Private Shared pMeanDilutionOfPrecision As New DilutionOfPrecision(DilutionOfPrecisionType.Mean, 50)
  Private Shared oHorizontalDilutionOfPrecision As New DilutionOfPrecision(DilutionOfPrecisionType.Horizontal, 50)
  Private Shared oVerticalDilutionOfPrecision As New DilutionOfPrecision(DilutionOfPrecisionType.Vertical, 50)
  Private pHorizontalPositionError As PositionError
  Private pVerticalPositionError As PositionError
  Private pMeanPositionError As PositionError
  Private Shared oAltitudeAboveWgs1984 As New Distance(0, DistanceUnit.Meters)
  Private pWaypoints As WaypointCollection
  Private Shared pVerticalSpeed As New Speed(0, SpeedUnit.MetersPerSecond)
  Private pCrossTrackError As CrossTrackError
  Private pOriginWaypoint As Waypoint
  Private pDestinationWaypoint As Waypoint
  Private pInterpreters As ArrayList
  Private pLastDataReceivedDate As DateTime

  Private ConnectionMonitorTimerState As TimerState
  Private ConnectionMonitorTimer As System.Threading.Timer

  ''' <summary>
  ''' Occurs when the connection to the device is being established.
  ''' </summary>
  Public Event Connecting As DeviceSettingsEventHandler

  ''' <summary>
  ''' Occurs when the connection to the device is established.
  ''' </summary>
  Public Event Connected As EventHandler

  ''' <summary>
  ''' Occurs when the connection to the device is terminated.
  ''' </summary>
  Public Event Disconnected As EventHandler

  ''' <summary>
  ''' Occurs when the device connection times out because data is not received within the specified period of time.
  ''' </summary>
  Public Event Timeout As EventHandler

  ''' <summary>
  ''' Occurs just before GPS communications end, immediately after the call to the Stop method.
  ''' </summary>
  Public Event Disconnecting As DeviceSettingsEventHandler

  ''' <summary>
  ''' Occurs when detection of the connected GPS device begins.
  ''' </summary>
  ''' <remarks>This event is raised immediately after activating the Detect method, before device detection begins.</remarks>
  Public Event DeviceDetectionStarted As EventHandler

  ''' <summary>
  ''' Occurs during the autodetection process when the connected GPS device is identified.
  ''' </summary>
  Public Event DeviceDetected As DeviceSettingsEventHandler

  ''' <summary>
  ''' Occurs when detection of the connected GPS device ends.
  ''' </summary>
  Public Event DeviceDetectionCompleted As EventHandler

  ''' <summary>
  ''' Occurs when UTM position data is received from the GPS.
  ''' </summary>
  Public Event UtmPositionReceived As UtmPositionEventHandler

  ''' <summary>
  ''' Occurs when the current speed reading changes.
  ''' </summary>
  Public Event SpeedChanged As SpeedEventHandler

  ''' <summary>
  ''' Occurs when a position provided by the global positioning system is received.
  ''' </summary>
  Public Event PositionReceived As PositionEventHandler

  ''' <summary>
  ''' Occurs when the current latitude and longitude change.
  ''' </summary>
  Public Event PositionChanged As PositionEventHandler

  ''' <summary>
  ''' Occurs when the satellite error reading (Radial Error) changes.
  ''' </summary>
  Public Event PositionErrorChanged As PositionErrorEventHandler

  ''' <summary>
  ''' Occurs when an error is encountered while interpreting GPS data due to unknown values or unexpected data.
  ''' </summary>
  Public Event ParsingErrorOccurred As ParsingErrorEventHandler

  ''' <summary>
  ''' Occurs when the waypoint specifying the origin of the current route changes.
  ''' </summary>
  Public Event OriginWaypointChanged As WaypointEventHandler

  ''' <summary>
  ''' Occurs when the waypoint specifying the destination of the current route changes.
  ''' </summary>
  Public Event DestinationWaypointChanged As WaypointEventHandler

  ''' <summary>
  ''' Occurs when the MeanDilutionOfPrecision property changes.
  ''' </summary>
  Public Event MeanDilutionOfPrecisionChanged As DilutionOfPrecisionEventHandler

  ''' <summary>
  ''' Occurs when the MagneticVariation property value changes.
  ''' </summary>
  Public Event MagneticVariationChanged As LongitudeEventHandler

  ''' <summary>
  ''' Occurs when an horizontal error (latitude and longitude error) in measurement is calculated.
  ''' </summary>
  Public Event HorizontalErrorChanged As PositionErrorEventHandler

  ''' <summary>
  ''' Occurs when a vertical error (altitude error) in measurement is calculated.
  ''' </summary>
  Public Event VerticalErrorChanged As PositionErrorEventHandler

  ''' <summary>
  ''' Occurs when a new vertical dilution of precision value has been received.
  ''' </summary>
  ''' <remarks>Lower values represent better accuracy.</remarks>
  Public Event VerticalDilutionOfPrecisionChanged As DilutionOfPrecisionEventHandler

  ''' <summary>
  ''' Occurs when a new UTC date and time has been received.
  ''' </summary>
  Public Event UtcDateTimeChanged As DateTimeEventHandler

  ''' <summary>
  ''' Occurs when an unrecognized sentence is encountered.
  ''' </summary>
  Public Event UnrecognizedSentenceReceived As SentenceEventHandler

  ''' <summary>
  ''' Occurs when the altitude reading of the GPS receiver changes.
  ''' </summary>
  Public Event AltitudeChanged As DistanceEventHandler

  ''' <summary>
  ''' Occurs when the current direction of travel changes.
  ''' </summary>
  Public Event BearingChanged As AzimuthEventHandler

  ''' <summary>
  ''' Occurs when the mode of GPS (or satellite) tracking and reporting in use changes.
  ''' </summary>
  Public Event FixModeChanged As FixModeEventHandler

  ''' <summary>
  ''' Occurs when the method (type of fix) that the GPS hardware is using to compute the position of the device changes.
  ''' </summary>
  Public Event FixMethodChanged As FixMethodEventHandler

  ''' <summary>
  ''' Occurs when the quality of the position reported by the hardware changes.
  ''' </summary>
  Public Event FixQualityChanged As FixQualityEventHandler

  ''' <summary>
  ''' Occurs when a change in the number of satellites currently being tracked for active fixes is reported.
  ''' </summary>
  Public Event SatelliteFixedCountChanged As SatelliteCountEventHandler

  ''' <summary>
  ''' Occurs when a change in the number of satellites being tracked is reported.
  ''' </summary>
  Public Event SatelliteTrackedCountChanged As SatelliteCountEventHandler

  ''' <summary>
  ''' Occurs when the sending or receiving of data from GPS completes.
  ''' </summary>
  Public Event PoweredOff As EventHandler

  ''' <summary>
  ''' Occurs when a GPS sentence has been received.
  ''' </summary>
  Public Event SentenceReceived As SentenceEventHandler

  ''' <summary>
  ''' Occurs when a change in the Horizontal Dilution of Precision (HDOP) occurs.
  ''' </summary>
  ''' <remarks>Lower values represent more accuracy.</remarks>
  Public Event HorizontalDilutionOfPrecisionChanged As DilutionOfPrecisionEventHandler

  ''' <summary>
  ''' Occurs when the UTM position data provided by the GPS changes.
  ''' </summary>
  Public Event UtmPositionChanged As UtmPositionEventHandler

  ''' <summary>
  ''' Occurs when the global positioning system has a signal to noise ratio change for a particular satellite.
  ''' </summary>
  Public Event SatelliteSignalToNoiseRatioChanged As SatelliteEventHandler

  ''' <summary>
  ''' Occurs when Global Positioning System software has estimated you to be within a certain range from a particular waypoint.
  ''' </summary>
  Public Event DestinationWaypointArrivalAlarm As WaypointEventHandler

  ''' <summary>
  ''' Occurs when the distance from the ideal bearing created by courses between waypoints changes.
  ''' </summary>
  Public Event CrossTrackErrorChanged As CrossTrackErrorEventHandler

  ''' <summary>
  ''' Occurs when a satellite PRN value reading changes.
  ''' </summary>
  Public Event SatellitePseudoRandomCodeChanged As SatelliteEventHandler

  ''' <summary>
  ''' Occurs when a position is successfully fixed.
  ''' </summary>
  Public Event FixObtained As EventHandler

  ''' <summary>
  ''' Occurs when the product name is available.
  ''' </summary>
  Public Event ProductNameChanged As EventHandler

  ''' <summary>
  ''' Occurs when the manufacturer of the device is identified.
  ''' </summary>
  Public Event ManufacturerChanged As DeviceEventHandler

  ''' <summary>
  ''' Occurs when the protocol used by the device changes.
  ''' </summary>
  Public Event ProtocolChanged As DeviceEventHandler

  ''' <summary>
  ''' Occurs when the altitude above the WGS 1984 Geodetic Ellipsoid (height) reading of the GPS receiver changes.
  ''' </summary>
  Public Event AltitudeAboveWgs1984Changed As DistanceEventHandler

  ''' <summary>
  ''' Occurs when a particular satellite is lost while tracking a current fix.
  ''' </summary>
  Public Event SatelliteFixLost As SatelliteEventHandler

  ''' <summary>
  ''' Occurs when an error is encountered while trying to communicate with the global positioning system.
  ''' </summary>
  Public Event ErrorOccurred As ErrorEventHandler

  ''' <summary>
  ''' Occurs when GPS begins acquiring a fix.
  ''' </summary>
  Public Event Acquiring As EventHandler

  ''' <summary>
  ''' Occurs when a satellite begins being tracked for fix information.
  ''' </summary>
  Public Event SatelliteFixObtained As SatelliteEventHandler

  ''' <summary>
  ''' Occurs when the identify the type of GPS in use.
  ''' </summary>
  Public Event DeviceIdentified As DeviceEventHandler

  ''' <summary>
  ''' Occurs when the speed at which data is sent and received changes.
  ''' </summary>
  Public Event BaudRateChanged As EventHandler

  ''' <summary>
  ''' Occurs when a battery information changes.
  ''' </summary>
  Public Event BatteryLifeChanged As TimeSpanEventHandler

  ''' <summary>
  ''' Occurs when the satellites used in a fix change.
  ''' </summary>
  Public Event SatelliteActiveCountChanged As SatelliteCountEventHandler

  ''' <summary>
  ''' Occurs when the last fix could not be tracked.
  ''' </summary>
  Public Event FixLost As EventHandler

  ''' <summary>
  ''' Occurs when the likelihood of obtaining a fix changes.
  ''' </summary>
  Public Event FixLikelihoodChanged As FixLikelihoodEventHandler

  ''' <summary>
  ''' Occurs when the satellite azimuth value changes.
  ''' </summary>
  Public Event SatelliteAzimuthChanged As SatelliteEventHandler

  ''' <summary>
  ''' Occurs when progress is made while downloading data from the device.
  ''' </summary>
  Public Event DownloadProgress As ProgressEventHandler

  ''' <summary>
  ''' Occurs when the global positioning system has elevation satellite adjustment value  change for a particular satellite.
  ''' </summary>
  Public Event SatelliteElevationChanged As SatelliteEventHandler

  ''' <summary>
  ''' Occurs when the download of waypoints from the device begins.
  ''' </summary>
  Public Event WaypointDownloadBegins As EventHandler

  ''' <summary>
  ''' Occurs when the download of waypoints from the device ends.
  ''' </summary>
  Public Event WaypointDownloadEnds As EventHandler

  ''' <summary>
  ''' Occurs when a waypoint has been downloaded from the device.
  ''' </summary>
  Public Event WaypointDownloaded As WaypointEventHandler

  ''' <summary>
  ''' Occurs when a waypoint has been uploaded to the device.
  ''' </summary>
  Public Event WaypointUploaded As WaypointEventHandler

  ''' <summary>
  ''' Occurs when the upload of waypoints to the device begins.
  ''' </summary>
  Public Event WaypointUploadBegins As EventHandler

  ''' <summary>
  ''' Occurs when the upload of waypoints to the device ends.
  ''' </summary>
  Public Event WaypointUploadEnds As EventHandler

  Private WithEvents pDevice As Device

  Friend WithEvents GarminBinaryInterpreter As GarminBinaryInterpreter
  Friend WithEvents GarminTextInterpreter As GarminTextInterpreter
  Friend WithEvents NmeaInterpreter As NmeaInterpreter

  Private WithEvents oSatellites As SatelliteCollection

  ''' <summary>
  ''' Runs on ParseThread until bIsParsing is cleared. Parse returns how many leading bytes the
  ''' interpreters consumed, and only those bytes are removed. Any bytes left belong to an
  ''' incomplete sentence or packet and are kept for the next pass.
  ''' </summary>
  Private Sub MonitorRawData()
    Do While bIsParsing
      Try
        pBufferPosition = Parse()
        SyncLock UnprocessedBufferLock
          If Not UnprocessedBuffer Is Nothing Then
            ' A consumed count at or past the end drops the whole buffer, which also covers an
            ' interpreter that reports more bytes than were present.
            If pBufferPosition >= UnprocessedBuffer.Length Then
              UnprocessedBuffer = Nothing
              pBufferPosition = 0
            ElseIf pBufferPosition > 0 Then
              ' The copy must come before the resize because ReDim Preserve keeps the front of the
              ' array. For example, with 500 bytes buffered and 320 consumed, bytes 320 to 499
              ' move to 0 to 179, and the array is then cut to 180 bytes (upper bound 500 - 320 -
              ' 1 = 179).
              Array.Copy(UnprocessedBuffer, pBufferPosition, UnprocessedBuffer, 0, UnprocessedBuffer.Length - pBufferPosition)
              ReDim Preserve UnprocessedBuffer(UnprocessedBuffer.Length - pBufferPosition - 1)
              pBufferPosition = 0
            End If
          End If
        End SyncLock
      Catch ex As ParsingException
        ' Exceptions are turned into events so a bad chunk of data does not end the parsing
        ' thread. The loop carries on with the next pass.
        RaiseEvent ParsingErrorOccurred(Me, New ParsingErrorEventArgs(ex))
      Catch ex As GpsException
        RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(ex))
      Catch ex As Exception
        RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("Unhandled exception while monitoring for new GPS data to process.", ex)))
      End Try
      ' Parsing is polled every 300 ms. In between, OnDataReceived keeps appending to
      ' UnprocessedBuffer.
      Thread.Sleep(300)
    Loop
  End Sub

  ''' <summary>
  ''' The placeholders stop the two swaps from colliding. In a culture with "," for decimals and
  ''' "." for groups, "1,234.5" becomes "1.234,5". Replacing "." with "," and then "," with "."
  ''' directly would make both separators the same character. The input is expected to use "." for
  ''' decimals and "," for groups.
  ''' </summary>
  Friend Shared Function ToLocalCulture(ByVal value As String) As String
    Try
      value = value.Replace(".", "#DECIMAL#")
      value = value.Replace(",", "#GROUP#")
      value = value.Replace("#DECIMAL#", CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
      value = value.Replace("#GROUP#", CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator)
      Return value
    Catch ex As Exception
      Throw New GpsException("Error converting decimal value to local culture.", ex)
    End Try
  End Function

  ''' <summary>
  ''' Returns the word unchanged if it parses as a float in the current culture, and "0"
  ''' otherwise. Empty, Nothing and unparsable words all become "0". NumberStyles.Float does not
  ''' allow group separators, so a grouped value also becomes "0".
  ''' </summary>
  Friend Shared Function ToZero(ByVal word As String) As String
    Try
      Double.Parse(word, NumberStyles.Float, CultureInfo.CurrentCulture)
      Return word
    Catch ex As Exception
      Return "0"
    End Try
  End Function

  ''' <summary>
  ''' The setters below share a pattern. They return early when the value is equal to the stored
  ''' one, so repeats raise no event. Otherwise they copy the fields into the stored instance
  ''' instead of keeping the argument.
  ''' </summary>
  Friend Sub SetSpeed(ByVal Value As Speed)
    With oSpeed
      If .Equals(Value) Then Exit Sub
      .Value = Value.Value
      .Units = Value.Units
    End With
    Try
      ' An exception from the application's handler is reported through ErrorOccurred. It does
      ' not reach the interpreter that is parsing.
      RaiseEvent SpeedChanged(Me, New SpeedEventArgs(oSpeed))
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub
  Friend Sub SetPoweredOff()
    Try
      RaiseEvent PoweredOff(Me, EventArgs.Empty)
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub
  Friend Sub SetProgress(ByVal minimum As Integer, ByVal value As Integer, ByVal maximum As Integer)
    RaiseEvent DownloadProgress(Me, New ProgressEventArgs(minimum, value, maximum))
  End Sub
  Friend Sub SetCrossTrackError(ByVal Value As CrossTrackError)
    With pCrossTrackError
      If .Equals(Value) Then Exit Sub
      .Value = Value.Value
      .Units = Value.Units
      .SetRecommendedSteeringDirection(Value.RecommendedSteeringDirection)
    End With
    Try
      RaiseEvent CrossTrackErrorChanged(Me, New CrossTrackErrorEventArgs(pCrossTrackError))
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub
  Friend Sub SetBearing(ByVal Value As Azimuth)
    With pAzimuth
      If .Equals(Value) Then Exit Sub
      .DecimalDegrees = Value.DecimalDegrees
    End With
    Try
      RaiseEvent BearingChanged(Me, New AzimuthEventArgs(pAzimuth))
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub
  ''' <summary>
  ''' Unlike the speed, bearing and altitude setters, this setter and the dilution,
  ''' position-error, magnetic-variation and fix setters below rethrow handler exceptions to the
  ''' caller.
  ''' </summary>
  Friend Sub SetUtcDateTime(ByVal Value As Date)
    If pDateTime = Value Then Exit Sub
    pDateTime = Value
    Try
      RaiseEvent UtcDateTimeChanged(Me, New DateTimeEventArgs(pDateTime))
    Catch ex As Exception
      Throw ex
    End Try
  End Sub
  ''' <summary>
  ''' An out-of-range value is ignored and the stored value is kept. The change event is still
  ''' raised in that case, carrying the old value. The Exit Sub inside the Try means equal values
  ''' raise nothing.
  ''' </summary>
  Friend Sub SetMeanDilutionOfPrecision(ByVal value As DilutionOfPrecision)
    Try
      With pMeanDilutionOfPrecision
        If .Equals(value) Then Exit Sub
        .SetValue(value.Value)
      End With
    Catch ex As ArgumentOutOfRangeException

    End Try
    Try
      RaiseEvent MeanDilutionOfPrecisionChanged(Me, New DilutionOfPrecisionEventArgs(pMeanDilutionOfPrecision))
    Catch ex As Exception
      Throw ex
    End Try
  End Sub
  ''' <summary>
  ''' Copies the distance and unit into the stored mean error, so the PositionError property keeps
  ''' returning the same object.
  ''' </summary>
  Friend Sub SetPositionError(ByVal Value As PositionError)
    With pMeanPositionError
      If .Equals(Value) Then Exit Sub
      .SetValue(Value.Value.Value, Value.Value.Units)
    End With
    Try
      RaiseEvent PositionErrorChanged(Me, New PositionErrorEventArgs(pMeanPositionError))
    Catch ex As Exception
      Throw ex
    End Try
  End Sub
  ''' <summary>
  ''' Same rules as SetMeanDilutionOfPrecision. Out-of-range values are ignored, but the event
  ''' still fires.
  ''' </summary>
  Friend Sub SetHorizontalDilutionOfPrecision(ByVal value As DilutionOfPrecision)
    Try
      With oHorizontalDilutionOfPrecision
        If .Equals(value) Then Exit Sub
        .SetValue(value.Value)
      End With
    Catch ex As ArgumentOutOfRangeException

    End Try
    Try
      RaiseEvent HorizontalDilutionOfPrecisionChanged(Me, New DilutionOfPrecisionEventArgs(oHorizontalDilutionOfPrecision))
    Catch ex As Exception
      Throw ex
    End Try
  End Sub
  Friend Sub SetHorizontalPositionError(ByVal Value As PositionError)
    With pHorizontalPositionError
      If .Equals(Value) Then Exit Sub
      .SetValue(Value.Value.Value, Value.Value.Units)
    End With
    Try
      RaiseEvent HorizontalErrorChanged(Me, New PositionErrorEventArgs(pHorizontalPositionError))
    Catch ex As Exception
      Throw ex
    End Try
  End Sub
  ''' <summary>
  ''' Same rules as SetMeanDilutionOfPrecision.
  ''' </summary>
  Friend Sub SetVerticalDilutionOfPrecision(ByVal value As DilutionOfPrecision)
    Try
      With oVerticalDilutionOfPrecision
        If .Equals(value) Then Exit Sub
        .SetValue(value.Value)
      End With
    Catch ex As ArgumentOutOfRangeException

    End Try
    Try
      RaiseEvent VerticalDilutionOfPrecisionChanged(Me, New DilutionOfPrecisionEventArgs(oVerticalDilutionOfPrecision))
    Catch ex As Exception
      Throw ex
    End Try
  End Sub
  Friend Sub SetVerticalPositionError(ByVal Value As PositionError)
    With pVerticalPositionError
      If .Equals(Value) Then Exit Sub
      .SetValue(Value.Value.Value, Value.Value.Units)
    End With
    Try
      RaiseEvent VerticalErrorChanged(Me, New PositionErrorEventArgs(pVerticalPositionError))
    Catch ex As Exception
      Throw ex
    End Try
  End Sub
  ''' <summary>
  ''' The equality test is made against the argument before any copying, so the hemisphere and
  ''' degrees are only taken together.
  ''' </summary>
  Friend Sub SetMagneticVariation(ByVal Value As Longitude)
    If oMagneticVariation.Equals(Value) Then Exit Sub
    With Value
      oMagneticVariation.DecimalDegrees = .DecimalDegrees
      oMagneticVariation.Hemisphere = .Hemisphere
    End With
    Try
      RaiseEvent MagneticVariationChanged(Me, New LongitudeEventArgs(oMagneticVariation))
    Catch ex As Exception
      Throw ex
    End Try
  End Sub
  Friend Sub SetIsWaitingForWaypoints(ByVal value As Boolean)
    bIsWaitingForWaypoints = value
  End Sub
  ''' <summary>
  ''' Any report of a fix, the first one included, clears the wait flag. A lost fix sets it
  ''' again, so a later WaitForFix waits for the fix to come back.
  ''' </summary>
  Friend Sub SetIsFixed(ByVal Value As Boolean)
    If Value Then bIsWaitingForFix = False
    ' FixObtained and FixLost are raised only when the state actually flips. Exceptions from
    ' their handlers go back to the interpreter that reported the change.
    If bIsFixObtained = Value Then Exit Sub
    bIsFixObtained = Value
    If Not Value Then bIsWaitingForFix = True
    Try
      If bIsFixObtained Then
        RaiseEvent FixObtained(Me, EventArgs.Empty)
      Else
        RaiseEvent FixLost(Me, EventArgs.Empty)
      End If
    Catch ex As Exception
      Throw ex
    End Try
  End Sub
  ''' <summary>
  ''' Copies each field of value into the stored destination waypoint instead of keeping the
  ''' reference. The change event is raised only when the copy completes.
  ''' </summary>
  Friend Sub SetDestinationWaypoint(ByVal value As Waypoint)
    With pDestinationWaypoint
      If .Equals(value) Then Exit Sub
      Try
        .Address = value.Address
        .Altitude.Value = value.Altitude.Value
        .Altitude.Units = value.Altitude.Units
        .City = value.City
        .Color = value.Color
        .Country = value.Country
        .Depth.Value = value.Depth.Value
        .Depth.Units = value.Depth.Units
        .DisplayMode = value.DisplayMode
        .SetEllipsoid(value.Ellipsoid)
        .Facility = value.Facility
        .IntersectingRoad = value.IntersectingRoad
        .Latitude.DecimalDegrees = value.Latitude.DecimalDegrees
        .Latitude.Hemisphere = value.Latitude.Hemisphere
        .Link = value.Link
        .Longitude.DecimalDegrees = value.Longitude.DecimalDegrees
        .Longitude.Hemisphere = value.Longitude.Hemisphere
        .Name = value.Name
        .State = value.State
        .Symbol = value.Symbol
        .Description = value.Description
        Try
          RaiseEvent DestinationWaypointChanged(Me, New WaypointEventArgs(pDestinationWaypoint))
        Catch ex As Exception
          RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
        End Try
      Catch ex As Exception
        ' An exception with exactly this message is ignored, and the stored waypoint may be left
        ' partly copied. Any other exception is rethrown.
        Select Case ex.Message
          Case "Index was outside the bounds of the Array."

          Case Else
            Throw ex
        End Select
      End Try
    End With
  End Sub
  ''' <summary>
  ''' Copies each field into the stored origin waypoint, the same way as SetDestinationWaypoint.
  ''' </summary>
  Friend Sub SetOriginWaypoint(ByVal value As Waypoint)
    With pOriginWaypoint
      If .Equals(value) Then Exit Sub
      Try
        .Address = value.Address
        .Altitude.Value = value.Altitude.Value
        .Altitude.Units = value.Altitude.Units
        .City = value.City
        .Color = value.Color
        .Country = value.Country
        .Depth.Value = value.Depth.Value
        .Depth.Units = value.Depth.Units
        .DisplayMode = value.DisplayMode
        .SetEllipsoid(value.Ellipsoid)
        .Facility = value.Facility
        .IntersectingRoad = value.IntersectingRoad
        .Latitude.DecimalDegrees = value.Latitude.DecimalDegrees
        .Latitude.Hemisphere = value.Latitude.Hemisphere
        .Link = value.Link
        .Longitude.DecimalDegrees = value.Longitude.DecimalDegrees
        .Longitude.Hemisphere = value.Longitude.Hemisphere
        .Name = value.Name
        .State = value.State
        .Symbol = value.Symbol
        .Description = value.Description
        Try
          RaiseEvent OriginWaypointChanged(Me, New WaypointEventArgs(pOriginWaypoint))
        Catch ex As Exception
          RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
        End Try
      Catch ex As Exception
        Select Case ex.Message
          Case "Index was outside the bounds of the Array."

          Case Else
            Throw ex
        End Select
      End Try
    End With
  End Sub
  Friend Sub SetUtmPosition(ByVal value As UtmPosition)
    ' As with SetPosition, both northing and easting must be non-zero to end a pending
    ' WaitForPosition. UtmPositionReceived is raised before the equality check, so it fires for
    ' repeats as well.
    If bIsWaitingForPosition And value.Northing.Value <> 0 And value.Easting.Value <> 0 Then
      bIsPositionObtained = True
      bIsWaitingForPosition = False
    End If
    With oUtmPosition
      RaiseEvent UtmPositionReceived(Me, New UtmPositionEventArgs(value))
      If .Equals(value) Then Exit Sub
      Try
        .Zone = value.Zone
        .Northing.Value = value.Northing.Value
        .Northing.Units = value.Northing.Units
        .Easting.Value = value.Easting.Value
        .Easting.Units = value.Easting.Units
        Try
          RaiseEvent UtmPositionChanged(Me, New UtmPositionEventArgs(oUtmPosition))
        Catch ex As Exception
          RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
        End Try
      Catch ex As Exception
        Select Case ex.Message
          Case "Index was outside the bounds of the Array."

          Case Else
            Throw ex
        End Select
      End Try
    End With
  End Sub
  ''' <summary>
  ''' PositionReceived is raised for every position, even a repeat. PositionChanged is raised only
  ''' when the value differs from the stored one.
  ''' </summary>
  Friend Sub SetPosition(ByVal value As Position)
    ' A position counts as obtained, and ends a pending WaitForPosition, only when both latitude
    ' and longitude are non-zero. A reading of exactly 0 on either axis leaves the wait running.
    If value.Latitude.DecimalDegrees <> 0 And value.Longitude.DecimalDegrees <> 0 Then
      bIsPositionObtained = True
      bIsWaitingForPosition = False
    End If
    With oPosition
      RaiseEvent PositionReceived(Me, New PositionEventArgs(value))
      If .Equals(value) Then Exit Sub
      Try
        .Latitude.DecimalDegrees = value.Latitude.DecimalDegrees
        .Latitude.Hemisphere = value.Latitude.Hemisphere
        .Longitude.DecimalDegrees = value.Longitude.DecimalDegrees
        .Longitude.Hemisphere = value.Longitude.Hemisphere
        Try
          RaiseEvent PositionChanged(Me, New PositionEventArgs(oPosition))
        Catch ex As Exception
          RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
        End Try
      Catch ex As Exception
        ' An exception with exactly this message is ignored, and the stored position may be left
        ' partly updated. Any other exception is rethrown to the interpreter.
        Select Case ex.Message
          Case "Index was outside the bounds of the Array."

          Case Else
            Throw ex
        End Select
      End Try
    End With
  End Sub
  Friend Sub SetAltitude(ByVal Value As Distance)
    With oAltitude
      If .Equals(Value) Then Exit Sub
      .Value = Value.Value
      .Units = Value.Units
    End With
    Try
      RaiseEvent AltitudeChanged(Me, New DistanceEventArgs(oAltitude))
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub
  Friend Sub SetAltitudeAboveWgs1984(ByVal Value As Distance)
    With oAltitudeAboveWgs1984
      If .Equals(Value) Then Exit Sub
      .Value = Value.Value
      .Units = Value.Units
    End With
    Try
      RaiseEvent AltitudeAboveWgs1984Changed(Me, New DistanceEventArgs(oAltitudeAboveWgs1984))
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub
  Friend Sub SetFixMode(ByVal Value As FixMode)
    If lFixMode = Value Then Exit Sub
    lFixMode = Value
    Try
      RaiseEvent FixModeChanged(Me, New FixModeEventArgs(lFixMode))
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub
  Friend Sub SetFixMethod(ByVal Value As FixMethod)
    If lFixMethod = Value Then Exit Sub
    lFixMethod = Value
    Try
      RaiseEvent FixMethodChanged(Me, New FixMethodEventArgs(lFixMethod))
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub
  Friend Sub SetFixQuality(ByVal Value As FixQuality)
    If lFixQuality = Value Then Exit Sub
    lFixQuality = Value
    Try
      RaiseEvent FixQualityChanged(Me, New FixQualityEventArgs(lFixQuality))
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub
  Friend Sub SetFixLikelihood(ByVal Value As FixLikelihood)
    If lFixLikelihood = Value Then Exit Sub
    lFixLikelihood = Value
    Try
      RaiseEvent FixLikelihoodChanged(Me, New FixLikelihoodEventArgs(lFixLikelihood))
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub

  ''' <summary>
  ''' Runs on each device data event. It appends the chunk to UnprocessedBuffer and stamps the
  ''' time that MonitorConnection uses to detect a lost connection.
  ''' </summary>
  Private Sub OnDataReceived(ByVal sender As Object, ByVal e As ArrayEventArgs) Handles pDevice.DataReceived
    pLastDataReceivedDate = DateTime.Now
    Dim Offset As Integer
    SyncLock UnprocessedBufferLock
      If UnprocessedBuffer Is Nothing Then
        Offset = 0
        ReDim UnprocessedBuffer(e.Array.Length - 1)
      Else
        Offset = UnprocessedBuffer.Length
        ' For example, 100 buffered bytes plus a 40-byte chunk give upper bound 139, which is 140
        ' bytes, and the chunk is copied in at offset 100. An empty chunk yields a zero-length
        ' array, which Parse treats as nothing to do.
        ReDim Preserve UnprocessedBuffer(UnprocessedBuffer.Length + e.Array.Length - 1)
      End If
      e.Array.CopyTo(UnprocessedBuffer, Offset)
    End SyncLock
  End Sub

  Public ReadOnly Property Device() As Device
    Get
      Return pDevice
    End Get
  End Property

  ''' <summary>
  ''' Assigns new objects to the Shared fields rather than changing the existing ones. References
  ''' taken earlier from Position, Speed and the other Shared properties keep the old values. Fix
  ''' likelihood and the origin and destination waypoints are left as they are.
  ''' </summary>
  Public Sub Reset()
    pCrossTrackError = New CrossTrackError(0, DistanceUnit.NauticalMiles)
    oPosition = New Position(0, 0)
    oAltitude = New Distance(0, DistanceUnit.Meters)
    pDateTime = DateTime.Now
    pAzimuth = New Azimuth(CardinalDirection.North)
    oSpeed = New Speed(0, SpeedUnit.Knots)
    oMagneticVariation = New Longitude(0)
    bIsFixObtained = False
    bIsPositionObtained = False
    pMeanDilutionOfPrecision = New DilutionOfPrecision(DilutionOfPrecisionType.Mean, 50)
    oHorizontalDilutionOfPrecision = New DilutionOfPrecision(DilutionOfPrecisionType.Horizontal, 50)
    oVerticalDilutionOfPrecision = New DilutionOfPrecision(DilutionOfPrecisionType.Vertical, 50)
    lFixMethod = FixMethod.NoFix
    lFixMode = FixMode.Manual
    lFixQuality = FixQuality.NoFix
    oAltitudeAboveWgs1984 = New Distance(0, DistanceUnit.Meters)
    pDifferentialGps = New DifferentialGps
    pVerticalSpeed = New Speed(0, SpeedUnit.MetersPerSecond)
    pHorizontalPositionError = New PositionError(PositionErrorType.Horizontal, New Distance(50, DistanceUnit.Meters))
    pVerticalPositionError = New PositionError(PositionErrorType.Vertical, New Distance(50, DistanceUnit.Meters))
    pMeanPositionError = New PositionError(PositionErrorType.Mean, New Distance(50, DistanceUnit.Meters))
    pWaypoints = New WaypointCollection(Me)
    ' The list is left empty. Parsing reaches the interpreters through their own fields, not
    ' through this list.
    pInterpreters = New ArrayList
  End Sub

  ''' <summary>
  ''' Gets data received from a global positioning system.
  ''' </summary>
  Public ReadOnly Property DifferentialGps() As DifferentialGps
    Get
      Return pDifferentialGps
    End Get
  End Property

  ''' <summary>
  ''' Processes data from a GPS unit and raises the appropriate events.
  ''' </summary>
  ''' <param name="data">The ASCII data to be parsed.</param>
  ''' <returns>True on success, False on failure.</returns>
  Public Function Parse(ByVal data As String) As Boolean
    Try
      IsLicenseValid()
      Return Parse(System.Text.Encoding.ASCII.GetBytes(data))
    Catch ex As GpsException
      Throw ex
    Catch ex As ParsingException
      Throw ex
    Catch ex As UnauthorizedAccessException
      Throw ex
    Catch ex As Exception
      Throw ex
    End Try

  End Function
  ''' <summary>
  ''' Cancel throws, so callers such as Start and Parse stop before doing any work. OK records
  ''' acceptance for all instances. Any other dialog result returns False without recording
  ''' anything, so the dialog comes back on the next call.
  ''' </summary>
  Friend Shared Function IsLicenseValid() As Boolean
    If bIsValid Then Return True
    Dim tfTrialForm As New TrialForm
    Select Case tfTrialForm.ShowDialog()
      Case DialogResult.Cancel
        bIsValid = False
        Throw New GpsException("GPS communications cannot be started because the Trial Screen was cancelled.")
      Case DialogResult.OK
        bIsValid = True
        Return True
      Case Else
        Debugger.Break()
        tfTrialForm.Hide()
        Application.DoEvents()
        Exit Function
    End Select
  End Function

  ''' <summary>
  ''' Processes data from a GPS unit and raises the appropriate events.
  ''' </summary>
  ''' <param name="data">The binary data to be parsed.</param>
  Public Function Parse(ByVal data As Byte()) As Boolean
    Try
      IsLicenseValid()
    Catch ex As GpsException
      Throw ex
    Catch ex As ParsingException
      Throw ex
    Catch ex As UnauthorizedAccessException
      Throw ex
    Catch ex As Exception
      Throw ex
    End Try
    ' The license check runs before the argument check, so a Nothing argument can still bring up
    ' the trial screen.
    If data Is Nothing Then Throw New ArgumentNullException("data")
    Dim al As New ArrayList
    al.Add(GarminTextInterpreter.GetRecognizedPosition(data))
    al.Add(NmeaInterpreter.GetRecognizedPosition(data))
    al.Add(GarminBinaryInterpreter.GetRecognizedPosition(data))
    If al.Count <= 0 Then Throw New ParsingException("The specified data could not be recognized by GPS.NET.  Currently, NMEA-0183, Garmin® binary and Garmin® text protocols are supported.")
    ' Markers are ordered by ProtocolMarker's own comparison. An Index of -1 means that
    ' interpreter did not recognise the data, and it is skipped.
    al.Sort()
    Dim MaxProcessedBytesPosition As Integer = 0
    Dim ProcessedBytesPosition As Integer = 0
    For Each pm As ProtocolMarker In al
      If pm.Index > -1 Then
        Try
          ' Each recognising interpreter parses the whole array. The result is the largest count
          ' consumed by any of them. For example, if one interpreter consumes 80 of 100 bytes
          ' and another consumes 0, the result is 80 and the method returns False.
          ProcessedBytesPosition = pm.Interpreter.Parse(data, True)
        Catch ex As ParsingException
          Throw ex
        Catch ex As GpsException
          Throw ex
        Catch ex As Exception
          Throw ex
        End Try
        If ProcessedBytesPosition > MaxProcessedBytesPosition Then MaxProcessedBytesPosition = ProcessedBytesPosition
      End If
    Next
    If MaxProcessedBytesPosition >= data.Length Then
      Return True
    Else
      Return False
    End If
  End Function
  ''' <summary>
  ''' Returns the furthest position any interpreter reached in UnprocessedBuffer, or 0 when there
  ''' is nothing buffered. Every interpreter whose marker Index is not -1 parses the whole buffer
  ''' from the start.
  ''' </summary>
  Private Function Parse() As Integer
    If UnprocessedBuffer Is Nothing Then Return 0
    If UnprocessedBuffer.Length = 0 Then Return 0
    Dim al As New ArrayList
    al.Add(GarminBinaryInterpreter.GetRecognizedPosition(UnprocessedBuffer))
    al.Add(GarminTextInterpreter.GetRecognizedPosition(UnprocessedBuffer))
    al.Add(NmeaInterpreter.GetRecognizedPosition(UnprocessedBuffer))

    If al.Count <= 0 Then Return 0

    ' Once buffered data reaches the interpreters, the device timeout is turned off. Start turns
    ' it back on.
    Device.IsTimeoutEnabled = False
    al.Sort()
    ' Both counters start at pBufferPosition, so an interpreter that consumes nothing does not
    ' move the result backwards.
    Dim MaxProcessedBytesPosition As Integer = pBufferPosition
    Dim ProcessedBytesPosition As Integer = pBufferPosition

    For Each pm As ProtocolMarker In al
      If pm.Index > -1 Then
        Try
          ProcessedBytesPosition = pm.Interpreter.Parse(UnprocessedBuffer, False)
        Catch ex As ParsingException
          Throw ex
        Catch ex As GpsException
          Throw ex
        Catch ex As Exception
          Throw New GpsException("An unhandled error occurred while parsing raw data.  See InnerException for details.", ex)
        End Try
        If ProcessedBytesPosition > MaxProcessedBytesPosition Then
          MaxProcessedBytesPosition = ProcessedBytesPosition
          ' Any forward progress counts as data having arrived, which ends WaitForData.
          bIsWaitingForData = False
        End If
      End If
    Next

    ' ProcessedBytesPosition holds the result of the last recognising interpreter to run, or
    ' pBufferPosition if none recognised the data. When that shows no progress and more than
    ' 1024 bytes have built up, the device is told to switch baud rate.
    If Not UnprocessedBuffer Is Nothing AndAlso (ProcessedBytesPosition = pBufferPosition And UnprocessedBuffer.Length > 1024) Then
      Device.SwitchBaudRate()
    Else
      Return MaxProcessedBytesPosition
    End If
    ' After a baud rate switch this returns 0, so MonitorRawData removes nothing from the
    ' buffer.
    Return 0
  End Function

  ''' <summary>
  ''' Gets a value that determines the speed at which data is sent.
  ''' </summary>
  ''' <remarks>Receiver.BaudRate is obsolete.  Use Receiver.Device.Settings.BaudRate instead.</remarks>
  <Obsolete("Use Receiver.Device.Settings.BaudRate instead of Receiver.BaudRate.")> _
  Public Property BaudRate() As BaudRate
    Get
      Return Device.Settings.BaudRate
    End Get
    Set(ByVal value As BaudRate)
      Device.Settings.BaudRate = value
    End Set
  End Property

  ''' <summary>
  ''' Timer callback that runs every 3 s after Start. It does nothing until the first data has
  ''' arrived, because pLastDataReceivedDate is still DateTime(0) until then.
  ''' </summary>
  Private Sub MonitorConnection(ByVal state As Object)
    If pLastDataReceivedDate = New DateTime(0) Then Exit Sub
    If Enabled Then
      If Device.Enabled Then
        Dim s As TimeSpan = DateTime.Now.Subtract(pLastDataReceivedDate)
        ' If more than 3 s pass without data, the device is stopped. For example, data last seen
        ' at t and a tick at t + 4 s gives 4 > 3, so the device disconnects. On the following
        ' tick the device is no longer enabled, so the Else branch tries to reconnect.
        ' Reconnects are therefore retried every 3 s while Enabled stays True.
        If s.TotalSeconds > 3 Then
          RaiseEvent Disconnecting(Me, New DeviceSettingsEventArgs(Device.Settings))
          RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("The connection to the device has been lost.  Re-connection will be attempted in a few seconds.")))
          Device.Stop()
          RaiseEvent Disconnected(Me, EventArgs.Empty)
        End If
      Else
        Try
          RaiseEvent Connecting(Me, New DeviceSettingsEventArgs(Device.Settings))
          Device.Start()
          RaiseEvent Connected(Me, EventArgs.Empty)
        Catch ex As GpsException
          ' Only this exact message is reported. Any other GpsException from Device.Start is
          ' swallowed and retried on the next tick.
          If ex.Message = "The serial port could not be opened." Then
            RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("An attempt to automatically re-establish GPS communications has failed.", ex)))
            RaiseEvent Disconnected(Me, EventArgs.Empty)
          End If
        Catch ex As Exception
          RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("An unhandled exception has occurred while attempting to automatically re-establish GPS communications.", ex)))
        End Try
      End If
    End If
  End Sub

  ''' <summary>
  ''' Gets the distance and angle of deviation from the current course.
  ''' </summary>
  Public ReadOnly Property CrossTrackError() As CrossTrackError
    Get
      Return pCrossTrackError
    End Get
  End Property

  ''' <summary>
  ''' Gets a value that specifies the physical port (ComPort.COM1, ComPort.COM2, etc) to which the GPS receiver is attached.
  ''' </summary>
  ''' <remarks>Receiver.ComPort is obsolete.  Use Receiver.Device.Settings.ComPort instead.</remarks>
  <Obsolete("Use Receiver.Device.Settings.ComPort instead of Receiver.ComPort.")> _
  Public Property ComPort() As ComPort
    Get
      Return Device.Settings.ComPort
    End Get
    Set(ByVal value As ComPort)
      Device.Settings.ComPort = value
    End Set
  End Property

  ''' <summary>
  ''' Gets the number of bits in the code used to store one byte of data sent from the GPS receiver.
  ''' </summary>
  ''' <remarks>Receiver.DataBits is obsolete.  Use Receiver.Device.Settings.DataBits instead.</remarks>
  <Obsolete("Use Receiver.Device.Settings.DataBits instead of Receiver.DataBits.")> _
  Public Property DataBits() As DataBit
    Get
      Return Device.Settings.DataBits
    End Get
    Set(ByVal value As DataBit)
      Device.Settings.DataBits = value
    End Set
  End Property

  ''' <summary>
  ''' Gets a value that specifies the number of bits after each transmission which are interpreted as the end of data for the current byte.
  ''' </summary>
  ''' <remarks>Receiver.StopBits is obsolete.  Use Receiver.Device.Settings.StopBits instead.</remarks>
  <Obsolete("Use Receiver.Device.Settings.StopBits instead of Receiver.StopBits.")> _
  Public Property StopBits() As StopBit
    Get
      Return Device.Settings.StopBits
    End Get
    Set(ByVal value As StopBit)
      Device.Settings.StopBits = value
    End Set
  End Property

  ''' <summary>
  ''' Gets a value that specifies the parity bit that occurs after each transmission of data.
  ''' </summary>
  ''' <remarks>Receiver.Parity is obsolete.  Use Receiver.Device.Settings.Parity instead.</remarks>
  <Obsolete("Use Receiver.Device.Settings.Parity instead of Receiver.Parity.")> _
  Public Property Parity() As Parity
    Get
      Return Device.Settings.Parity
    End Get
    Set(ByVal value As Parity)
      Device.Settings.Parity = value
    End Set
  End Property

  ''' <summary>
  ''' Gets the current altitude (height above sea level).
  ''' </summary>
  Public Shared ReadOnly Property Altitude() As Distance
    Get
      Return oAltitude
    End Get
  End Property

  ''' <summary>
  ''' Gets the current altitude (height above the WGS 1984 Geodetic Ellipsoid) of the GPS receiver.
  ''' </summary>
  Public Shared ReadOnly Property AltitudeAboveWgs1984() As Distance
    Get
      Return oAltitudeAboveWgs1984
    End Get
  End Property

  ''' <summary>
  ''' Gets the current direction of travel.
  ''' </summary>
  Public Shared ReadOnly Property Bearing() As Azimuth
    Get
      Return pAzimuth
    End Get
  End Property

  ''' <summary>
  ''' Each format check can only clear the flag, so a single failed check rejects the key. An
  ''' exception, such as from a key that is Nothing or shorter than 30 characters, also rejects
  ''' it. An accepted key sets the Shared flag, so the trial screen is skipped in every instance.
  ''' </summary>
  Public Sub SetLicenseKey(ByVal value As String)
    Try
      bIsValid = True
      If value.Length <> 30 Then bIsValid = False
      If value.ToUpper(CultureInfo.InvariantCulture).Substring(0, 6) <> "GPSSDK" Then bIsValid = False
      If value.Substring(6, 1) <> "-" Then bIsValid = False
      If value.Substring(12, 1) <> "-" Then bIsValid = False
      If value.Substring(18, 1) <> "-" Then bIsValid = False
      If value.Substring(24, 1) <> "-" Then bIsValid = False
      If value.ToUpper(CultureInfo.InvariantCulture).Substring(17, 1) <> "Z" Then bIsValid = False

      For i As Integer = 0 To 29
        If Not (i = 6 Or i = 12 Or i = 18 Or i = 24) Then
          If Not Char.IsLetterOrDigit(CChar(value.Substring(i, 1))) Then bIsValid = False
        End If
      Next
      ' A rejected key blocks the calling thread for 4 s.
      If Not bIsValid Then Thread.Sleep(4000)
    Catch ex As Exception
      bIsValid = False
    End Try
  End Sub

  ''' <summary>
  ''' Gets the current direction of travel relative to the magnetic pole.
  ''' </summary>
  Public Shared ReadOnly Property MagneticBearing() As Azimuth
    Get
      ' East variation is subtracted and west is added (true 084.4 with 3.1 W is magnetic
      ' 087.5), then the result is brought into the range 0 to 360. For example, a bearing of
      ' 10 with 15 E gives -5, which becomes 355. A bearing of 350 with 20 W gives 370, which
      ' becomes 10.
      Dim BearingTemp As Double = pAzimuth.DecimalDegrees
      Select Case oMagneticVariation.Hemisphere
        Case LongitudeHemisphere.East
          BearingTemp -= oMagneticVariation.DecimalDegrees
        Case LongitudeHemisphere.West
          BearingTemp += Math.Abs(oMagneticVariation.DecimalDegrees)
      End Select
      If BearingTemp < 0 Then BearingTemp = 360 - (Math.Abs(BearingTemp) Mod 360)
      ' This has to follow the negative case. A sum of exactly -360 first becomes 360 - 0 = 360,
      ' and this line turns that into 0.
      If BearingTemp >= 360 Then BearingTemp = BearingTemp Mod 360
      Return New Azimuth(BearingTemp)
    End Get
  End Property

  ''' <summary>
  ''' Sets the flag and yields. The waiting loop notices it within its 250 ms poll.
  ''' </summary>
  Private Sub CancelWaitForWaypoints()
    bCancelWaitingForWaypoints = True
    Thread.Sleep(0)
  End Sub

  ''' <summary>
  ''' Terminates the WaitForFix method prematurely.
  ''' </summary>
  Public Sub CancelWaitForFix()
    ' The WaitForFix loop notices the flag within 250 ms, and its return value still reflects
    ' IsFixObtained.
    bCancelWaitingForFix = True
    Thread.Sleep(0)
  End Sub

  ''' <summary>
  ''' Terminates the WaitForData method prematurely.
  ''' </summary>
  Public Sub CancelWaitForData()
    ' The 10 ms sleep yields only. The worker notices the flag on its next 250 ms poll.
    bCancelWaitingForData = True
    Thread.Sleep(10)
  End Sub

  ''' <summary>
  ''' Terminates the WaitForPosition method prematurely.
  ''' </summary>
  Public Sub CancelWaitForPosition()
    bCancelWaitingForPosition = True
    Thread.Sleep(10)
  End Sub

  ''' <summary>
  ''' Gets or sets a value that indicates whether communications with the global positioning system are active.
  ''' </summary>
  Public Property Enabled() As Boolean
    Get
      Return bEnabled
    End Get
    Set(ByVal value As Boolean)
      If bEnabled = value Then Exit Property
      If value Then
        ' Setting True calls Start and setting False calls Stop. Assigning the current value has
        ' no effect.
        Try
          Start()
        Catch ex As GpsException
          Throw ex
        Catch ex As Exception
          Throw ex
        End Try
      Else
        [Stop]()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Gets the method (type of fix) that the GPS hardware is using to compute the position of the device.
  ''' </summary>
  Public ReadOnly Property FixMethod() As FixMethod
    Get
      Return lFixMethod
    End Get
  End Property

  ''' <summary>
  ''' Gets the mode of GPS (or satellite) tracking and reporting in use.
  ''' </summary>
  Public ReadOnly Property FixMode() As FixMode
    Get
      Return lFixMode
    End Get
  End Property

  ''' <summary>
  ''' Gets the quality of the position as reported by the hardware.
  ''' </summary>
  Public ReadOnly Property FixQuality() As FixQuality
    Get
      Return lFixQuality
    End Get
  End Property

  ''' <summary>
  ''' Gets the likelihood of a position being valid according to the global positioning system.
  ''' </summary>
  Public ReadOnly Property FixLikelihood() As FixLikelihood
    Get
      Return lFixLikelihood
    End Get
  End Property

  ''' <summary>
  ''' The absolute accuracy of the latitude, longitude, speed, bearing, and altitude.
  ''' </summary>
  Public ReadOnly Property HorizontalPositionError() As PositionError
    Get
      Return pHorizontalPositionError
    End Get
  End Property

  ''' <summary>
  ''' Gets the horizontal dilution of precision, where lower values represent better accuracy.
  ''' </summary>
  Public Shared ReadOnly Property HorizontalDilutionOfPrecision() As DilutionOfPrecision
    Get
      Return oHorizontalDilutionOfPrecision
    End Get
  End Property

  ''' <summary>
  ''' Gets a value that indicates whether a fix has been obtained.
  ''' </summary>
  Public ReadOnly Property IsFixObtained() As Boolean
    Get
      Return bIsFixObtained
    End Get
  End Property

  ''' <summary>
  ''' Gets a value that indicates whether a position has been obtained.
  ''' </summary>
  Public ReadOnly Property IsPositionObtained() As Boolean
    Get
      Return bIsPositionObtained
    End Get
  End Property

  ''' <summary>
  ''' Gets a value that indicates whether the WaitForData method has been called and is still running.
  ''' </summary>
  Public ReadOnly Property IsWaitingForData() As Boolean
    Get
      Return bIsWaitingForData
    End Get
  End Property

  ''' <summary>
  ''' Gets a value that indicates whether the WaitForFix method has been called and is still running.
  ''' </summary>
  Public ReadOnly Property IsWaitingForFix() As Boolean
    Get
      Return bIsWaitingForFix
    End Get
  End Property

  ''' <summary>
  ''' Gets a value that indicates whether the WaitForPosition method has been called and is still running.
  ''' </summary>
  Public ReadOnly Property IsWaitingForPosition() As Boolean
    Get
      Return bIsWaitingForPosition
    End Get
  End Property

  ''' <summary>
  ''' Gets a value that indicates whether the WaitForWaypoints method has been called and is still running.
  ''' </summary>
  Public ReadOnly Property IsWaitingForWaypoints() As Boolean
    Get
      Return bIsWaitingForWaypoints
    End Get
  End Property

  ''' <summary>
  ''' Gets the magnetic variation declination when available.
  ''' </summary>
  Public ReadOnly Property MagneticVariation() As Longitude
    Get
      Return oMagneticVariation
    End Get
  End Property

  ''' <summary>
  ''' Gets the origin from which the next bearing is based.
  ''' </summary>
  ''' <remarks>When a DestinationWaypoint has been assigned on a Garmin device, the device enters Routing mode, and the OriginWaypoint is the last waypoint which the device was routed through as specified by the user.</remarks>
  Public ReadOnly Property OriginWaypoint() As Waypoint
    Get
      Return pOriginWaypoint
    End Get
  End Property

  ''' <summary>
  ''' Gets the endpoint to which the current bearing is directed.
  ''' </summary>
  Public ReadOnly Property DestinationWaypoint() As Waypoint
    Get
      Return pDestinationWaypoint
    End Get
  End Property

  ''' <summary>
  ''' Gets the current latitude and longitude.
  ''' </summary>
  Public Shared ReadOnly Property Position() As Position
    Get
      Return oPosition
    End Get
  End Property

  ''' <summary>
  ''' Gets the current Universal Transverse Mercator (UTM) coordinates.
  ''' </summary>
  Public Shared ReadOnly Property UtmPosition() As UtmPosition
    Get
      Return oUtmPosition
    End Get
  End Property

  ''' <summary>
  ''' Gets the overall reliability for the latitude and longitude (but not altitude) based on satellite positioning.
  ''' </summary>
  Public Shared ReadOnly Property MeanDilutionOfPrecision() As DilutionOfPrecision
    Get
      Return pMeanDilutionOfPrecision
    End Get
  End Property

  ''' <summary>
  ''' Gets the mean error in measurement.
  ''' </summary>
  Public ReadOnly Property PositionError() As PositionError
    Get
      Return pMeanPositionError
    End Get
  End Property

  ''' <summary>
  ''' Gets a collection of Satellite which represent the satellites which a GPS can receive a signal, their locations and availability.
  ''' </summary>
  Public ReadOnly Property Satellites() As SatelliteCollection
    Get
      Return oSatellites
    End Get
  End Property

  ''' <summary>
  ''' Gets the current speed of GPS travel.
  ''' </summary>
  Public Shared ReadOnly Property Speed() As Speed
    Get
      Return oSpeed
    End Get
  End Property

  ''' <summary>
  ''' Initiates communications with a global positioning system.
  ''' </summary>
  Public Sub Start()
    ' Calling Start while already enabled has no effect. The license check runs first, so a
    ' cancelled trial screen throws before the port is opened.
    If bEnabled Then Exit Sub
    Try
      IsLicenseValid()
    Catch ex As GpsException
      Throw ex
    Catch ex As UnauthorizedAccessException
      Throw ex
    Catch ex As Exception
      Throw ex
    End Try

    Try
      Device.Start()
      ' Stored readings are cleared only when the port is chosen automatically. A fixed port
      ' keeps the values from the previous session.
      If Device.Settings.ComPort = ComPort.Automatic Then Reset()
      bIsParsing = True
      ParseThread = New Thread(AddressOf MonitorRawData)
      ParseThread.Start()
      ConnectionMonitorTimerState = New TimerState()
      ' This replaces the idle timer created in New with one that ticks every 3000 ms, starting
      ' 3000 ms from now.
      ConnectionMonitorTimer = New System.Threading.Timer(AddressOf MonitorConnection, ConnectionMonitorTimerState, 3000, 3000)
      bCancelWaitingForPosition = False
      bCancelWaitingForFix = False
      bCancelWaitingForData = False
      bCancelWaitingForWaypoints = False
      ' All waits start out pending, and all cancel flags are cleared. A cancel left over from
      ' the last Stop therefore cannot end a new wait at once.
      bIsWaitingForPosition = True
      bIsWaitingForFix = True
      bIsWaitingForData = True
      bIsWaitingForWaypoints = True
      Me.Device.IsTimeoutEnabled = True
      bEnabled = True
      ' Failures while starting the interpreters are ignored, and communications count as
      ' started anyway.
      Try
        GarminBinaryInterpreter.Start()
        GarminTextInterpreter.Start()
        NmeaInterpreter.Start()
      Catch ex As Exception

      End Try
      RaiseEvent Acquiring(Me, EventArgs.Empty)
    Catch ex As GpsException
      Throw ex
    Catch ex As Exception
      ' Failures that are not a GpsException are mapped by a substring of their message.
      ' Anything unmatched becomes a general start error that carries the original as
      ' InnerException.
      If ex.Message.IndexOf("Unable to open") > -1 Then
        Throw New GpsException(NoDeviceError, ex)
      End If
      If ex.Message.IndexOf("A valid license") > -1 Then
        Throw New GpsException(NoLicenseError, ex)
      End If
      Throw New GpsException("Unable to start GPS communications.", ex)
    End Try
  End Sub

  ''' <summary>
  ''' Terminates communications with a global positioning system.
  ''' </summary>
  Public Sub [Stop]()
    ' Stop does nothing when not enabled. Disconnecting is raised before any teardown, and
    ' Disconnected only after every flag is cleared.
    If Not Enabled Then Exit Sub
    RaiseEvent Disconnecting(Me, New DeviceSettingsEventArgs(Device.Settings))
    Me.Device.IsTimeoutEnabled = False
    ' The monitor timer is disposed before the device is stopped. bEnabled is still True here,
    ' so a tick arriving mid-stop would see the device disabled and restart it.
    ConnectionMonitorTimer.Dispose()
    ConnectionMonitorTimer = Nothing
    ConnectionMonitorTimerState = Nothing
    Device.Stop()
    ' Clearing this ends the MonitorRawData loop after its current sleep. The thread is
    ' released, not joined.
    bIsParsing = False
    If Not ParseThread Is Nothing Then ParseThread = Nothing
    CancelWaitForData()
    CancelWaitForWaypoints()
    CancelWaitForFix()
    CancelWaitForPosition()
    GarminBinaryInterpreter.Stop()
    GarminTextInterpreter.Stop()
    NmeaInterpreter.Stop()
    Device.Reset()
    bIsParsing = False
    bIsWaitingForData = False
    bIsWaitingForFix = False
    bIsWaitingForPosition = False
    bIsWaitingForWaypoints = False
    bEnabled = False
    RaiseEvent Disconnected(Me, EventArgs.Empty)
  End Sub

  ''' <summary>
  ''' Provides a summary of Receiver information (A string that identifies the current object when writing out the object.)
  ''' </summary>
  ''' <returns>A string which summarizes currently-available information about the object.</returns>
  Public Overrides Function ToString() As String
    ' Position, Speed, Bearing, Altitude and the dilutions of precision come from the Shared
    ' values, so they reflect the latest reading from any instance.
    Return "COM Port: " & Device.Settings.ComPort.ToString & _
      vbNewLine & "Date/Time (UTC): " & UtcDateTime.ToString & _
      vbNewLine & "Enabled: " & Enabled & _
      vbNewLine & "Location: " & Position.ToString & _
      vbNewLine & "Speed: " & Speed.ToString & _
      vbNewLine & "Bearing: " & Bearing.ToString & _
      vbNewLine & "Altitude: " & Altitude.ToMeters.ToString & _
      vbNewLine & "Fix Mode: " & Me.FixMode.ToString & _
      vbNewLine & "Fix Method: " & Me.FixMethod.ToString & _
      vbNewLine & "Mean Dilution of Precision: " & MeanDilutionOfPrecision.ToString & _
      vbNewLine & "Horizontal Dilution of Precision: " & HorizontalDilutionOfPrecision.ToString & _
      vbNewLine & "Vertical Dilution of Precision: " & VerticalDilutionOfPrecision.ToString & _
      vbNewLine & "Satellites: " & vbNewLine & Satellites.ToString
  End Function

  ''' <summary>
  ''' Gets the current date and time from the GPS.
  ''' </summary>
  ''' <remarks>The local date and time may be constructed using the Receiver.UtcDateTime and Receiver.Position properties.</remarks>
  Public ReadOnly Property UtcDateTime() As Date
    Get
      Return pDateTime
    End Get
  End Property

  ''' <summary>
  ''' Gets information in three-dimensional space (latitude, longitude and altitude) which defines vertical accuracy, where lower values represent better accuracy.
  ''' </summary>
  Public Shared ReadOnly Property VerticalDilutionOfPrecision() As DilutionOfPrecision
    Get
      Return oVerticalDilutionOfPrecision
    End Get
  End Property

  ''' <summary>
  ''' Gets the vertical error in measurement.
  ''' </summary>
  Public ReadOnly Property VerticalPositionError() As PositionError
    Get
      Return pVerticalPositionError
    End Get
  End Property

  ''' <summary>
  ''' Gets the collection of waypoints which have been retrieved with a call to the WaitForWaypoints method or WaypointsAvailable event.
  ''' </summary>
  Public ReadOnly Property Waypoints() As WaypointCollection
    Get
      Return pWaypoints
    End Get
  End Property

  ''' <summary>
  ''' The wait methods below run their Begin* loop on another thread through this delegate, while
  ''' the calling thread polls for completion.
  ''' </summary>
  Friend Delegate Function WaitDelegate(ByVal millisecondsTimeout As Integer) As Boolean


  ''' <summary>
  ''' The loop ends when the receiver is disabled, the wait flag is cleared, a cancel is
  ''' requested, or the timeout passes. A zero or negative timeout returns the current state
  ''' straight away. The cancel flag is cleared on exit so the next wait starts fresh.
  ''' </summary>
  Private Function BeginWaitForData(ByVal millisecondsTimeout As Integer) As Boolean
    Dim EndTime As DateTime = DateTime.Now.AddMilliseconds(millisecondsTimeout)
    Do While Enabled And IsWaitingForData And Not bCancelWaitingForData And EndTime.Subtract(DateTime.Now).TotalMilliseconds > 0
      Application.DoEvents()
      Thread.Sleep(250)
    Loop
    bCancelWaitingForData = False
    ' True once Parse has consumed any bytes since Start.
    Return Not IsWaitingForData
  End Function
  ''' <summary>
  ''' Waits for an event containing GPS text, up to a specified period of time, before terminating.
  ''' </summary>
  ''' <returns>True if data was available, False otherwise.</returns>
  Public Function WaitForData() As Boolean
    Return WaitForData(10000)
  End Function

  ''' <summary>
  ''' Waits for an event containing GPS text, up to a specified period of time, before terminating.
  ''' </summary>
  ''' <returns>True if data was available, False otherwise.</returns>
  Public Function WaitForData(ByVal millisecondsTimeout As Integer) As Boolean
    Dim asyncWaitResult As IAsyncResult
    Dim asyncWaitDelegate As New WaitDelegate(AddressOf BeginWaitForData)
    asyncWaitResult = asyncWaitDelegate.BeginInvoke(millisecondsTimeout, Nothing, Nothing)

    ' Application.DoEvents keeps the calling thread's message queue pumping while it waits, so
    ' UI events are still dispatched.
    Do Until asyncWaitResult.IsCompleted
      Application.DoEvents()
      Thread.Sleep(250)
    Loop

    Return asyncWaitDelegate.EndInvoke(asyncWaitResult)
  End Function
  ''' <summary>
  ''' Returns IsFixObtained, not whether the wait flag cleared. A timeout with a fix already held
  ''' still returns True.
  ''' </summary>
  Private Function BeginWaitForFix(ByVal millisecondsTimeout As Integer) As Boolean
    Dim EndTime As DateTime = DateTime.Now.AddMilliseconds(millisecondsTimeout)
    Do While Enabled And IsWaitingForFix And Not bCancelWaitingForFix And EndTime.Subtract(DateTime.Now).TotalMilliseconds > 0
      Application.DoEvents()
      Thread.Sleep(250)
    Loop
    bCancelWaitingForFix = False
    Return IsFixObtained
  End Function

  ''' <summary>
  ''' Waits to acquire a fix, up to five minutes before terminating.
  ''' </summary>
  ''' <returns>True if a fix was acquired, False otherwise.</returns>
  Public Function WaitForFix() As Boolean
    Return WaitForFix(300000)
  End Function

  ''' <summary>
  ''' Waits to acquire a fix, up to a specified period of time, before terminating.
  ''' </summary>
  ''' <returns>True if a fix was acquired, False otherwise.</returns>
  Public Function WaitForFix(ByVal millisecondsTimeout As Integer) As Boolean
    Dim asyncWaitResult As IAsyncResult
    Dim asyncWaitDelegate As New WaitDelegate(AddressOf BeginWaitForFix)
    asyncWaitResult = asyncWaitDelegate.BeginInvoke(millisecondsTimeout, Nothing, Nothing)

    ' This also stops polling when the receiver is disabled. EndInvoke then waits for the worker
    ' loop, which checks Enabled itself.
    Do While Enabled And Not asyncWaitResult.IsCompleted
      Application.DoEvents()
      Thread.Sleep(125)
    Loop

    Return asyncWaitDelegate.EndInvoke(asyncWaitResult)
  End Function

  ''' <summary>
  ''' Returns the device's own waypoint flag. It does not check whether Waypoints has any entries.
  ''' </summary>
  Private Function BeginWaitForWaypoints(ByVal millisecondsTimeout As Integer) As Boolean
    Dim EndTime As DateTime = DateTime.Now.AddMilliseconds(millisecondsTimeout)
    Do While Enabled And IsWaitingForWaypoints And Not bCancelWaitingForWaypoints And EndTime.Subtract(DateTime.Now).TotalMilliseconds > 0
      Thread.Sleep(250)
    Loop
    bCancelWaitingForWaypoints = False
    Return Device.IsWaypointsReceived
  End Function
  ''' <summary>
  ''' Waits for the Waypoints collection to populate, up to a period of five seconds before terminating.
  ''' </summary>
  ''' <returns>True if any number of waypoints were retrieved, False otherwise.</returns>
  ''' <remarks>Because not all devices contain waypoints, calling this method on incompatible devices will result in the maximum amount of time waited.</remarks>
  Friend Function WaitForWaypoints() As Boolean
    Return WaitForWaypoints(5000)
  End Function

  ''' <summary>
  ''' Waits for the Waypoints collection to populate, up to a specified period of time, before terminating.
  ''' </summary>
  ''' <returns>True if any number of waypoints were retrieved, False otherwise.</returns>
  ''' <remarks>Because not all devices contain waypoints, calling this method on incompatible devices will result in the maximum amount of time waited.</remarks>
  Friend Function WaitForWaypoints(ByVal millisecondsTimeout As Integer) As Boolean
    Dim asyncWaitResult As IAsyncResult
    Dim asyncWaitDelegate As New WaitDelegate(AddressOf BeginWaitForWaypoints)
    asyncWaitResult = asyncWaitDelegate.BeginInvoke(millisecondsTimeout, Nothing, Nothing)

    ' Unlike WaitForData and WaitForFix, this loop and the one in WaitForPosition do not call
    ' DoEvents, so the calling thread's message queue is not pumped.
    Do While Enabled And Not asyncWaitResult.IsCompleted
      Thread.Sleep(250)
    Loop

    Return asyncWaitDelegate.EndInvoke(asyncWaitResult)
  End Function

  Private Function BeginWaitForPosition(ByVal millisecondsTimeout As Integer) As Boolean

    Dim queryTime As DateTime
    Try
      queryTime = DateTime.Now.AddMilliseconds(millisecondsTimeout)
    Catch ex As Exception
      Throw ex
    End Try
    Do While Enabled And IsWaitingForPosition And Not bCancelWaitingForPosition And queryTime.Subtract(DateTime.Now).TotalMilliseconds > 0
      Application.DoEvents()
      Thread.Sleep(250)
    Loop
    bCancelWaitingForPosition = False
    ' True only after SetPosition or SetUtmPosition has seen a non-zero reading while this wait
    ' was pending.
    Return IsPositionObtained
  End Function

  ''' <summary>
  ''' Waits for the Position property to contain valid data, up to a period of thirty seconds before terminating.
  ''' </summary>
  ''' <returns>True if a valid position was retrieved, False otherwise.</returns>
  ''' <remarks>Because the receiver must acquired satellites for a position, calling this method when the receiver does not have at least three available satellites will result in the maximum amount of time waited.  If the GPS is cold, calling this method without using the WaitForFix method will cause waiting for up to the specified timeout.</remarks>
  Public Function WaitForPosition() As Boolean
    Try
      Return WaitForPosition(30000)
    Catch ex As Exception
      Throw ex
    End Try
  End Function

  ''' <summary>
  ''' Waits for the Position property to contain valid data, up to a specified period of time, before terminating.
  ''' </summary>
  ''' <returns>True if a valid position was retrieved, False otherwise.</returns>
  ''' <remarks>Because the receiver must acquired satellites for a position, calling this method when the receiver does not have at least three available satellites will result in the maximum amount of time waited.</remarks>
  Public Function WaitForPosition(ByVal millisecondsTimeout As Integer) As Boolean
    Dim asyncWaitResult As IAsyncResult
    Dim asyncWaitDelegate As New WaitDelegate(AddressOf BeginWaitForPosition)
    asyncWaitResult = asyncWaitDelegate.BeginInvoke(millisecondsTimeout, Nothing, Nothing)

    Do While Enabled And Not asyncWaitResult.IsCompleted
      Thread.Sleep(250)
    Loop
    Return asyncWaitDelegate.EndInvoke(asyncWaitResult)
  End Function

  ''' <summary>
  ''' Events forwarded from the device and satellite collection pass on their original sender, not
  ''' this Receiver.
  ''' </summary>
  Private Sub OnBatteryLifeChanged(ByVal sender As Object, ByVal e As TimeSpanEventArgs) Handles pDevice.BatteryLifeChanged
    RaiseEvent BatteryLifeChanged(sender, e)
  End Sub
  Private Sub OnManufacturerChanged(ByVal sender As Object, ByVal e As DeviceEventArgs) Handles pDevice.ManufacturerChanged
    RaiseEvent ManufacturerChanged(sender, e)
  End Sub
  Private Sub OnProtocolChanged(ByVal sender As Object, ByVal e As DeviceEventArgs) Handles pDevice.ProtocolChanged
    RaiseEvent ProtocolChanged(sender, e)
  End Sub
  Private Sub OnDeviceIdentified(ByVal sender As Object, ByVal e As DeviceEventArgs) Handles pDevice.DeviceIdentified
    RaiseEvent DeviceIdentified(sender, e)
  End Sub
  Private Sub OnProductNameChanged(ByVal sender As Object, ByVal e As EventArgs) Handles pDevice.ProductNameChanged
    RaiseEvent ProductNameChanged(sender, e)
  End Sub
  Private Sub OnSatelliteActiveCountChanged(ByVal sender As Object, ByVal e As SatelliteCountEventArgs) Handles oSatellites.ActiveCountChanged
    RaiseEvent SatelliteActiveCountChanged(sender, e)
  End Sub
  Private Sub OnSatelliteAzimuthChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs) Handles oSatellites.AzimuthChanged
    RaiseEvent SatelliteAzimuthChanged(sender, e)
  End Sub
  Private Sub OnSatelliteElevationChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs) Handles oSatellites.ElevationChanged
    RaiseEvent SatelliteElevationChanged(sender, e)
  End Sub
  Private Sub OnSatelliteFixedCountChanged(ByVal sender As Object, ByVal e As SatelliteCountEventArgs) Handles oSatellites.FixedCountChanged
    RaiseEvent SatelliteFixedCountChanged(sender, e)
  End Sub
  Private Sub OnSatelliteFixLost(ByVal sender As Object, ByVal e As SatelliteEventArgs) Handles oSatellites.FixLost
    RaiseEvent SatelliteFixLost(sender, e)
  End Sub
  Private Sub OnSatelliteFixObtained(ByVal sender As Object, ByVal e As SatelliteEventArgs) Handles oSatellites.FixObtained
    RaiseEvent SatelliteFixObtained(sender, e)
  End Sub
  Private Sub OnSatellitePseudoRandomCodeChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs) Handles oSatellites.PseudoRandomCodeChanged
    RaiseEvent SatellitePseudoRandomCodeChanged(sender, e)
  End Sub
  Private Sub OnSatelliteSignalToNoiseRatioChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs) Handles oSatellites.SignalToNoiseRatioChanged
    RaiseEvent SatelliteSignalToNoiseRatioChanged(sender, e)
    ' The fix likelihood comes from the satellites' summed signal strength. Up to 80 is
    ' Unlikely, 81 to 100 is Possible, 101 to 135 is Likely, and anything above is Certain. For
    ' example, a total of 95 gives Possible. The event is raised only when the band changes.
    If oSatellites.TotalSignalStrength <= 80 Then
      SetFixLikelihood(FixLikelihood.Unlikely)
    ElseIf oSatellites.TotalSignalStrength <= 100 Then
      SetFixLikelihood(FixLikelihood.Possible)
    ElseIf oSatellites.TotalSignalStrength <= 135 Then
      SetFixLikelihood(FixLikelihood.Likely)
    Else
      SetFixLikelihood(FixLikelihood.Certain)
    End If
  End Sub
  Private Sub OnSatelliteTrackedCountChanged(ByVal sender As Object, ByVal e As SatelliteCountEventArgs) Handles oSatellites.TrackedCountChanged
    RaiseEvent SatelliteTrackedCountChanged(sender, e)
  End Sub
  Private Sub OnAltitudeChanged(ByVal sender As Object, ByVal e As DistanceEventArgs) Handles GarminTextInterpreter.AltitudeChanged, NmeaInterpreter.AltitudeChanged
    SetAltitude(e.Distance)
  End Sub
  Private Sub OnBearingChanged(ByVal sender As Object, ByVal e As AzimuthEventArgs) Handles GarminTextInterpreter.BearingChanged, NmeaInterpreter.BearingChanged
    SetBearing(e.Azimuth)
  End Sub
  Private Sub OnUtcDateTimeChanged(ByVal sender As Object, ByVal e As DateTimeEventArgs) Handles GarminBinaryInterpreter.UtcDateTimeChanged, GarminTextInterpreter.UtcDateTimeChanged, NmeaInterpreter.UtcDateTimeChanged
    SetUtcDateTime(e.DateTime)
  End Sub
  Private Sub OnErrorOccurred(ByVal sender As Object, ByVal e As ErrorEventArgs) Handles GarminBinaryInterpreter.ErrorOccurred, GarminTextInterpreter.ErrorOccurred, NmeaInterpreter.ErrorOccurred, oSatellites.ErrorOccurred, pDevice.ErrorOccurred
    RaiseEvent ErrorOccurred(Me, e)
  End Sub
  ''' <summary>
  ''' Exceptions from the application's ParsingErrorOccurred handler are dropped entirely, not
  ''' reported through ErrorOccurred.
  ''' </summary>
  Private Sub OnParsingErrorOccurred(ByVal sender As Object, ByVal e As ParsingErrorEventArgs) Handles GarminBinaryInterpreter.ParsingErrorOccurred, GarminTextInterpreter.ParsingErrorOccurred, NmeaInterpreter.ParsingErrorOccurred
    Try
      RaiseEvent ParsingErrorOccurred(Me, e)
    Catch ex As Exception

    End Try
  End Sub
  Private Sub OnFixLost(ByVal sender As Object, ByVal e As EventArgs) Handles GarminBinaryInterpreter.FixLost, NmeaInterpreter.FixLost
    SetIsFixed(False)
  End Sub
  Private Sub OnFixMethodChanged(ByVal sender As Object, ByVal e As FixMethodEventArgs) Handles GarminBinaryInterpreter.FixMethodChanged, NmeaInterpreter.FixMethodChanged
    SetFixMethod(e.FixMethod)
  End Sub
  Private Sub OnFixModeChanged(ByVal sender As Object, ByVal e As FixModeEventArgs) Handles GarminBinaryInterpreter.FixModeChanged, NmeaInterpreter.FixModeChanged
    SetFixMode(e.FixMode)
  End Sub
  Private Sub OnFixObtained(ByVal sender As Object, ByVal e As EventArgs) Handles GarminBinaryInterpreter.FixObtained, NmeaInterpreter.FixObtained
    SetIsFixed(True)
  End Sub
  Private Sub OnFixQualityChanged(ByVal sender As Object, ByVal e As FixQualityEventArgs) Handles GarminBinaryInterpreter.FixQualityChanged, NmeaInterpreter.FixQualityChanged
    SetFixQuality(e.FixQuality)
  End Sub
  Private Sub OnHorizontalDilutionOfPrecisionChanged(ByVal sender As Object, ByVal e As DilutionOfPrecisionEventArgs) Handles NmeaInterpreter.HorizontalDilutionOfPrecisionChanged
    SetHorizontalDilutionOfPrecision(e.DilutionOfPrecision)
  End Sub
  Private Sub OnHorizontalErrorChanged(ByVal sender As Object, ByVal e As PositionErrorEventArgs) Handles GarminBinaryInterpreter.HorizontalErrorChanged, NmeaInterpreter.HorizontalErrorChanged
    SetHorizontalPositionError(e.PositionError)
  End Sub
  Private Sub OnMagneticVariationChanged(ByVal sender As Object, ByVal e As LongitudeEventArgs) Handles NmeaInterpreter.MagneticVariationChanged
    SetMagneticVariation(e.Longitude)
  End Sub
  Private Sub OnPositionReceived(ByVal sender As Object, ByVal e As PositionEventArgs) Handles NmeaInterpreter.PositionReceived, GarminBinaryInterpreter.PositionReceived, GarminTextInterpreter.PositionReceived
    SetPosition(e.Position)
  End Sub
  Private Sub OnMeanDilutionOfPrecisionChanged(ByVal sender As Object, ByVal e As DilutionOfPrecisionEventArgs) Handles NmeaInterpreter.MeanDilutionOfPrecisionChanged
    SetMeanDilutionOfPrecision(e.DilutionOfPrecision)
  End Sub
  Private Sub OnPositionErrorChanged(ByVal sender As Object, ByVal e As PositionErrorEventArgs) Handles GarminBinaryInterpreter.PositionErrorChanged, NmeaInterpreter.PositionErrorChanged
    SetPositionError(e.PositionError)
  End Sub
  ''' <summary>
  ''' Exceptions from the application's SentenceReceived handler are dropped entirely.
  ''' </summary>
  Private Sub OnSentenceReceived(ByVal sender As Object, ByVal e As SentenceEventArgs) Handles NmeaInterpreter.SentenceReceived, GarminBinaryInterpreter.SentenceReceived, GarminTextInterpreter.SentenceReceived
    Try
      RaiseEvent SentenceReceived(Me, e)
    Catch ex As Exception
    End Try
  End Sub
  Private Sub OnSpeedChanged(ByVal sender As Object, ByVal e As SpeedEventArgs) Handles NmeaInterpreter.SpeedChanged, GarminTextInterpreter.SpeedChanged
    SetSpeed(e.Speed)
  End Sub
  Private Sub OnUnrecognizedSentenceReceived(ByVal sender As Object, ByVal e As SentenceEventArgs) Handles NmeaInterpreter.UnrecognizedSentenceReceived, GarminBinaryInterpreter.UnrecognizedSentenceReceived, GarminTextInterpreter.UnrecognizedSentenceReceived
    Try
      RaiseEvent UnrecognizedSentenceReceived(Me, e)
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub
  Private Sub OnVerticalDilutionOfPrecisionChanged(ByVal sender As Object, ByVal e As DilutionOfPrecisionEventArgs) Handles NmeaInterpreter.VerticalDilutionOfPrecisionChanged
    Try
      SetVerticalDilutionOfPrecision(e.DilutionOfPrecision)
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub
  Private Sub OnVerticalErrorChanged(ByVal sender As Object, ByVal e As PositionErrorEventArgs) Handles GarminBinaryInterpreter.VerticalErrorChanged, NmeaInterpreter.VerticalErrorChanged
    Try
      SetVerticalPositionError(e.PositionError)
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub
  Private Sub OnWaypointDownloadBegins(ByVal sender As Object, ByVal e As EventArgs) Handles GarminBinaryInterpreter.WaypointDownloadBegins
    Try
      RaiseEvent WaypointDownloadBegins(Me, e)
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub
  Private Sub OnWaypointDownloaded(ByVal sender As Object, ByVal e As WaypointEventArgs) Handles GarminBinaryInterpreter.WaypointDownloaded
    Try
      RaiseEvent WaypointDownloaded(Me, e)
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub
  Private Sub OnWaypointDownloadEnds(ByVal sender As Object, ByVal e As EventArgs) Handles GarminBinaryInterpreter.WaypointDownloadEnds
    Try
      RaiseEvent WaypointDownloadEnds(Me, e)
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub
  ''' <summary>
  ''' A data reset from the device throws away any bytes not yet parsed.
  ''' </summary>
  Private Sub OnDataReset(ByVal sender As Object, ByVal e As EventArgs) Handles pDevice.DataReset
    SyncLock UnprocessedBufferLock
      UnprocessedBuffer = Nothing
    End SyncLock
  End Sub
  Private Sub OnBaudRateChanged(ByVal sender As Object, ByVal e As EventArgs) Handles pDevice.BaudRateChanged
    RaiseEvent BaudRateChanged(Me, e)
  End Sub
  Private Sub OnTimeout(ByVal sender As Object, ByVal e As EventArgs) Handles pDevice.Timeout
    RaiseEvent Timeout(Me, e)
  End Sub
  Private Sub OnAltitudeAboveWgs1984Changed(ByVal sender As Object, ByVal e As DistanceEventArgs) Handles NmeaInterpreter.AltitudeAboveWgs1984Changed
    Try
      SetAltitudeAboveWgs1984(e.Distance)
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub
  Private Sub OnCrossTrackErrorChanged(ByVal sender As Object, ByVal e As CrossTrackErrorEventArgs) Handles NmeaInterpreter.CrossTrackErrorChanged
    Try
      SetCrossTrackError(e.CrossTrackError)
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub

  Private Sub NmeaInterpreter_DestinationWaypointArrivalAlarm(ByVal sender As Object, ByVal e As WaypointEventArgs) Handles NmeaInterpreter.DestinationWaypointArrivalAlarm
    Try
      RaiseEvent DestinationWaypointArrivalAlarm(sender, e)
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub

  Private Sub NmeaInterpreter_DestinationWaypointChanged(ByVal sender As Object, ByVal e As WaypointEventArgs) Handles NmeaInterpreter.DestinationWaypointChanged
    Try
      SetDestinationWaypoint(e.Waypoint)
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub

  Private Sub NmeaInterpreter_OriginWaypointChanged(ByVal sender As Object, ByVal e As WaypointEventArgs) Handles NmeaInterpreter.OriginWaypointChanged
    Try
      SetOriginWaypoint(e.Waypoint)
    Catch ex As Exception
      RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
    End Try
  End Sub

  Private Sub NmeaInterpreter_UtmPositionReceived(ByVal sender As Object, ByVal e As UtmPositionEventArgs) Handles NmeaInterpreter.UtmPositionReceived
    SetUtmPosition(e.UtmPosition)
  End Sub

  Private Sub pDevice_DeviceDetected(ByVal sender As Object, ByVal e As DeviceSettingsEventArgs) Handles pDevice.DeviceDetected
    RaiseEvent DeviceDetected(sender, e)
  End Sub

  Private Sub pDevice_DeviceDetectionStarted(ByVal sender As Object, ByVal e As EventArgs) Handles pDevice.DeviceDetectionStarted
    RaiseEvent DeviceDetectionStarted(sender, e)
  End Sub

  Private Sub pDevice_DeviceDetectionCompleted(ByVal sender As Object, ByVal e As EventArgs) Handles pDevice.DeviceDetectionCompleted
    RaiseEvent DeviceDetectionCompleted(sender, e)
  End Sub

  Private Sub pDevice_Connected(ByVal sender As Object, ByVal e As EventArgs) Handles pDevice.Connected
    RaiseEvent Connected(sender, e)
  End Sub

  Private Sub pDevice_Connecting(ByVal sender As Object, ByVal e As DeviceSettingsEventArgs) Handles pDevice.Connecting
    RaiseEvent Connecting(sender, e)
  End Sub
  Private Sub pDevice_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles pDevice.Disconnected

  End Sub

  Private Sub pDevice_Disconnecting(ByVal sender As Object, ByVal e As DeviceSettingsEventArgs) Handles pDevice.Disconnecting

  End Sub
  ''' <summary>
  ''' Initializes a new instance of the Receiver class.
  ''' </summary>
  Public Sub New()
    GarminBinaryInterpreter = New GarminBinaryInterpreter(Me)
    GarminTextInterpreter = New GarminTextInterpreter(Me)
    NmeaInterpreter = New NmeaInterpreter(Me)
    oSatellites = New SatelliteCollection
    ' Assigning the WithEvents field hooks the device event handlers, which is why the
    ' interpreters and satellites exist before the device is created.
    pDevice = New Device(Me)
    pDateTime = DateTime.Now
    lFixMethod = FixMethod.NoFix
    ' New starts in Automatic fix mode, while Reset sets Manual.
    lFixMode = FixMode.Automatic
    lFixQuality = FixQuality.NoFix
    lFixLikelihood = FixLikelihood.Unlikely
    pDifferentialGps = New DifferentialGps
    pHorizontalPositionError = New PositionError(PositionErrorType.Horizontal, New Distance(50, DistanceUnit.Meters))
    pVerticalPositionError = New PositionError(PositionErrorType.Vertical, New Distance(50, DistanceUnit.Meters))
    pMeanPositionError = New PositionError(PositionErrorType.Mean, New Distance(50, DistanceUnit.Meters))
    pWaypoints = New WaypointCollection(Me)
    pCrossTrackError = New CrossTrackError(0, DistanceUnit.NauticalMiles)
    pOriginWaypoint = New Waypoint(New Position(0, 0, EllipsoidType.Wgs1984))
    pDestinationWaypoint = New Waypoint(New Position(0, 0, EllipsoidType.Wgs1984))
    pInterpreters = New ArrayList
    ConnectionMonitorTimerState = New TimerState
    ' The due time is Infinite, so this timer never fires. Start replaces it with a ticking
    ' timer.
    ConnectionMonitorTimer = New System.Threading.Timer(AddressOf MonitorConnection, ConnectionMonitorTimerState, System.Threading.Timeout.Infinite, 1000)
    With pInterpreters
      .Add(NmeaInterpreter)
      .Add(GarminBinaryInterpreter)
      .Add(GarminTextInterpreter)
    End With
  End Sub
  ''' <summary>
  ''' Initializes a new instance of the Receiver class.
  ''' </summary>
  ''' <remarks>Receiver.New is obsolete.  Use the Receiver.New(DeviceSettings) overload instead.</remarks>
  <Obsolete("Use the Receiver.New(DeviceSettings) constructor instead.")> _
  Public Sub New(ByVal ComPort As ComPort, Optional ByVal BaudRate As BaudRate = BaudRate.Baud4800, Optional ByVal DataBits As DataBit = DataBit.Size8, Optional ByVal Parity As Parity = Parity.None, Optional ByVal StopBits As StopBit = StopBit.Bit1)
    Me.New()
    With Device.Settings
      .ComPort = ComPort
      .BaudRate = BaudRate
      .DataBits = DataBits
      .Parity = Parity
      .StopBits = StopBits
    End With
  End Sub
  ''' <summary>
  ''' Initializes a new instance of the Receiver class.
  ''' </summary>
  Public Sub New(ByVal deviceSettings As DeviceSettings)
    ' The five settings are copied into the device's own settings, so later changes to
    ' deviceSettings do not reach the device. A Nothing argument fails here.
    Me.New()
    With Device.Settings
      .ComPort = deviceSettings.ComPort
      .BaudRate = deviceSettings.BaudRate
      .DataBits = deviceSettings.DataBits
      .Parity = deviceSettings.Parity
      .StopBits = deviceSettings.StopBits
    End With
  End Sub

  ''' <summary>
  ''' Exceptions are swallowed so that a failure while stopping cannot escape the finalizer.
  ''' </summary>
  Protected Overrides Sub Finalize()
    Try
      [Stop]()
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' Clearing the flags ends the parse and wait loops. SuppressFinalize stops Finalize from
  ''' calling Stop again after this.
  ''' </summary>
  Public Sub Dispose() Implements System.IDisposable.Dispose
    bIsParsing = False
    bIsWaitingForData = False
    bIsWaitingForFix = False
    bIsWaitingForPosition = False
    bIsWaitingForWaypoints = False
    bEnabled = False
    pDevice.Dispose()
    GarminBinaryInterpreter.Dispose()
    ' Only the device and the binary interpreter are disposed here.
    GC.SuppressFinalize(Me)
  End Sub
End Class
