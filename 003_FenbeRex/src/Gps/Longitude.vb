Option Strict On
Option Explicit On


Namespace FenbeRex.Gps
''' <summary>
''' Keeps DecimalDegrees within -180 to 180 and sets Hemisphere from its sign. Shared members of a
''' generic class exist once per constructed type, so each Longitude(Of T) has its own
''' PrimeMeridian, Minimum and Maximum.
''' </summary>
<Serializable()> _
Public Class Longitude(Of eMinutes As New)
    Inherits Angle
    Implements System.Runtime.Serialization.ISerializable


#Region " Class-Level Declarations "

    ''' <summary>
    ''' Thrown by Normalize when the half-turn count is outside -2 to 2.
    ''' </summary>
    Friend Const MagnitudeError As String = _
        "Longitude magnitude is less than -180 or greater than 180."

#End Region

#Region " Shared Public Properties "

    ''' <summary>Represents the prime meridian. All places located on the prime meridian are at 0° (zero) longitude. </summary>
    ''' <value>An instance of <see cref="Longitude(Of eMinutes)">Longitude</see> equal to 0.0.</value>
    ''' <remarks>The prime or 0° line of longitude goes through Greenwich, England and Ghana.</remarks>
    Public Shared ReadOnly PrimeMeridian As New Longitude(Of eMinutes)(0.0, True)

    ''' <summary>Longitude of 180 degrees is the International Date Line which indicates where one day starts and ends across the world. The date line separates where each day begins on the world. Reference therefore goes to Greenwich Mean Time or sometimes referred as Coordinated Universal Time.</summary>
    ''' <value>An instance of <see cref="Longitude(Of eMinutes)">Longitude</see> equal to 180.0.</value>
    ''' <remarks>A time zone on either side of the meridian is one hour behind or one hour ahead of the other depending on which side of the International Date Line the place is located. At the date line there is a time zone difference of 12 hours.</remarks>
    Public Shared ReadOnly InternationalDateLine As New Longitude(Of eMinutes)(180.0, True)

    ''' <summary>Represents the lowest possible value object of the Longitude class. The value of this member is -180 decimal degrees.</summary>
    ''' <value>An instance of <see cref="Longitude(Of eMinutes)">Longitude</see> equal to -180.0.</value>
    Public Shared ReadOnly Minimum As New Longitude(Of eMinutes)(-180.0, True)
    ''' <summary>Represents the largest possible value object of the Longitude class. The value of this member is +180 decimal degrees.</summary>
    ''' <value>An instance of <see cref="Longitude(Of eMinutes)">Longitude</see> equal to +180.0.</value>
    Public Shared ReadOnly Maximum As New Longitude(Of eMinutes)(180.0, True)

#End Region

#Region " Class Constructors "

    Public Sub New()
        lHemisphere = LongitudeHemisphere.East ' Arbitrary: doesn't matter which
    End Sub

    ''' <param name="decimalDegrees">The number of decimal degrees that the <see cref="Longitude(Of eMinutes)">Longitude</see> object is to represent.</param>
    ''' <remarks>Decimal degrees format consists of a number between -180 and 180, which includes all numbers and decimals. 
    ''' </remarks>
    Public Sub New(ByVal decimalDegrees As Double)
        ' Set before the value because an unchanged value leaves the setter early. New(0.0)
        ' therefore reports East.
        lHemisphere = LongitudeHemisphere.East
        Me.DecimalDegrees = decimalDegrees
    End Sub

    ''' <remarks>This is the internal constructor that allows the creation of immutable shared members defined by this class.</remarks>
    Friend Sub New(ByVal decimalDegrees As Double, ByVal isImmutable As Boolean)
        lHemisphere = LongitudeHemisphere.East
        Me.DecimalDegrees = decimalDegrees
        ' Set after the value is in place, so the assignment happens while the instance is still
        ' mutable.
        pIsImmutable = isImmutable
    End Sub

    ''' <summary>
    ''' The source angle's degrees go through Normalize before being stored.
    ''' </summary>
    Public Sub New(ByVal angle As Angle)
        lHemisphere = LongitudeHemisphere.East
        Me.DecimalDegrees = angle.DecimalDegrees
    End Sub

    Public Sub New(ByVal decimalDegrees As Double, ByVal hemisphere As LongitudeHemisphere)
        ' The hemisphere overrides the sign of the value: -75 with East gives 75.
        Me.New(decimalDegrees)
        Me.Hemisphere = hemisphere
    End Sub

    ''' <param name="hours">The number of degrees in the sexagesimal (base-60) measure.</param>
    ''' <param name="minutes">The number of minutes (less tah 60) in the sexagesimal (base-60) measure.</param>
    ''' <param name="seconds">The number of seconds (less tah 60) in the sexagesimal (base-60) measure.</param>
    ''' <remarks>The sexagesimal longitude units can be expressed as degrees, minutes, and seconds. The minutes and seconds are base-60 divisions of the degree, and are treated as such when performing arithmetic. Possible parameter values would be the number 37, 13, and 54.2396, which might represent 37° 13' 54.2396" longitude.</remarks>
    Public Sub New(ByVal hours As Integer, ByVal minutes As Integer, ByVal seconds As Double)
        ' Hours is assigned first. Its setter normalizes it and derives the hemisphere before
        ' minutes and seconds are set.
        lHemisphere = LongitudeHemisphere.East
        Me.Hours = hours
        Me.Minutes = minutes
        Me.Seconds = seconds
    End Sub

    ''' <param name="hours">The number of degrees in the sexagesimal (base-60) measure.</param>
    ''' <param name="minutes">The number of minutes (less tah 60) in the sexagesimal (base-60) measure.</param>
    ''' <param name="seconds">The number of seconds (less tah 60) in the sexagesimal (base-60) measure.</param>
    ''' <remarks>The sexagesimal longitude units can be expressed as degrees, minutes, and seconds. The minutes and seconds are base-60 divisions of the degree, and are treated as such when performing arithmetic. Possible parameter values would be the number 37, 13, 54.2396, and LongitudeHemisphere.East, which might represent 37° 13' 54.2396" E longitude.</remarks>
    Public Sub New(ByVal hours As Integer, ByVal minutes As Integer, ByVal seconds As Double, ByVal hemisphere As LongitudeHemisphere)
        ' 37, 13, 54.2396 gives 37 + 0.216667 + 0.015067 = 37.2317332. With negative hours the
        ' minutes and seconds are still added before the hemisphere sets the sign.
        Me.New(hours + (minutes / 60) + (seconds / 3600), hemisphere)
    End Sub

    ''' <param name="hours">The number of degrees in the sexagesimal (base-60) measure.</param>
    ''' <param name="minutes">The number of minutes, expressed in decimal format (less tah 60), of the sexagesimal (base-60) measure.</param>
    ''' <remarks>The sexagesimal longitude units can be expressed as degrees and minutes, expressed in decimal notation. Possible parameter values would be the number 37 and 13.4565, which might represent 37° 13.4565' longitude.</remarks>
    Public Sub New(ByVal hours As Integer, ByVal minutes As Double)
        ' 37 and 13.4565 give 37 + 0.224275 = 37.224275.
        Me.New(hours + (minutes / 60))
    End Sub

    ''' <param name="hours">The number of degrees in the sexagesimal (base-60) measure.</param>
    ''' <param name="minutes">The number of minutes, expressed in decimal format (less tah 60), of the sexagesimal (base-60) measure.</param>
    ''' <param name="hemisphere">A member of the LongitudeHemisphere enumeration, providing a value of either East or West.</param>
    ''' <remarks>The sexagesimal longitude units can be expressed as degrees and minutes, expressed in decimal notation. Possible parameter values would be the number 37 and 13.4565 and LongitudeHemisphere.East, which might represent 37° 13.4565' E longitude.</remarks>
    Public Sub New(ByVal hours As Integer, ByVal minutes As Double, ByVal hemisphere As LongitudeHemisphere)
        Me.New(hours + (minutes / 60), hemisphere)
    End Sub

    ''' <exception cref="ArgumentNullException">Thrown when the specified value parameter is <c>null</c> or is equal to the empty string ("").</exception>
    ''' <exception cref="ArgumentException">Thrown when the parsing method has determined that the specified value does not correspond to a vaid angle measurement format.</exception>
    ''' <param name="value">A string that contains a number in base-10 (decimal text) or base-60 (sexagesimal text) format, such as might be parsed from "72" or "094°32'12.764559""</param>
    Public Sub New(ByVal value As String)
        ' Only the parsed degrees are kept. They are normalized again, and the hemisphere follows
        ' their sign.
        Me.New(Longitude(Of eMinutes).Parse(value).DecimalDegrees)
    End Sub


#Region " ISerializable Constructor "

#If Not _MyType = "CompactFramework" Then

    ''' <remarks>This signature is used during descrialization of a <see cref="Longitude(Of eMinutes)">Longitude</see> object. It is sometimes called the ISerializable constructor. You shouldn't use it directly. </remarks>
    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, _
                      ByVal context As System.Runtime.Serialization.StreamingContext)
        ' Hemisphere is restored after the degrees, so a stored 0 with West comes back as West.
        ' The key names must match those written in GetObjectData.
        lHemisphere = LongitudeHemisphere.East
        Me.DecimalDegrees = info.GetDouble("DecimalDegrees")
        Me.Hemisphere = CType(info.GetInt32("Hemisphere"), LongitudeHemisphere)
    End Sub

#End If

#End Region

#End Region

#Region " Public Shared Properties and Methods "

    ''' <summary>Limits a value to within an integral value between -180 and and 180, such as 361 degrees to 1 degree. -181 degrees to -1 degree, and greater than 179 degrees to 180 degrees.</summary>
    ''' <param name="value">The value to be limited to within the range of -180 to 180.</param>
    ''' <returns>An integer </returns>
    Public Shared Function Normalize(ByVal value As Integer) As Integer
        ' The double result is rounded by CInt.
        Return CInt(Longitude(Of eMinutes).Normalize(CDbl(value)))
    End Function

    ''' <summary>Limits a value to within an value between -180 and and 180, such as 361 degrees to 1 degree. -181 degrees to -1 degree, and greater than 179 degrees to 180 degrees.</summary>
    ''' <param name="value">The value to be limited to within the range of -180 to 180.</param>
    ''' <returns>The limited measurement in decimal degrees.</returns>
    Public Shared Function Normalize(ByVal value As Double) As Double
        ' Mod keeps the sign of the dividend: -370 gives -10, which the range check below returns.
        value = value Mod 360.0

        ' Both ends pass unchanged, so Minimum keeps -180, and Maximum and InternationalDateLine
        ' keep 180.
        If value <= 180.0# And value >= -180.0# Then Return value
        Dim multiplier As Integer = CInt(value) \ 180

        value -= (multiplier * 180)

        If value < 0 And Math.Abs(value) > 180 Then
            value = -(180.0# + (value Mod 180.0#))
        ElseIf value > 180 Then
            value = 180.0# - (value Mod 180.0#)
        End If

        ' A count of 2 or -2 has already taken off a whole turn (359.6 gives -0.4); a count of 1
        ' or -1 needs one more half-turn to the other side (350 gives 170, then -10).
        Select Case multiplier
            Case 0, -2, 2
                Return value
            Case -1, 1
                Return value - multiplier * 180

            Case Else
                Throw New GpsException(Longitude(Of eMinutes).MagnitudeError)
        End Select

    End Function

#End Region

#Region " Overrides "

#Region " Object Overrides and Overloads: Equals, GetHashCode, ToString "

    Public Overloads Overrides Function Equals(ByVal value As Angle) As Boolean

        ' Compares degrees only, to four decimal places, so the hemisphere stored at 0 is not
        ' compared.
        Return Me.Equals(value.DecimalDegrees)

    End Function

    Public Overloads Overrides Function Equals(ByVal value As Double) As Boolean

        Return Me.Equals(value, 4)

    End Function

    ''' <summary>
    ''' The argument is normalized, so 540 compares as 180. Math.Round throws for a precision
    ''' outside 0 to 15.
    ''' </summary>
    Public Overloads Overrides Function Equals(ByVal value As Double, ByVal precision As Integer) As Boolean
        ' Compare the value to the current value, both rounded to the precision specified.
        Return (Math.Round(Me.DecimalDegrees, precision) = Math.Round(Longitude(Of eMinutes).Normalize(value), precision))
    End Function

    Public Overloads Overrides Function GetHashCode() As Integer

        Return MyBase.GetHashCode

    End Function

#End Region

#Region " Overridable Properties "

    ''' <summary>Gets or sets the decimal measurement of the angle, expressed in degrees.</summary>
    ''' <value>A positive or negative (sign-considerable) value.</value>
    ''' <remarks>This property expresses Longitude in base-10 terms.</remarks>
    Public Overrides Property DecimalDegrees() As Double
        Get
            Return MyBase.DecimalDegrees
        End Get
        Set(ByVal Value As Double)
            ' Normalizes before the equality check. That check also ends the mutual calls with
            ' Hemisphere, which assigns the same value back once.
            Value = Longitude(Of eMinutes).Normalize(Value)
            ' Check for identical decimal degrees.
            ' Do not waste time re-assigning and re-checking 
            ' for values already assigned.
            If MyBase.DecimalDegrees = Value Then Exit Property

            MyBase.DecimalDegrees = Value

            ' Assign the Hemisphere value based on the
            ' Longitude's decimal degrees
            If MyBase.DecimalDegrees < 0 Then
                ' Only reached when the value changed, so assigning 0 over 0 keeps the stored
                ' hemisphere.
                Me.Hemisphere = LongitudeHemisphere.West
            ElseIf MyBase.DecimalDegrees >= 0 Then
                Me.Hemisphere = LongitudeHemisphere.East
            End If
        End Set
    End Property

    ''' <summary>Gets or sets the number of degrees in the sexagesimal measure.</summary>
    ''' <value>A positive or negative (sign-considerable) integer.</value>
    ''' <remarks>The Hours, Minutes, and Seconds properties are used to express Longitude in base-60 terms. The Hours, or degrees portions of Longitude, should always be expressed as an integer.</remarks>
    Public Overrides Property Hours() As Integer
        Get
            Return MyBase.Hours
        End Get
        Set(ByVal Value As Integer)
            ' Normalized as an integer before the comparison. The sign then sets the hemisphere.
            Value = Longitude(Of eMinutes).Normalize(Value)
            ' Check for identical hours.
            ' Do not waste time re-assigning and re-checking 
            ' for values already assigned.
            If MyBase.Hours = Value Then Exit Property

            MyBase.Hours = Value

            ' Assign the Hemisphere value based on the
            ' Longitude's Hours value
            If MyBase.Hours < 0 Then
                Me.Hemisphere = LongitudeHemisphere.West
            ElseIf MyBase.Hours >= 0 Then
                Me.Hemisphere = LongitudeHemisphere.East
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

    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As System.IFormatProvider) As String
        ' "g" or "G" expands to a degrees-minutes-seconds pattern. Other formats go to the base
        ' method as given.
        Try
            ' The general convensional format for a longitude measure.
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
                ' The span from the first to the last "I" picks the form. One character becomes
                ' "E" or "W", and "III" becomes the full name. Any other span is left as is.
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

#End Region

#Region " Properties "
    ''' <summary>Identifies the direction to the Earth's Prime Meridian, either East or West, in relation to the current coordinate.</summary>
    ''' <value>Either <see cref="LongitudeHemisphere.East">LongitudeHemisphere.East</see>, or <see cref="LongitudeHemisphere.West">LongitudeHemisphere.West</see>.</value>
    Public Property Hemisphere() As LongitudeHemisphere
        Get
            Return lHemisphere
        End Get
        Set(ByVal Value As LongitudeHemisphere)
            ' Written before DecimalDegrees, so at 0, where that assignment exits early, West is
            ' still recorded.
            lHemisphere = Value
            Select Case Value
                Case LongitudeHemisphere.West
                    ' This re-enters the DecimalDegrees setter once: 75 with West becomes -75.
                    Me.DecimalDegrees = -(Math.Abs(Me.DecimalDegrees))
                Case LongitudeHemisphere.East
                    Me.DecimalDegrees = Math.Abs(Me.DecimalDegrees)
            End Select
        End Set
    End Property
#End Region

#Region " Members "

    Private lHemisphere As LongitudeHemisphere

#End Region


    ''' <summary>
    ''' Callers that link to this method must hold the SerializationFormatter permission.
    ''' </summary>
    <System.Security.Permissions.SecurityPermission(System.Security.Permissions.SecurityAction.LinkDemand, Flags:=System.Security.Permissions.SecurityPermissionFlag.SerializationFormatter)> _
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        ' Hemisphere is written as the enum and read back with GetInt32, so renumbering
        ' LongitudeHemisphere changes the meaning of stored data.
        info.AddValue("DecimalDegrees", Me.DecimalDegrees)
        info.AddValue("Hemisphere", Me.Hemisphere)
    End Sub
End Class
End Namespace
