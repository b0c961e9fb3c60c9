''' <summary>
''' Goal of a GPS is to figure the receiver's position in 3D space.  The less
''' positional error that we have for our calculations, the more accurate the
''' values will be.  Given DOP (positional error) in the various axes a GPS
''' can tell how accurate that position is.  Since average DOP
''' and its associated accuracy values result in larger area positional error,
''' GPS units look at the different DOP values and create an ellipse that represents
''' the most likely place a GPS receiver is located. The smaller the ellipse, the
''' better. DOP readings that are small circles mean that any area of error is
''' compact relative to the area around it.  Circles with higher DOP numbers
''' result in a larger area of error and therefore less accuracy with
''' that position.  Circles that are ellipses, rather than perfect circles,
''' can be used to determine where in relation to the GPS receiver that
''' accuracy might diminish over time.
''' </summary>
''' <remarks>
''' DOP is an important aspect of a GPS receivers capabilities to sense
''' our position.  Whenever a DOP value is not known it is represented
''' as 50. 1 indicates the highest lilkelihood that a GPS will resolve which
''' direction you are facing. 50 indicates no data is available to know for
''' certain what direction you are facing.
''' </remarks>
Public NotInheritable Class DilutionOfPrecision
    Implements IComparable

#Region "Public Events"

    ''' <summary>
    ''' DilutionOfPrecision.DilutionOfPrecisionRating  changed.
    ''' </summary>
    Public Event RatingChanged As DilutionOfPrecisionEventHandler
    ''' <summary>
    ''' Occurs when the value of the DilutionOfPrecision changes.
    ''' </summary>
    Public Event ValueChanged As DilutionOfPrecisionEventHandler

#End Region

#Region "Members"

    ''' <summary>
    ''' The value 50 means "unknown" and rates as Poor until a value is set.
    ''' </summary>
    Private pValue As Double = 50
    Private pType As DilutionOfPrecisionType = DilutionOfPrecisionType.Mean

#End Region

#Region "Constructors"

    Public Sub New(ByVal type As DilutionOfPrecisionType)
        Me.pType = type
    End Sub

    Public Sub New(ByVal type As DilutionOfPrecisionType, ByVal Value As Double)
        Me.New(type)
        ' No handler can be attached yet, so events raised from this call reach no one.
        SetValue(Value)
    End Sub

#End Region

#Region "Setters"

    Friend Sub SetValue(ByVal Value As Double)
        ' A reading outside the range above 0 up to 50 is taken as 50, "unknown".
        If Value <= 0 Or Value > 50 Then
            Value = 50
        End If
        If pValue = Value Then
            Return
        End If
        ' The rating is captured before assigning so that a crossing of a rating boundary can
        ' be detected. For example, 5 to 7 moves from Good to Moderate and raises both events,
        ' while 4 to 5 raises only ValueChanged.
        Dim previousRating As DilutionOfPrecisionRating = Me.Rating
        pValue = Value
        ' ValueChanged always fires before RatingChanged, and both see the new value.
        RaiseEvent ValueChanged(Me, New DilutionOfPrecisionEventArgs(Me))
        If Not Rating = previousRating Then
            RaiseEvent RatingChanged(Me, New DilutionOfPrecisionEventArgs(Me))

        End If

    End Sub

#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Gets Horizontal Dilution of Precision of the current location.
    ''' </summary>
    ''' <remarks>
    ''' The HDOP denotes how much error can be attributed
    ''' to Latitude and Longitude of a position.
    ''' Larger HDOP values represent higher amounts error attributed to the Lat. and Long., represented
    ''' as a percentage.
    ''' </remarks>
    Public Shared ReadOnly Property CurrentHorizontal() As DilutionOfPrecision
        Get
            Return Receiver.HorizontalDilutionOfPrecision
        End Get
    End Property

    ''' <summary>
    ''' Gets Vertical Dilution of Precision of the current location.
    ''' </summary>
    ''' <remarks>
    ''' VDOP denotes how much error can be attributed
    ''' to the Vertical direction or altitude of a position. Larger VDOP values represent
    ''' higher amounts of error attributed to the Vertical, represented as a percentage.
    ''' </remarks>
    Public Shared ReadOnly Property CurrentVertical() As DilutionOfPrecision
        Get
            Return Receiver.VerticalDilutionOfPrecision
        End Get
    End Property

    ''' <summary>
    ''' Gets Mean Dilution of Precision of the current location.
    ''' </summary>
    ''' <remarks>
    ''' Denotes the mean DilutionOfPrecision of all points at larger values
    ''' represent higher levels of error attributed to the average of the horizonal and vertical
    ''' axises represented as a percentage. 
    ''' </remarks>
    Public Shared ReadOnly Property CurrentMean() As DilutionOfPrecision
        Get
            Return Receiver.MeanDilutionOfPrecision
        End Get
    End Property

#Region "Equals"

    ''' <summary>
    ''' Gets if the current value is equal to the value of the compared instance.
    ''' </summary>
    ''' <param name="value">The instance to compare to.</param>
    ''' <returns>Returns True if the values are equivalent, False otherwise.</returns>
    Public Overloads Function Equals(ByVal value As DilutionOfPrecision) As Boolean
        ' Only Value is compared, not Type, so a horizontal 2 equals a vertical 2. The
        ' argument must not be Nothing.
        Return pValue = value.Value
    End Function

    ''' <summary>
    ''' Gets if the rating of the current instance is equivalent to a relative
    ''' <seealso cref="DilutionOfPrecisionRating">rating.</seealso>
    ''' </summary>
    ''' <param name="value">The rating to compare to.</param>
    ''' <returns>Returns True if that values are equivalent, False otherwise.</returns>
    Public Overloads Function Equals(ByVal value As DilutionOfPrecisionRating) As Boolean
        ' Different values can share a rating. For example, 2.5 and 3 are both Excellent.
        Return Me.Rating = value
    End Function

    ''' <summary>
    ''' Gets if the current value is equal to the value of the compared object.
    ''' </summary>
    ''' <param name="value">The object to compare to. It must be an instance of DilutionOfPrecision,
    ''' Integer, or DilutionOfPrecisionRating.</param>
    ''' <returns>Returns True if the values are equivalent depending on the value's type</returns>
    ''' <remarks>
    ''' To compare a value to a specific rating use <see cref="Equals(DilutionOfPrecisionRating)">Equals</see>.
    ''' To compare that the values of this instance to another, use <see cref="Equals(DilutionOfPrecision)">Equals</see>.
    ''' </remarks>
    Public Overrides Function Equals(ByVal value As Object) As Boolean
        ' Only these three runtime types are recognized. Any other, including Nothing and a
        ' boxed Double, returns False.
        If TypeOf value Is DilutionOfPrecision Then
            Return Equals(DirectCast(value, DilutionOfPrecision))
        ElseIf TypeOf value Is Int32 Then
            ' The Integer widens and resolves to Equals(Double), so 3 matches a value of 3.0.
            Return Equals(DirectCast(value, Int32))
        ElseIf TypeOf value Is DilutionOfPrecisionRating Then
            Return Equals(DirectCast(value, DilutionOfPrecisionRating))
        Else
            Return False
        End If

    End Function

#End Region

    ''' <summary>
    ''' Returns a hash code for this instance.
    ''' </summary>
    ''' <returns>A hash code for this instance</returns>
    Public Overrides Function GetHashCode() As Integer
        ' The hash comes from Value alone, matching Equals(DilutionOfPrecision), which also
        ' ignores Type.
        Return Value.GetHashCode
    End Function

#End Region

#Region "PublicProperties"


    ''' <summary>
    ''' Determine if the current values is equal to a value.
    ''' </summary>
    ''' <param name="value">The value to compare to.</param>
    ''' <returns>Returns True if equal, False otherwise.</returns>
    Public Overloads Function Equals(ByVal value As Double) As Boolean
        Return pValue = value
    End Function

    ''' <summary>
    ''' Gets the rating of the current instance of the DilutionOfPrecision class.
    ''' </summary>
    ''' <value>A DilutionOfPrecisionRating that denotes the rating of the current
    ''' instance of the DilutionOfPrecision class.</value>
    Public ReadOnly Property Rating() As DilutionOfPrecisionRating
        Get
            ' The bands are: up to 1 Ideal, above 1 to 3 Excellent, above 3 to 6 Good, above 6
            ' to 8 Moderate, above 8 to 20 Fair, and above 20 Poor. NaN fails every test and
            ' rates as Poor.
            If Me.Value <= 1 Then
                Return DilutionOfPrecisionRating.Ideal
            ElseIf Me.Value <= 3 Then
                Return DilutionOfPrecisionRating.Excellent
            ElseIf Me.Value <= 6 Then
                Return DilutionOfPrecisionRating.Good
            ElseIf Me.Value <= 8 Then
                Return DilutionOfPrecisionRating.Moderate
            ElseIf Me.Value <= 20 Then
                Return DilutionOfPrecisionRating.Fair
            Else
                Return DilutionOfPrecisionRating.Poor
            End If

        End Get
    End Property

    ''' <summary>
    ''' Gets the type of the current instance of the DilutionOfPrecision class.
    ''' </summary>
    ''' <value>A DilutionOfPrecisionType that denotes the type of the current
    ''' instance of the DilutionOfPrecision class.</value>
    Public ReadOnly Property Type() As DilutionOfPrecisionType
        Get
            Return pType
        End Get
    End Property

    ''' <summary>
    ''' Gets the current value of DilutionOfPrecision.
    ''' </summary>
    ''' <remarks>
    ''' Value is a percentage. Normally 50 is the maximum value.
    ''' </remarks>
    Public ReadOnly Property Value() As Double
        Get
            Return Me.pValue
        End Get
    End Property

#End Region

#Region "Public Methods"

    Public Overrides Function ToString() As String
        ' CStr uses the current culture. For example, 2.5 gives "2.5 (Excellent)" or "2,5
        ' (Excellent)".
        Return CStr(Value) & " (" & Rating.ToString & ")"
    End Function

#End Region

#Region "IComparable Members"

    ''' <summary>
    ''' Implements Icomparable. 
    ''' </summary>
    ''' <param name="obj">The object to compare to.</param>
    ''' <returns>An integer indicating its relative vailidity compared to the current instance.</returns>
    '''  <remarks>A return of 0 indicates equality.
    '''  In Arithmetic the greater the value of DOP, the lower the accuracy
    ''' of the Horizontal location.</remarks>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        ' The argument must be a DilutionOfPrecision; anything else throws, and so does
        ' Nothing. A larger DOP sorts later, so ascending order runs from most to least
        ' precise. Type is ignored.
        Return Me.Value.CompareTo(CObj(CType(obj, DilutionOfPrecision).Value))
    End Function

#End Region

End Class
