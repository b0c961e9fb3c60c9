''' <summary>
''' Holds an angle in radians and raises ValueChanged whenever Value is set to a different number.
''' FromAngle converts degrees to radians and stores the result, and ToAngle converts back to
''' degrees.
''' </summary>
Public Class Radian
    ''' <exclude/>
    Public Event ValueChanged As RadianEventHandler

    Private pValue As Double

    Public Sub New()

    End Sub

    Public Sub New(ByVal value As Double)
        Me.Value = value
    End Sub

    Public Property Value() As Double
        Get
            Return Me.pValue
        End Get
        Set(ByVal value As Double)
            ' Setting the same number again returns early without raising the event.
            If Me.pValue = value Then Exit Property

            Me.pValue = value

            RaiseEvent ValueChanged(Me, New RadianEventArgs(Me))
        End Set
    End Property

    Public Sub FromAngle(ByVal value As Angle)
        Me.FromAngle(value.DecimalDegrees)
    End Sub

    Public Sub FromAngle(ByVal value As Double)
        ' Degrees times π over 180. For example, 180 degrees becomes π.
        Me.Value = (value * (Math.PI)) / 180
    End Sub

    Public Shared Function ToAngle(ByVal value As Radian) As Angle
        Return value.ToAngle()
    End Function

    Public Shared Function ToAngle(ByVal value As Double) As Angle
        ' Radians times 180 over π. For example, π becomes 180 degrees.
        Return New Angle(value / (Math.PI) * 180)
    End Function

    Public Function ToAngle() As Angle
        Return ToAngle(Me.Value)
    End Function
End Class
