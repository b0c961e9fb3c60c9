' Event data classes and the delegates of the events that carry them. Each class holds the
' values given to its constructor, read back through read-only properties of the same names.

Public Delegate Sub AzimuthEventHandler(ByVal sender As Object, ByVal e As AzimuthEventArgs)

''' <summary>
''' Pairs each event delegate with the argument class it passes: a handler receives the sender and
''' one of these objects. Every class is NotInheritable, and its private fields are written only in
''' its constructor, so an instance keeps the values it was built with for its whole life. No
''' constructor checks or converts its input: Nothing, negative numbers and out-of-range values all
''' come back unchanged. Most classes wrap one value. SentenceEventArgs, SatelliteCountEventArgs and
''' ProgressEventArgs carry two or three, and RecommendedSteeringDirectionEventHandler reuses
''' CrossTrackErrorEventArgs instead of having its own class.
''' </summary>
Public NotInheritable Class AzimuthEventArgs
    Inherits EventArgs

    Private oAzimuth As Azimuth

    Public Sub New(ByVal value As Azimuth)
        oAzimuth = value
    End Sub

    Public ReadOnly Property Azimuth() As Azimuth
        Get
            Return oAzimuth
        End Get
    End Property
End Class

Public Delegate Sub DistanceEventHandler(ByVal sender As Object, ByVal e As DistanceEventArgs)

Public NotInheritable Class DistanceEventArgs
    Inherits EventArgs

    Private oDistance As Distance

    Public Sub New(ByVal value As Distance)
        oDistance = value
    End Sub

    Public ReadOnly Property Distance() As Distance
        Get
            Return oDistance
        End Get
    End Property
End Class

Public Delegate Sub SpeedEventHandler(ByVal sender As Object, ByVal e As SpeedEventArgs)

Public NotInheritable Class SpeedEventArgs
    Inherits EventArgs

    Private oSpeed As Speed

    Public Sub New(ByVal value As Speed)
        oSpeed = value
    End Sub

    Public ReadOnly Property Speed() As Speed
        Get
            Return oSpeed
        End Get
    End Property
End Class

Public Delegate Sub DateTimeEventHandler(ByVal sender As Object, ByVal e As DateTimeEventArgs)

Public NotInheritable Class DateTimeEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Date is a value type, so this field holds its own copy, and later changes to the caller's
    ''' variable cannot reach the event data.
    ''' </summary>
    Private oDateTime As Date

    ''' <summary>
    ''' Visual Basic names ignore case, so inside this constructor the parameter dateTime hides the
    ''' DateTime property; the assignment below reads the parameter.
    ''' </summary>
    Public Sub New(ByVal dateTime As Date)
        oDateTime = dateTime
    End Sub

    ''' <summary>
    ''' The Date comes back exactly as given, including its Kind; nothing here converts between
    ''' local time and UTC, so handlers must not assume either.
    ''' </summary>
    Public ReadOnly Property DateTime() As Date
        Get
            Return oDateTime
        End Get
    End Property
End Class

Public Delegate Sub SentenceEventHandler(ByVal sender As Object, ByVal e As SentenceEventArgs)

Public NotInheritable Class SentenceEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Can be Nothing or empty, since the constructor accepts any string; handlers that parse it
    ''' should check first.
    ''' </summary>
    Private oSentence As String
    Private oSentenceType As SentenceType

    ''' <summary>
    ''' The raw text comes first and its classification second, so a caller passing the two must
    ''' keep that order.
    ''' </summary>
    Public Sub New(ByVal sentence As String, ByVal value As SentenceType)
        oSentence = sentence
        oSentenceType = value
    End Sub

    Public ReadOnly Property Sentence() As String
        Get
            Return oSentence
        End Get
    End Property

    Public ReadOnly Property SentenceType() As SentenceType
        Get
            Return oSentenceType
        End Get
    End Property
End Class

Public Delegate Sub ErrorEventHandler(ByVal sender As Object, ByVal e As ErrorEventArgs)

Public NotInheritable Class ErrorEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Any GpsException fits here, including a ParsingException, because that class derives from
    ''' GpsException; a handler can test TypeOf e.GpsException Is ParsingException to reach its
    ''' Sentence property.
    ''' </summary>
    Private oGpsException As GpsException

    Public Sub New(ByVal value As GpsException)
        oGpsException = value
    End Sub

    Public ReadOnly Property GpsException() As GpsException
        Get
            Return oGpsException
        End Get
    End Property
End Class

Public Delegate Sub ParsingErrorEventHandler(ByVal sender As Object, ByVal e As ParsingErrorEventArgs)

Public NotInheritable Class ParsingErrorEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Typed as ParsingException, so handlers read Sentence directly without the cast that
    ''' ErrorEventArgs would need; Sentence is Nothing when the exception was built without the
    ''' three-argument constructor.
    ''' </summary>
    Private oParsingException As ParsingException

    Public Sub New(ByVal value As ParsingException)
        oParsingException = value
    End Sub

    Public ReadOnly Property ParsingException() As ParsingException
        Get
            Return oParsingException
        End Get
    End Property
End Class

Public Delegate Sub FixMethodEventHandler(ByVal sender As Object, ByVal e As FixMethodEventArgs)

Public NotInheritable Class FixMethodEventArgs
    Inherits EventArgs

    Private oFixMethod As FixMethod

    Public Sub New(ByVal value As FixMethod)
        oFixMethod = value
    End Sub

    Public ReadOnly Property FixMethod() As FixMethod
        Get
            Return oFixMethod
        End Get
    End Property
End Class

Public Delegate Sub FixModeEventHandler(ByVal sender As Object, ByVal e As FixModeEventArgs)

Public NotInheritable Class FixModeEventArgs
    Inherits EventArgs

    Private oFixMode As FixMode

    Public Sub New(ByVal value As FixMode)
        oFixMode = value
    End Sub

    Public ReadOnly Property FixMode() As FixMode
        Get
            Return oFixMode
        End Get
    End Property
End Class

Public Delegate Sub FixQualityEventHandler(ByVal sender As Object, ByVal e As FixQualityEventArgs)

Public NotInheritable Class FixQualityEventArgs
    Inherits EventArgs

    Private oFixQuality As FixQuality

    Public Sub New(ByVal value As FixQuality)
        oFixQuality = value
    End Sub

    Public ReadOnly Property FixQuality() As FixQuality
        Get
            Return oFixQuality
        End Get
    End Property
End Class

Public Delegate Sub FixLikelihoodEventHandler(ByVal sender As Object, ByVal e As FixLikelihoodEventArgs)

Public NotInheritable Class FixLikelihoodEventArgs
    Inherits EventArgs

    Private oFixLikelihood As FixLikelihood

    Public Sub New(ByVal value As FixLikelihood)
        oFixLikelihood = value
    End Sub

    Public ReadOnly Property FixLikelihood() As FixLikelihood
        Get
            Return oFixLikelihood
        End Get
    End Property
End Class

Public Delegate Sub SatelliteEventHandler(ByVal sender As Object, ByVal e As SatelliteEventArgs)

Public NotInheritable Class SatelliteEventArgs
    Inherits EventArgs

    Private oSatellite As Satellite

    Public Sub New(ByVal value As Satellite)
        oSatellite = value
    End Sub

    Public ReadOnly Property Satellite() As Satellite
        Get
            Return oSatellite
        End Get
    End Property
End Class

Public Delegate Sub SatelliteCountEventHandler(ByVal sender As Object, ByVal e As SatelliteCountEventArgs)

Public NotInheritable Class SatelliteCountEventArgs
    Inherits EventArgs

    Private oCountType As SatelliteCountType
    ''' <summary>
    ''' Stored as given: a negative or implausibly large count is not rejected, so consumers that
    ''' size arrays or loops from it must bound it themselves.
    ''' </summary>
    Private oCount As Integer

    ''' <summary>
    ''' Both values are needed to read the count correctly: for example, a count of 7 only has
    ''' meaning once CountType says which kind of satellites it counts.
    ''' </summary>
    Public Sub New(ByVal countType As SatelliteCountType, ByVal count As Integer)
        oCountType = countType
        oCount = count
    End Sub

    Public ReadOnly Property CountType() As SatelliteCountType
        Get
            Return oCountType
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return oCount
        End Get
    End Property
End Class

Public Delegate Sub DilutionOfPrecisionEventHandler(ByVal sender As Object, ByVal e As DilutionOfPrecisionEventArgs)

Public NotInheritable Class DilutionOfPrecisionEventArgs
    Inherits EventArgs

    Private oDilutionOfPrecision As DilutionOfPrecision

    Public Sub New(ByVal value As DilutionOfPrecision)
        oDilutionOfPrecision = value
    End Sub

    Public ReadOnly Property DilutionOfPrecision() As DilutionOfPrecision
        Get
            Return oDilutionOfPrecision
        End Get
    End Property
End Class

Public Delegate Sub SignalToNoiseRatioEventHandler(ByVal sender As Object, ByVal e As SignalToNoiseRatioEventArgs)

Public NotInheritable Class SignalToNoiseRatioEventArgs
    Inherits EventArgs

    Private oSignalToNoiseRatio As SignalToNoiseRatio

    Public Sub New(ByVal value As SignalToNoiseRatio)
        oSignalToNoiseRatio = value
    End Sub

    Public ReadOnly Property SignalToNoiseRatio() As SignalToNoiseRatio
        Get
            Return oSignalToNoiseRatio
        End Get
    End Property
End Class

Public Delegate Sub DeviceSettingsEventHandler(ByVal sender As Object, ByVal e As DeviceSettingsEventArgs)

Public NotInheritable Class DeviceSettingsEventArgs
    Inherits EventArgs

    Private oDeviceSettings As DeviceSettings

    Public Sub New(ByVal value As DeviceSettings)
        oDeviceSettings = value
    End Sub

    Public ReadOnly Property DeviceSettings() As DeviceSettings
        Get
            Return oDeviceSettings
        End Get
    End Property
End Class

Public Delegate Sub DeviceEventHandler(ByVal sender As Object, ByVal e As DeviceEventArgs)

Public NotInheritable Class DeviceEventArgs
    Inherits EventArgs

    Private oDevice As Device

    Public Sub New(ByVal value As Device)
        oDevice = value
    End Sub

    Public ReadOnly Property Device() As Device
        Get
            Return oDevice
        End Get
    End Property
End Class

Public Delegate Sub ArrayEventHandler(ByVal sender As Object, ByVal e As ArrayEventArgs)

Public NotInheritable Class ArrayEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Holds the caller's array reference, not a copy, because arrays are reference types; changes
    ''' to its elements after the event is raised are seen by every holder of this object.
    ''' </summary>
    Private oArray As Byte()

    ''' <summary>
    ''' The parameter array hides both the Array property and the System.Array type name inside this
    ''' constructor, since Visual Basic names ignore case.
    ''' </summary>
    Public Sub New(ByVal array As Byte())
        oArray = array
    End Sub

    Public ReadOnly Property Array() As Byte()
        Get
            ' Returns the same array on every call, so a handler that writes into it changes what
            ' later handlers and the sender see.
            Return oArray
        End Get
    End Property
End Class

Public Delegate Sub TimeSpanEventHandler(ByVal sender As Object, ByVal e As TimeSpanEventArgs)

Public NotInheritable Class TimeSpanEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' TimeSpan may be negative or zero; it is passed through without a sign or range check.
    ''' </summary>
    Private oTimeSpan As TimeSpan

    Public Sub New(ByVal value As TimeSpan)
        oTimeSpan = value
    End Sub

    Public ReadOnly Property TimeSpan() As TimeSpan
        Get
            Return oTimeSpan
        End Get
    End Property
End Class

Public Delegate Sub ProgressEventHandler(ByVal sender As Object, ByVal e As ProgressEventArgs)

Public NotInheritable Class ProgressEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' No rule ties the three values together: minimum may exceed maximum and value may fall
    ''' outside them.
    ''' </summary>
    Private oMinimum As Integer
    Private oValue As Integer
    Private oMaximum As Integer

    ''' <summary>
    ''' All three parameters are Integer, so swapping them compiles silently; the current position
    ''' belongs in the middle. For example, New ProgressEventArgs(0, 150, 100) is stored as given,
    ''' and a handler computing (Value - Minimum) / (Maximum - Minimum) gets 1.5, while equal
    ''' minimum and maximum make that divisor zero.
    ''' </summary>
    Public Sub New(ByVal minimum As Integer, ByVal value As Integer, ByVal maximum As Integer)
        oMinimum = minimum
        oValue = value
        oMaximum = maximum
    End Sub

    Public ReadOnly Property Minimum() As Integer
        Get
            Return oMinimum
        End Get
    End Property

    Public ReadOnly Property Value() As Integer
        Get
            Return oValue
        End Get
    End Property

    Public ReadOnly Property Maximum() As Integer
        Get
            Return oMaximum
        End Get
    End Property
End Class

Public Delegate Sub WaypointEventHandler(ByVal sender As Object, ByVal e As WaypointEventArgs)

Public NotInheritable Class WaypointEventArgs
    Inherits EventArgs

    Private oWaypoint As Waypoint

    Public Sub New(ByVal value As Waypoint)
        oWaypoint = value
    End Sub

    Public ReadOnly Property Waypoint() As Waypoint
        Get
            Return oWaypoint
        End Get
    End Property
End Class

Public Delegate Sub UtmPositionEventHandler(ByVal sender As Object, ByVal e As UtmPositionEventArgs)

Public NotInheritable Class UtmPositionEventArgs
    Inherits EventArgs

    Private oUtmPosition As UtmPosition

    Public Sub New(ByVal value As UtmPosition)
        oUtmPosition = value
    End Sub

    Public ReadOnly Property UtmPosition() As UtmPosition
        Get
            Return oUtmPosition
        End Get
    End Property
End Class

Public Delegate Sub CrossTrackErrorEventHandler(ByVal sender As Object, ByVal e As CrossTrackErrorEventArgs)

Public NotInheritable Class CrossTrackErrorEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Shared by CrossTrackErrorEventHandler and RecommendedSteeringDirectionEventHandler, so a
    ''' change to this class affects handlers of both delegates.
    ''' </summary>
    Private oCrossTrackError As CrossTrackError

    Public Sub New(ByVal value As CrossTrackError)
        oCrossTrackError = value
    End Sub

    Public ReadOnly Property CrossTrackError() As CrossTrackError
        Get
            Return oCrossTrackError
        End Get
    End Property
End Class

Public Delegate Sub LatitudeEventHandler(ByVal sender As Object, ByVal e As LatitudeEventArgs)

Public NotInheritable Class LatitudeEventArgs
    Inherits EventArgs

    Private oLatitude As Latitude

    Public Sub New(ByVal value As Latitude)
        oLatitude = value
    End Sub

    Public ReadOnly Property Latitude() As Latitude
        Get
            Return oLatitude
        End Get
    End Property
End Class

Public Delegate Sub LongitudeEventHandler(ByVal sender As Object, ByVal e As LongitudeEventArgs)

Public NotInheritable Class LongitudeEventArgs
    Inherits EventArgs

    Private oLongitude As Longitude

    Public Sub New(ByVal value As Longitude)
        oLongitude = value
    End Sub

    Public ReadOnly Property Longitude() As Longitude
        Get
            Return oLongitude
        End Get
    End Property
End Class

Public Delegate Sub RadianEventHandler(ByVal sender As Object, ByVal e As RadianEventArgs)

Public NotInheritable Class RadianEventArgs
    Inherits EventArgs

    Private oRadian As Radian

    Public Sub New(ByVal value As Radian)
        oRadian = value
    End Sub

    Public ReadOnly Property Radian() As Radian
        Get
            Return oRadian
        End Get
    End Property
End Class

Public Delegate Sub DifferentialGpsEventHandler(ByVal sender As Object, ByVal e As DifferentialGpsEventArgs)

Public NotInheritable Class DifferentialGpsEventArgs
    Inherits EventArgs

    Private oDifferentialGps As DifferentialGps

    Public Sub New(ByVal value As DifferentialGps)
        oDifferentialGps = value
    End Sub

    Public ReadOnly Property DifferentialGps() As DifferentialGps
        Get
            Return oDifferentialGps
        End Get
    End Property
End Class

''' <summary>
''' Raised when a cross-track error's recommended steering direction changes.
''' </summary>
Public Delegate Sub RecommendedSteeringDirectionEventHandler(ByVal sender As Object, ByVal e As CrossTrackErrorEventArgs)

''' <summary>
''' Follows the same sender-plus-arguments shape as the delegates above, with PositionErrorEventArgs
''' as the argument type.
''' </summary>
Public Delegate Sub PositionErrorEventHandler(ByVal sender As Object, ByVal e As PositionErrorEventArgs)
