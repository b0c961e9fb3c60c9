''' <summary>
''' Pairs an error type with a Distance magnitude, which starts at 50 m. Only this assembly can
''' change the magnitude, through SetValue. SetValue changes the stored Distance in place and raises
''' ValueChanged with a PositionErrorEventArgs, but only when the value or the units really change.
''' </summary>
Public Class PositionError
    Public Event ValueChanged As PositionErrorEventHandler

    Private pType As PositionErrorType
    Private pValue As New Distance(50, DistanceUnit.Meters)

    Public Sub New(ByVal type As PositionErrorType)
        Me.pType = type
    End Sub

    Friend Sub New(ByVal type As PositionErrorType, ByVal value As Distance)
        Me.New(type)

        Me.SetValue(value.Value, value.Units)
    End Sub

    Public Overloads Function Equals(ByVal value As PositionError) As Boolean
        Return (Me.Value.Equals(value.Value)) And (Me.Type = value.Type)
    End Function

    Public Overloads Function Equals(ByVal value As Distance) As Boolean
        Return Me.Value.Equals(value)
    End Function

    ''' <summary>
    ''' An argument of any other type, including Nothing, leaves the function without a Return, so
    ''' it gives False.
    ''' </summary>
    Public Overrides Function Equals(ByVal value As Object) As Boolean
        If (TypeOf value Is PositionError) Then
            Return Equals(DirectCast(value, PositionError))
        ElseIf (TypeOf value Is Distance) Then
            Return Equals(DirectCast(value, Distance))
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' The hash comes from the value formatted with the current culture plus the type name, so
        ' it depends on the current culture.
        Dim buffer As String = pValue.ToString("g", System.Globalization.CultureInfo.CurrentCulture) & pType.ToString()

        Return buffer.GetHashCode()
    End Function

    Public Overrides Function ToString() As String
        Return Me.Value.ToString("g", System.Globalization.CultureInfo.CurrentCulture)
    End Function

    Public Overloads Function ToString(ByVal format As String) As String
        Return Me.Value.ToString(format, System.Globalization.CultureInfo.CurrentCulture)
    End Function

    Public ReadOnly Property Type() As PositionErrorType
        Get
            Return pType
        End Get
    End Property

    Public ReadOnly Property Value() As Distance
        Get
            Return pValue
        End Get
    End Property

    Friend Sub SetValue(ByVal value As Double, ByVal units As DistanceUnit)
        With pValue
            ' An identical value and unit pair returns early, so listeners are not told about
            ' changes that change nothing.
            If (.Value = value) And (.Units = units) Then Exit Sub

            .Value = value
            .Units = units
        End With

        RaiseEvent ValueChanged(Me, New PositionErrorEventArgs(Me))
    End Sub
End Class
