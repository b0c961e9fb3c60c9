''' <summary>
''' Carries the PositionError whose value changed to handlers of its ValueChanged event.
''' </summary>
Public NotInheritable Class PositionErrorEventArgs
    Inherits System.EventArgs

    Private oPositionError As PositionError

    Friend Sub New(ByVal PositionError As PositionError)
        oPositionError = PositionError
    End Sub

    Public ReadOnly Property PositionError() As PositionError
        Get
            Return oPositionError
        End Get
    End Property
End Class
