''' <summary>
''' Holds one dilution-of-precision reading as a whole number, together with the kind of dilution it
''' measures, which is fixed at construction. Code in the same assembly updates it through SetValue,
''' which ignores a repeated value and otherwise stores it and raises DilutionOfPrecisionChanged.
''' The Double constructor passes through CInt, so 2.5 is stored as 2 and 3.5 as 4. Rating maps the
''' value onto bands with inclusive upper limits: 1 or less is Ideal, then up to 3 Excellent, 6
''' Good, 8 Moderate, 20 Fair and 50 Poor. ToString joins the number and its rating, such as 4
''' (Good).
''' </summary>
Public NotInheritable Class DilutionOfPrecision
    Public Event DilutionOfPrecisionChanged As DilutionOfPrecisionEventHandler

    Private dValue As Integer
    Private lType As DilutionOfPrecisionType

    Public Sub New(ByVal type As DilutionOfPrecisionType)
        lType = type
    End Sub
    Friend Sub New(ByVal type As DilutionOfPrecisionType, ByVal value As Double)
        Me.New(type)
        SetValue(CInt(value))
    End Sub
    Friend Sub SetValue(ByVal value As Integer)
        If dValue = value Then Return
        dValue = value

        RaiseEvent DilutionOfPrecisionChanged(Me, _
            New DilutionOfPrecisionEventArgs(Me))
    End Sub

    Public ReadOnly Property Type() As DilutionOfPrecisionType
        Get
            Return lType
        End Get
    End Property
    Public ReadOnly Property Value() As Integer
        Get
            Return dValue
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return CStr(Value) & " (" & Rating.ToString & ")"
    End Function
    Public ReadOnly Property Rating() As DilutionOfPrecisionRating
        Get
            If Value <= 1 Then
                Return DilutionOfPrecisionRating.Ideal
            ElseIf Value <= 3 Then
                Return DilutionOfPrecisionRating.Excellent
            ElseIf Value <= 6 Then
                Return DilutionOfPrecisionRating.Good
            ElseIf Value <= 8 Then
                Return DilutionOfPrecisionRating.Moderate
            ElseIf Value <= 20 Then
                Return DilutionOfPrecisionRating.Fair
            ElseIf Value <= 50 Then
                Return DilutionOfPrecisionRating.Poor
            End If
        End Get
    End Property

    Public Overloads Function Equals(ByVal value As Integer) As Boolean
        Return (dValue = value)
    End Function
    Public Overloads Function Equals(ByVal value As DilutionOfPrecision) As Boolean
        Return (dValue = value.Value)
    End Function
    Public Overloads Function Equals(ByVal value As DilutionOfPrecisionRating) As Boolean
        Return (Rating = value)
    End Function
End Class
Public Delegate Sub DilutionOfPrecisionEventHandler(ByVal sender As DilutionOfPrecision, ByVal e As FenbeRex.Compact.Gps.DilutionOfPrecisionEventArgs)
