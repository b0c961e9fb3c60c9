''' <summary>
''' Holds the tracked state of one GPS satellite (azimuth, elevation, signal-to-noise ratio,
''' pseudo-random code and fix status) and announces each change through its events. The Friend Set
''' methods are called from inside the assembly. Each one ignores a value equal to the current one,
''' stores the new value first and then raises the matching event, so handlers read the updated
''' state. A handler that throws is caught and reported through ErrorOccurred, so the exception does
''' not reach the caller. Equality, hashing and ordering all depend only on the pseudo-random code,
''' not on Index.
''' </summary>
Public NotInheritable Class Satellite
    Implements IComparable

    ' Public Events
    Public Event PseudoRandomCodeChanged As SatelliteEventHandler
    Public Event SignalToNoiseRatioChanged As SatelliteEventHandler
    Public Event FixObtained As SatelliteEventHandler
    Public Event ElevationChanged As SatelliteEventHandler
    Public Event FixLost As SatelliteEventHandler
    Public Event AzimuthChanged As SatelliteEventHandler
    Public Shadows Event ErrorOccurred As ErrorEventHandler
    Public Event NameChanged As SatelliteEventHandler


    ' Private Members
    Private pAzimuth As New Azimuth(CardinalDirection.North)
    Private pElevation As New Angle(0)
    Private pIndex As Int32
    Private pPseudoRandomCode As Int32
    Private pSignalToNoiseRatio As New SignalToNoiseRatio(0)
    Private pIsFixObtained As Boolean


    ' Constructor
    Friend Sub New()
    End Sub
    ''' <summary>
    ''' Index is fixed here. The parameterless constructor leaves it at 0, and nothing else changes
    ''' it.
    ''' </summary>
    Friend Sub New(ByVal Index As Int32)
        pIndex = Index
    End Sub


    ' Event-Raisers
    Friend Sub SetAzimuth(ByVal value As Double)
        If pAzimuth.Equals(value) Then Exit Sub
        pAzimuth.DecimalDegrees = value

        Try
            ' If a handler throws, the update is not undone. The new azimuth stays stored, and the
            ' failure is wrapped in a GpsException and raised on ErrorOccurred.
            RaiseEvent AzimuthChanged(Me, New SatelliteEventArgs(Me))
        Catch Ex As Exception
            RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", Ex)))
        End Try
    End Sub
    Friend Sub SetElevation(ByVal value As Double)
        If pElevation.Equals(value) Then Exit Sub
        pElevation.DecimalDegrees = value

        Try
            RaiseEvent ElevationChanged(Me, New SatelliteEventArgs(Me))
        Catch Ex As Exception
            RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", Ex)))
        End Try
    End Sub
    Public ReadOnly Property Azimuth() As Azimuth
        Get
            Return pAzimuth
        End Get
    End Property
    Public ReadOnly Property Elevation() As Angle
        Get
            Return pElevation
        End Get
    End Property
    ''' <summary>
    ''' One flag drives two events. A change to True raises FixObtained, a change to False raises
    ''' FixLost, and repeating the same value raises neither.
    ''' </summary>
    Friend Sub SetIsFixObtained(ByVal value As Boolean)
        If pIsFixObtained = value Then Exit Sub
        pIsFixObtained = value

        Try
            If pIsFixObtained Then
                RaiseEvent FixObtained(Me, New SatelliteEventArgs(Me))
            Else
                RaiseEvent FixLost(Me, New SatelliteEventArgs(Me))
            End If
        Catch Ex As Exception
            RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", Ex)))
        End Try
    End Sub
    Friend Sub SetPseudoRandomCode(ByVal value As Int32)
        ' The codes are compared as plain integers, so setting 12 twice raises
        ' PseudoRandomCodeChanged only the first time.
        If pPseudoRandomCode = value Then Exit Sub
        pPseudoRandomCode = value

        Try
            RaiseEvent PseudoRandomCodeChanged(Me, New SatelliteEventArgs(Me))
        Catch ex As Exception
            RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
        End Try
    End Sub
    Friend Sub SetSignalToNoiseRatio(ByVal value As Int32)
        If pSignalToNoiseRatio.Equals(value) Then Exit Sub
        pSignalToNoiseRatio.SetValue(value)

        Try
            RaiseEvent SignalToNoiseRatioChanged(Me, New SatelliteEventArgs(Me))
        Catch Ex As Exception
            RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", Ex)))
        End Try
    End Sub


    ' Public Methods
    Public Overloads Function Equals(ByVal satellite As Satellite) As Boolean
        ' Two satellites with the same code are equal even when their Index, angles or fix status
        ' differ.
        Return satellite.PseudoRandomCode = PseudoRandomCode
    End Function
    Public Overrides Function Equals(ByVal value As Object) As Boolean
        ' Accepts either another Satellite or a bare Int32, so a satellite with code 7 equals the
        ' integer 7. Any other type gives False.
        If TypeOf value Is Satellite Then
            Return Equals(CType(value, Satellite))
        ElseIf TypeOf value Is Int32 Then
            Return Equals(CInt(value))
        Else
            Return False
        End If
    End Function
    Public Overrides Function GetHashCode() As Int32
        ' Hashes the same code that Equals compares, so equal satellites always produce the same
        ' hash.
        Return PseudoRandomCode.GetHashCode
    End Function
    Public Overloads Function Equals(ByVal pseudoRandomCode As Int32) As Boolean
        If Me.PseudoRandomCode = pseudoRandomCode Then
            Return True
        End If

    End Function


    ' Public Properties
    Public ReadOnly Property Index() As Int32
        Get
            Return pIndex
        End Get
    End Property
    Public ReadOnly Property IsFixObtained() As Boolean
        Get
            Return pIsFixObtained
        End Get
    End Property
    Public ReadOnly Property PseudoRandomCode() As Int32
        Get
            Return pPseudoRandomCode
        End Get
    End Property
    Public ReadOnly Property SignalToNoiseRatio() As SignalToNoiseRatio
        Get
            Return pSignalToNoiseRatio
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return "Satellite #" & Index & ": PseudoRandomCode: " & PseudoRandomCode & ", Azimuth: " & Azimuth.ToString & ", RightAscension: " & Elevation.ToString & "°, Signal-to-Noise Ratio: " & SignalToNoiseRatio.ToString
    End Function

    ' Comparer
    Public Function CompareTo(ByVal obj As Object) As Int32 Implements IComparable.CompareTo
        ' Orders satellites by code, so codes 5, 17 and 2 sort to 2, 5 and 17. The argument must
        ' be a Satellite or the cast fails.
        Return PseudoRandomCode.CompareTo(CType(obj, Satellite).PseudoRandomCode)
    End Function

End Class
