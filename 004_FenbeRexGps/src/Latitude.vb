Option Strict On
Option Explicit On

''' <summary>
''' Keeps DecimalDegrees within -90 to 90 by normalizing every assignment, and sets Hemisphere from
''' its sign. The shared members are built through the Friend constructor with the immutable flag
''' set.
''' </summary>
<Serializable()> _
Public Class Latitude
    Inherits Angle
    Implements System.Runtime.Serialization.ISerializable

#Region " Class Level Declarations "

    ''' <summary>
    ''' Thrown by Normalize when the half-turn count is outside -1 to 1.
    ''' </summary>
    Friend Const NormalizeError As String = _
    "The System.Decimal.Remainder method returned a Single.NaN or Double.NaN value."
#End Region

#Region " Shared Public Properties "

    ''' <summary>Represents the location of the geographic center of the Earth. Its decimal degrees value is equal to 0.</summary>
    ''' <value>An instance of <see cref="Latitude">Latitude</see> equal to 0.0.</value>
    ''' <remarks>EQUATOR = latitude 0.0°.</remarks>
    Public Shared ReadOnly Equator As New Latitude(0.0, True)
    ''' <summary>Identifies the latitude of the Tropic of Capricorn, accepted by the International Astronomical Union as 23.5° S (-23.5°). It is the most southern parallel on the earth where the sun is directly overhead.</summary>
    ''' <value>The <see cref="Latitude">Latitude</see> of the Tropic of Capricorn.</value>
    ''' <remarks>TROPIC OF CAPRICORN = latitude 23.5° S.</remarks>
    Public Shared ReadOnly TropicOfCapricorn As New Latitude(-23.5, True)
    ''' <summary>Identifies the latitude of the Tropic of Cancer, accepted by the International Astronomical Union as 23.5° N. It is the most northern parallel on the earth where the sun is directly overhead.</summary>
    ''' <value>The <see cref="Latitude">Latitude</see> of the Tropic of Cancer.</value>
    ''' <remarks>TROPIC OF CANCER = latitude 23.5° N.</remarks>
    Public Shared ReadOnly TropicOfCancer As New Latitude(23.5, True)
    ''' <summary>Identifies the latitude of the North Pole, which is also 90° N.</summary>
    ''' <value>An instance of <see cref="Latitude">Latitude</see> equal to 90.0.</value>
    ''' <remarks>NORTH POLE = latitude 90.0° N.</remarks>
    Public Shared ReadOnly NorthPole As New Latitude(90.0, True)
    ''' <summary>Identifies the latitude of the South Pole, which is also 90° S.</summary>
    ''' <value>An instance of <see cref="Latitude">Latitude</see> equal to -90.0.</value>
    ''' <remarks>SOUTH POLE = latitude 90.0° S.</remarks>
    Public Shared ReadOnly SouthPole As New Latitude(-90.0, True)

    ''' <summary>Represents the lowest possible value object of the Latitude class. The value of this member is -90 decimal degrees.</summary>
    ''' <value>An instance of <see cref="Latitude">Latitude</see> equal to -90.0.</value>
    Public Shared ReadOnly Minimum As New Latitude(-90.0, True)
    ''' <summary>Represents the largest possible value object of the Latitude class. The value of this member is +90 decimal degrees.</summary>
    ''' <value>An instance of <see cref="Latitude">Latitude</see> equal to +90.0.</value>
    Public Shared ReadOnly Maximum As New Latitude(90.0, True)

#End Region

#Region " Class Constructors "

    Public Sub New()
        lHemisphere = LatitudeHemisphere.North
    End Sub

    ''' <param name="decimalDegrees">The number of decimal degrees that the <see cref="Latitude">Latitude</see> object is to represent.</param>
    ''' <remarks>Decimal degrees format consists of a number between -90 and 90, which includes all numbers and decimals. 
    ''' </remarks>
    Public Sub New(ByVal decimalDegrees As Double)
        lHemisphere = LatitudeHemisphere.North
        ' The hemisphere is set before the value because a value equal to the current one leaves
        ' the setter early without deriving a hemisphere. New(0.0) therefore reports North.
        Me.DecimalDegrees = decimalDegrees
    End Sub

    ''' <remarks>This is the internal constructor that allows the creation of immutable shared members defined by this class.</remarks>
    Friend Sub New(ByVal decimalDegrees As Double, ByVal isImmutable As Boolean)
        lHemisphere = LatitudeHemisphere.North
        Me.DecimalDegrees = decimalDegrees
        ' The flag is set after the value is in place, so the assignment happens while the
        ' instance is still mutable.
        pIsImmutable = isImmutable
    End Sub

    Public Sub New(ByVal angle As Angle)
        lHemisphere = LatitudeHemisphere.North
        ' The source angle's degrees go through Normalize, so an angle of 100 gives 80.
        Me.DecimalDegrees = angle.DecimalDegrees
    End Sub

    Public Sub New(ByVal decimalDegrees As Double, ByVal hemisphere As LatitudeHemisphere)
        ' The hemisphere is applied after the value and overrides its sign: -10 with North gives
        ' 10.
        Me.New(decimalDegrees)
        Me.Hemisphere = hemisphere
    End Sub


    ''' <param name="hours">The number of degrees in the sexagesimal (base-60) measure.</param>
    ''' <param name="minutes">The number of minutes (less tah 60) in the sexagesimal (base-60) measure.</param>
    ''' <param name="seconds">The number of seconds (less tah 60) in the sexagesimal (base-60) measure.</param>
    ''' <remarks>The sexagesimal latitude units can be expressed as degrees, minutes, and seconds. The minutes and seconds are base-60 divisions of the degree, and are treated as such when performing arithmetic. Possible parameter values would be the number 34, 13, and 54.2396, which might represent 34° 13' 54.2396" latitude.</remarks>
    Public Sub New(ByVal hours As Integer, ByVal minutes As Integer, ByVal seconds As Double)
        ' Hours is assigned first. Its setter normalizes it and derives the hemisphere before
        ' minutes and seconds are set.
        lHemisphere = LatitudeHemisphere.North
        Me.Hours = hours
        Me.Minutes = minutes
        Me.Seconds = seconds
    End Sub

    ''' <param name="hours">The number of degrees in the sexagesimal (base-60) measure.</param>
    ''' <param name="minutes">The number of minutes (less tah 60) in the sexagesimal (base-60) measure.</param>
    ''' <param name="seconds">The number of seconds (less tah 60) in the sexagesimal (base-60) measure.</param>
    ''' <remarks>The sexagesimal latitude units can be expressed as degrees, minutes, and seconds. The minutes and seconds are base-60 divisions of the degree, and are treated as such when performing arithmetic. Possible parameter values would be the number 34, 13, 54.2396, and LatitudeHemisphere.North, which might represent 34° 13' 54.2396" N latitude.</remarks>
    Public Sub New(ByVal hours As Integer, ByVal minutes As Integer, ByVal seconds As Double, ByVal hemisphere As LatitudeHemisphere)
        ' Minutes and seconds are added with floating division: 34, 13, 54.2396 gives 34.2317332.
        ' With negative hours they are still added, so -34, 13, 0 gives -33.7833 before the
        ' hemisphere sets the sign.
        Me.New(hours + (minutes / 60) + (seconds / 3600), hemisphere)
    End Sub

    ''' <param name="hours">The number of degrees in the sexagesimal (base-60) measure.</param>
    ''' <param name="minutes">The number of minutes, expressed in decimal format (less tah 60), of the sexagesimal (base-60) measure.</param>
    ''' <remarks>The sexagesimal latitude units can be expressed as degrees and minutes, expressed in decimal notation. Possible parameter values would be the number 34 and 13.4565, which might represent 34° 13.4565' latitude.</remarks>
    Public Sub New(ByVal hours As Integer, ByVal minutes As Double)
        ' 34 and 13.4565 give 34 + 0.224275 = 34.224275.
        Me.New(hours + (minutes / 60))
    End Sub

    ''' <param name="hours">The number of degrees in the sexagesimal (base-60) measure.</param>
    ''' <param name="minutes">The number of minutes, expressed in decimal format (less tah 60), of the sexagesimal (base-60) measure.</param>
    ''' <param name="hemisphere">A member of the LatitudeHemisphere enumeration, providing a value of either North or South.</param>
    ''' <remarks>The sexagesimal latitude units can be expressed as degrees and minutes, expressed in decimal notation. Possible parameter values would be the number 34 and 13.4565, which might represent 34° 13.4565' latitude.</remarks>
    Public Sub New(ByVal hours As Integer, ByVal minutes As Double, ByVal hemisphere As LatitudeHemisphere)
        Me.New(hours + (minutes / 60), hemisphere)
    End Sub

    ''' <exception cref="ArgumentNullException">Thrown when the specified value parameter is <c>null</c> or is equal to the empty string ("").</exception>
    ''' <exception cref="ArgumentException">Thrown when the parsing method has determined that the specified value does not correspond to a vaid angle measurement format.</exception>
    ''' <param name="value">A string that contains a number in base-10 (decimal text) or base-60 (sexagesimal text) format, such as might be parsed from "72" or "34°32'12.764559""</param>
    Public Sub New(ByVal value As String)
        ' Only the parsed degrees are kept, so the hemisphere is derived again from their sign.
        Me.New(Latitude.Parse(value).DecimalDegrees)
    End Sub


#Region " ISerializable Constructor "

#If Not _MyType = "CompactFramework" Then

    ''' <remarks>This signature is used during descrialization of a <see cref="Latitude">Latitude</see> object. It is sometimes called the ISerializable constructor. You shouldn't use it directly. </remarks>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
                      ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Hemisphere is restored after the degrees, so a stored 0 with South comes back as South.
        ' The key names must match those written in GetObjectData.
        lHemisphere = LatitudeHemisphere.North
        Me.DecimalDegrees = info.GetDouble("DecimalDegrees")
        Me.Hemisphere = CType(info.GetInt32("Hemisphere"), LatitudeHemisphere)
    End Sub

#End If

#End Region

#End Region

#Region " Shared Public Properties and Methods "

    Public Shared ReadOnly Property CurrentLatitude() As Latitude
        Get
            Return Receiver.Position.Latitude
        End Get
    End Property

    Public Shared Function GetUtmZoneLetter(ByVal value As Latitude) As Gps.UtmZone
        Return value.UtmZoneLetter
    End Function

    ''' <summary>
    ''' Bands are 8° wide from -80 upward, except X, which spans 72 to 84 inclusive. Tests run from
    ''' north to south and the first match wins.
    ''' </summary>
    Public ReadOnly Property UtmZoneLetter() As UtmZone
        Get
            If Me.DecimalDegrees >= 72 And Me.DecimalDegrees <= 84 Then Return UtmZone.X
            If Me.DecimalDegrees >= 64 And Me.DecimalDegrees < 72 Then Return UtmZone.W
            If Me.DecimalDegrees >= 56 And Me.DecimalDegrees < 64 Then Return UtmZone.V
            If Me.DecimalDegrees >= 48 And Me.DecimalDegrees < 56 Then Return UtmZone.U
            If Me.DecimalDegrees >= 40 And Me.DecimalDegrees < 48 Then Return UtmZone.T
            If Me.DecimalDegrees >= 32 And Me.DecimalDegrees < 40 Then Return UtmZone.S
            If Me.DecimalDegrees >= 24 And Me.DecimalDegrees < 32 Then Return UtmZone.R
            If Me.DecimalDegrees >= 16 And Me.DecimalDegrees < 24 Then Return UtmZone.Q
            If Me.DecimalDegrees >= 8 And Me.DecimalDegrees < 18 Then Return UtmZone.P


            If Me.DecimalDegrees >= 0 And Me.DecimalDegrees < 8 Then Return UtmZone.N
            If Me.DecimalDegrees >= -8 And Me.DecimalDegrees < 0 Then Return UtmZone.M
            If Me.DecimalDegrees >= -16 And Me.DecimalDegrees < -8 Then Return UtmZone.L
            If Me.DecimalDegrees >= -24 And Me.DecimalDegrees < -16 Then Return UtmZone.K
            If Me.DecimalDegrees >= -32 And Me.DecimalDegrees < -24 Then Return UtmZone.J

            If Me.DecimalDegrees >= -40 And Me.DecimalDegrees < -32 Then Return UtmZone.H
            If Me.DecimalDegrees >= -48 And Me.DecimalDegrees < -40 Then Return UtmZone.G
            If Me.DecimalDegrees >= -56 And Me.DecimalDegrees < -48 Then Return UtmZone.F
            If Me.DecimalDegrees >= -64 And Me.DecimalDegrees < -56 Then Return UtmZone.E
            If Me.DecimalDegrees >= -72 And Me.DecimalDegrees < -64 Then Return UtmZone.D
            If Me.DecimalDegrees >= -80 And Me.DecimalDegrees < -72 Then Return UtmZone.C

            ' Reached for values above 84, below -80, and for NaN, which fails every comparison.
            Throw New GpsException("No UTM designator can be calculated because the latitude is greater than 80° or less than -80°.")
        End Get
    End Property

    ''' <summary>Limits a value to within an integral value between -90 and and 90, such as 361 degrees to 1 degree, -91 degrees to -1 degree, and greater than 89 degrees to 90 degrees.</summary>
    ''' <param name="value">The value to be limited to within the range of -90 to 90.</param>
    ''' <returns>An integer </returns>
    Public Shared Function Normalize(ByVal value As Integer) As Integer
        ' The double result is rounded by CInt: 100 gives 80.
        Return CInt(Latitude.Normalize(CDbl(value)))
    End Function

    ''' <summary>Limits a value to within an value between -90 and and 90, such as 361 degrees to 1 degree, -91 degrees to -1 degree, and greater than 89 degrees to 90 degrees.</summary>
    ''' <param name="value">The value to be limited to within the range of -90 to 90.</param>
    ''' <returns>The limited measurement in decimal degrees.</returns>
    Public Shared Function Normalize(ByVal value As Double) As Double
        ' Mod keeps the sign of the dividend: 370 gives 10 and -370 gives -10, and both are
        ' returned by the range check below.
        value = value Mod 360
        ' Both ends pass unchanged, so Minimum and Maximum keep -90 and 90.
        If value <= 90.0# And value >= -90.0# Then Return value
        ' Counts half-turns. Fix drops the fraction before the integer division, so 200 gives 1,
        ' 359.7 gives 1 (not 2) and -100 gives 0.
        Dim multiplier As Integer = CInt(Fix(value)) \ 180

        ' 200 becomes 20 and 300 becomes 120. Values between 90 and 180 are left for the
        ' reflection below.
        value -= (multiplier * 180)

        ' Reflects past the pole: -100 becomes -(90 + -10) = -80, and 100 becomes 90 - 10 = 80.
        If value < 0 And Math.Abs(value) > 90 Then
            value = -(90.0# + (value Mod 90.0#))
        ElseIf value > 90 Then
            value = 90.0# - (value Mod 90.0#)
        End If

        Select Case multiplier
            Case 0
                Return value
            ' A half-turn lands on the opposite side, so the sign flips: 200 gives -20 and 300
            ' gives -60.
            Case -1, 1
                Return value * -1

            Case Else
                Throw New GpsException(Latitude.NormalizeError)
        End Select

    End Function

    ''' <summary>Returns a new <see cref="Latitude">Latitude</see> object instance that has been limited to between -90 and 90, positive and negative, respectively.</summary>
    ''' <param name="value">The <see cref="Latitude">Latitude</see> object to modify.</param>
    ''' <returns>A <see cref="Latitude">Latitude</see> object that represents the limited measurement.</returns>
    Public Shared Function Normalize(ByVal value As Latitude) As Latitude
        ' Returns a new instance that is not marked immutable. The argument is left unchanged.
        Return New Latitude(Latitude.Normalize(value.DecimalDegrees))
    End Function

    Public Overloads Function Equals(ByVal value As Latitude) As Boolean
        Return Me.Equals(CType(value, Angle))
    End Function

    Public Overloads Function Equals(ByVal value As Latitude, ByVal precision As Integer) As Boolean
        Return Me.Equals(value.DecimalDegrees, precision)
    End Function

    ''' <summary>
    ''' Clones the value of the current <see cref="Latitude">Latitude</see> object.</summary>
    ''' <returns>A new <see cref="Latitude">Latitude</see> object that is equal to the current instance.</returns>
    Public Function Clone() As Latitude
        Return New Latitude(Me.DecimalDegrees)
    End Function

#Region " Parse Methods "

    Public Shared Shadows Function Parse(ByVal value As String) As Latitude
        ' Or evaluates both sides. The = comparison treats Nothing as an empty string, so the test
        ' itself does not throw. This exception is raised outside the Try and reaches the caller
        ' unwrapped.
        If value Is Nothing Or value = "" Then Throw New ArgumentNullException("value", "The Parse method requires a decimal or sexagesimal measurement.")
        Try
            Dim l As New Latitude
            Dim parsedHemisphere As LatitudeHemisphere

            ' Degree, minute and second symbols become spaces, so "34°32'12.7""N" reads as "34 32
            ' 12.7 N" before splitting.
            value = _
                value.ToUpper(System.Globalization.CultureInfo.InvariantCulture). _
                    Replace("°", " "). _
                    Replace("'", " "). _
                    Replace("""", " "). _
                    Replace("  ", " "). _
                    Trim()

            ' The hemisphere symbol can be expressed at as a charater format. Symbols will be checked before parsting. If a latitude symbol
            ' is detected, the string to parse is stripped of that symbol, and the hemisphere is set accordingly.
            If value.ToUpper(System.Globalization.CultureInfo.InvariantCulture).IndexOf("N") <> -1 Then
                ' Any N in the text selects North, and it is checked before S. Replace removes the
                ' letter wherever it appears.
                parsedHemisphere = LatitudeHemisphere.North
                value = value.Replace("N", "").Trim()
            ElseIf value.ToUpper(System.Globalization.CultureInfo.InvariantCulture).IndexOf("S") <> -1 Then
                parsedHemisphere = LatitudeHemisphere.South
                value = value.Replace("S", "").Trim()
            ElseIf value.IndexOf("E") <> -1 Or value.IndexOf("W") <> -1 Then
                Throw New ArgumentException("The hemisphere specified indicates a longitude but a latitude is expected.", "value")
            End If

            Dim values() As String = value.Split(New Char() {" "c})
            Select Case values.Length
                Case 0
                    Return Equator

                Case 1
                    ' Seven characters with no decimal separator are read as DDDMMSS: "0343254"
                    ' gives 34°, 32', 54".
                    If values(0).Length = 7 And values(0).IndexOf(Global.System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator) = -1 Then
                        ' Handle 7 character long hour, minute and second strings.
                        l.Hours = CInt(values(0).Substring(0, 3))
                        l.Minutes = CInt(values(0).Substring(3, 2))
                        l.Seconds = CDbl(Receiver.ToLocalCulture(values(0).Substring(5, 2)))
                    Else
                        l.DecimalDegrees = CDbl(Receiver.ToLocalCulture(values(0)))
                    End If

                    ' If a hemisphere was found in the text, assign it.
                    If CInt(parsedHemisphere) > 0 Then l.Hemisphere = parsedHemisphere

                ' Two parts are degrees and decimal minutes: "34 13.4565" gives 34° 13.4565'.
                Case 2
                    If values(0).IndexOf(Global.System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator) <> -1 Then _
                        Throw New ArgumentException("Only the right-most portion of a sexagesimal measurement can be a fractional value.", "value")

                    ' Degrees are assigned before minutes. A hemisphere letter, when applied
                    ' afterwards, overrides the sign of the digits.
                    l.Hours = CInt(values(0))
                    l.DecimalMinutes = CDbl(Receiver.ToLocalCulture(values(1)))

                    ' If a hemisphere was found in the text, assign it.
                    If CInt(parsedHemisphere) > 0 Then l.Hemisphere = parsedHemisphere

                Case 3
                    If values(0).IndexOf(Global.System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator) <> -1 Or _
                        values(1).IndexOf(Global.System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator) <> -1 Then _
                        Throw New ArgumentException("Only the right-most portion of a sexagesimal measurement can be a fractional value.", "value")

                    l.Hours = CInt(values(0))
                    l.Minutes = CInt(values(1))
                    l.Seconds = CDbl(Receiver.ToLocalCulture(values(2)))

                    ' If a hemisphere was found in the text, assign it.
                    If CInt(parsedHemisphere) > 0 Then l.Hemisphere = parsedHemisphere

                Case 4 ' Invalidates the hemisphere initially specified...
                    If values(0).IndexOf(Global.System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator) <> -1 Or _
                        values(1).IndexOf(Global.System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator) <> -1 Then _
                        Throw New ArgumentException("Only the right-most portion of a sexagesimal measurement can be a fractional value.", "value")

                    l.Hours = CInt(values(0))
                    l.Minutes = CInt(values(1))
                    l.Seconds = CDbl(Receiver.ToLocalCulture(values(2)))
                    Select Case values(3).ToUpper(System.Globalization.CultureInfo.InvariantCulture)
                        Case "N" : l.Hemisphere = LatitudeHemisphere.North
                        Case "S" : l.Hemisphere = LatitudeHemisphere.South
                        Case "E", "W"
                            Throw New ArgumentException("The hemisphere specified indicates a longitude but a latitude is expected.", "value")
                    End Select

                Case Else
                    Throw New ArgumentException("Extra characters were encountered while parsing an angular measurement.  Only hours, minutes, and seconds are allowed.")

            End Select
            Return l

        Catch e As Exception
            ' Every failure inside the Try, including the ArgumentExceptions raised above, reaches
            ' the caller as this exception with the original as its inner exception.
            Throw New ArgumentException("The specified text was not identified as a valid latitude.", e)
        End Try

    End Function

#End Region

#End Region

#Region " Shared Public Fields "
    ''' <summary>Identifies the direction to the Earth's North Pole, either North or South, in relation to the current coordinate.</summary>
    ''' <value>Either <see cref="LatitudeHemisphere.North">LatitudeHemisphere.North</see>, or <see cref="LatitudeHemisphere.South">LatitudeHemisphere.South</see>.</value>
    Public Property Hemisphere() As LatitudeHemisphere
        Get
            Return lHemisphere
        End Get
        Set(ByVal Value As LatitudeHemisphere)
            If IsImmutable Then Throw New ImmutableObjectException()
            ' The field is written before DecimalDegrees because assigning an unchanged value
            ' exits early. At 0 degrees, setting South therefore still records South while the
            ' value stays 0.
            lHemisphere = Value
            Select Case Value
                Case LatitudeHemisphere.South
                    ' This re-enters the DecimalDegrees setter: 23.5 with South becomes -23.5, and
                    ' that setter calls back here once before its equality check stops the loop.
                    Me.DecimalDegrees = -(Math.Abs(Me.DecimalDegrees))
                Case LatitudeHemisphere.North
                    Me.DecimalDegrees = Math.Abs(Me.DecimalDegrees)
            End Select
        End Set
    End Property
#End Region

#Region " Public Methods "

#Region " Overrides and Overloads: Equals, GetHashCode, ToString "

    Public Overloads Overrides Function Equals(ByVal value As Angle) As Boolean
        Return Me.Equals(value.DecimalDegrees)
    End Function

    ''' <summary>
    ''' The argument is normalized, so 450 compares as 90. Math.Round throws for a precision outside
    ''' 0 to 15.
    ''' </summary>
    Public Overridable Overloads Function Equals(ByVal value As Double, ByVal precision As Integer) As Boolean
        ' Compare the value to the current value, both rounded to the precision specified.
        Return (Math.Round(Me.DecimalDegrees, precision) = Math.Round(Latitude.Normalize(value), precision))
    End Function

    ''' <remarks>See <see cref="Equals(Latitude)"></see> or <see cref="Equals(Latitude,Integer)"></see> for recommended alternate to this overload.</remarks>
    Public Overridable Overloads Function Equals(ByVal value As Double) As Boolean
        ' Four decimal places by default: 45.00004 equals 45.0.
        Return Me.Equals(value, 4)
    End Function

    ''' <remarks>See <see cref="Equals(Latitude)"></see> or <see cref="Equals(Latitude,Integer)"></see> for recommended alternate to this overload.</remarks>
    Public Overrides Overloads Function Equals(ByVal value As Object) As Boolean
        ' Compares degrees only, so two latitudes at 0 with different hemispheres are equal.
        If TypeOf value Is Latitude Then
            Return Me.Equals(DirectCast(value, Angle))
        ElseIf TypeOf value Is Double Then
            ' Only a boxed Double takes this path. A boxed Integer goes to the base comparison.
            Return Me.Equals(CDbl(value))
        Else
            Return MyBase.Equals(value)
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return MyBase.DecimalDegrees.GetHashCode Xor CInt(Me.Hemisphere)
    End Function

#End Region

#End Region

#Region " Public Overridables "

    ''' <value>The decimal degrees value of the latitude.</value>
    ''' <remarks>The decimal degrees representation of Latitude is a number between -90.0 and 90.0. This is a convenient fomat for programmatic calculations and comparisons. </remarks>
    Public Overrides Property DecimalDegrees() As Double
        Get
            Return MyBase.DecimalDegrees
        End Get
        Set(ByVal Value As Double)
            ' Normalize runs before the equality check, so assigning 100 stores 80. That check
            ' also ends the mutual calls with Hemisphere: setting -5 stores -5 and sets Hemisphere
            ' to South, which assigns -5 again and exits there.
            Value = Latitude.Normalize(Value)

            ' Check for identical decimal degrees.
            ' Do not waste time re-assigning and re-checking 
            ' for values already assigned.
            If MyBase.DecimalDegrees = Value Then Exit Property

            MyBase.DecimalDegrees = Value

            ' Assign the Hemisphere value based on the
            ' Latitude's decimal degrees
            If MyBase.DecimalDegrees < 0 Then
                ' Only reached when the value changed, so assigning 0 over 0 keeps whatever
                ' hemisphere was stored.
                Me.Hemisphere = LatitudeHemisphere.South
            ElseIf MyBase.DecimalDegrees >= 0 Then
                Me.Hemisphere = LatitudeHemisphere.North
            End If
        End Set
    End Property

    ''' <summary>Gets or sets the number of degrees in the sexagesimal measure.</summary>
    ''' <value>A positive or negative (sign-considerable) integer.</value>
    ''' <remarks>The Hours, Minutes, and Seconds properties are used to express Latitude in base-60 terms. The Hours, or degrees portions of Latitude, should always be expressed as an integer.</remarks>
    Public Overrides Property Hours() As Integer
        Get
            Return MyBase.Hours
        End Get
        Set(ByVal Value As Integer)
            ' Normalized as an integer before the comparison, so 100 stores 80. The sign then sets
            ' the hemisphere, as in DecimalDegrees.
            Value = Latitude.Normalize(Value)
            ' Check for identical hours.
            ' Do not waste time re-assigning and re-checking 
            ' for values already assigned.
            If MyBase.Hours = Value Then Exit Property

            MyBase.Hours = Value

            ' Assign the Hemisphere value based on the
            ' Latitude's Hours value
            If MyBase.Hours < 0 Then
                Me.Hemisphere = LatitudeHemisphere.South
            ElseIf MyBase.Hours >= 0 Then
                Me.Hemisphere = LatitudeHemisphere.North
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property IsImmutable() As Boolean
        Get
            Return pIsImmutable
        End Get
    End Property

    Public Overloads Overrides Function ToString() As String
        Return Me.ToString("g")
    End Function

    Public Overloads Overrides Function ToString(ByVal format As String) As String
        Return Me.ToString(format, System.Globalization.CultureInfo.CurrentCulture)
    End Function

    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As IFormatProvider) As String
        ' "g" or "G" expands to a degrees-minutes-seconds pattern. Other formats go to the base
        ' method as given.
        Try
            ' The general convensional format for a Latitude measure.
            If format.ToUpper(System.Globalization.CultureInfo.InvariantCulture) = "G" Then format = _
                "hhh°mm'ss" & System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator & _
                "ssss""i"

            ' The base method (Angle.ToString()) uses the character "i" for position.
            ' However, this isn't a unique character, and string.Replace() will replace
            ' the i from inches, if found in a date. Therefore, the position symbol used 
            ' from thsi overload will be "I" and capitalized.
            format = MyBase.ToString(format, formatProvider)

            Dim characterIndex As Integer = format.IndexOf("I")
            If characterIndex > -1 Then
                Dim lastCharRepeat As Integer = format.LastIndexOf("I")

                ' Examine the format string for dates capturing single or triple
                ' positions symbols. I of course *could* be used for other measures,
                ' but for date use with this class, it is probably best understood
                ' as indicating position (considering the location for which Lat/Long
                ' measures are taken).
                Select Case format.Substring(characterIndex, (lastCharRepeat - characterIndex) + 1).Length
                    Case 1
                        ' Capture the first symbol and place the time into as short string
                        ' as a single character.
                        format = _
                            format.Replace("I", Me.Hemisphere.ToString.Substring(0, 1))
                    Case 3
                        ' Abbreviate the entire Hemisphere name and place it into
                        ' a full hemisphere designator.
                        format = _
                            format.Replace("III", Me.Hemisphere.ToString)
                End Select

            End If

            Return format

        Catch e As Exception
            ' Any failure, including a Nothing format, is rethrown as ArgumentException with the
            ' original as its inner exception.
            Throw New ArgumentException("Invalid string format for ToString method.", e)
        End Try
    End Function

#End Region

#Region " Fields "

    Private lHemisphere As LatitudeHemisphere

#End Region


    ''' <summary>
    ''' Callers that link to this method must hold the SerializationFormatter permission.
    ''' </summary>
    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.SerializationFormatter)> _
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        info.AddValue("DecimalDegrees", Me.DecimalDegrees)
        ' Written as the enum and read back with GetInt32, so renumbering LatitudeHemisphere
        ' changes the meaning of stored data.
        info.AddValue("Hemisphere", Me.Hemisphere)
    End Sub
End Class
