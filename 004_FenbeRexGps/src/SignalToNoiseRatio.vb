''' <summary>
''' Holds a signal-to-noise ratio in decibels, kept between 0 and 100, and raises ValueChanged
''' whenever SetValue stores a different number. Rating sorts the number into bands, and the Equals
''' overloads let an instance match another instance, a plain Integer or a rating band. Hashing and
''' ordering both use the stored number.
''' </summary>
Public NotInheritable Class SignalToNoiseRatio
    Implements IComparable
    Private dValue As Integer

    Public Shared ReadOnly NoSignal As SignalToNoiseRatio = New SignalToNoiseRatio(0)
    Public Shared ReadOnly HalfSignal As SignalToNoiseRatio = New SignalToNoiseRatio(25)
    Public Shared ReadOnly FullSignal As SignalToNoiseRatio = New SignalToNoiseRatio(50)

    Public Event ValueChanged As SignalToNoiseRatioEventHandler
    Public Sub New()

    End Sub
    Public Sub New(ByVal value As Integer)
        SetValue(value)
    End Sub

    ''' <summary>
    ''' The equality test runs before the range check, so resending the current value does nothing,
    ''' throws nothing and raises no event. For example, New(0) leaves the field at its starting 0
    ''' without firing ValueChanged.
    ''' </summary>
    Friend Sub SetValue(ByVal NewValue As Integer)
        If dValue = NewValue Then Exit Sub

        ' Out-of-range input throws before the field is assigned, so the previous value is kept.
        If NewValue < 0 Or NewValue > 100 Then Throw New GpsException("Signal-to-noise ratio must be between 0 and 100.")

        dValue = NewValue
        RaiseEvent ValueChanged(Me, New SignalToNoiseRatioEventArgs(Me))
    End Sub

    Public Overloads Function Equals(ByVal value As Integer) As Boolean
        Return Me.Value = value
    End Function

    Public Overloads Function Equals(ByVal value As SignalToNoiseRatio) As Boolean
        If value Is Nothing Then Return False
        Return Equals(value.Value)
    End Function

    Public Overloads Function Equals(ByVal value As SignalToNoiseRatioRating) As Boolean
        Return Me.Rating = value
    End Function

    Public Overloads Overrides Function Equals(ByVal value As Object) As Boolean
        If TypeOf value Is SignalToNoiseRatio Then
            Return Equals(DirectCast(value, SignalToNoiseRatio))
        ElseIf TypeOf value Is Integer Then
            Return Equals(CInt(value))
        ElseIf TypeOf value Is SignalToNoiseRatioRating Then
            Return Equals(CType(value, SignalToNoiseRatioRating))
        End If
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Value.GetHashCode
    End Function

    Public ReadOnly Property Rating() As SignalToNoiseRatioRating
        Get
            ' Each band's upper bound is inclusive: 15 gives Poor, 25 (HalfSignal) gives Moderate,
            ' 35 gives Good and 50 gives Excellent, while 0 gives None.
            If Value > 0 Then
                If Value <= 15 Then Return SignalToNoiseRatioRating.Poor

                If Value <= 30 Then Return SignalToNoiseRatioRating.Moderate

                If Value <= 40 Then Return SignalToNoiseRatioRating.Good

                Return SignalToNoiseRatioRating.Excellent
            Else
                Return SignalToNoiseRatioRating.None
            End If
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return dValue & " dB"
    End Function

    Public ReadOnly Property Value() As Integer
        Get
            Return dValue
        End Get
    End Property

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        ' The argument must be a SignalToNoiseRatio, because any other type fails the cast.
        ' Ordering follows the raw number, not the rating.
        Return Value.CompareTo(CObj(DirectCast(obj, SignalToNoiseRatio).Value))
    End Function

End Class
