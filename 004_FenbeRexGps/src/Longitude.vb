''' <summary>
''' Represents a geodetic longitude with a value ranging from -180 degrees to +180 degrees.  
''' </summary>
''' <remarks>Negative values represent the Western Hemisphere; positive values represent the Eastern Hemisphere.
''' Geometry class values will automatically use this class's Normalize method to correct a value that exceeds
''' the minimum or maximum value of this class.  For example, if you attempted to set the DecimalDegrees value
''' of a Longitude to 315 degrees, the value would be changed to -45 because the maximum Longitude value is
''' +180 degrees and the minimum Longitude value is -180 degrees.</remarks>
Public Class Longitude : Inherits Angle
    ''' <summary>
    ''' A new instance starts East, matching the rule that zero and positive values are East.
    ''' </summary>
    Dim lHemisphere As LongitudeHemisphere = LongitudeHemisphere.East

    'Constants
    Public Shared ReadOnly PrimeMeridian As New Longitude(0.0#, True)
    ''' <summary>
    ''' Normalize keeps 180 as +180, so the date line and Maximum both hold +180 East, while
    ''' Minimum holds -180 West.
    ''' </summary>
    Public Shared ReadOnly InternationalDateLine As New Longitude(180.0#, True)
    Public Shared ReadOnly Minimum As New Longitude(-180.0#, True)
    Public Shared ReadOnly Maximum As New Longitude(180.0#, True)

    ''' <summary>
    ''' Nothing is assigned here, so the value is whatever the base class starts with and
    ''' Hemisphere stays East.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal angle As Angle)
        MyBase.New()
        ' Assigning through this class's DecimalDegrees normalizes the angle and sets
        ' Hemisphere from its sign.
        DecimalDegrees = angle.DecimalDegrees
    End Sub

    ''' <summary>
    ''' Creates a new Longitude object and initializes its DecimalDegrees value to the specified value,
    ''' with a positive value (East hemisphere).  If a negative value is specified, the Hemisphere is
    ''' set to West.  If the value specified exceeds 180 degrees, the Normalize method is used to correct
    ''' the value so it is in the range -180 degrees to +180 degrees.
    ''' </summary>
    ''' <param name="decimalDegrees">The decimal degrees longitude value to store (typically a number between
    ''' -180 and +180).</param>
    ''' <remarks>Negative values represent the Western Hemisphere; positive values represent the Eastern Hemisphere.
    ''' Geometry class values will automatically use this class's Normalize method to correct a value that exceeds
    ''' the minimum or maximum value of this class.
    ''' </remarks>
    Public Sub New(ByVal decimalDegrees As Double)
        MyBase.New()

        ' Me. is required here: the parameter has the same name as the property, and VB names
        ' are case-insensitive, so without it the parameter would be assigned to itself.
        Me.DecimalDegrees = decimalDegrees
    End Sub

    Friend Sub New(ByVal decimalDegrees As Double, ByVal isImmutable As Boolean)
        MyBase.New()

        Me.DecimalDegrees = decimalDegrees
        ' The value is stored first, then the flag. Clone and Normalize build instances
        ' through the public constructors, so they never carry the flag.
        pIsImmutable = isImmutable
    End Sub

    ''' <summary>
    ''' Creates a new Longitude object and initializes its DecimalDegrees value to the specified value,
    ''' with a positive value (East hemisphere).  If a negative value is specified for the longitude, it MUST be 
    ''' in the Western hemisphere, so the Hemisphere is set to West.
    ''' </summary>
    ''' <param name="decimalDegrees">The decimal degrees longitude value to store (typically a number between
    ''' -180 and +180).</param>
    ''' <param name="hemisphere">The hemisphere (LongitudeHemisphere value - East or West).</param>
    ''' <remarks>Negative values represent the Western Hemisphere; positive values represent the Eastern Hemisphere.
    ''' Geometry class values will automatically use this class's Normalize method to correct a value that exceeds
    ''' the minimum or maximum value of this class.
    ''' </remarks>
    Public Sub New(ByVal decimalDegrees As Double, ByVal hemisphere As LongitudeHemisphere)
        Me.New(decimalDegrees)
        ' Hemisphere is applied after the value and overrides its sign: (45, West) gives -45
        ' and (-45, East) gives 45.
        Me.Hemisphere = hemisphere
    End Sub

    ''' <summary>
    ''' Creates a new Longitude object and initializes its DecimalDegrees value based on the specified
    ''' sexagesimal values.  The Normalize method is used to automatically correct a value that exceeds
    ''' the minimum or maximum values (180E to 180W), and a negative value automatically indicates the
    ''' Western hemisphere.
    ''' </summary>
    ''' <param name="hours">The number of hours (or degrees)</param>
    ''' <param name="minutes">The number of minutes (a value between 0 and 60)</param>
    ''' <param name="seconds">The number of seconds (a value between 0 and 60)</param>
    ''' <remarks>All parameters must have the same sign, or an ArgumentException will be thrown.  Negative values
    ''' represent the Western Hemisphere; positive values represent the Eastern Hemisphere.  Geometry class values
    ''' will automatically use this class's Normalize method to correct a value that exceeds the minimum or 
    ''' maximum value of this class.</remarks>
    Public Sub New(ByVal hours As Integer, ByVal minutes As Integer, ByVal seconds As Double)
        MyBase.New()
        ' Hours goes through this class's setter, which normalizes whole degrees and sets
        ' Hemisphere. Minutes and Seconds are not shadowed here, so they reach the base class
        ' without that handling.
        Me.Hours = hours
        Me.Minutes = minutes
        Me.Seconds = seconds

    End Sub

    ''' <summary>
    ''' Creates a new Longitude object and initializes its DecimalDegrees value based on the specified
    ''' sexagesimal values.  If a negative value is specified for the longitude, it MUST be in the Western
    ''' hemisphere, so the Hemisphere is set to West.
    ''' </summary>
    ''' <param name="hours">The number of hours (or degrees)</param>
    ''' <param name="minutes">The number of minutes (a value between 0 and 60)</param>
    ''' <param name="seconds">The number of seconds (a value between 0 and 60)</param>
    ''' <param name="hemisphere">The hemisphere (LongitudeHemisphere value - East or West).</param>
    ''' <remarks>All parameters (except Hemisphere) must have the same sign, or an ArgumentException will
    ''' be thrown.  Negative values represent the Western Hemisphere; positive values represent the Eastern 
    ''' Hemisphere.  Geometry class  values will automatically use this class's Normalize method to correct 
    ''' a value that exceeds the minimum or maximum value of this class.</remarks>
    Public Sub New(ByVal hours As Integer, ByVal minutes As Integer, ByVal seconds As Double, ByVal hemisphere As LongitudeHemisphere)
        ' The parts are summed as signed numbers: 104, 14 and 3.48 give 104 + 0.23333 +
        ' 0.00097 = 104.2343. Mixed signs change the magnitude, so -104, 14, 0 gives -103.7667
        ' before Hemisphere sets the sign.
        Me.New(hours + minutes / 60.0# + seconds / 3600.0#, hemisphere)
    End Sub

    ''' <summary>
    ''' Creates a new Longitude object and initializes its DecimalDegrees value based on the specified
    ''' sexagesimal values.  Negative values are automatically put in the Western hemisphere.  Both values
    ''' must have the same sign, or an ArgumentException will be thrown.  The Normalize method is used to 
    ''' automatically correct a value that exceeds the minimum or maximum values (180E to 180W).
    ''' </summary>
    ''' <param name="hours">The number of hours (or degrees)</param>
    ''' <param name="minutes">The number of decimal minutes (a value between 0.00000 and 60.00000)</param>
    ''' <remarks>Both parameters must have the same sign, or an ArgumentException will be thrown.  Negative 
    ''' values represent the Western Hemisphere; positive values represent the Eastern Hemisphere.  Geometry 
    ''' class values will automatically use this class's Normalize method to correct a value that exceeds 
    ''' the minimum or maximum value of this class.</remarks>
    Public Sub New(ByVal hours As Integer, ByVal minutes As Double)
        ' 90 and 33.825 give 90 + 33.825 / 60 = 90.56375; the sign of the sum chooses the
        ' hemisphere.
        Me.New(hours + minutes / 60.0#)
    End Sub

    ''' <summary>
    ''' Creates a new Longitude object and initializes its DecimalDegrees value based on the specified
    ''' sexagesimal values.
    ''' </summary>
    ''' <param name="hours">The number of hours (or degrees)</param>
    ''' <param name="minutes">The number of decimal minutes (a value between 0.00000 and 60.00000)</param>
    ''' <param name="hemisphere">The hemisphere (LongitudeHemisphere value - East or West).</param>
    ''' <remarks>Both parameters must have the same sign, or an ArgumentException will be thrown.  Negative 
    ''' values represent the Western Hemisphere; positive values represent the Eastern Hemisphere.  Geometry 
    ''' class values will automatically use this class's Normalize method to correct a value that exceeds 
    ''' the minimum or maximum value of this class.</remarks>
    Public Sub New(ByVal hours As Integer, ByVal minutes As Double, ByVal hemisphere As LongitudeHemisphere)
        Me.New(hours + minutes / 60.0#, hemisphere)
    End Sub

    Public Sub New(ByVal value As String)
        'This constructor initializes the Object with a string value specifying the value of the 
        'DecimalDegrees value.  These values can be decimal or sexagesimal values.
        '
        ' Examples (all produce the same result):
        ' Dim gc As New Longitude("90.56375")
        ' Dim gc As New Longitude("090° 33.825'")
        ' Dim gc As New Longitude("090° 33' 49.5""")
        ' Dim gc As New Longitude("90 33.825")
        ' Dim gc As New Longitude("90 33 49.5")
        Me.New(Parse(value).DecimalDegrees)

    End Sub

    ''' <summary>
    ''' Returns a value that indicates whether the value of the current Longitude object is equal to the 
    ''' value of a specified Angle object.  The equality of the two values is determined by comparing the
    ''' DecimalDegrees properties of the two objects.
    ''' </summary>
    ''' <param name="value">The Angle object to compare with the current Longitude object.</param>
    ''' <returns>True if the value of the current Longitude object is equal to the value of the obj parameter;
    ''' otherwise False.</returns>
    ''' <remarks>Note that only the DecimalDegrees values of the two objects are compared, not the Hemisphere
    ''' property values.  Two Longitude objects may be equal even if their Hemisphere values differ.</remarks>
    Public Overrides Overloads Function Equals(ByVal value As Angle) As Boolean
        Return Equals(value.DecimalDegrees)
    End Function

    ''' <summary>
    ''' Returns a value that indicates whether the value of the current Longitude object is equal to the 
    ''' value of a specified Longitude object.  The equality of the two values is determined by comparing the
    ''' DecimalDegrees properties of the two objects.
    ''' </summary>
    ''' <param name="value">The Longitude object to compare with the current Longitude object.</param>
    ''' <returns>True if the value of the current Longitude object is equal to the value of the obj parameter;
    ''' otherwise False.</returns>
    ''' <remarks>Note that only the DecimalDegrees values of the two objects are compared, not the Hemisphere
    ''' property values.  Two Longitude objects may be equal even if their Hemisphere values differ.</remarks>
    Public Overloads Function Equals(ByVal value As Longitude) As Boolean
        Return Equals(value.DecimalDegrees)
    End Function

    ''' <summary>
    ''' Returns a value that indicates whether the value of the current Longitude object is equal to the 
    ''' value of a specified Longitude object, rounded to the specified number of decimal places.
    ''' </summary>
    ''' <param name="value">The Longitude object to compare with the current Longitude object.</param>
    ''' <param name="precision">The number of decimal places used in the comparison.</param>
    ''' <returns>True if the value of the current Longitude object is equal to the value of the obj parameter;
    ''' otherwise False.</returns>
    ''' <remarks>Only the DecimalDegrees values of the two objects are compared, not the Hemisphere
    ''' property values.</remarks>
    Public Overloads Function Equals(ByVal value As Longitude, ByVal precision As Integer) As Boolean
        Return Equals(value.DecimalDegrees, precision)
    End Function

    ''' <summary>
    ''' Returns a value that indicates whether the value of the current Longitude object is equal to the 
    ''' decimal degree measurement specified.  The equality of the two values is determined by comparing the
    ''' DecimalDegrees property of this object and the value specified.
    ''' </summary>
    ''' <param name="value">The decimal degree value to compare with the current Longitude object.</param>
    ''' <returns>True if the value of the current Longitude object is equal to the value of the obj parameter;
    ''' otherwise False.</returns>
    ''' <remarks>The value specified is normalized with this class's Normalize method prior to being compared,
    ''' so values greater than 180 degrees or less than -180 degrees are automatically adjusted to fall within 
    ''' this range.  Two Longitude objects may be equal even if their Hemisphere values differ - only the
    ''' decimal degree measurement is used in the comparison.
    ''' </remarks>
    Public Overloads Overrides Function Equals(ByVal value As Double) As Boolean
        ' Four decimal places is 0.0001 degree, about 0.36 arc-seconds. Hemisphere takes no
        ' part in the comparison.
        Return Equals(value, 4)
    End Function

    Public Overrides Overloads Function Equals(ByVal value As Double, ByVal precision As Integer) As Boolean
        ' Both sides are rounded with Math.Round's default round-half-to-even. Values closer
        ' than the precision can still differ when they straddle a rounding step: at 4 places,
        ' 1.00004 and 1.00006 become 1.0000 and 1.0001. The argument is normalized first, so
        ' Equals(315) is true for -45.
        Return Math.Round(DecimalDegrees, precision) = Math.Round(Longitude.Normalize(value), precision)
    End Function

    ''' <summary>
    ''' Returns a value that indicates whether the value of the current Longitude object is equal to the 
    ''' value of a specified object.  The equality of the two values is determined by comparing the
    ''' DecimalDegrees properties of the two objects.
    ''' </summary>
    ''' <param name="value">The object to compare with the current Longitude.</param>
    ''' <returns>True if the value of the current Longitude object is equal to the value of the obj parameter;
    ''' otherwise False.</returns>
    ''' <remarks>Note that only the DecimalDegrees values of the two objects are compared, not the Hemisphere
    ''' property values.  Two Longitude objects may be equal even if their Hemisphere values differ.</remarks>
    Public Overrides Overloads Function Equals(ByVal value As Object) As Boolean
        ' Longitude is tested before Double, so both a Longitude and a boxed Double use the
        ' rounded comparison. Anything else, including Nothing and an Angle that is not a
        ' Longitude, goes to the base class.
        If TypeOf value Is Longitude Then
            Return Equals(CType(value, Longitude))
        ElseIf TypeOf value Is Double Then
            Return Equals(CType(value, Double))
        Else
            Return MyBase.Equals(value)
        End If
    End Function


    ''' <summary>
    ''' Calculates a hash value for this object.
    ''' </summary>
    ''' <returns>A hash value combining the decimal degrees and the hemisphere.</returns>
    Public Overrides Function GetHashCode() As Integer
        Return Me.DecimalDegrees.GetHashCode() Xor CType(Me.Hemisphere, Integer)
    End Function

    ''' <summary>
    ''' This shared/static procedure removes all multiples of 360 degrees from an integer value, and if the 
    ''' resulting value is outside the range -180 to 180 degrees, it is converted to be within this range.
    ''' </summary>
    ''' <param name="value">A decimal degree value.</param>
    ''' <returns>The resulting value.</returns>
    Public Shared Overloads Function Normalize(ByVal value As Integer) As Integer
        ' A whole-number input stays whole through the Double overload, so CInt loses nothing.
        Return CInt(Normalize(CType(value, Double)))
    End Function

    ''' <summary>
    ''' This shared/static procedure removes all multiples of 360 degrees from a decimal value, and if the 
    ''' resulting value is outside the range -180 to 180 degrees, it is converted to be within this range.
    ''' </summary>
    ''' <param name="value">A decimal degree value.</param>
    ''' <returns>The resulting value.</returns>
    Public Shared Overloads Function Normalize(ByVal value As Double) As Double
        ' VB Mod on a Double keeps the sign of the dividend, so the result lies strictly
        ' between -360 and 360: 725 gives 5 and -540 gives -180.
        value = value Mod 360.0#

        ' Both ends are inclusive, so +180 and -180 are both kept and remain distinct; Equals
        ' treats them as different values.
        If value <= 180.0# And value >= -180.0# Then
            Return value
        Else
            'Determine the number of times we need to add/subtract 180 from the value so that it falls within tolerance
            Dim t As Integer = CInt(value) \ 180
            ' t counts half-turns using CInt, which rounds rather than truncates. For 315, t
            ' is 1 and value becomes 135; for 359.6, CInt gives 360, so t is 2 and value
            ' becomes -0.4, already in range.
            value = value - (t * 180)

            'If there is a remainder and the new value still lies outside of the tolerance due to fractional rounding,
            'add/subtract an additional 180 degrees as neccessary so that it is within tolerance
            If value < 0.0# And Math.Abs(value) > 180.0# Then
                value = -(180.0# + value Mod 180.0#)
            ElseIf value > 180.0# Then
                value = 180.0# - value Mod 180.0#
            End If

            ' Only a t of 1 or -1 needs one more half-turn to reach the opposite side: 315
            ' gives 135 - 180 = -45, -230 gives -50 + 180 = 130, and 190 gives -170. With t of
            ' 2 or -2 a whole turn was already removed above.
            Select Case t
                Case 0
                    Return value
                Case -1, 1
                    Return value - t * 180
                Case Else
                    Return value
            End Select

        End If

    End Function

    ''' <summary>
    ''' This shared/static procedure converts a Longitude value that exceeds 180 degrees or is less than -180 degrees
    ''' (in absolute value) so that the value is within the +/- 180 degrees range.  For example, an original value of
    ''' +230 degrees would be converted to -130 degrees (the same longitude specified as a negative).</summary>
    ''' <param name="value">The Longitude value to normalize.</param>
    ''' <returns>A new, normalized Longitude object.</returns>
    ''' <remarks>This method is used internally by Geometry.Longitude to correct any values (specified via the
    ''' DecimalDegrees property of the object) if they fall outside of the allowed range.</remarks>
    Public Shared Overloads Function Normalize(ByVal value As Longitude) As Longitude
        ' The result is a new instance without the immutable flag, and its hemisphere comes
        ' from the sign, so a zero value marked West comes back East.
        Return New Longitude(Longitude.Normalize(value.DecimalDegrees))

    End Function

    ''' <summary>
    ''' Creates a clone of this Longitude object.
    ''' </summary>
    ''' <returns>A Longitude object that is a separate copy of this Longitude object.</returns>
    ''' <remarks>A Longitude object can be cloned by assigning the value of the object variable to another
    ''' object variable.  However, separate copies of the object are not created - if one object variable's
    ''' public field is set to a new value by one variable, it is reflected in all variables that hold a 
    ''' reference to that same object.  If you want to make a separate copy of the object (which must be done 
    ''' to store a value of a Longitude object in a model or dataset, and you want to ensure that the value 
    ''' stored is not changed when the original is changed) you must use the Clone method of this class 
    ''' to make a separate copy of the object.  In a nutshell: Longitude objects must be cloned, not referenced.
    ''' </remarks>
    Public Function Clone() As Longitude
        ' Only DecimalDegrees is copied. Hemisphere is derived again from the sign, so a West
        ' zero becomes East, and the immutable flag is not carried over.
        Return New Longitude(Me.DecimalDegrees)
    End Function

    ''' <summary>
    ''' Retrieves the latest known longitude from the GPS Receiver.
    ''' </summary>
    ''' <remarks>This feature requires that the GPS Receiver is connected and successfully detected,
    ''' or errors will occur when referencing this property.</remarks>
    Public Shared ReadOnly Property CurrentLongitude() As Longitude
        Get
            ' The value is read from the receiver on every access; nothing is cached here.
            Return Receiver.Position.Longitude
        End Get
    End Property

    ''' <summary>
    ''' Specifies the longitude in decimal degrees, where values >= 0 degrees represent the Eastern hemisphere 
    ''' and values &lt; 0 degrees represent the Western hemisphere.  Values less than -180 degrees or greater than 180
    ''' degrees are normalized such that they fall between -180 and +180 degrees, using the Normalize method of this
    ''' class (Longitude).  For example, if a longitude value of 190 degrees is specified, this value is normalized
    ''' to be 170 degrees West (-170 degrees decimal degrees).  Changing the DecimalDegrees or Hours value automatically
    ''' changes the Hemisphere property so that it is appropriate for the value specified
    ''' </summary>
    ''' <remarks>If this value is changed to an appropriate non-zero value, the Hemisphere value is automatically set to
    ''' marry the primary Longitude value; in other words, if a negative number is set, the hemisphere is automatically changed to
    ''' West; if a positive number is specified, the hemisphere will be East.</remarks>
    Public Shadows Property DecimalDegrees() As Double
        Get
            Return MyBase.DecimalDegrees

        End Get
        Set(ByVal Value As Double)
            ' This property shadows the base property rather than overriding it. Normalization
            ' and the hemisphere update therefore run only when the object is used through a
            ' Longitude reference; assignment through an Angle-typed reference reaches the
            ' base setter directly.
            Value = Longitude.Normalize(Value)
            ' Returning early when the normalized value is unchanged is what ends the mutual
            ' calls between this setter and the Hemisphere setter. It also means an unchanged
            ' value never updates Hemisphere, so a zero value can keep West.
            If MyBase.DecimalDegrees = Value Then Exit Property

            MyBase.DecimalDegrees = Value

            ' NaN fails both comparisons, so it is stored with the hemisphere left unchanged.
            If MyBase.DecimalDegrees < 0.0# Then
                Hemisphere = LongitudeHemisphere.West
            ElseIf MyBase.DecimalDegrees >= 0.0# Then
                Hemisphere = LongitudeHemisphere.East
            End If
        End Set
    End Property

    Public Shadows Property Hours() As Integer
        Get
            Return MyBase.Hours

        End Get
        Set(ByVal Value As Integer)
            ' Hours is normalized as whole degrees before the comparison, so 200 becomes -160
            ' and 540 becomes 180. Like DecimalDegrees, this property shadows the base, so
            ' only assignments through a Longitude reference run this code.
            Value = Longitude.Normalize(Value)
            If MyBase.Hours = Value Then Exit Property

            MyBase.Hours = Value

            If MyBase.Hours < 0 Then
                Hemisphere = LongitudeHemisphere.West
            ElseIf MyBase.Hours >= 0 Then
                Hemisphere = LongitudeHemisphere.East
            End If
        End Set
    End Property


    ReadOnly Property IsImmutable() As Boolean
        Get
            Return pIsImmutable
        End Get
    End Property

    ''' <summary>
    ''' Indicates whether the Longitude falls in the East or West hemisphere.
    ''' </summary>
    ''' <remarks>If this value is changed, then the decimal degrees value is from now on interpreted as
    ''' that value.  If the value specified does not change the hemisphere because the value is already
    ''' in the same hemisphere that is being specified, then the DecimalDegrees value is changed to absolute 
    ''' value.
    ''' </remarks>
    Public Property Hemisphere() As LongitudeHemisphere
        Get
            Return lHemisphere

        End Get
        Set(ByVal Value As LongitudeHemisphere)
            If IsImmutable Then Throw New ImmutableObjectException()
            ' The field is stored before DecimalDegrees is rewritten because the
            ' DecimalDegrees setter exits without touching the hemisphere when the value does
            ' not change. For example, setting West on 0 leaves 0 with West. Values other than
            ' East and West are stored with the degrees left as they are.
            lHemisphere = Value
            Select Case Value
                Case LongitudeHemisphere.West
                    'Make the DecimalDegrees value a negative number if the hemisphere is the Western hemisphere
                    DecimalDegrees = -Math.Abs(DecimalDegrees)
                Case LongitudeHemisphere.East
                    'Make the DecimalDegrees value positive because in the Eastern hemisphere (if it isn't already positive)
                    DecimalDegrees = Math.Abs(DecimalDegrees)
            End Select

        End Set
    End Property

    ''' <summary>
    ''' Parses a text string for a valid longitude value and returns a Longitude object accordingly.
    ''' </summary>
    ''' <param name="value">The text string to be parsed.</param>
    ''' <returns>A Longitude object initialized according to the text string.</returns>
    ''' <remarks>The text string should resemble a decimal or a sexagesimal value.  Values lower than -180
    ''' degrees or higher than +180 degrees will be normalized by the Normalize method of this class.
    ''' This method is typically used to create a new Longitude object.  Examples:
    ''' 
    ''' Dim lon as Longitude = Longitude.Parse("-104.2343") ' Decimal value
    ''' 
    ''' ' Sexagesimal values (all represent same number)
    ''' Dim lon as Longitude = Longitude.Parse("W104° 14.058'")
    ''' Dim lon as Longitude = Longitude.Parse("W104° 14 3.48")
    ''' Dim lon as Longitude = Longitude.Parse("W104 14 3.48")
    ''' Dim lon as Longitude = Longitude.Parse("104 14.058 W")
    ''' Dim lon as Longitude = Longitude.Parse("104 14 3.48 W")
    ''' Dim lon as Longitude = Longitude.Parse("10414.0580 W")
    ''' Dim lon as Longitude = Longitude.Parse("10414.0580w")
    ''' </remarks>
    Public Shared Function Parse(ByVal value As String) As Longitude
        'This function initializes the Object with a string value specifying the value of the 
        'DecimalDegrees value.  These values can be decimal or sexagesimal values.
        '
        ' Examples (all produce the same result):
        ' Dim gc As Longitude = Longitude.Parse("-104.2343") ' Decimal value
        ' Dim gc As Longitude = Longitude.Parse("W104° 14.058'")
        ' Dim gc As Longitude = Longitude.Parse("W104° 14 3.48")
        ' Dim gc As Longitude = Longitude.Parse("W104 14 3.48")
        ' Dim gc As Longitude = Longitude.Parse("104 14.058 W")
        ' Dim gc As Longitude = Longitude.Parse("104 14 3.48 W")
        ' Dim gc As Longitude = Longitude.Parse("10414.0580 W")
        ' Dim gc As Longitude = Longitude.Parse("10414.0580w")

        ' If a value is not specified, throw an ArgumentNullException
        If value Is Nothing = True Or value = "" Then
            ' VB string comparison treats Nothing as equal to "", so the non-short-circuit Or
            ' does not fail on Nothing.
            Throw New ArgumentNullException("value", "The Parse method requires a decimal or sexagesimal measurement.")
        End If

        ' Failures inside the Try, including the ArgumentExceptions thrown below, reach the
        ' caller wrapped in a new ArgumentException with the original as InnerException. The
        ' empty-text check above stays outside, so that case keeps its ArgumentNullException.
        Try
            ' This stays 0 when no letter is found; the "> 0" tests below treat 0 as no
            ' hemisphere given.
            Dim parsedHemisphere As LongitudeHemisphere
            Dim loc As Longitude = New Longitude
            ' Degree, minute and second marks become spaces, and double spaces collapse once,
            ' so "090° 33' 49.5"" becomes "090 33 49.5". A single pass turns a run of four
            ' spaces into two, which Split then reads as an empty piece. Upper-casing lets "w"
            ' match below.
            value = value.ToUpper(Globalization.CultureInfo.InvariantCulture).Replace("°", " ").Replace("'", " ").Replace("""", " ").Replace("  ", " ").Trim()

            'If the hemisphere is specified, analyze it.  If it specifies North or South, throw an ArgumentException
            'because that's not appropriate for a longitude value.
            If value.ToUpper(Globalization.CultureInfo.InvariantCulture).IndexOf("E") <> -1 Then
                parsedHemisphere = LongitudeHemisphere.East
                value = value.Replace("E", "").Trim()
            ElseIf value.ToUpper(Globalization.CultureInfo.InvariantCulture).IndexOf("W") <> -1 Then
                parsedHemisphere = LongitudeHemisphere.West
                value = value.Replace("W", "").Trim()
            ElseIf value.IndexOf("N") <> -1 Or value.IndexOf("S") <> -1 Then
                Throw New ArgumentException("The hemisphere specified indicates a longitude but a latitude is expected.", "value")
            End If


            'Now that the degree symbols, quotation marks, etc. have been removed, analyze the pieces...
            Dim pieces() As String = value.Split(" "c)
            Select Case pieces.Length
                Case 0
                    Return Longitude.PrimeMeridian
                Case 1
                    'If there is one piece, then we have a decimal value.  For backwards compatibility with
                    'previous versions, check for indicator(s) of a sexagesimal value based on a 7-digit length
                    'value that is (probably) not a decimal value.  If the text segment is 7 digits then it could
                    'be dddmmss, so try to interpret it as that.
                    If pieces(0).Length = 7 And pieces(0).IndexOf(Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator) = -1 Then
                        loc.Hours = CInt(pieces(0).Substring(0, 3))
                        loc.Minutes = CInt(pieces(0).Substring(3, 2))
                        loc.Seconds = CDbl(Receiver.ToLocalCulture(pieces(0).Substring(5, 2)))
                    ElseIf pieces(0).IndexOf(".") = 5 Then
                        ' Five digits before the point are packed dddmm.mmmm: "10414.0580" is 104° 14.058'.
                        loc.Hours = CInt(pieces(0).Substring(0, 3))
                        loc.DecimalMinutes = CDbl(Receiver.ToLocalCulture(pieces(0).Substring(3)))
                    Else
                        loc.DecimalDegrees = CDbl(Receiver.ToLocalCulture(pieces(0)))
                    End If

                    ' The letter is applied after the number and overrides its sign:
                    ' "W104.2343" gives -104.2343.
                    If parsedHemisphere > 0 Then loc.Hemisphere = parsedHemisphere
                Case 2
                    'If there are two pieces, the value is probably degrees & decimal minutes.
                    'Check to see if one of the parts contains a decimal.  If so, flag it as an error because
                    'the values can only contain a decimal in the right-most portion (biggest fraction).
                    If pieces(0).IndexOf(Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator) <> -1 Then
                        Throw New ArgumentException("Only the right-most portion of a sexagesimal measurement can be a fractional value.", "value")
                    End If

                    ' Degrees are set before decimal minutes: "W104 14.058" gives 104° and
                    ' 14.058', then West.
                    loc.Hours = CInt(pieces(0))
                    loc.DecimalMinutes = CDbl(Receiver.ToLocalCulture(pieces(1)))
                    If parsedHemisphere > 0 Then loc.Hemisphere = parsedHemisphere
                Case 3
                    'If there are three pieces, the value is probably degrees, minutes, and seconds.
                    'Check to see if two of the parts contains a decimal.  If so, flag it as an error because
                    'the values can only contain a decimal in the right-most portion (biggest fraction).
                    If pieces(0).IndexOf(Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator) <> -1 Then
                        Throw New ArgumentException("Only the right-most portion of a sexagesimal measurement can be a fractional value.", "value")
                    End If
                    If pieces(1).IndexOf(Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator) <> -1 Then
                        Throw New ArgumentException("Only the right-most portion of a sexagesimal measurement can be a fractional value.", "value")
                    End If

                    ' The order is degrees, then whole minutes, then seconds; only seconds may
                    ' be fractional.
                    loc.Hours = CInt(pieces(0))
                    loc.Minutes = CInt(pieces(1))
                    loc.Seconds = CDbl(Receiver.ToLocalCulture(pieces(2)))
                    If parsedHemisphere > 0 Then loc.Hemisphere = parsedHemisphere
                Case 4
                    'If there are four pieces, the value is probably degrees, minutes, and seconds.
                    'Check to see if two of the parts contains a decimal.  If so, flag it as an error because
                    'the values can only contain a decimal in the right-most portion (biggest fraction).
                    'The fourth parameter is the hemisphere.
                    If pieces(0).IndexOf(Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator) <> -1 Then
                        Throw New ArgumentException("Only the right-most portion of a sexagesimal measurement can be a fractional value.", "value")
                    End If
                    If pieces(1).IndexOf(Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator) <> -1 Then
                        Throw New ArgumentException("Only the right-most portion of a sexagesimal measurement can be a fractional value.", "value")
                    End If

                    loc.Hours = CInt(pieces(0))
                    loc.Minutes = CInt(pieces(1))
                    loc.Seconds = CDbl(Receiver.ToLocalCulture(pieces(2)))

                    'Set the hemisphere from the fourth piece.  Verify that the value specified is either E or W 
                    'and not N or S, or an exception will be thrown.
                    Select Case pieces(3).ToUpper(Globalization.CultureInfo.InvariantCulture)
                        ' A fourth piece that is none of E, W, N or S matches no case and is
                        ' ignored, leaving the hemisphere taken from the sign.
                        Case "E"
                            loc.Hemisphere = LongitudeHemisphere.East
                        Case "W"
                            loc.Hemisphere = LongitudeHemisphere.West
                        Case "N", "S"
                            Throw New ArgumentException("The hemisphere specified indicates a longitude but a latitude is expected.", "value")
                    End Select

                Case Else
                    ' More than four space-separated pieces cannot be mapped to degrees,
                    ' minutes, seconds and hemisphere.
                    Throw New ArgumentException("Extra characters were encountered while parsing an angular measurement.  Only hours, minutes, and seconds are allowed.")
            End Select

            Return loc
        Catch ex As Exception
            Throw New ArgumentException("The specified text was not identified as a valid latitude.", ex)
        End Try


    End Function

    ''' <summary>
    ''' Returns the value of the object as a string initialized with default formatting (same as format "G").
    ''' </summary>
    ''' <returns>The current DecimalDegrees property's value as a text string.</returns>
    ''' <remarks>The format "G" is equivalent to the format "hhh°mm'ss.ssss\I" restricted to the width of 
    ''' the hours (or degrees) value. You can also use Me.{Hemisphere}.ToString() or 
    ''' Me.{Hemisphere}.ToString("format") to control the formatting of each of the pieces. The
    ''' default Hemisphere.ToString string is "{Direction} {value}".  See the examples below for the methods you
    ''' can use to format the ToString in this and other ways.</remarks>
    ''' <example>This example demonstrates how to set longitude and change its string format. 
    ''' <code language="VB">
    ''' ' Create a longitude and set the DecimalDegrees, minutes and seconds.
    ''' Dim lon As New Longitude
    ''' lon.DecimalDegrees     ' Value: 0.0
    ''' lon.Hours = -20        ' Value:-20.0 This sign must agree with other values set
    ''' lon.Minutes = 30       ' Value:-20 30' Again, use the same sign as other values set!
    ''' lon.{Hemisphere} = Hemisphere.West   ' Resets the DecimalDegrees value to be negative.
    ''' 
    ''' ' Change the string format.
    ''' lon.ToString("ddd°mm'ss.ss\""")  ' Value: "020°30'00.00\""
    ''' lon.ToString("mmm' dd.ddd\")       ' Value: "030' 20.500\"
    ''' lon.ToString("s, mm, hh\I")        ' Value: "0, 30, 020W"
    ''' </code>
    ''' </example>
    Public Overrides Function ToString() As String
        ' "g" is upper-cased in ToString(format, provider), so this matches "G".
        Return ToString("g")

    End Function

    ''' <summary>
    ''' Returns the value as a string, formatted by the specified format.
    ''' </summary>
    ''' <param name="format">A string with one or more formatting letters, as defined below.
    ''' </param>
    ''' <returns>String representing the ouput format.</returns>
    ''' <remarks>Letters create placeholders for the output values using the proper case of the letter:
    ''' 'D' - Decimal degrees value
    ''' 'T' - Decimal minutes value
    ''' 'H' - Hours (or degrees) value
    ''' 'M' - Minutes value (of a sexagesimal value)
    ''' 'S' - Seconds value (of a sexagesimal value)
    ''' 'U' - Tenths of Minutes
    ''' 'V' - Hundredths of Minutes
    ''' 'W' - Thousandths of Minutes
    ''' 'X' - Ten thousandths of Minutes
    ''' 'Y' - Tenths of Seconds
    ''' 'Z' - Hundredths of Seconds
    ''' 'I' - Hemisphere (only format as 'I','II','III' to control width.  
    ''' Other characters - Literals (slash, decimal, apostrophe, quotation mark)
    ''' \ - Escape character
    ''' A letter that is repeated multiple times creates a placeholder with the resulting width, and the
    ''' value is zero-filled or space-filled if necessary. Only a contiguous part of the format is recognized:
    ''' 'hhh°mm'ss.ss\Dir' is correct, as is 'hhh°mm'ss.ssDir' and 'hhh°mm'ss.ss'
    ''' 'hhh°mm.mmmDIR' is NOT valid because it contains both a 'S' format and a 'M' format.
    ''' "dd.ddddddDirection" is incorrect because the case of each component is inconsistent, and "Direction"
    ''' is incorrect because you can only specify "I", "II", or "III" for the hemisphere width definition.
    ''' </remarks>
    Public Overloads Overrides Function ToString(ByVal format As String) As String
        Return ToString(format, Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Returns the value as a string, formatted by the specified format.
    ''' </summary>
    ''' <param name="format">A string with one or more formatting letters, as defined below.
    ''' </param>
    ''' <param name="formatProvider">The format provider passed to the base class formatting.</param>
    ''' <returns>String representing the ouput format.</returns>
    ''' <remarks>Letters create placeholders for the output values using the proper case of the letter:
    ''' 'D' - Decimal degrees value
    ''' 'T' - Decimal minutes value
    ''' 'H' - Hours (or degrees) value
    ''' 'M' - Minutes value (of a sexagesimal value)
    ''' 'S' - Seconds value (of a sexagesimal value)
    ''' 'U' - Tenths of Minutes
    ''' 'V' - Hundredths of Minutes
    ''' 'W' - Thousandths of Minutes
    ''' 'X' - Ten thousandths of Minutes
    ''' 'Y' - Tenths of Seconds
    ''' 'Z' - Hundredths of Seconds
    ''' 'I' - Hemisphere (only format as 'I','II','III' to control width.  
    ''' Other characters - Literals (slash, decimal, apostrophe, quotation mark)
    ''' \ - Escape character
    ''' A letter that is repeated multiple times creates a placeholder with the resulting width, and the
    ''' value is zero-filled or space-filled if necessary. Only a contiguous part of the format is recognized:
    ''' 'hhh°mm'ss.ss\Dir' is correct, as is 'hhh°mm'ss.ssDir' and 'hhh°mm'ss.ss'
    ''' 'hhh°mm.mmmDIR' is NOT valid because it contains both a 'S' format and a 'M' format.
    ''' "dd.ddddddDirection" is incorrect because the case of each component is inconsistent, and "Direction"
    ''' is incorrect because you can only specify "I", "II", or "III" for the hemisphere width definition.
    ''' </remarks>
    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As System.IFormatProvider) As String

        Try
            'If the format is "G" or "g" then use the default string value formatting.
            'All pieces formatted to have maximum accuracy.  
            'hhh°00'00.0000"W
            If format.ToUpper(Globalization.CultureInfo.InvariantCulture) = "G" Then format = "hhh°mm'ss" & Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator & "ssss""i"

            'Call the base class's ToString function to parse out what we expect the base class' version of this function
            'to parse out.  Because Latitude precedes Longitude alphabetically, the "I/i" idicator is used for the 
            'hemisphere rather than "N".  The I needs to be replaced with the direction string corresponding to the hemisphere.
            format = MyBase.ToString(format, formatProvider)

            'Replace any indicator of the HEMISPHERE (a string that lists "I" a number of times from 1 to 3)
            'with the Hemisphere's ToString string.
            Dim pos As Integer = format.IndexOf("I")
            If pos > -1 Then
                Dim lastPos As Integer = format.LastIndexOf("I")
                ' The width is the span from the first to the last "I". A width of 1 gives the
                ' first letter of the enum name ("E" or "W"); a width of 3 gives the whole
                ' name ("East" or "West"). Any other width leaves the letters in place.
                Dim widthFormat As String = format.Substring(pos, lastPos - pos + 1)
                Select Case widthFormat.Length
                    Case 1
                        format = format.Replace("I", Me.Hemisphere.ToString.Substring(0, 1))
                    Case 3
                        format = format.Replace("III", Me.Hemisphere.ToString())
                End Select
            End If

            Return format
        Catch ex As Exception
            Throw New ArgumentException("Invalid string format for ToString method.", ex)
        End Try

    End Function

End Class
