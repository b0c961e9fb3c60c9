''' <summary>
''' Contains information related to the Differential Service.
''' </summary>
''' <remarks>DifferentialGps.StationID of less than zero denotes that the receiver is not configured to track
''' satellite using DGPS. </remarks>
Public Class DifferentialGps

#Region "Members"

    ''' <summary>
    ''' Fields start at their defaults: Date.MinValue, False and 0. Setting a value equal to its
    ''' default raises no event; for example, SetStationId(0) on a new instance stays silent.
    ''' </summary>
    Private pLastUpdateUtc As Date
    Private pIsActive As Boolean
    Private pStationId As Integer
#End Region

#Region "Constructors"

    ''' <summary>
    ''' Instances are created only inside this assembly. All state changes go through the Friend
    ''' setters below.
    ''' </summary>
    Friend Sub New()

    End Sub
#End Region

#Region "Public Events"

    ''' <summary>
    ''' Notifies when the StationID has changed.
    ''' </summary>
    Public Event StationIDChanged As DifferentialGpsEventHandler
    ''' <summary>
    ''' Notifies when LastUpdate has changed.
    ''' </summary>
    Public Event LastUpdateChanged As DifferentialGpsEventHandler

    ''' <summary>
    ''' Notifies when the current Location acquired a
    ''' differential fix.
    ''' </summary>
    Public Event DifferentialFixObtained As DifferentialGpsEventHandler
    ''' <summary>
    ''' Notifies whenever the current instance lost
    ''' a differential fix.
    ''' </summary>
    Public Event DifferentialFixLost As DifferentialGpsEventHandler
#End Region

#Region "Internal Methods"

    ''' <summary>
    ''' Internally allows to set the LastUpdateUtc.
    ''' </summary>
    ''' <param name="lastUpdateUtc">The LastUpdateUtc time servered by the ReceiverLink</param>
    ''' <param name="value">The age of the information in milliseconds.</param>
    Friend Sub SetAge(ByVal lastUpdateUtc As Date, ByVal value As TimeSpan)
        ' Subtracting the age gives the time the correction data was produced. For example,
        ' 12:00:10 with an age of 3 s stores 12:00:07. A result before Date.MinValue makes
        ' AddMilliseconds throw.
        Dim Temp As Date = lastUpdateUtc
        Temp = Temp.AddMilliseconds(-value.TotalMilliseconds)
        ' Date.Equals compares ticks only, so the same instant with a different Kind counts as
        ' unchanged and raises no event.
        If Me.pLastUpdateUtc.Equals(Temp) Then Return
        Me.pLastUpdateUtc = Temp
        ' The field is assigned before the event, so handlers reading LastUpdateUtc or Age see
        ' the new time.
        RaiseEvent LastUpdateChanged(Me, New DifferentialGpsEventArgs(Me))

    End Sub
    Friend Sub SetIsActive(ByVal value As Boolean)
        ' Only a transition raises an event. Because the initial value is False, the first
        ' call with False raises nothing.
        If Me.pIsActive = value Then Return
        Me.pIsActive = value
        If pIsActive Then
            RaiseEvent DifferentialFixObtained(Me, New DifferentialGpsEventArgs(Me))
        Else
            RaiseEvent DifferentialFixLost(Me, New DifferentialGpsEventArgs(Me))
        End If
    End Sub
    ''' <summary>
    ''' Negative ids mark a receiver not configured for DGPS. Any change of id, including into
    ''' or out of the negative range, raises StationIDChanged.
    ''' </summary>
    Friend Sub SetStationId(ByVal value As Integer)
        If pStationId = value Then Return
        pStationId = value
        RaiseEvent StationIDChanged(Me, New DifferentialGpsEventArgs(Me))

    End Sub
#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Gets when the DifferentialGps information
    ''' was last changed. This is stored as UTC.
    ''' </summary>
    Public ReadOnly Property LastUpdateUtc() As Date
        Get
            Return Me.pLastUpdateUtc
        End Get
    End Property

    ''' <summary>
    ''' Gets age of the DifferentialGps 
    ''' information.
    ''' </summary>
    Public ReadOnly Property Age() As TimeSpan
        Get
            ' Age is measured against the device clock at the moment it is read, so it grows
            ' between updates. Before SetAge is first called it spans from Date.MinValue. If
            ' the supplied time is ahead of the device clock, Age is negative.
            Dim Now As Date = Date.Now.ToUniversalTime
            Return Now.Subtract(LastUpdateUtc)
        End Get
    End Property

    ''' <summary>
    ''' Gets if the Differential Service is active.
    ''' </summary>
    Public ReadOnly Property IsActive() As Boolean
        Get
            Return Me.pIsActive
        End Get
    End Property

    ''' <summary>
    ''' Gets the DifferentialGps StationId.
    ''' DifferentialGps.StationID of less than zero denotes that the receiver is not configured to track
    '''  satellites using DGPS.
    ''' </summary>
    Public ReadOnly Property StationId() As Integer
        Get
            Return Me.pStationId
        End Get
    End Property

#End Region

End Class
