''' <summary>
''' What the Receiver asks of each protocol interpreter: find where its protocol starts in the raw
''' data, parse from there, start and stop, and raise the events the Receiver handles.
''' </summary>
Friend Interface IGpsDataInterpreter
    Inherits IDisposable

    Event AltitudeChanged As DistanceEventHandler
    Event BearingChanged As AzimuthEventHandler
    Event ErrorOccurred As ErrorEventHandler
    Event FixLost As EventHandler
    Event FixMethodChanged As FixMethodEventHandler
    Event FixModeChanged As FixModeEventHandler
    Event FixObtained As EventHandler
    Event FixQualityChanged As FixQualityEventHandler
    Event HorizontalErrorChanged As PositionErrorEventHandler
    Event ParsingErrorOccurred As ParsingErrorEventHandler
    Event PositionErrorChanged As PositionErrorEventHandler
    Event PositionReceived As PositionEventHandler
    Event SentenceReceived As SentenceEventHandler
    Event SpeedChanged As SpeedEventHandler
    Event UnrecognizedSentenceReceived As SentenceEventHandler
    Event UtcDateTimeChanged As DateTimeEventHandler
    Event VerticalErrorChanged As PositionErrorEventHandler
    Event VerticalSpeedChanged As SpeedEventHandler
    Event WaypointDownloadBegins As EventHandler
    Event WaypointDownloadEnds As EventHandler
    Event WaypointDownloaded As WaypointEventHandler

    Property Receiver() As Receiver
    ''' <summary>Returns a marker at the index where this protocol's data begins, or -1 if none.</summary>
    Function GetRecognizedPosition(ByVal data() As Byte) As ProtocolMarker
    ''' <summary>Parses the data and returns how many bytes were consumed.</summary>
    Function Parse(ByVal data() As Byte, ByVal parsePartial As Boolean) As Integer
    Function GetChecksum(ByVal data() As Byte) As Byte
    Sub Start()
    Sub [Stop]()
End Interface
