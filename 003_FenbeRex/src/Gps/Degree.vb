Imports System.Runtime.InteropServices

Namespace FenbeRex.Gps
    ''' <summary>
    ''' Passed in DegreeEventArgs so a handler can tell which kind of angle the Degree holds.
    ''' </summary>
    Public Enum DegreeType
        MagneticVariation
        Latitude
        Longitude
    End Enum

    ''' <summary>
    ''' South and West make Hours, and so DecimalDegrees, negative; North and East make them
    ''' positive.
    ''' </summary>
    Public Enum DegreeIndicator
        North
        South
        East
        West
    End Enum

    ''' <summary>
    ''' Not exported to COM; COM clients receive events through IDegreeEvents instead.
    ''' </summary>
    <ComVisible(False)> _
    Public Delegate Sub DegreeEventHandler(ByVal sender As Object, ByVal e As DegreeEventArgs)


    ''' <summary>
    ''' Contains information about a degree created by a tracking sensor and logged through a DegreeChanged or PropertyChanged event.
    ''' </summary>
    <Guid("3BD6BB46-B70C-4128-AE35-04D8A09DEDF2"), ClassInterface(ClassInterfaceType.None)> _
    Public NotInheritable Class DegreeEventArgs : Inherits EventArgs : Implements IDegreeEventArgs
        ''' <summary>
        ''' The Degree given to the constructor is held by reference, so later changes to that
        ''' object show through the Degree property.
        ''' </summary>
        Private oDegree As Degree
        Private lDegreeType As DegreeType

        ''' <summary>
        ''' Creates a new instance of the DegreeEventArgs class.
        ''' </summary>
        ''' <param name="DegreeType">Defines the degree type.</param>
        ''' <param name="Degree">Holds the degree measurement.</param>
        Friend Sub New(ByVal DegreeType As DegreeType, ByVal Degree As Degree)
            ' Friend constructor: only this assembly creates the event data, and COM clients only
            ' read it through IDegreeEventArgs.
            lDegreeType = DegreeType
            oDegree = Degree
        End Sub

        ''' <summary>
        ''' Gets the degree measurement.
        ''' </summary>
        ''' <value>Object that contains a degree measurement.</value>
        <DispId(1)> _
        Public ReadOnly Property Degree() As Degree Implements IDegreeEventArgs.Degree
            Get
                Return oDegree
            End Get
        End Property

        ''' <summary>
        ''' Gets the type of degree measurement, whether it refers to a latitude or longitude.
        ''' </summary>
        ''' <value>A number indicating the type of degree measurement.</value>
        <DispId(2)> _
        Public ReadOnly Property DegreeType() As DegreeType Implements IDegreeEventArgs.DegreeType
            Get
                Return lDegreeType
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Wraps geographic measurements in a friendly manner. A degree can be converted between sexigesimal to decimal notation, or converted (with precision) between sexigesimal notation.
    ''' </summary>
    <Guid("D6C8258A-0FCF-4cbe-A3B4-BAF0EC4667AF"), ComSourceInterfaces(GetType(IDegreeEvents))> _
    Public NotInheritable Class Degree : Implements IDegree, IFormattable
        Public Event ValueChanged As DegreeEventHandler

        ''' <summary>
        ''' The decimal value and the hours, minutes and seconds fields describe the same angle.
        ''' Setting DecimalDegrees splits it into parts, and setting any part rebuilds the decimal.
        ''' The sign is carried only by dDecimalDegrees and lHours.
        ''' </summary>
        Private dDecimalDegrees As Double
        Private lIndicator As DegreeIndicator
        Private lHours As Integer
        Private lMinutes As Integer
        Private dSeconds As Double

        Private Const MissingIndicatorError As String = "A degree indicator of ""N"", ""E"", ""S"", or ""W"" must be included to differentiate between a latitude or longitude."
        Private Const InvalidHoursError As String = "Value for hours/degrees must be numeric."
        Private Const InvalidMinutesError As String = "Value for minutes must be numeric."
        Private Const InvalidSecondsError As String = "Value for seconds must be numeric."
        Private Const InvalidFormatError As String = "Invalid string-based degree measurement format."

        ''' <summary>
        ''' Creates a new instance of the Degree class.
        ''' </summary>
        ''' <remarks>Degrees, minutes, and seconds are initially set to zero.</remarks>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Creates a new instance of the Degree class.
        ''' </summary>
        ''' <param name="DecimalDegrees">Decimal measurement value.</param>
        ''' <param name="Indicator">Degree direction value.</param>
        Public Sub New(ByVal DecimalDegrees As Double, ByVal Indicator As DegreeIndicator)
            ' Indicator is set after the value because its setter forces the sign of Hours, which
            ' rebuilds DecimalDegrees. New(-12.5, North) therefore ends as 12.5, and New(12.5,
            ' South) as -12.5.
            Me.DecimalDegrees = DecimalDegrees
            Me.Indicator = Indicator
        End Sub

        ''' <summary>
        ''' Creates a new instance of the Degree class.
        ''' </summary>
        ''' <param name="Hours">Hours measurement value.</param>
        ''' <param name="Minutes">Minutes measurement value.</param>
        ''' <param name="Seconds">Seconds measurement value.</param>
        ''' <param name="Indicator">Degree direction value.</param>
        Public Sub New(ByVal Hours As Integer, ByVal Minutes As Integer, ByVal Seconds As Double, ByVal Indicator As DegreeIndicator)
            ' Each setter rebuilds DecimalDegrees, and Indicator comes last to fix the sign:
            ' New(16, 49, 51, South) gives -(16 + 49/60 + 51/3600) = -16.830833.
            Me.Hours = Hours
            Me.Minutes = Minutes
            Me.Seconds = Seconds
            Me.Indicator = Indicator
        End Sub

        ''' <summary>
        ''' Creates a new instance of the Degree class.
        ''' </summary>
        ''' <param name="Hours">Hours measurement value.</param>
        ''' <param name="Minutes">Minutes measurement value.</param>
        ''' <param name="Indicator">Degree direction value.</param>
        Public Sub New(ByVal Hours As Integer, ByVal Minutes As Double, ByVal Indicator As DegreeIndicator)
            ' Minutes may carry a fraction here: New(16, 49.85, South) gives 16 + 49.85/60 =
            ' 16.830833 before the indicator makes it negative.
            DecimalDegrees = Hours + (Minutes / 60)
            Me.Indicator = Indicator
        End Sub

        ''' <summary>
        ''' Creates a new instance of the Degree class. This constructor parses a string to initialize the variable.
        ''' </summary>
        ''' <param name="Measurement"></param>
        ''' <remarks>Details on string formatting can be found here: <see cref="ToString">Degree.ToString(String)</see></remarks>
        Public Sub New(ByVal Measurement As String)
            ' Parse builds a separate Degree. Its value is copied before its indicator so that the
            ' indicator settles the sign, as in the other constructors. A bad string raises
            ' GpsException from here.
            Dim oObj As Degree = Parse(Measurement)
            With oObj
                DecimalDegrees = .DecimalDegrees
                Indicator = .Indicator
            End With
        End Sub

        ''' <summary>
        ''' Gets or sets the value of a decimal measurement.
        ''' </summary>
        ''' <value>Value to set degree to.</value>
        ''' <remarks>When settings this property, DecimalDegrees will automatically be divided into sexigesimal portions.</remarks>
        Public Property DecimalDegrees() As Double
            Get
                Return dDecimalDegrees
            End Get
            Set(ByVal Value As Double)
                ' Setting the value already stored does nothing. VB Mod keeps the sign of the left
                ' operand: 370 becomes 10, -370 becomes -10, and 360 becomes 0.
                If dDecimalDegrees <> Value Then
                    dDecimalDegrees = Value Mod 360
                    SetSexagesimal()
                    RaiseEvent ValueChanged(Me, New DegreeEventArgs(If(Indicator < DegreeIndicator.East, DegreeType.Latitude, DegreeType.Longitude), Me))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets value of Degree in minutes (including decimal minutes).
        ''' </summary>
        ''' <value>Double.</value>
        ''' <remarks>When setting this property, the fraction of a minute is multiplied by 60 to give the seconds, and DecimalDegrees is recalculated.</remarks>
        Public Property DecimalMinutes() As Double
            Get
                Return Me.Minutes + (Me.Seconds / 60)
            End Get
            Set(ByVal Value As Double)
                lMinutes = IntegerPortion(Value)
                Me.dSeconds = (Value - lMinutes) * 60
                SetDecimalDegrees()
            End Set
        End Property

        ''' <summary>
        ''' Determines if a value matches the Degree.
        ''' </summary>
        ''' <param name="decimalDegrees">Value to match against the Degree.</param>
        ''' <returns>Returns True if values match.</returns>
        ''' <remarks>When comparing two values, Degree is first rounded to four digits. If four digits is suitable, use this overloaded method.</remarks>
        Public Overloads Function Equals(ByVal decimalDegrees As Double) As Boolean
            ' Both sides are rounded to four decimal places and the indicator is not compared.
            ' Values less than 0.0001 apart can still differ: 12.34564 and 12.34566 round to
            ' 12.3456 and 12.3457.
            Return Math.Round(Me.DecimalDegrees, 4) = Math.Round(decimalDegrees, 4)
        End Function

        ''' <summary>
        ''' Determines if a value matches the Degree.
        ''' </summary>
        ''' <param name="decimalDegrees">Value to match against the Degree.</param>
        ''' <param name="precision">A positive integer indicating the number of significant digits to use when comparing values.</param>
        ''' <returns>Returns True if values match.</returns>
        Public Overloads Function Equals(ByVal decimalDegrees As Double, ByVal precision As Integer) As Boolean
            ' precision is a count of decimal places passed to Math.Round, which throws
            ' ArgumentOutOfRangeException outside 0 to 15.
            Return Math.Round(Me.DecimalDegrees, precision) = Math.Round(decimalDegrees, precision)
        End Function

        ''' <summary>
        ''' Determines if a value matches the Degree.
        ''' </summary>
        ''' <param name="value">Degree object or object of type Double.</param>
        ''' <returns>Returns True if values match.</returns>
        Public Overloads Overrides Function Equals(ByVal value As Object) As Boolean
            ' Degree, Azimuth and Double are compared at four places. Any other type, including
            ' Nothing, falls through to the default False.
            If TypeOf value Is Degree Then
                Return Equals(CType(value, Degree).DecimalDegrees, 4)
            ElseIf TypeOf value Is Azimuth Then
                Return Equals(CType(value, Azimuth).DecimalDegrees, 4)
            ElseIf TypeOf value Is Double Then
                Return Equals(CDbl(value), 4)
            End If
        End Function

        ''' <summary>
        ''' Determines if a value matches the Degree.
        ''' </summary>
        ''' <param name="value">Value to match against the Degree.</param>
        ''' <returns>Returns True if values match.</returns>
        ''' <remarks>When comparing two values, Degree is first rounded to four digits. If four digits is suitable, use this overloaded method.</remarks>
        Public Overloads Function Equals(ByVal value As Degree) As Boolean
            ' A Nothing argument throws NullReferenceException; the indicator is not compared.
            Return Equals(value.DecimalDegrees)
        End Function

        ''' <summary>
        ''' Determines if a value matches the Degree.
        ''' </summary>
        ''' <param name="degree">Value to match against the Degree.</param>
        ''' <param name="precision">A positive integer indicating the number of significant digits to use when comparing values.</param>
        ''' <returns>Returns True if values match.</returns>
        Public Overloads Function Equals(ByVal degree As Degree, ByVal precision As Integer) As Boolean
            Return Equals(degree.DecimalDegrees, precision)
        End Function

        ''' <summary>
        ''' Determines if a decimal point measurement and indicator match the Degree.
        ''' </summary>
        ''' <param name="decimalDegrees">Decimal degree measurement used to match the Degree against.</param>
        ''' <param name="indicator">Indicator used to match the Degree against.</param>
        ''' <returns>Returns True if the given parameters match the Degree.</returns>
        ''' <remarks>When comparing two values, Degree is first rounded to four digits. If four digits is suitable, use this overloaded method.</remarks>
        Public Overloads Function Equals(ByVal decimalDegrees As Double, ByVal indicator As DegreeIndicator) As Boolean
            ' 12.5 North and 12.5 East share one decimal value, so the indicator test is what
            ' separates a latitude from a longitude.
            Return Math.Round(Me.DecimalDegrees, 4) = Math.Round(decimalDegrees, 4) And Me.Indicator = indicator
        End Function

        ''' <summary>
        ''' Determines if a decimal point measurement and indicator match the Degree.
        ''' </summary>
        ''' <param name="decimalDegrees">Decimal degree measurement used to match the Degree against.</param>
        ''' <param name="indicator">Indicator used to match the Degree against.</param>
        ''' <param name="precision">A positive integer indicating the number of significant digits to use when comparing values.</param>
        ''' <returns>Returns True if the given parameters match the Degree.</returns>
        <DispId(3)> _
        Public Overloads Function Equals(ByVal decimalDegrees As Double, ByVal indicator As DegreeIndicator, ByVal precision As Integer) As Boolean Implements IDegree.Equals
            ' This is the only Equals on IDegree, so it is the one late-bound COM clients reach,
            ' under DispId 3.
            Return Math.Round(Me.DecimalDegrees, precision) = Math.Round(decimalDegrees, precision) And Me.Indicator = indicator
        End Function

        ''' <summary>
        ''' Gets or sets the Degree's hour (absolute) component. Changes will automatically adjust sign according to DegreeIndicator.
        ''' </summary>
        ''' <value>Integer.</value>
        Public Property Hours() As Integer
            Get
                Return lHours
            End Get
            Set(ByVal Value As Integer)
                ' The sign is taken from Value as given, and only setting Indicator again realigns
                ' it. Hours -16 with 30 minutes gives -16.5.
                lHours = Value
                SetDecimalDegrees()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the direction for the Degree's value.
        ''' </summary>
        ''' <value>DegreeIndicator</value>
        ''' <remarks>Possible values: North, South, East, or West. When set, Hours will automatically by adjusted to the opposite sign (e.g. negative if South or West, or positive if North or East).</remarks>
        Public Property Indicator() As DegreeIndicator
            Get
                Return lIndicator
            End Get
            Set(ByVal Value As DegreeIndicator)
                ' The indicator is the source of the sign: switching 16.5 North to South sets
                ' Hours to -16 and so DecimalDegrees to -16.5.
                lIndicator = Value
                Select Case Value
                    Case DegreeIndicator.South, DegreeIndicator.West
                        Hours = -Math.Abs(Hours)
                    Case DegreeIndicator.North, DegreeIndicator.East
                        Hours = Math.Abs(Hours)
                End Select
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the Degree's minute (absolute) component. Changes will automatically adjust sign according to DegreeIndicator.
        ''' </summary>
        ''' <value>Integer.</value>
        Public Property Minutes() As Integer
            Get
                Return lMinutes
            End Get
            Set(ByVal Value As Integer)
                lMinutes = Value
                SetDecimalDegrees()
            End Set
        End Property

        ''' <summary>
        ''' Builds an object from a string of varying sexagesimal notations.
        ''' </summary>
        ''' <param name="value">Sexigesimal notation used to build object.</param>
        ''' <returns>Degree object.</returns>
        ''' <remarks>Unless the an exact format is provided, more overhead is created to parse each string sent through this method by evaluating punctuation which indicates proper parsing format.</remarks>
        <DispId(1)> _
        Public Function Parse(ByVal value As String) As Degree Implements IDegree.Parse
            ' This is an instance member so it can sit on IDegree. It neither reads nor changes
            ' this instance and always returns a new Degree.
            Try
                Dim oDegree As New Degree
                Dim bHours, bMinutes, bSeconds, bIndicator As Boolean
                Dim sHours, sIndicator As String, iHours, iIndicator As Integer
                Dim sMinutes As String, iMinutes As Integer
                Dim sSeconds As String, iSeconds As Integer
                ' Trimming and upper-casing let lower-case indicators and surrounding spaces
                ' through.
                value = value.Trim.ToUpper

                With value
                    iHours = .IndexOf("°")
                    iMinutes = .IndexOf("'")
                    iSeconds = .IndexOf("""")
                    ' The first letter found in N, S, E, W order wins, wherever it stands. Its
                    ' position also ends the number in the decimal form below.
                    iIndicator = .IndexOf("N")
                    If iIndicator = -1 Then iIndicator = .IndexOf("S")
                    If iIndicator = -1 Then iIndicator = .IndexOf("E")
                    If iIndicator = -1 Then iIndicator = .IndexOf("W")
                    bHours = iHours > -1
                    bMinutes = iMinutes > -1
                    bSeconds = iSeconds > -1
                    bIndicator = iIndicator > -1

                    ' First, check for exclusion indicators.
                    If Not bIndicator Then Throw New GpsException(MissingIndicatorError)
                    sIndicator = .Substring(iIndicator, 1)

                    ' Exclusion indicator found, let's start parsing the rest of the string.
                    If bHours Then
                        ' Next, find exlcusion points and parse according to punctuation.
                        sHours = .Substring(0, iHours)
                        Try 'to parse Degree value.
                            ' Relies on VB's implicit String-to-Integer conversion; non-numeric
                            ' text throws InvalidCastException.
                            oDegree.Hours = sHours
                        Catch ex As Exception
                            Throw New GpsException(InvalidHoursError, ex)
                        End Try
                        If bMinutes Then
                            ' This is the text between the degree sign and the single quote. For
                            ' 16°49'51.01"S, minutes are "49" and seconds "51.01". A quote before
                            ' the degree sign gives a negative length and ends in the format
                            ' error.
                            sMinutes = .Substring(iHours + 1, (iMinutes - (iHours + 1))).Trim
                            Try 'to parse Minute value.
                                oDegree.Minutes = sMinutes
                            Catch ex As Exception
                                Throw New GpsException(InvalidMinutesError, ex)
                            End Try
                            If bSeconds Then
                                sSeconds = .Substring(iMinutes + 1, (iSeconds - (iMinutes + 1))).Trim
                                Try 'to parse Second value.
                                    oDegree.Seconds = sSeconds
                                Catch ex As Exception
                                    Throw New GpsException(InvalidSecondsError, ex)
                                End Try
                            Else
                                ' Without a seconds mark the minutes may be fractional.
                                ' Recomputing from the text replaces the whole parts set above:
                                ' 16°49.85'S gives 16.830833 before the sign.
                                oDegree.DecimalDegrees = CDbl(sHours) + CDbl(sMinutes) / 60
                            End If
                        Else
                            ' Degrees alone may be fractional: 16.5°N gives 16.5, replacing the
                            ' whole-number Hours set above.
                            oDegree.DecimalDegrees = CDbl(sHours)
                        End If
                    Else
                        ' Fixed layout DDDMMSSI with whole seconds, e.g. 0164951S. An 8-character
                        ' string without a degree sign or a decimal point lands here; one with a
                        ' decimal point, such as 16.8308S, goes to the decimal branch.
                        If value.Length = 8 And value.IndexOf(".") = -1 Then
                            ' Input string accepts a length of 8. Parse according to position.
                            sHours = value.Substring(0, 3)
                            sMinutes = value.Substring(3, 2)
                            sSeconds = value.Substring(5, 2)
                            ' In this layout the indicator is taken from position 7 rather than
                            ' from the search above.
                            sIndicator = value.Substring(7, 1)
                            ' Now, attempt to parse.
                            Try
                                With oDegree
                                    .Hours = sHours
                                    .Minutes = sMinutes
                                    .Seconds = sSeconds
                                End With
                            Catch ex As Exception
                                Throw New GpsException(InvalidFormatError, ex)
                            End Try
                        ElseIf value.IndexOf(".") > -1 Then
                            Try
                                ' The number must come before the indicator letter: 16.8308333S
                                ' works, while N16.8308333 leaves an empty number and fails.
                                sHours = Convert.ToDouble(value.Substring(0, iIndicator))
                                oDegree.DecimalDegrees = sHours
                            Catch ex As Exception
                                Throw New GpsException(InvalidFormatError, ex)
                            End Try
                        Else
                            ' Reached with no degree sign, a length other than 8 and no dot, e.g.
                            ' 16N.
                            Throw New GpsException(InvalidFormatError)
                        End If
                    End If
                    ' Applied last so the indicator sets the sign of everything parsed above. A
                    ' letter other than N, E, S or W, possible only in the fixed layout, leaves
                    ' the indicator at North.
                    Select Case sIndicator
                        Case "N"
                            oDegree.Indicator = DegreeIndicator.North
                        Case "E"
                            oDegree.Indicator = DegreeIndicator.East
                        Case "S"
                            oDegree.Indicator = DegreeIndicator.South
                        Case "W"
                            oDegree.Indicator = DegreeIndicator.West
                    End Select
                End With
                Return oDegree
            Catch ex As Exception
                ' Every failure reaches the caller as this one format error. That includes the
                ' specific messages thrown above, the missing-indicator case and a Nothing
                ' argument.
                Throw New GpsException(InvalidFormatError)
            End Try
        End Function

        ''' <summary>
        ''' Gets or sets the Degree's second (absolute) component. Changes will automatically adjust sign according to DegreeIndicator.
        ''' </summary>
        ''' <value>Double.</value>
        Public Property Seconds() As Double
            Get
                Return dSeconds
            End Get
            Set(ByVal Value As Double)
                ' DecimalDegrees is rebuilt at once. Seconds are added to the magnitude of Hours,
                ' so 30 seconds with Hours -16 gives -16.008333.
                dSeconds = Value
                SetDecimalDegrees()
            End Set
        End Property

        ''' <summary>
        ''' Converts Degree value to radians.
        ''' </summary>
        ''' <returns>Double.</returns>
        <DispId(9)> _
        Public Function ToRadians() As Double Implements IDegree.ToRadians
            ' Multiplies by π/180 and keeps the sign: -16.5 gives about -0.28798.
            Return dDecimalDegrees * Math.PI / 180
        End Function

        ''' <summary>
        ''' Gets a string representation of the degree measurement.
        ''' </summary>
        ''' <returns>String.</returns>
        ''' <remarks>See <see cref="ToString(String)">Degree.ToString(String)</see> for help with creating formatted strings.</remarks>
        Public Overrides Function ToString() As String
            ' "g" stands for the default pattern hhh°mm'ss.sss"i set in the formatting method.
            Return ToString("g")
        End Function

        ''' <summary>
        ''' Creates a formatted string using variable length string content including placeholders.
        ''' </summary>
        ''' <param name="format">A string that combines placeholders and regular text to be passed to formatted paramters. See paraameters for formatting characters.</param>
        ''' <returns>String.</returns>
        ''' <remarks>
        ''' Degrees within a sexigesimal format are notated and commonly noted with a series of three characters: Hours (or degrees), minutes, and seconds.
        ''' Minutes and seconds are divisions of time broken down from hours and divided by 60. Hours are commonly notated with the degree symbol: °
        ''' Minutes are notated with a single quote: '
        ''' Seconds are notated with double quotes: "
        ''' <para>Degrees have a name given to them based on their location: North, South, East, or West; or N, S, E, or W, respectively.
        ''' Of course, there is another format Degree offers, which is that of decimal degrees, which notates a decimal between whole degrees as minutes and seconds.</para>
        ''' <para>There are a few formatting rules when using Degree.ToString(String):<list type="bullet">
        ''' <item>Always try to format the LEFT-MOST set of sexigesimal notation first, moving to the right. Otherwise, a DecimalDegrees value cannot be expressed in notation that is easily read once parsed.</item>
        ''' <item>The right-most value of a sexigesimal CAN be formatted as a whole decimal, rounding off accordingly.
        ''' When formatting a value as a decimal, no more than ONE decimal point (always included) is allowed.
        ''' Formatting characters must be proceeded by a dot (as shown below).</item>
        ''' <item>Place holders make up a portion of what ToString returns as a formatted value. This can be text used multiple times to represent some
        ''' characteristic, but one format character should not overlap another. For example, if you were separating seconds with decimals, you would use "s" and ".s" to
        ''' indicate whole seconds and decimal values, respectively. Placing a "." in front of "s" would return a value of 235.01235001s, which could be though of as
        ''' 235 seconds (or "." &amp; "s" = .s and thus a separate value.) Decimals can ALWAYS be identified if preceeded by the DECIMAL POINT in the formatting string.
        ''' </item>
        ''' </list></para>
        ''' <para>The following differences can exist between components in string format:<list type="bullet">
        ''' <item>Capital letters (h or H, m, or M, etc.)</item>
        ''' <item>Specific sexigesimal notations can be used rather than format characters in some instances (for example, °, ', and ".)
        ''' Formatting characters can be used to dynamically point at values when creating a formatted string.</item>
        ''' <item>Reconocized FORMATTING characters:
        ''' <list type="bullet">
        ''' <item>h and d represent hour(s) or degree(s) measurements. These can be used as placeholders when the actual value used in a string differs from that
        ''' which represents degrees. Using text followed by this character will cause the character to be parsed as text and ignored.</item>
        ''' <item>m represents minute(s).</item>
        ''' <item>s represents seconds</item>
        ''' <item>I represents a degree indicator.</item></list></item>
        ''' </list></para>
        ''' <para>The following rules are applied when formatting an indicator:<list type="bullet">
        ''' <item>Enter the first letter of a degree indicator in any case to properly format for your format or language.
        ''' For example: In English, use N, S, E, or W (any case). Other languages might use O rather than W.)</item>
        ''' <item>Entering the same letter as indicated in the step above any number of times will set the format to the name of an indicator. For example, NNN = North and OOO = Ost or Oeste (East in Spanish.)</item></list></para>
        ''' </remarks>
        ''' <example>
        ''' 'It is more recommended to use ToString that takes a format argument than it is to use the default, ToString method.
        ''' Dim sDegree As String = d.ToString("h°mm'ss.ss""I") 'This should return: "16°49'51.01"S.
        ''' 
        ''' 'An example of a value formatted to display only one decimal point.
        ''' Dim sDegree As String = d.ToString("h°mm'ss.s""I") 'This should return: 16°49'51.0"S.
        ''' 
        ''' 'An example of a value least precise to minutes, including whole and decimal divisions.
        ''' Dim sDegree As String = d.ToString("h°m.mmI") 'This should return: 16°49.85S 
        ''' </example>
        <DispId(11)> _
        Public Overloads Function ToString(ByVal format As String) As String Implements IDegree.ToString
            Return ToString(format, Nothing)
        End Function
        Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As IFormatProvider) As String Implements IFormattable.ToString
            Try
                Dim lIndex As Integer
                Dim oNotation As String
                Dim sSection As String
                ' Add a variable to confirm that we've allowed only one appearance of a decimal format.
                Dim bDecimal As Boolean = False

                ' Only lower-case "g" selects the default pattern; "G" is returned as literal
                ' text.
                If format = "g" Then
                    format = "hhh°mm'ss.sss""i"
                End If

                ' All formats of h are interchangeable.
                format = format.Replace("d", "h")
                ' All formats of H are interchangeable.
                format = format.ToUpper

                ' Make sure we don't fetch values of dots with this string.
                ' We only need to check the last dot as acceptable to provide a dot after the last DecimalDegrees to be included.
                ' So, we just take any dots that aren't the last.
                If format.IndexOf(".") <> format.LastIndexOf(".") Then
                    ' At most one dot is allowed in the whole pattern. This error, like every
                    ' other one here, reaches the caller as the inner exception of the
                    ' ArgumentException below.
                    Throw New ArgumentException("Only one decimal value is allowed when formatting an azimuth.")
                End If

                ' Next, we must parse the string to allow only one iteration of a desired notation and redirect to contents provided elsewhere within the string.
                ' For example, a string of hh.hhm°' would mean something odd; however, the program can make some effort to correct, as it doesn't care about the notation provided that the number of characters are correct.
                ' hh.hhm°' = the hours (degrees) portion = mm.mm' (minutes (and decimal minutes)) = '.
                ' First we want to pick up hours.
                lIndex = format.IndexOf("H")
                If lIndex > -1 Then
                    ' Format contains a H, so get its last index and the notation.
                    Dim lLastIndex As Integer = format.LastIndexOf("H")
                    ' The placeholder runs from the first to the last occurrence of the letter, so
                    ' text between two separate runs is taken with them: "H°H" is read as one
                    ' placeholder.
                    Dim sPlaceHolder As String = format.Substring(lIndex, lLastIndex - lIndex + 1)
                    ' oNotation is the notation needed, a string of zeroes numerically resembling the number of characters for the string.
                    ' For example, 'hh' would be 0 whereas 'hh.hh' would be 00.00, and six 'h' would be 000000.
                    oNotation = sPlaceHolder.Replace("H", "0")
                    ' Here, we try to find a decimal in our notation. There could not be any decimals in the notation beyond the first left-most value as there is no need to worry about decimals at that point.
                    ' We can easily choose the right-most for our insertions. Notation with a decimal point within hours or degrees would look something like hhh.hh, for example.
                    If oNotation.IndexOf(".") > -1 Then
                        ' If the hours (degree) format contains a decimal, we use those values for decimal degrees.
                        ' There can be no value beyond the left-most value that resembles a decimal.
                        bDecimal = True
                        format = format.Replace(sPlaceHolder, Math.Abs(DecimalDegrees).ToString(oNotation).ToString)
                    Else
                        ' Otherwise, we know we're working with whole hours (degrees).
                        format = format.Replace(sPlaceHolder, Math.Abs(Hours).ToString(oNotation).ToString)
                    End If
                End If

                ' Then we want to pick up minutes and decimals.
                lIndex = format.IndexOf("M")
                If lIndex > -1 Then
                    ' Format contains a M, so get its last index and the notation.
                    Dim lLastIndex As Integer = format.LastIndexOf("M")
                    Dim sPlaceHolder As String = format.Substring(lIndex, lLastIndex - lIndex + 1)
                    ' oNotation is the notation needed, a string of zeroes numerically resembling the number of characters for the string.
                    ' For example, 'mm' would be 00 whereas 'mm.mm' would be 00.00.
                    oNotation = sPlaceHolder.Replace("M", "0")
                    ' Here, we try to find a decimal in our notation.
                    If oNotation.IndexOf(".") > -1 Then
                        ' Only one value may be formatted as a decimal.
                        If bDecimal Then
                            Throw New ArgumentException("Only the right-most value of a sexigesimal may be formatted as a decimal.")
                        Else
                            bDecimal = True
                            format = format.Replace(sPlaceHolder, DecimalMinutes.ToString(oNotation).ToString)
                        End If
                    Else
                        ' Otherwise, we use the minutes value.
                        format = format.Replace(sPlaceHolder, Minutes.ToString(oNotation).ToString)
                    End If
                End If


                ' Then we want to pick up seconds and decimals.
                lIndex = format.IndexOf("S")
                If lIndex > -1 Then
                    ' Format contains a S, so get its last index and the notation.
                    Dim lLastIndex As Integer = format.LastIndexOf("S")
                    ' "SS.SSS" becomes the notation "00.000", so 51.01 seconds prints as 51.010.
                    Dim sPlaceHolder As String = format.Substring(lIndex, lLastIndex - lIndex + 1)
                    ' oNotation is the notation needed, a string of zeroes numerically resembling the number of characters for the string.
                    ' For example, 'ss' would be 00 whereas 'ss.ss' would be 00.00.
                    oNotation = sPlaceHolder.Replace("S", "0")
                    ' Here, we try to find a decimal in our notation.
                    If oNotation.IndexOf(".") > -1 Then
                        ' Only one value may be formatted as a decimal.
                        If bDecimal Then
                            Throw New ArgumentException("Only the right-most value of a sexigesimal may be formatted as a decimal.")
                        Else
                            bDecimal = True
                            format = format.Replace(sPlaceHolder, Seconds.ToString(oNotation).ToString)
                        End If
                    Else
                        ' Otherwise, we use the seconds value.
                        format = format.Replace(sPlaceHolder, Seconds.ToString(oNotation).ToString)
                    End If
                End If

                ' Lastly, we'll want to pick up indicators.
                lIndex = format.IndexOf("I")
                ' This runs last because the inserted name can start with S, which the seconds
                ' pass would otherwise take as a placeholder.
                If lIndex > -1 Then
                    ' Format contains a I, so get its last index and the notation.
                    Dim lLastIndex As Integer = format.LastIndexOf("I")
                    Dim sPlaceHolder As String = format.Substring(lIndex, lLastIndex - lIndex + 1)
                    Select Case sPlaceHolder.Length
                        Case 1
                            format = format.Replace("I", Me.Indicator.ToString.Substring(0, 1))
                        Case 3
                            format = format.Replace("III", Me.Indicator.ToString)
                    End Select
                End If

                Return format
            Catch ex As Exception
                ' Any failure, including the ones thrown above, becomes this ArgumentException
                ' with the original as InnerException.
                Throw New ArgumentException("Invalid string format for ToString method.", ex)
            End Try
        End Function

        ''' <summary>
        ''' Truncates toward zero: 16.83 gives 16 and -16.83 gives -16.
        ''' </summary>
        Private Function IntegerPortion(ByVal Value As Double) As Integer
            ' This function excludes decimal values. Mainly used to get a value of Degree w/o decimal values.
            Return CInt(Math.Truncate(Value))
        End Function
        Private Sub SetSexagesimal()
            ' The parts come from the magnitude, so minutes and seconds are never negative.
            ' 16.8308333 splits into 16, then 0.8308333 × 60 = 49.85 gives 49, then 0.85 × 60 = 51
            ' seconds.
            lHours = IntegerPortion(Math.Abs(dDecimalDegrees))
            Dim dRemainder As Double = (Math.Abs(dDecimalDegrees) - lHours) * 60
            lMinutes = IntegerPortion(dRemainder)
            ' Fields are written directly, not through the properties, so SetDecimalDegrees is not
            ' triggered and the decimal just set is kept. Hours take their sign from the
            ' indicator, not from dDecimalDegrees, so the two can disagree until Indicator is set
            ' again; the constructors set it last, which brings them back in line.
            Me.dSeconds = (dRemainder - lMinutes) * 60
            ' Set proper hours per indicator.
            If Indicator = DegreeIndicator.West Or Indicator = DegreeIndicator.South Then lHours = -Math.Abs(lHours)
        End Sub
        Private Sub SetDecimalDegrees()
            ' The sign of Hours, or a South or West indicator at 0 hours, applies to the whole sum,
            ' with minutes and seconds added to its magnitude: -16, 49, 51 gives -16.830833. No
            ' Mod 360 is applied here, so parts totalling 400° stay 400.
            If Hours < 0 Or Indicator = DegreeIndicator.South Or Indicator = DegreeIndicator.West Then
                dDecimalDegrees = -(Math.Abs(Hours) + (Minutes / 60) + (Seconds / 3600))
            Else
                dDecimalDegrees = Hours + (Minutes / 60) + (Seconds / 3600)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' DispIds are not consecutive. Late-bound COM clients call by these numbers and this GUID, so
    ''' keep both unchanged.
    ''' </summary>
    <Guid("4F774240-7C9B-455f-B66D-EA3432DD0D1E"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IAzimuth
        <DispId(5)> _
        Function Equals(ByVal value As Double, ByVal precision As Integer) As Boolean
        <DispId(6)> _
        Function ToCardinalDirection() As CardinalDirection
        <DispId(7)> _
        Function ToString(ByVal format As String) As String
        <DispId(9)> _
        Function Parse(ByVal value As String) As Azimuth
    End Interface

    <Guid("AC2F6838-2655-4b6f-AC43-4CC5675341A7"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IAzimuthEventArgs
        <DispId(1)> _
        ReadOnly Property Azimuth() As Azimuth
    End Interface

    ''' <summary>
    ''' Event sink whose ValueChanged is bound at DispId 1.
    ''' </summary>
    <Guid("9BB5AD0C-7C53-4dc2-8A0C-C50087C5E620"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IAzimuthEvents
        <DispId(1)> _
        Sub ValueChanged(ByVal sender As Object, ByVal e As AzimuthEventArgs)
    End Interface

    ''' <summary>
    ''' The DispIds here (1, 3, 9, 11) match the DispId attributes on Degree's members; change both
    ''' together.
    ''' </summary>
    <Guid("FA687424-C945-44bf-ACC6-26F3C859B8C4"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IDegree
        <DispId(1)> _
        Function Parse(ByVal value As String) As Degree
        <DispId(3)> _
        Function Equals(ByVal decimalDegrees As Double, ByVal indicator As DegreeIndicator, ByVal precision As Integer) As Boolean
        <DispId(9)> _
        Function ToRadians() As Double
        <DispId(11)> _
        Function ToString(ByVal format As String) As String
    End Interface

    <Guid("753A3B33-F912-42f3-957E-897E101A2A5E"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IDegreeEventArgs
        <DispId(1)> _
        ReadOnly Property Degree() As Degree
        <DispId(2)> _
        ReadOnly Property DegreeType() As DegreeType
    End Interface

    ''' <summary>
    ''' Named by ComSourceInterfaces on Degree. COM connects this ValueChanged to the class event of
    ''' the same name.
    ''' </summary>
    <Guid("CC9DE8CE-7680-4c66-AC35-AA5D50A4C8BA"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IDegreeEvents
        <DispId(1)> _
        Sub ValueChanged()
    End Interface
End Namespace
