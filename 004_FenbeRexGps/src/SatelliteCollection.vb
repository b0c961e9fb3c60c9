Imports System.IO

''' <summary>
''' Represents the collection of satellites received by the device
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class SatelliteCollection
    Inherits CollectionBase

    ''' <summary>
    ''' Notifies the handler of internal application errors
    ''' </summary>
    ''' <remarks>Internal Errors indicate a problem with the Compact Framework; these events do not replace exceptions raised during the execution of your code, which work normally inside all event handlers</remarks>
    Public Event ErrorOccurred As ErrorEventHandler
    ''' <summary>
    ''' Notifies the handler when the GPS device begins receiving multiple satellites
    ''' </summary>
    ''' <remarks></remarks>
    Public Event TrackedCountChanged As SatelliteCountEventHandler
    ''' <summary>
    ''' Notifies the handler immediately before the GPS device loses a satellite
    ''' </summary>
    ''' <remarks></remarks>
    Public Event FixLost As SatelliteEventHandler
    ''' <summary>
    ''' Notifies the handler when the GPS device receives a new signal from any satellite
    ''' </summary>
    ''' <remarks></remarks>
    Public Event SignalToNoiseRatioChanged As SatelliteEventHandler
    ''' <summary>
    ''' Notifies the handler when the the GPS device receives a new Pseudo-Random Code from any satellite
    ''' </summary>
    ''' <remarks></remarks>
    Public Event PseudoRandomCodeChanged As SatelliteEventHandler
    ''' <summary>
    ''' Notifies the handler when the GPS device obtains an additional fix from the satellite
    ''' </summary>
    ''' <remarks></remarks>
    Public Event FixedCountChanged As SatelliteCountEventHandler
    ''' <summary>
    ''' Notifies the handler when the the GPS device receives new Elevation information from any satellite
    ''' </summary>
    ''' <remarks></remarks>
    Public Event ElevationChanged As SatelliteEventHandler
    ''' <summary>
    ''' Notifies the handler when the the GPS device receives new Azimuth information from any satellite
    ''' </summary>
    ''' <remarks></remarks>
    Public Event AzimuthChanged As SatelliteEventHandler
    ''' <summary>
    ''' Notifies the handler when the GPS device begins receiving multiple satellites
    ''' </summary>
    ''' <remarks></remarks>
    Public Event ActiveCountChanged As SatelliteCountEventHandler
    ''' <summary>
    ''' Notifies the handler when the GPS device obtains a fix
    ''' </summary>
    ''' <remarks></remarks>
    Public Event FixObtained As SatelliteEventHandler

    ''' <summary>
    ''' One WithEvents field per slot lets the Handles clauses below forward every satellite's
    ''' events; the list holds these same sixteen instances, so both must stay in step.
    ''' </summary>
    Dim WithEvents Satellite1 As Satellite
    Dim WithEvents Satellite2 As Satellite
    Dim WithEvents Satellite3 As Satellite
    Dim WithEvents Satellite4 As Satellite
    Dim WithEvents Satellite5 As Satellite
    Dim WithEvents Satellite6 As Satellite
    Dim WithEvents Satellite7 As Satellite
    Dim WithEvents Satellite8 As Satellite
    Dim WithEvents Satellite9 As Satellite
    Dim WithEvents Satellite10 As Satellite
    Dim WithEvents Satellite11 As Satellite
    Dim WithEvents Satellite12 As Satellite
    Dim WithEvents Satellite13 As Satellite
    Dim WithEvents Satellite14 As Satellite
    Dim WithEvents Satellite15 As Satellite
    Dim WithEvents Satellite16 As Satellite
    ''' <summary>
    ''' These counts are set from outside through the Set methods and are never worked out from the
    ''' slots themselves.
    ''' </summary>
    Dim lActiveCount As Integer
    Dim lTrackedCount As Integer
    Dim lFixedCount As Integer

    ''' <summary>
    ''' Slots are added in the order of the number each is built with, so list position n always
    ''' holds the satellite built with n, from 0 to 15.
    ''' </summary>
    Friend Sub New()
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
        Satellite13 = New Satellite(12)
        Satellite14 = New Satellite(13)
        Satellite15 = New Satellite(14)
        Satellite16 = New Satellite(15)
        With List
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
            .Add(Satellite13)
            .Add(Satellite14)
            .Add(Satellite15)
            .Add(Satellite16)
        End With
    End Sub

    ''' <summary>
    ''' Shadows hides the base Clear only when called through a SatelliteCollection reference; a
    ''' call through CollectionBase or IList still reaches the base member.
    ''' </summary>
    Public Shadows Sub Clear()
        Throw New GpsException("The satellites collection is managed internally and cannot be cleared.")
    End Sub

    ''' <summary>
    ''' Returning early on an unchanged value means TrackedCountChanged is raised only on a real
    ''' change. The field is set before raising, so handlers reading TrackedCount see the new value.
    ''' </summary>
    Friend Sub SetTrackedCount(ByVal value As Integer)
        If lTrackedCount = value Then
            Return
        End If
        lTrackedCount = value
        ' If one handler throws, handlers after it in the list do not run. The exception reaches
        ' subscribers only as the inner exception of ErrorOccurred. An exception from an
        ' ErrorOccurred handler is not caught here.
        Try
            RaiseEvent TrackedCountChanged(Me, New SatelliteCountEventArgs(SatelliteCountType.TrackedCount, lTrackedCount))
        Catch ex As Exception
            RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same rules as SetTrackedCount: raise only on change, store before raising, and
    ''' report handler exceptions through ErrorOccurred.
    ''' </summary>
    Friend Sub SetActiveCount(ByVal value As Integer)
        If lActiveCount = value Then
            Return
        End If
        lActiveCount = value
        Try
            RaiseEvent ActiveCountChanged(Me, New SatelliteCountEventArgs(SatelliteCountType.ActiveCount, lActiveCount))
        Catch ex As Exception
            RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same rules as SetTrackedCount: raise only on change, store before raising, and
    ''' report handler exceptions through ErrorOccurred.
    ''' </summary>
    Friend Sub SetFixedCount(ByVal value As Integer)
        If lFixedCount = value Then
            Return
        End If
        lFixedCount = value
        Try
            RaiseEvent FixedCountChanged(Me, New SatelliteCountEventArgs(SatelliteCountType.FixedCount, lFixedCount))
        Catch ex As Exception
            RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
        End Try
    End Sub

    ''' <summary>
    ''' Sender is passed on unchanged, so subscribers receive the individual Satellite and not this
    ''' collection. These forwarders have no Try, so a subscriber's exception goes back to the
    ''' satellite that raised the event.
    ''' </summary>
    Private Sub Satellite_AzimuthChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs) Handles _
   Satellite1.AzimuthChanged, _
   Satellite2.AzimuthChanged, _
   Satellite3.AzimuthChanged, _
   Satellite4.AzimuthChanged, _
   Satellite5.AzimuthChanged, _
   Satellite6.AzimuthChanged, _
   Satellite7.AzimuthChanged, _
   Satellite8.AzimuthChanged, _
   Satellite9.AzimuthChanged, _
   Satellite10.AzimuthChanged, _
   Satellite11.AzimuthChanged, _
   Satellite12.AzimuthChanged, _
   Satellite13.AzimuthChanged, _
   Satellite14.AzimuthChanged, _
   Satellite15.AzimuthChanged, _
   Satellite16.AzimuthChanged
        RaiseEvent AzimuthChanged(sender, e)
    End Sub
    Private Sub Satellite_ElevationChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs) Handles _
   Satellite1.ElevationChanged, _
   Satellite2.ElevationChanged, _
   Satellite3.ElevationChanged, _
   Satellite4.ElevationChanged, _
   Satellite5.ElevationChanged, _
   Satellite6.ElevationChanged, _
   Satellite7.ElevationChanged, _
   Satellite8.ElevationChanged, _
   Satellite9.ElevationChanged, _
   Satellite10.ElevationChanged, _
   Satellite11.ElevationChanged, _
   Satellite12.ElevationChanged, _
   Satellite13.ElevationChanged, _
   Satellite14.ElevationChanged, _
   Satellite15.ElevationChanged, _
   Satellite16.ElevationChanged
        RaiseEvent ElevationChanged(sender, e)
    End Sub
    Private Sub Satellite_FixLost(ByVal sender As Object, ByVal e As SatelliteEventArgs) Handles _
   Satellite1.FixLost, _
   Satellite2.FixLost, _
   Satellite3.FixLost, _
   Satellite4.FixLost, _
   Satellite5.FixLost, _
   Satellite6.FixLost, _
   Satellite7.FixLost, _
   Satellite8.FixLost, _
   Satellite9.FixLost, _
   Satellite10.FixLost, _
   Satellite11.FixLost, _
   Satellite12.FixLost, _
   Satellite13.FixLost, _
   Satellite14.FixLost, _
   Satellite15.FixLost, _
   Satellite16.FixLost
        RaiseEvent FixLost(sender, e)
    End Sub
    Private Sub Satellite_FixObtained(ByVal sender As Object, ByVal e As SatelliteEventArgs) Handles _
   Satellite1.FixObtained, _
   Satellite2.FixObtained, _
   Satellite3.FixObtained, _
   Satellite4.FixObtained, _
   Satellite5.FixObtained, _
   Satellite6.FixObtained, _
   Satellite7.FixObtained, _
   Satellite8.FixObtained, _
   Satellite9.FixObtained, _
   Satellite10.FixObtained, _
   Satellite11.FixObtained, _
   Satellite12.FixObtained, _
   Satellite13.FixObtained, _
   Satellite14.FixObtained, _
   Satellite15.FixObtained, _
   Satellite16.FixObtained
        RaiseEvent FixObtained(sender, e)
    End Sub
    Private Sub Satellite_PseudoRandomCodeChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs) Handles _
   Satellite1.PseudoRandomCodeChanged, _
   Satellite2.PseudoRandomCodeChanged, _
   Satellite3.PseudoRandomCodeChanged, _
   Satellite4.PseudoRandomCodeChanged, _
   Satellite5.PseudoRandomCodeChanged, _
   Satellite6.PseudoRandomCodeChanged, _
   Satellite7.PseudoRandomCodeChanged, _
   Satellite8.PseudoRandomCodeChanged, _
   Satellite9.PseudoRandomCodeChanged, _
   Satellite10.PseudoRandomCodeChanged, _
   Satellite11.PseudoRandomCodeChanged, _
   Satellite12.PseudoRandomCodeChanged, _
   Satellite13.PseudoRandomCodeChanged, _
   Satellite14.PseudoRandomCodeChanged, _
   Satellite15.PseudoRandomCodeChanged, _
   Satellite16.PseudoRandomCodeChanged
        RaiseEvent PseudoRandomCodeChanged(sender, e)
    End Sub
    Private Sub Satellite_SignalToNoiseRatioChanged(ByVal sender As Object, ByVal e As SatelliteEventArgs) Handles _
   Satellite1.SignalToNoiseRatioChanged, _
   Satellite2.SignalToNoiseRatioChanged, _
   Satellite3.SignalToNoiseRatioChanged, _
   Satellite4.SignalToNoiseRatioChanged, _
   Satellite5.SignalToNoiseRatioChanged, _
   Satellite6.SignalToNoiseRatioChanged, _
   Satellite7.SignalToNoiseRatioChanged, _
   Satellite8.SignalToNoiseRatioChanged, _
   Satellite9.SignalToNoiseRatioChanged, _
   Satellite10.SignalToNoiseRatioChanged, _
   Satellite11.SignalToNoiseRatioChanged, _
   Satellite12.SignalToNoiseRatioChanged, _
   Satellite13.SignalToNoiseRatioChanged, _
   Satellite14.SignalToNoiseRatioChanged, _
   Satellite15.SignalToNoiseRatioChanged, _
   Satellite16.SignalToNoiseRatioChanged
        RaiseEvent SignalToNoiseRatioChanged(sender, e)
    End Sub


    ''' <summary>
    ''' Returns the number of active satellites
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property ActiveCount() As Integer
        Get
            Return lActiveCount
        End Get
    End Property

    ''' <summary>
    ''' Returns the number of satellites currently contributing to a fix
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property FixedCount() As Integer
        Get
            Return lFixedCount
        End Get
    End Property


    ''' <summary>
    ''' Gets a satellite object at the specified index
    ''' </summary>
    ''' <param name="index">An index between 0 and 15</param>
    ''' <value></value>
    ''' <remarks></remarks>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Satellite
        Get
            Try
                ' Any failure here, such as an index outside 0 to 15, is replaced by an
                ' IndexOutOfRangeException that carries no inner exception.
                Return CType(InnerList.Item(index), Satellite)
            Catch ex As Exception
                Throw New IndexOutOfRangeException
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Gets a satellite object by its PseudoRandomCode
    ''' </summary>
    ''' <param name="prc">An integer that matches a satellite PseudoRandomCode</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ItemByPrc(ByVal prc As Integer) As Satellite
        ' Only satellites with a code above zero are searched, so a prc of zero or below always
        ' returns Nothing. If two slots share a code, the lower slot wins.
        For Each s As Satellite In Items
            If s.PseudoRandomCode = prc Then
                Return s
            End If
        Next
        Return Nothing  ' return Nothing if nothing is found
    End Function


    ''' <summary>
    ''' Gets active satellites (those with a valid PseudoRandomCode) in the collection
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property Items() As ArrayList
        Get
            ' A new list is built on every call, so changing it does not change the collection. It
            ' holds from 0 to 16 satellites in slot order, and callers that loop over it pay for
            ' one copy per call.
            Dim a As New ArrayList
            With a
                For Each s As Satellite In InnerList
                    If s.PseudoRandomCode > 0 Then .Add(s)
                Next
            End With
            Return a
        End Get
    End Property


    Public Overrides Function ToString() As String
        Dim s As New Text.StringBuilder
        For Each satellite As Satellite In Items
            With satellite
                If .PseudoRandomCode <> 0 Then
                    s.Append(.ToString & vbCrLf)
                End If
            End With
        Next
        Return s.ToString
    End Function

    ''' <summary>
    ''' Gets a count of tracked satellites in the collection
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public ReadOnly Property TrackedCount() As Integer
        Get
            Return lTrackedCount
        End Get
    End Property

    Friend ReadOnly Property TotalSignalStrength() As Integer
        Get
            Dim total As Integer
            For Each s As Satellite In Items
                ' Only satellites with a code above zero are summed. For example, three such
                ' satellites at 30, 35 and 40 give 105.
                total += s.SignalToNoiseRatio.Value
            Next
            Return total
        End Get
    End Property

    ''' <summary>
    ''' Copies the entire satellite collection to a compatible one-dimensional Array, starting at the specified index of the target array.
    ''' </summary>
    ''' <param name="array">The one-dimensional Array that is the destination of the elements copied from the collection. The Array must have zero-based indexing.</param>
    ''' <param name="index">The zero-based index in array at which copying begins.</param>
    ''' <remarks>
    '''  The following code example creates an array of Satellite objects and then an ArrayList object and copies the elements of the array to the ArrayList object.
    ''' 
    ''' Visual Basic
    ''' <code>
    ''' Dim myGPS As New Gps
    ''' Class myArray
    '''     Public Shared Sub Main()
    '''         Dim alist As New ArrayList()
    '''         Dim arr(2) As satellite
    ''' 
    '''         arr.SetValue(myGPS.Sensor.Satellites.Item(0), 0)
    '''         arr.SetValue(myGPS.Sensor.Satellites.Item(1), 1)
    '''         myGPS.Sensor.Satellites.CopyTo(arr, 0)
    '''     
    ''' </code>
    ''' </remarks>
    Public Shadows Sub CopyTo(ByVal array As Satellite(), ByVal index As Integer)
        ' All sixteen slots are copied, including those with a code of zero that Items leaves out.
        ' The array needs room for sixteen items from index onward, so an index of 2 needs a
        ' length of at least 18.
        Me.InnerList.CopyTo(array, index)
    End Sub

    ''' <summary>
    ''' Determines whether an element is in the satellites collection.
    ''' </summary>
    ''' <param name="item">The object to locate in the satellites collection.</param>
    ''' <returns>true if item is found in the satellites collection; otherwise, false.</returns>
    ''' <remarks></remarks>
    Public Shadows Function Contains(ByVal item As Satellite) As Boolean
        ' All sixteen slots are searched, not only those returned by Items.
        Return InnerList.Contains(item)
    End Function


    ''' <summary>
    ''' Searches for the specified object and returns the zero-based index of the first occurrence within the collection.
    ''' </summary>
    ''' <param name="value">The item or object to locate in the collection.</param>
    ''' <returns>The zero-based index of the first occurrence of value within the entire satellites collection, if found; otherwise, -1.</returns>
    ''' <remarks></remarks>
    Public Shadows Function IndexOf(ByVal value As Satellite) As Integer
        ' For a satellite in this collection, the result is the slot number it was built with.
        Return InnerList.IndexOf(value)
    End Function

End Class
