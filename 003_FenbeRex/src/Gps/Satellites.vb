Option Explicit On

Namespace FenbeRex.GPS
''' <summary>
''' COM clients receive this class's events through the _SatellitesEvents source interface. The Guid
''' keeps the COM class identity stable across builds.
''' </summary>
<System.Runtime.InteropServices.ComSourceInterfacesAttribute(GetType(_SatellitesEvents)), System.Runtime.InteropServices.Guid("F4D3DCEA-F293-4371-A502-DD342655CED4")> _
Public NotInheritable Class Satellites
  Inherits System.Collections.CollectionBase
  Implements _Satellites

  '<summary>
  ' Represents a collection of satellites.
  '</summary>
#Region "Event Declarations"
  Public Event ActiveCountChanged As SatelliteCountEventHandler
#End Region

#Region "Satellite Events"
  Private WithEvents Satellite12 As Satellite
  Private WithEvents Satellite11 As Satellite
  Public Event AzimuthChanged As SatelliteEventHandler
  Private WithEvents Satellite10 As Satellite
  Public Event ElevationChanged As SatelliteEventHandler
  Public Event FixedCountChanged As SatelliteCountEventHandler
  Private WithEvents Satellite9 As Satellite
  Public Event PRCChanged As SatelliteEventHandler
  Public Event SignalToNoiseRatioChanged As SatelliteEventHandler
  Public Event TrackedCountChanged As SatelliteCountEventHandler
  Private WithEvents Satellite8 As Satellite
  Public Event FixObtained As SatelliteEventHandler
  Private WithEvents Satellite7 As Satellite
  Public Event FixLost As SatelliteEventHandler
  Private WithEvents Satellite1 As Satellite
  Private WithEvents Satellite2 As Satellite
  Private WithEvents Satellite6 As Satellite
  Private WithEvents Satellite3 As Satellite
  Private WithEvents Satellite4 As Satellite
  Private WithEvents Satellite5 As Satellite
#End Region

#Region "Local Variables"
  Private lActiveCount As Integer
  Private lTrackedCount As Integer
  Private lFixedCount As Integer
#End Region
    '<summary>
    ' Represents a collection of satellites.
    '</summary>
    Friend Sub New()
        MyBase.New()

        ' Channel numbers 0 to 11 are passed in order, so Satellite1 holds 0 and Satellite12 holds
        ' 11.
        Satellite1 = New Satellite(0)
        Satellite2 = New Satellite(1)
        Satellite3 = New Satellite(2)
        Satellite4 = New Satellite(3)
        Satellite5 = New Satellite(4)
        Satellite6 = New Satellite(5)
        Satellite7 = New Satellite(6)
        Satellite8 = New Satellite(7)
        Satellite9 = New Satellite(8)
        Satellite10 = New Satellite(9)
        Satellite11 = New Satellite(10)
        Satellite12 = New Satellite(11)

        ' The add order fixes the index mapping: Item(0) is Satellite1 and Item(11) is
        ' Satellite12. The list always holds exactly these twelve channel objects.
        With List()
            .Add(Satellite1)
            .Add(Satellite2)
            .Add(Satellite3)
            .Add(Satellite4)
            .Add(Satellite5)
            .Add(Satellite6)
            .Add(Satellite7)
            .Add(Satellite8)
            .Add(Satellite9)
            .Add(Satellite10)
            .Add(Satellite11)
            .Add(Satellite12)
        End With
    End Sub

#Region "Public Methods"

#Region "Private Methods"

    Protected Overrides Sub OnClear()
        ' CollectionBase.Clear calls this first, so Clear always throws. The twelve channels are
        ' created once and wired to the handlers below, so they are never removed.
        Throw New GPSException("The satellites collection is managed internally and cannot be cleared.")
    End Sub

    '<summary>
    ' Sets the number of satellites that are in view of the GPS unit and is currently being tracked.
    '</summary>
    Friend Sub SetTrackedCount(ByVal Value As Integer)
        ' The early exit means TrackedCountChanged is raised only when the value actually changes.
        ' Setting the same count again raises nothing.
        If lTrackedCount = Value Then Exit Sub
        lTrackedCount = Value
        RaiseEvent TrackedCountChanged(Me, New SatelliteCountEventArgs(SatelliteCountType.TrackedCount, lTrackedCount))
    End Sub

    '<summary>
    ' Sets the number satellites currently being used for position solution readings (PRS).
    '</summary>
    Friend Sub SetActiveCount(ByVal Value As Integer)
        ' ActiveCountChanged is raised only on a real change, not on a repeated value.
        If lActiveCount = Value Then Exit Sub
        lActiveCount = Value
        RaiseEvent ActiveCountChanged(Me, New SatelliteCountEventArgs(SatelliteCountType.ActiveCount, lActiveCount))
    End Sub

    '<summary>
    ' Sets the number of satellites that have been fixed in the unit.
    '</summary>
    Friend Sub SetFixedCount(ByVal Value As Integer)
        ' FixedCountChanged is raised only on a real change, not on a repeated value.
        If lFixedCount = Value Then Exit Sub
        lFixedCount = value
        RaiseEvent FixedCountChanged(Me, New SatelliteCountEventArgs(SatelliteCountType.FixedCount, lFixedCount))
    End Sub

    ''' <summary>
    ''' Each handler below re-raises one channel's event. The sender passed on is the individual
    ''' Satellite, not this collection. The count events above pass Me instead.
    ''' </summary>
    Private Sub Satellite_AzimuthChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs) Handles Satellite1.AzimuthChanged, _
              Satellite10.AzimuthChanged, Satellite11.AzimuthChanged, Satellite12.AzimuthChanged, Satellite2.AzimuthChanged, _
              Satellite3.AzimuthChanged, Satellite4.AzimuthChanged, Satellite5.AzimuthChanged, Satellite6.AzimuthChanged, _
              Satellite7.AzimuthChanged, Satellite8.AzimuthChanged, Satellite9.AzimuthChanged
        RaiseEvent AzimuthChanged(sender, e)
    End Sub

    Private Sub Satellite_ElevationChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs) Handles Satellite1.ElevationChanged, _
        Satellite10.ElevationChanged, Satellite11.ElevationChanged, Satellite12.ElevationChanged, Satellite2.ElevationChanged, _
        Satellite3.ElevationChanged, Satellite4.ElevationChanged, Satellite5.ElevationChanged, Satellite6.ElevationChanged, _
        Satellite7.ElevationChanged, Satellite8.ElevationChanged, Satellite9.ElevationChanged
        RaiseEvent ElevationChanged(sender, e)
    End Sub

    Private Sub Satellite_FixLost(ByVal sender As Object, ByVal e As SatelliteEventArgs) Handles Satellite1.FixLost, Satellite10.FixLost, _
        Satellite11.FixLost, Satellite12.FixLost, Satellite2.FixLost, Satellite3.FixLost, Satellite4.FixLost, Satellite5.FixLost, _
        Satellite6.FixLost, Satellite7.FixLost, Satellite8.FixLost, Satellite9.FixLost
        RaiseEvent FixLost(sender, e)
    End Sub

    Private Sub Satellite_FixObtained(ByVal sender As Object, ByVal e As SatelliteEventArgs) Handles Satellite1.FixObtained, _
        Satellite10.FixObtained, Satellite11.FixObtained, Satellite12.FixObtained, Satellite2.FixObtained, Satellite3.FixObtained, _
        Satellite4.FixObtained, Satellite5.FixObtained, Satellite6.FixObtained, Satellite7.FixObtained, Satellite8.FixObtained, _
        Satellite9.FixObtained
        RaiseEvent FixObtained(sender, e)
    End Sub

    Private Sub Satellite_PRCChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs) Handles Satellite1.PRCChanged, Satellite10.PRCChanged, _
        Satellite11.PRCChanged, Satellite12.PRCChanged, Satellite2.PRCChanged, Satellite3.PRCChanged, Satellite4.PRCChanged, Satellite5.PRCChanged, _
        Satellite6.PRCChanged, Satellite7.PRCChanged, Satellite8.PRCChanged, Satellite9.PRCChanged
        RaiseEvent PRCChanged(sender, e)
    End Sub

    Private Sub Satellite_SignalToNoiseRatioChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs) Handles Satellite1.SignalToNoiseRatioChanged, _
        Satellite10.SignalToNoiseRatioChanged, Satellite11.SignalToNoiseRatioChanged, Satellite12.SignalToNoiseRatioChanged, Satellite2.SignalToNoiseRatioChanged, _
        Satellite3.SignalToNoiseRatioChanged, Satellite4.SignalToNoiseRatioChanged, Satellite5.SignalToNoiseRatioChanged, Satellite6.SignalToNoiseRatioChanged, _
        Satellite7.SignalToNoiseRatioChanged, Satellite8.SignalToNoiseRatioChanged, Satellite9.SignalToNoiseRatioChanged
        RaiseEvent SignalToNoiseRatioChanged(sender, e)
    End Sub
#End Region

    '<summary>
    'Number of satellites tracked by the GPS device.
    '</summary>
    <System.Runtime.InteropServices.DispId(1)> _
    Public ReadOnly Property ActiveCount() As Integer Implements _Satellites.ActiveCount
        Get
            Return lActiveCount
        End Get
    End Property

    '<summary>
    'Number of satellites currently fixed in the GPS unit.
    '</summary>
    <System.Runtime.InteropServices.DispId(2)> _
    Public ReadOnly Property FixedCount() As Integer Implements _Satellites.FixedCount
        Get
            Return lFixedCount
        End Get
    End Property

    '<summary>
    'Returns the satellite stored at index "i" in the collection.
    '</summary>
    Default Public ReadOnly Property Item(ByVal Index As Integer) As Satellite Implements _Satellites.Item
        Get
            Try
                ' Valid indexes are 0 to 11.
                Return DirectCast(List.Item(Index), Satellite)
            Catch ex As Exception
                ' Any lookup failure, including an index outside 0 to 11, surfaces as this
                ' GPSException. The original exception is not kept.
                Throw New GPSException("Index is out of bounds or references a de-initialized object.  Restart GPS service.")
            End Try
        End Get
    End Property

    '<summary>
    'Returns the Satellite object with the object's PRC property equal to the given argument.
    '</summary>
    'Parameter:
    'PRC Integer.  The Pseudo Random codes of the satellites to search for in the collection.
    <System.Runtime.InteropServices.DispId(4)> _
    Public Function ItemByPRC(ByVal PRC As Integer) As Satellite Implements _Satellites.ItemByPRC
        ' Only satellites listed by Items are searched, so channels whose PRC is 0 or less are
        ' never matched.
        Dim Sat As Satellite
        ' If no satellite matches, the loop ends and the function returns Nothing.
        For Each Sat In Items()
            If Sat.Equals(PRC) Then Return Sat
        Next
    End Function

    '<summary>
    'Returns a Collection of objects which reference the Satellites in the collection.
    '</summary>
    <System.Runtime.InteropServices.DispId(5)> _
    Public ReadOnly Property Items() As System.Collections.IList Implements _Satellites.Items
        Get
            Dim Sat As Satellite
            ' A new Collection is built on each call. Changing the returned list does not change
            ' this collection.
            Dim c As New Collection
            With c
                For Each Sat In List()
                    ' Channels with a PRC of 0 or less are left out, so the result holds between 0
                    ' and 12 satellites.
                    If Sat.PRC > 0 Then
                        .Add(Sat)
                    End If
                Next
            End With
            Return c
        End Get
    End Property

    '<summary>
    'Returns a string containing parsed information from the satellites.
    '</summary>
    <System.Runtime.InteropServices.DispId(6)> _
    Public Overrides Function ToString() As String Implements _Satellites.ToString
        ' s starts as Nothing. If no satellite is listed, the function returns Nothing rather than
        ' a string.
        Dim s As String
        Dim Sat As Satellite
        For Each Sat In Items()
            With Sat
                If Not .PRC = Nothing Then
                    ' Each listed satellite becomes one line: a tab, the satellite's own text,
                    ' then CR LF. For example, two listed satellites give two such lines.
                    s = s & Chr(9) & Sat.ToString() & Chr(13) & Chr(10)
                End If
            End With
        Next
        Return s
    End Function

    '<summary>
    'Number of satellites currently in view and being tracked by the GPS.
    '</summary>
    <System.Runtime.InteropServices.DispId(7)> _
    Public ReadOnly Property TrackedCount() As Integer Implements _Satellites.TrackedCount
        Get
            Return lTrackedCount
        End Get
    End Property

#End Region

End Class
End Namespace
