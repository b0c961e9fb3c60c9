''' <summary>
''' A typed list of waypoints, held in the base class's InnerList and filled from a device through
''' the Receiver. Reading Items while the list is empty sends an asynchronous transfer request, so a
''' name lookup made then can return Nothing until the device answers. A synchronous Refresh instead
''' marks the receiver as waiting, sends the transfer command and throws if no reply arrives in
''' time. GetExistingOrNewItem finds a waypoint by name, or appends a new one when none matches.
''' Only the Friend constructor sets Receiver; the public constructor leaves it Nothing.
''' </summary>
Public Class WaypointCollection
    Inherits PositionCollection

    Friend Receiver As Receiver

    Friend Sub New(ByVal receiverValue As Receiver)
        Me.Receiver = receiverValue
    End Sub
    Public Sub New()
        'Empty Constructor
    End Sub

    Public Overloads Sub Add(ByVal value As Waypoint)
        MyBase.InnerList.Add(value)
    End Sub
    Public Overloads Sub Remove(ByVal value As Waypoint)
        MyBase.InnerList.Remove(value)
    End Sub
    Public ReadOnly Property First() As Waypoint
        Get
            ' There is no refresh here, unlike in Items, so an empty list makes index 0 out of
            ' range and the read throws.
            Return DirectCast(InnerList(0), Waypoint)
        End Get
    End Property
    Public ReadOnly Property Last() As Waypoint
        Get
            ' An empty list gives index -1, so this throws rather than returning Nothing.
            Return DirectCast(InnerList(InnerList.Count - 1), Waypoint)
        End Get
    End Property

    Default Public Shadows ReadOnly Property Item(ByVal index As Integer) As Waypoint
        Get
            Return DirectCast(MyBase.InnerList.Item(index), Waypoint)
        End Get
    End Property

    Default Public Shadows ReadOnly Property Item(ByVal name As String) As Waypoint
        Get
            ' Any exception, including one from the refresh in Items, is wrapped as
            ' ArgumentException. The name must match exactly, and with duplicate names the first
            ' match is returned.
            Try
                For Each lhs As Waypoint In Items
                    If lhs.Name = name Then Return lhs
                Next
                Return Nothing
            Catch ex As Exception
                Throw New ArgumentException("Invalid waypoint code or waypoints could not be retrieved from the GPS device.", ex)
            End Try
        End Get
    End Property

    Public ReadOnly Property Items() As ArrayList
        Get
            If MyBase.InnerList.Count = 0 Then
                Refresh(True)
            End If
            Return MyBase.InnerList
        End Get
    End Property

    Public Overloads Sub Refresh()
        Refresh(True)
    End Sub

    Friend Function GetExistingOrNewItem(ByVal name As String) As Waypoint
        ' Exists scans InnerList without refreshing, so an empty list always leads to a new
        ' waypoint being added.
        If Exists(name) Then
            Return Me(name)
        Else
            Dim w As New Waypoint(name)
            Add(w)
            Return w
        End If
    End Function

    Private pOrigin As Waypoint
    Public ReadOnly Property Origin() As Waypoint
        Get
            Return pOrigin
        End Get
    End Property

    Private pDestination As Waypoint
    Public ReadOnly Property Destination() As Waypoint
        Get
            Return pDestination
        End Get
    End Property

    Public Overloads Sub Refresh(ByVal asynchronous As Boolean)
        ' Only GpsException is wrapped here; other exceptions pass through unchanged. In
        ' asynchronous mode the method returns right after sending the command.
        Try
            If Not asynchronous Then
                Receiver.SetIsWaitingForWaypoints(True)
            End If
            Receiver.GarminBinaryInterpreter.Send(GarminCommandType.TransferWaypoints)
            If Not asynchronous Then
                If Receiver.WaitForWaypoints() Then
                    Receiver.SetIsWaitingForWaypoints(False)
                Else
                    Throw New GpsException("The device did not respond with waypoint information in a timely manner.")
                End If
            End If
        Catch ex As GpsException
            Throw New GpsException("Unable to reload waypoints.", ex)
        End Try
    End Sub

    Public Sub CopyTo(ByVal array() As Waypoint, ByVal index As Integer)
        MyBase.InnerList.CopyTo(array, index)
    End Sub

    Public Function Contains(ByVal item As Waypoint) As Boolean
        Return InnerList.Contains(item)
    End Function

    Public Function Exists(ByVal name As String) As Boolean
        ' When no name matches, the loop ends and the function returns the default Boolean value,
        ' False.
        For Each lhs As Waypoint In InnerList
            If lhs.Name = name Then Return True
        Next
    End Function

    Public Function IndexOf(ByVal value As Waypoint) As Integer
        Return InnerList.IndexOf(value)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As Waypoint)
        InnerList.Insert(index, value)
    End Sub

End Class
