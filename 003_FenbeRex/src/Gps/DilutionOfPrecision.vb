' Holds one integer dilution-of-precision reading of a fixed type and grades it into a rating
' band. The value changes only through the Friend SetValue, which raises
' DilutionOfPrecisionChanged with event arguments that wrap the instance itself, so handlers read
' the new value from e.DilutionOfPrecision. Comparisons use either the stored integer or the
' rating derived from it.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS

    Public NotInheritable Class DilutionOfPrecisionEventArgs
        Inherits EventArgs
        Implements _DilutionOfPrecisionEventArgs

        ''' <summary>
        ''' Holds a reference to the instance that raised the event, not a snapshot, so handlers see
        ''' its current value.
        ''' </summary>
        Private oDilutionOfPrecision As DilutionOfPrecision

        Friend Sub New(ByVal DilutionOfPrecision As DilutionOfPrecision)
            oDilutionOfPrecision = DilutionOfPrecision
        End Sub

        <DispId(1)> _
        Public ReadOnly Property DilutionOfPrecision() As DilutionOfPrecision Implements _DilutionOfPrecisionEventArgs.DilutionOfPrecision
            Get
                Return oDilutionOfPrecision
            End Get
        End Property
    End Class

    <Guid("B108ABCF-4A7E-4c6f-B39F-1EA49EAC1F94"), ComSourceInterfaces(GetType(_DilutionOfPrecisionEvents))> _
    Public NotInheritable Class DilutionOfPrecision
        Implements _DilutionOfPrecision

        Public Event DilutionOfPrecisionChanged As DilutionOfPrecisionEventHandler

        ''' <summary>
        ''' Stored as Integer, so the Double constructor must round the reading before it is kept.
        ''' </summary>
        Private dValue As Integer
        Private lType As DilutionOfPrecisionType

        Public Sub New(ByVal Type As DilutionOfPrecisionType)
            lType = Type
        End Sub

        ''' <summary>
        ''' CInt rounds to the nearest integer and sends halves to the even one: 2.6 gives 3, 2.5
        ''' gives 2 and 3.5 gives 4. A value that rounds to 0 exits SetValue at once because the
        ''' field already holds 0. No handler can be attached yet, so an event raised here reaches
        ''' nobody.
        ''' </summary>
        Friend Sub New(ByVal Type As DilutionOfPrecisionType, ByVal Value As Double)
            Me.New(Type)
            SetValue(CInt(Value))
        End Sub

        Friend Sub SetValue(ByVal Value As Integer)
            ' The early exit means a repeated reading raises no second event.
            If dValue = Value Then Exit Sub
            dValue = Value
            RaiseEvent DilutionOfPrecisionChanged(Me, New DilutionOfPrecisionEventArgs(Me))
        End Sub

        ''' <summary>
        ''' Compares values only and ignores Type, so two readings of different types that hold the
        ''' same number are equal. A Nothing argument throws NullReferenceException.
        ''' </summary>
        Public Overloads Function Equals(ByVal Value As DilutionOfPrecision) As Boolean
            Return dValue = Value.Value
        End Function

        Public Overloads Function Equals(ByVal Value As DilutionOfPrecisionRating) As Boolean
            Return Rating = Value
        End Function

        <DispId(1)> _
        Public Overloads Function Equals(ByVal Value As Integer) As Boolean Implements _DilutionOfPrecision.Equals
            Return dValue = Value
        End Function

        <DispId(2)> _
        Public ReadOnly Property Rating() As DilutionOfPrecisionRating Implements _DilutionOfPrecision.Rating
            Get
                ' The bounds are tested in ascending order, and the first one the value does not
                ' exceed picks the band. For example, 5 fails the tests for 1 and 3 and returns
                ' Good, and 0 or any negative value returns Ideal.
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

        <DispId(3)> _
        Public Overrides Function ToString() As String Implements _DilutionOfPrecision.ToString
            ' A value of 4 gives "4 (Good)".
            Return CStr(Value) & " (" & Rating.ToString() & ")"
        End Function

        <DispId(4)> _
        Public ReadOnly Property Type() As DilutionOfPrecisionType Implements _DilutionOfPrecision.Type
            Get
                Return lType
            End Get
        End Property

        <DispId(5)> _
        Public ReadOnly Property Value() As Integer Implements _DilutionOfPrecision.Value
            Get
                Return dValue
            End Get
        End Property

    End Class

End Namespace
