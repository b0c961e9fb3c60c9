''' <summary>
''' Holds a distance that also carries a recommended steering direction. The direction is set by the
''' constructors or by friend code through SetRecommendedSteeringDirection, which raises
''' RecommendedSteeringDirectionChanged only when the value actually differs.
''' </summary>
Public Class CrossTrackError
    Inherits Distance

#Region "Constructor"
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies the value and units of the given distance; the steering direction stays at its
    ''' default.
    ''' </summary>
    Public Sub New(ByVal value As Distance)
        MyBase.New(value.Value, value.Units)
    End Sub

    Public Sub New(ByVal value As Double, ByVal units As DistanceUnit)
        MyBase.New(value, units)
    End Sub

    Public Sub New(ByVal value As String)
        MyBase.New(value)
    End Sub

    Public Sub New(ByVal value As String, ByVal recommendedSteeringDirection As RecommendedSteeringDirection)
        MyBase.New(value)
        Me.SetRecommendedSteeringDirection(recommendedSteeringDirection)
    End Sub

    Public Sub New(ByVal value As Double, ByVal units As DistanceUnit, ByVal recommendedSteeringDirection As RecommendedSteeringDirection)
        MyBase.New(value, units)
        Me.SetRecommendedSteeringDirection(recommendedSteeringDirection)
    End Sub
#End Region

    Public Event RecommendedSteeringDirectionChanged As RecommendedSteeringDirectionEventHandler
    Private pRecommendedSteeringDirection As RecommendedSteeringDirection

    Public ReadOnly Property RecommendedSteeringDirection As RecommendedSteeringDirection
        Get
            Return pRecommendedSteeringDirection
        End Get
    End Property

    ''' <summary>
    ''' Assigning the same direction returns early without raising the event. When this is called
    ''' from a constructor, no handlers can be attached yet, so the event has no listeners.
    ''' </summary>
    Friend Sub SetRecommendedSteeringDirection(ByVal value As RecommendedSteeringDirection)
        If (pRecommendedSteeringDirection = value) Then
            Return
        End If
        pRecommendedSteeringDirection = value  'Set here
        RaiseEvent RecommendedSteeringDirectionChanged( _
            Me, _
            New CrossTrackErrorEventArgs(Me) _
        )
    End Sub
End Class
