' Tracks one GPS satellite's PRC, azimuth, elevation, signal-to-noise ratio and fix status, and
' exposes them to .NET and COM clients. Internal code updates the state only through the Friend
' Set methods. Each setter compares the new value with the stored one and raises its change event
' only when the value differs. Every event passes a SatelliteEventArgs that points back to the
' satellite, so handlers read its current state.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("F5CE24AF-AA1B-4f24-ACAE-68903349C305")> _
Public NotInheritable Class SatelliteEventArgs
    Inherits EventArgs
    Implements _SatelliteEventArgs

    ''' <summary>
    ''' Holds a reference to the live satellite rather than copied values, so a handler that runs
    ''' after later updates sees the newer state.
    ''' </summary>
    Private oSatellite As Satellite
    Friend Sub New(ByVal Satellite As Satellite)
        oSatellite = Satellite
    End Sub
    <DispId(1)> _
    Public ReadOnly Property Satellite() As Satellite Implements _SatelliteEventArgs.Satellite
        Get
            Return oSatellite
        End Get
    End Property

End Class

<Guid("52F65343-ED31-4611-81D8-06CCB693A1F5"), ComSourceInterfaces(GetType(_SatelliteEvents))> _
Public NotInheritable Class Satellite
    Implements _Satellite

#Region "Member Variables"
    'Satellite
    Public Event AzimuthChanged As SatelliteEventHandler
    Public Event PRCChanged As SatelliteEventHandler
    Public Event ElevationChanged As SatelliteEventHandler
    Public Event FixLost As SatelliteEventHandler
    Public Event FixObtained As SatelliteEventHandler
    Public Event SignalToNoiseRatioChanged As SatelliteEventHandler
    Private lIndex As Integer
    Private lPRC As Integer
    ''' <summary>
    ''' Azimuth and signal-to-noise objects are created once and changed in place, so references
    ''' callers got from the properties follow later updates.
    ''' </summary>
    Private oAzimuth As Azimuth = New Azimuth(0.0)
    Private lElevation As Integer
    Private oSignalToNoiseRatio As SignalToNoiseRatio = New SignalToNoiseRatio(0)
    Private bIsFixObtained As Boolean
#End Region

#Region "Constructors / Destructors"
    Public Sub New()

    End Sub
    Public Sub New(ByVal Index As Integer)
        lIndex = Index
    End Sub
#End Region

#Region "Internal Functions"
    Friend Sub SetAzimuth(ByVal Value As Double)
        With oAzimuth
            ' The comparison works to thousandths, so a new value that Equals treats as the same
            ' at that precision leaves the stored azimuth unchanged and raises no event.
            If .Equals(Value, DecimalPlaces.Thousandths) Then Exit Sub
            .DecimalDegrees = Value
        End With
        RaiseEvent AzimuthChanged(Me, New SatelliteEventArgs(Me))
    End Sub
    Friend Sub SetElevation(ByVal Value As Integer)
        If lElevation = Value Then Exit Sub
        lElevation = Value
        RaiseEvent ElevationChanged(Me, New SatelliteEventArgs(Me))
    End Sub
    ''' <summary>
    ''' Unlike the other setters, changing the index raises no event.
    ''' </summary>
    Friend Sub SetIndex(ByVal Index As Integer)
        lIndex = Index
    End Sub
    ''' <summary>
    ''' Only a real transition raises an event: false to true raises FixObtained, true to false
    ''' raises FixLost, and repeating the current value raises nothing.
    ''' </summary>
    Friend Sub SetIsFixObtained(ByVal Value As Boolean)
        If bIsFixObtained = Value Then Exit Sub
        bIsFixObtained = Value
        If bIsFixObtained Then
            RaiseEvent FixObtained(Me, New SatelliteEventArgs(Me))
        Else
            RaiseEvent FixLost(Me, New SatelliteEventArgs(Me))
        End If
    End Sub
    Friend Sub SetPRC(ByVal Value As Integer)
        If lPRC = Value Then Exit Sub
        lPRC = Value
        RaiseEvent PRCChanged(Me, New SatelliteEventArgs(Me))
    End Sub
    Friend Sub SetSignalToNoiseRatio(ByVal Value As Integer)
        With oSignalToNoiseRatio
            ' A value equal to the current ratio returns early, so SetValue and the event run only
            ' on a real change.
            If .Equals(Value) Then Exit Sub
            .SetValue(Value)
        End With
        RaiseEvent SignalToNoiseRatioChanged(Me, New SatelliteEventArgs(Me))
    End Sub
#End Region

#Region "Public Properties"
    <DispId(1)> _
    Public ReadOnly Property Azimuth() As Azimuth Implements _Satellite.Azimuth
        Get
            Return oAzimuth
        End Get
    End Property
    <DispId(2)> _
    Public ReadOnly Property Elevation() As Integer Implements _Satellite.Elevation
        Get
            Return lElevation
        End Get
    End Property
    ''' <summary>
    ''' Identity rests on PRC alone, so two satellites with different index, azimuth or elevation
    ''' still compare equal when their PRCs match.
    ''' </summary>
    Public Overloads Function Equals(ByVal Satellite As Satellite) As Boolean
        Return (Satellite.PRC = PRC)
    End Function
    <DispId(3)> _
    Public Overloads Function Equals(ByVal PRC As Integer) As Boolean Implements _Satellite.Equals
        ' When the PRCs differ, the function returns its default value of False.
        If Me.PRC = PRC Then Return True
    End Function
    <DispId(4)> _
    Public ReadOnly Property Index() As Integer Implements _Satellite.Index
        Get
            Return lIndex
        End Get
    End Property
    <DispId(5)> _
    Public ReadOnly Property IsFixObtained() As Boolean Implements _Satellite.IsFixObtained
        Get
            Return bIsFixObtained
        End Get
    End Property
    <DispId(6)> _
    Public ReadOnly Property PRC() As Integer Implements _Satellite.PRC
        Get
            Return lPRC
        End Get
    End Property
    <DispId(7)> _
    Public ReadOnly Property SignalToNoiseRatio() As SignalToNoiseRatio Implements _Satellite.SignalToNoiseRatio
        Get
            Return oSignalToNoiseRatio
        End Get
    End Property
    <DispId(8)> _
    Public Overrides Function ToString() As String Implements _Satellite.ToString
        ' Builds one tab-separated line from the satellite's index, PRC, azimuth, elevation and
        ' signal-to-noise ratio, using each component's own ToString.
        Return "Satellite #" & Index & ": " & vbTab & _
                "PRC: " & PRC & ", " & vbTab & _
                "Azimuth: " & Azimuth.ToString & ", " & vbTab & _
                "Elevation: " & Elevation.ToString & ", " & vbTab & _
                "Signal-to-Noise Ratio: " & SignalToNoiseRatio.ToString
    End Function
#End Region

End Class
End Namespace
