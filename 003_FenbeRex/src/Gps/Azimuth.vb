Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS

    ''' <summary>
    ''' Provides data for the <see cref="Azimuth.ValueChanged"/> event.</summary>
    <Guid("69BD536B-AF46-4ba4-AE84-32BDEE26D654")>
    Public NotInheritable Class AzimuthEventArgs : Inherits EventArgs : Implements _AzimuthEventArgs
        Private oAzimuth As Azimuth

        ''' <summary>
        ''' Only this assembly creates these. The Azimuth passed is the instance that raised the
        ''' event, so handlers read its current values.
        ''' </summary>
        Friend Sub New(Azimuth As Azimuth)
            oAzimuth = Azimuth
        End Sub

        ''' <summary>
        ''' Gets a reference to the <see cref="Azimuth"/> instance.
        ''' </summary>
        <DispId(1)>
        Public ReadOnly Property Azimuth As Azimuth Implements _AzimuthEventArgs.Azimuth
            Get
                Return oAzimuth
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A heading in degrees. DecimalDegrees and the Hours, Minutes and Seconds fields describe one
    ''' value: setting DecimalDegrees recomputes the parts, and setting a part recomputes
    ''' DecimalDegrees. ValueChanged reaches COM through _AzimuthEvents.
    ''' </summary>
    <ComSourceInterfaces(GetType(_AzimuthEvents))>
    <Guid("A4591564-EFE9-4410-9407-FB0F785B6600")>
    Public NotInheritable Class Azimuth : Implements _Azimuth

        Public Event ValueChanged As AzimuthEventHandler
        Private dDecimalDegrees As Double
        Private lHours As Integer
        Private lMinutes As Integer
        Private dSeconds As Double

        ''' <summary>
        ''' Creates a new instance of the <see cref="Azimuth"/> class.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Values of 360 or more are reduced here and again by the property setter. Negative values
        ''' pass unchanged, since Mod keeps the sign of the dividend: -30 stays -30.
        ''' </summary>
        Public Sub New(DecimalDegrees As Double)
            If DecimalDegrees >= 360 Then
                Me.DecimalDegrees = (DecimalDegrees Mod 360)
            Else
                Me.DecimalDegrees = DecimalDegrees
            End If
        End Sub

        ''' <summary>
        ''' Gets or sets the value of the azimuth in decimal degrees.
        ''' </summary>
        ''' <value>A double-precision floating-point number containing a value representing the azimuth
        ''' in decimal degrees.</value>
        ''' <seealso cref="Degree"/>
        <DispId(1)>
        Public Property DecimalDegrees As Double Implements _Azimuth.DecimalDegrees
            Get
                Return Me.dDecimalDegrees
            End Get
            Set(value As Double)
                ' Assigning the value already stored returns early, so ValueChanged is not raised
                ' for a repeated assignment.
                If Me.dDecimalDegrees = value Then Return

                ' Mod keeps the sign and the fraction: 725.5 becomes 5.5 and -10 stays -10.
                Me.dDecimalDegrees = (value Mod 360)
                ' The parts are recomputed before the event so handlers reading Hours, Minutes or
                ' Seconds see the new value.
                SetSexagesimal()

                RaiseEvent ValueChanged(Me, New AzimuthEventArgs(Me))
            End Set
        End Property

        ''' <summary>
        ''' Determines whether the values of a specified <see cref="Azimuth"/> and this instance are equal.
        ''' </summary>
        ''' <param name="Azimuth">The <see cref="Azimuth"/> instance to evaluate.</param>
        ''' <param name="Precision">The maximum number of decimal places in the fractional component of
        ''' each instance's value to include in the comparison.</param>
        ''' <returns>True if this instance of <see cref="Azimuth"/> is equal to <paramref name="Azimuth"/>, 
        ''' otherwise false.</returns>
        Public Overloads Function Equals(Azimuth As Azimuth, Optional ByVal Precision As Integer = 4) As Boolean
            ' Compares by decimal value only; Azimuth must not be Nothing.
            Return Me.Equals(Azimuth.DecimalDegrees, Precision)
        End Function

        ''' <summary>
        ''' Determines if this value in decimal degrees falls within the specified decimal degree range.
        ''' </summary>
        ''' <param name="Value">The value in decimal degrees to evaluate.</param>
        ''' <param name="Precision">The maximum number of decimal places in the fractional component of
        ''' the decimal degrees to include in the comparison.</param>
        ''' <returns><b>True</b> if the values are equal; otherwise <b>false</b>.</returns>
        ''' <remarks>
        ''' Any decimal-degree value greater than or equal to 360 will be subjected to a modulo
        ''' operation before comparison. For instance, 361% 360 = 1.
        ''' </remarks>
        <DispId(5)>
        Public Overloads Function Equals(ByVal Value As Double, Optional ByVal Precision As Integer = 4) As Boolean Implements _Azimuth.Equals
            ' Only Value is reduced, so 361 and 1 compare equal when 1 is stored. Math.Round
            ' rounds halves to even and throws for a Precision outside 0 to 15.
            Return (Math.Round(Me.DecimalDegrees, Precision) = Math.Round(Value Mod 360, Precision))
        End Function

        ''' <summary>
        ''' Determines if this azimuth equals the specified <see cref="CardinalDirection">CardinalDirection</see>.
        ''' </summary>
        ''' <param name="CardinalDirection">The cardinal direction to evaluate.</param>
        ''' <returns>True if this instance equals the <paramref name="CardinalDirection"/>; otherwise
        ''' false.</returns>
        Public Overloads Function Equals(CardinalDirection As CardinalDirection) As Boolean
            ' True when both fall in the same range, so 10 and 350 both equal North.
            Return (Me.ToCardinalDirection = CardinalDirection)
        End Function

        ''' <summary>
        ''' Gets or sets the value of the azimuth in hours of a decimal degree.
        ''' </summary>
        <DispId(2)>
        Public Property Hours As Integer Implements _Azimuth.Hours
            Get
                Return Me.lHours
            End Get
            Set(value As Integer)
                Me.lHours = value
                ' SetDecimalDegrees writes the field directly, so changing Hours, Minutes or
                ' Seconds raises no ValueChanged and applies no reduction below 360.
                SetDecimalDegrees()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the value of the azimuth in minutes of a decimal degree.
        ''' </summary>
        <DispId(3)>
        Public Property Minutes As Integer Implements _Azimuth.Minutes
            Get
                Return Me.lMinutes
            End Get
            Set(value As Integer)
                Me.lMinutes = value
                SetDecimalDegrees()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the value of the azimuth in seconds of a decimal degree.
        ''' </summary>
        <DispId(4)>
        Public Property Seconds As Double Implements _Azimuth.Seconds
            Get
                Return Me.dSeconds
            End Get
            Set(value As Double)
                Me.dSeconds = value
                SetDecimalDegrees()
            End Set
        End Property

        ''' <summary>
        ''' Gets the value of this azimuth in the form of a <see cref="CardinalDirection">CardinalDirection</see>.
        ''' </summary>
        ''' <returns>The equivalent cardinal direction of this azimuth.</returns>
        <DispId(6)>
        Public Function ToCardinalDirection() As CardinalDirection Implements _Azimuth.ToCardinalDirection
            Try
                ' Branches are tested in order and the first match wins, so exactly 11.25 returns
                ' North. A value below 0 or of 360 and above matches none, and the function then
                ' returns 0, which is North.
                If (Me.DecimalDegrees >= 348.75 And Me.DecimalDegrees < 360) Or (Me.DecimalDegrees >= 0 And Me.DecimalDegrees <= 11.25) Then
                    Return CardinalDirection.North
                ElseIf Me.DecimalDegrees >= 11.25 And Me.DecimalDegrees < 33.75 Then
                    Return CardinalDirection.NorthNorthEast
                ElseIf Me.DecimalDegrees >= 33.75 And Me.DecimalDegrees < 56.25 Then
                    Return CardinalDirection.NorthEast
                ElseIf Me.DecimalDegrees >= 56.25 And Me.DecimalDegrees < 78.75 Then
                    Return CardinalDirection.EastNorthEast
                ElseIf Me.DecimalDegrees >= 78.75 And Me.DecimalDegrees < 101.25 Then
                    Return CardinalDirection.East
                ElseIf Me.DecimalDegrees >= 101.25 And Me.DecimalDegrees < 123.75 Then
                    Return CardinalDirection.EastSouthEast
                ElseIf Me.DecimalDegrees >= 123.75 And Me.DecimalDegrees < 146.25 Then
                    Return CardinalDirection.SouthEast
                ElseIf Me.DecimalDegrees >= 146.25 And Me.DecimalDegrees < 168.75 Then
                    Return CardinalDirection.SouthSouthEast
                ElseIf Me.DecimalDegrees >= 168.75 And Me.DecimalDegrees < 191.25 Then
                    Return CardinalDirection.South
                ElseIf Me.DecimalDegrees >= 191.25 And Me.DecimalDegrees < 213.75 Then
                    Return CardinalDirection.SouthSouthWest
                ElseIf Me.DecimalDegrees >= 213.75 And Me.DecimalDegrees < 236.25 Then
                    Return CardinalDirection.SouthWest
                ElseIf Me.DecimalDegrees >= 236.25 And Me.DecimalDegrees < 258.75 Then
                    Return CardinalDirection.WestSouthWest
                ElseIf Me.DecimalDegrees >= 258.75 And Me.DecimalDegrees < 281.25 Then
                    Return CardinalDirection.West
                ElseIf Me.DecimalDegrees >= 281.25 And Me.DecimalDegrees < 303.75 Then
                    Return CardinalDirection.WestNorthWest
                ElseIf Me.DecimalDegrees >= 303.75 And Me.DecimalDegrees < 326.25 Then
                    Return CardinalDirection.NorthWest
                ElseIf Me.DecimalDegrees >= 326.25 And Me.DecimalDegrees < 348.75 Then
                    Return CardinalDirection.NorthNorthWest
                End If
            Catch ex As Exception
                Throw New GPSException("Error while converting azimuth to cardinal direction.")
            End Try
        End Function

        ''' <summary>
        ''' Gets the azimuth value as coordinates in decimal degree format.
        ''' </summary>
        ''' <returns>A string containing the hours, minutes, seconds of a decimal degree and
        ''' the degree symbol.</returns>
        <DispId(7)>
        Public Function ToSexagesimal() As String Implements _Azimuth.ToSexagesimal
            ' Minutes are not zero-padded here, unlike Degree.ToSexagesimal: 45.5 prints as
            ' 45°30'0".
            Return Me.Hours & "°" & Me.Minutes & "'" & Math.Round(Me.Seconds, 4) & """"
        End Function

        ''' <summary>
        ''' Gets the azimuth value as decimal degrees.
        ''' </summary>
        ''' <returns>A string containing the <see cref="DecimalDegrees">DecimalDegrees</see> and
        ''' degree symbol.</returns>
        <DispId(8)>
        Public Overrides Function ToString() As String Implements _Azimuth.ToString
            ' The & operator turns the Double into text with the current culture, so the decimal
            ' separator may be a comma.
            Return Math.Round(Me.DecimalDegrees, 4) & "°"
        End Function

        Private Sub SetSexagesimal()
            ' Floor rounds toward negative infinity, and its Double result converts implicitly to
            ' Integer. For 123.5125: hours 123, minutes 0.5125 × 60 = 30.75 giving 30, seconds
            ' 0.75 × 60 = 45. For -10.25 it gives hours -11 and minutes 45.
            lHours = Math.Floor(dDecimalDegrees)
            Dim min As Double = (dDecimalDegrees - lHours) * 60
            lMinutes = Math.Floor(min)
            dSeconds = (min - lMinutes) * 60
        End Sub

        Private Sub SetDecimalDegrees()
            If Me.Hours < 0 Then
                ' For negative hours the minutes and seconds add to the magnitude: hours -33,
                ' minutes 30, seconds 0 give -33.5.
                dDecimalDegrees = -(Math.Abs(Me.Hours) + (Me.Minutes / 60) + (Me.Seconds / 3600))
            Else
                dDecimalDegrees = Me.Hours + (Me.Minutes / 60) + (Me.Seconds / 3600)
            End If
        End Sub

    End Class

    ''' <summary>
    ''' Provides data for the <see cref="DegreeEventHandler"/> method by the <see cref="Degree.ValueChanged"/> event.
    ''' </summary>
    <ClassInterface(ClassInterfaceType.None)>
    <Guid("3BD6BB46-B70C-4128-AE35-04D8A09DEDF2")>
    Public NotInheritable Class DegreeEventArgs : Inherits EventArgs : Implements _DegreeEventArgs
        Private oDegree As Degree
        Private lDegreeType As DegreeType

        ''' <summary>
        ''' The DegreeType tells handlers whether the Degree is a latitude, longitude or magnetic
        ''' variation.
        ''' </summary>
        Friend Sub New(ByVal DegreeType As DegreeType, ByVal Degree As Degree)
            lDegreeType = DegreeType
            oDegree = Degree
        End Sub

        <DispId(1)>
        Public ReadOnly Property Degree() As Degree Implements _DegreeEventArgs.Degree
            Get
                Return oDegree
            End Get
        End Property

        ''' <summary>
        ''' Gets the type of the degree measurement.
        ''' </summary>
        <DispId(2)>
        Public ReadOnly Property DegreeType() As DegreeType Implements _DegreeEventArgs.DegreeType
            Get
                Return lDegreeType
            End Get
        End Property

    End Class

    ''' <summary>
    ''' A latitude, longitude or other angle with an indicator. As in Azimuth, DecimalDegrees and
    ''' the parts stay in step. The sign of Hours, and through it of DecimalDegrees, also follows
    ''' Indicator.
    ''' </summary>
    <ComSourceInterfaces(GetType(_DegreeEvents))>
    <Guid("D6C8258A-0FCF-4cbe-A3B4-BAF0EC4667AF")>
    Public NotInheritable Class Degree : Implements _Degree

        Public Event ValueChanged As DegreeEventHandler
        Private dDecimalDegrees As Double
        Private lIndicator As DegreeIndicator
        Private lHours As Integer
        Private lMinutes As Integer
        Private dSeconds As Double

        Private Const MissingIndicatorError As String =
            "A degree indicator of ""N"", ""E"", ""S"", or ""W"" must be included to differentiate between a latitude or longitude."
        Private Const InvalidHoursError As String =
            "Value for hours/degrees must be numeric."
        Private Const InvalidMinutesError As String =
            "Value for minutes must be numeric."
        Private Const InvalidSecondsError As String =
            "Value for seconds must be numeric."
        Private Const InvalidFormatError As String =
            "Invalid string-based degree measurement format."

        ''' <summary>
        ''' Creates a new instance of the <see cref="Degree">Degree</see> class.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Creates a new instance of the <see cref="Degree">Degree</see> class using
        ''' a decimal degree and a <see cref="DegreeIndicator">DegreeIndicator</see> as the
        ''' coordinates.
        ''' </summary>
        ''' <param name="DecimalDegrees">A decimal degree that represents the value of this
        ''' degree measurement.</param>
        ''' <param name="Indicator">A <see cref="DegreeIndicator">DegreeIndicator</see> that
        ''' controls whether this measurement represents a latitude or longitude.</param>
        Public Sub New(ByVal DecimalDegrees As Double, ByVal Indicator As DegreeIndicator)
            ' DecimalDegrees must be set before Indicator. The Indicator setter signs the hours
            ' already stored, and setting DecimalDegrees afterwards would overwrite that sign.
            Me.DecimalDegrees = DecimalDegrees
            Me.Indicator = Indicator
        End Sub

        ''' <summary>
        ''' Each part setter recomputes DecimalDegrees; Indicator comes last so it signs the
        ''' finished value.
        ''' </summary>
        Public Sub New(Hours As Integer, Minutes As Integer, Seconds As Double, Indicator As DegreeIndicator)
            Me.Hours = Hours
            Me.Minutes = Minutes
            Me.Seconds = Seconds
            Me.Indicator = Indicator
        End Sub

        Public Sub New(Hours As Integer, Minutes As Double, Indicator As DegreeIndicator)
            ' Minutes may carry a fraction: 33 and 30.5 give 33.508333.
            Me.DecimalDegrees = Hours + (Minutes / 60)
            Me.Indicator = Indicator
        End Sub

        Public Sub New(Measurement As String)
            ' Parse returns a separate Degree. Its value and indicator are copied in, value first
            ' for the reason given above.
            With Me.Parse(Measurement)
                Me.DecimalDegrees = .DecimalDegrees
                Me.Indicator = .Indicator
            End With
        End Sub

        ''' <summary>
        ''' Gets or sets the decimal-degree value of this degree.
        ''' </summary>
        ''' <value>A <see cref="System.Double">double-precision</see> floating-point number that
        ''' represents the degree.</value>
        <DispId(2)>
        Public Property DecimalDegrees As Double Implements _Degree.DecimalDegrees
            Get
                Return Me.dDecimalDegrees
            End Get
            Set(value As Double)
                If Me.dDecimalDegrees = value Then Return

                ' Mod keeps the sign: -370 becomes -10 and 400 becomes 40.
                Me.dDecimalDegrees = (value Mod 360)
                SetSexagesimal()
                RaiseEvent ValueChanged(Me, New DegreeEventArgs(If(Me.Indicator < DegreeIndicator.East, DegreeType.Latitude, DegreeType.Longitude), Me))
            End Set
        End Property

        ''' <summary>
        ''' Ignores Indicator, so 33.5 North equals 33.5 East.
        ''' </summary>
        Public Overloads Function Equals(ByVal DecimalDegrees As Double, Optional Precision As Integer = 4) As Boolean
            Return (Math.Round(Me.DecimalDegrees, Precision) = Math.Round(DecimalDegrees, Precision))
        End Function

        ''' <summary>
        ''' Degree must not be Nothing; its Indicator is not compared.
        ''' </summary>
        Public Overloads Function Equals(Degree As Degree, Optional Precision As Integer = 4) As Boolean
            Return Me.Equals(Degree.DecimalDegrees, Precision)
        End Function

        ''' <summary>
        ''' Determines whether the DecimalDegree and Indicator values of a specified <see cref="Degree">Degree</see> and 
        ''' this instance are equal.
        ''' </summary>
        ''' <param name="DecimalDegrees">The decimal-degree value to evaluate.</param>
        ''' <param name="Indicator">The <see cref="DegreeIndicator">DegreeIndicator</see> to evaluate.</param>
        ''' <returns>True, if this instance is equal to the <see cref="Degree">Degree</see> parameter; otherwise False.</returns>
        <DispId(3)>
        Public Overloads Function Equals(ByVal DecimalDegrees As Double, ByVal Indicator As DegreeIndicator, Optional Precision As Integer = 4) As Boolean Implements _Degree.Equals
            ' And evaluates both sides; the value and the indicator must both match.
            Return (Math.Round(Me.DecimalDegrees, Precision) = Math.Round(DecimalDegrees, Precision) And Me.Indicator = Indicator)
        End Function

        ''' <summary>
        ''' Gets or sets the hour component of the <see cref="Degree">Degree</see>.
        ''' </summary>
        ''' <value>An integer representing the hour of the <see cref="Degree">Degree</see>.</value>
        <DispId(4)>
        Public Property Hours As Integer Implements _Degree.Hours
            Get
                Return Me.lHours
            End Get
            Set(value As Integer)
                Me.lHours = value
                SetDecimalDegrees()
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the <see cref="DegreeIndicator">DegreeIndicator</see> component of the
        ''' <see cref="Degree">Degree</see>.
        ''' </summary>
        ''' <value>A <see cref="DegreeIndicator">DegreeIndicator</see> that indicates whether the coordinates represent
        ''' a latitude or a longitude.</value>
        <DispId(5)>
        Public Property Indicator As DegreeIndicator Implements _Degree.Indicator
            Get
                Return Me.lIndicator
            End Get
            Set(value As DegreeIndicator)
                Me.lIndicator = value
                ' Writing Hours calls SetDecimalDegrees, so DecimalDegrees takes the new sign too:
                ' 33.5 with South becomes -33.5, and 0.5 with South becomes -0.5.
                Select Case value
                    Case DegreeIndicator.South, DegreeIndicator.West
                        Me.Hours = -Math.Abs(Me.Hours)
                    Case DegreeIndicator.North, DegreeIndicator.East
                        Me.Hours = Math.Abs(Me.Hours)
                End Select
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the minutes component of the <see cref="Degree">Degree</see>.
        ''' </summary>
        ''' <value>An integer representing the minutes of the <see cref="Degree">Degree</see>.</value>
        <DispId(6)>
        Public Property Minutes As Integer Implements _Degree.Minutes
            Get
                Return Me.lMinutes
            End Get
            Set(value As Integer)
                Me.lMinutes = value
                SetDecimalDegrees()
            End Set
        End Property

        ''' <summary>
        ''' Sets the value of this <see cref="Degree">Degree</see> using a degree measurement
        ''' value from the GPS device.
        ''' </summary>
        ''' <param name="Measurement">A string containing the measurement from the GPS device.</param>
        <DispId(1)>
        Public Function Parse(Measurement As String) As Degree Implements _Degree.Parse
            Try
                Dim oDegree As New Degree
                ' Trimming and upper-casing let leading spaces and lower-case indicators through.
                ' A Nothing measurement throws here and ends as InvalidFormatError.
                Measurement = Measurement.Trim().ToUpper()
                Dim sMeasurement As String = Measurement
                Dim oDegreeSign As Integer = sMeasurement.IndexOf("°")
                Dim oApostrophe As Integer = sMeasurement.IndexOf("'")
                Dim oQuote As Integer = sMeasurement.IndexOf("""")
                ' Indicators are searched in the order N, S, E, W, and the first letter found is
                ' used. Its position also ends the number in the decimal format.
                Dim oIndicator As Integer = sMeasurement.IndexOf("N")
                If oIndicator = -1 Then oIndicator = sMeasurement.IndexOf("S")
                If oIndicator = -1 Then oIndicator = sMeasurement.IndexOf("E")
                If oIndicator = -1 Then oIndicator = sMeasurement.IndexOf("W")
                Dim bDegreeSign As Boolean = (oDegreeSign > -1)
                Dim bApostrophe As Boolean = (oApostrophe > -1)
                Dim bQuote As Boolean = (oQuote > -1)
                Dim bIndicator As Boolean = (oIndicator > -1)

                ' Verify the inclusion of a degree indicator.
                If Not bIndicator Then
                    Throw New GPSException(MissingIndicatorError)
                End If

                Dim strIndicator As String = sMeasurement.Substring(oIndicator, 1)

                If bDegreeSign Then

                    ' Format: 112°34'28.08"
                    ' Get hours of measurement.
                    Dim strHours As String = sMeasurement.Substring(0, oDegreeSign)
                    Try
                        ' The text before ° holds the hours; for 112°34'28.08"N it is 112. Minutes
                        ' lie between ° and ', seconds between ' and ".
                        oDegree.Hours = CInt(strHours)
                    Catch ex As Exception
                        Throw New GPSException(InvalidHoursError, ex)
                    End Try

                    ' Get the minutes.
                    If bApostrophe Then
                        Dim strMinutes As String = sMeasurement.Substring((oDegreeSign + 1), (oApostrophe - (oDegreeSign + 1))).Trim
                        Try
                            oDegree.Minutes = CInt(strMinutes)
                        Catch ex As Exception
                            Throw New GPSException(InvalidMinutesError, ex)
                        End Try

                        If bQuote Then
                            ' Get the seconds.
                            Dim strSeconds As String = sMeasurement.Substring((oApostrophe + 1), (oQuote - (oApostrophe + 1))).Trim
                            Try
                                oDegree.Seconds = CDbl(strSeconds)
                            Catch ex As Exception
                                Throw New GPSException(InvalidSecondsError, ex)
                            End Try
                        Else
                            ' Without seconds the value is built from the texts directly, so
                            ' fractional minutes are kept: 33°30.5'N gives 33.508333.
                            oDegree.DecimalDegrees = CDbl(strHours) + (CDbl(strMinutes) / 60)
                        End If
                    Else
                        ' Degrees only: the text before ° is read as a decimal, so 33.5°N gives
                        ' 33.5.
                        oDegree.DecimalDegrees = CDbl(strHours)
                    End If

                ElseIf sMeasurement.Length = 8 And sMeasurement.IndexOf(".") = -1 Then
                    ' Format: 1122247N
                    Dim strHours As String = sMeasurement.Substring(0, 3)
                    ' An 8-character text without ° or a decimal point is read as fixed fields.
                    ' These are three digits of hours, two of minutes, two of seconds, then the
                    ' indicator: 1122247N gives 112°22'47"N.
                    Dim strMinutes As String = sMeasurement.Substring(3, 2)
                    Dim strSeconds As String = sMeasurement.Substring(5, 2)
                    ' The indicator is taken from position 7 here, even if the search above found
                    ' a letter elsewhere.
                    strIndicator = sMeasurement.Substring(7, 1)
                    Try
                        With oDegree
                            .Hours = CInt(strHours)
                            .Minutes = CInt(strMinutes)
                            .Seconds = CDbl(strSeconds)
                        End With
                    Catch ex As Exception
                        Throw New GPSException(InvalidFormatError, ex)
                    End Try

                ElseIf sMeasurement.IndexOf(".") > -1 Then
                    ' Format: 112.23135N
                    Try
                        Dim strHours As String = CStr(Convert.ToDouble(sMeasurement.Substring(0, oIndicator)))
                        oDegree.DecimalDegrees = CDbl(strHours)
                    Catch ex As Exception
                        Throw New GPSException(InvalidFormatError, ex)
                    End Try
                Else
                    Throw New GPSException(InvalidFormatError)
                End If

                ' Indicator is set after the value so its sign applies to the parsed value:
                ' 33°30'S ends as -33.5. A letter other than N, E, S or W leaves the default,
                ' North.
                Select Case strIndicator
                    Case "N"
                        oDegree.Indicator = DegreeIndicator.North
                    Case "E"
                        oDegree.Indicator = DegreeIndicator.East
                    Case "S"
                        oDegree.Indicator = DegreeIndicator.South
                    Case "W"
                        oDegree.Indicator = DegreeIndicator.West
                End Select

                sMeasurement = Nothing

                Return oDegree
            Catch ex As Exception
                ' Every failure inside, including the GPSExceptions thrown above, is replaced by
                ' one with InvalidFormatError and no inner exception.
                Throw New GPSException(InvalidFormatError)
            End Try
        End Function

        ''' <summary>
        ''' Gets or sets the seconds component of the <see cref="Degree">Degree</see>.
        ''' </summary>
        ''' <value>A <see cref="System.Double">double-precision</see> floating-point number representing the
        ''' seconds of the <see cref="Degree">Degree</see>.</value>
        <DispId(7)>
        Public Property Seconds As Double Implements _Degree.Seconds
            Get
                Return Me.dSeconds
            End Get
            Set(value As Double)
                Me.dSeconds = value
                SetDecimalDegrees()
            End Set
        End Property

        ''' <summary>
        ''' Returns the degree measurement as a decimal degree with the
        ''' indicator representing latitude or longitude.
        ''' </summary>
        ''' <returns>A string containing the value and indicator of the degree.</returns>
        <DispId(8)>
        Public Function ToDecimalDegrees() As String Implements _Degree.ToDecimalDegrees
            Select Case Me.Indicator
                Case DegreeIndicator.North
                    Return Math.Round(Math.Abs(Me.DecimalDegrees), 4) & "°N"
                Case DegreeIndicator.South
                    Return Math.Round(Math.Abs(Me.DecimalDegrees), 4) & "°S"
                Case DegreeIndicator.East
                    Return Math.Round(Math.Abs(Me.DecimalDegrees), 4) & "°E"
                Case DegreeIndicator.West
                    Return Math.Round(Math.Abs(Me.DecimalDegrees), 4) & "°W"
            End Select
        End Function

        <DispId(9)>
        Public Function ToRadians() As Double Implements _Degree.ToRadians
            ' Uses the signed value, so a negative degree gives a negative angle; 180 gives π.
            Return (dDecimalDegrees * Math.PI) / 180
        End Function

        ''' <summary>
        ''' Gets the degree value as coordinates in sexagesimal format.
        ''' </summary>
        ''' <returns>A string containing the hours, minutes, seconds of a decimal degree and
        ''' the degree symbol.</returns>
        ''' <remarks>
        ''' If the degree value is prefaced by a negative symbol, it is disregarded and the
        ''' minutes and seconds components of the value are continued, regardless of their value.
        ''' </remarks>
        <DispId(10)>
        Public Function ToSexagesimal() As String Implements _Degree.ToSexagesimal
            Select Case Me.Indicator
                Case DegreeIndicator.North
                    ' The letter carries the direction, so Hours is printed without its sign.
                    ' Minutes are padded to two digits and seconds rounded to four places:
                    ' 33°05'12.3457"S.
                    Return Math.Abs(Me.Hours) & "°" & Me.Minutes.ToString("0#") & "'" & Math.Round(Me.Seconds, 4) & """N"
                Case DegreeIndicator.South
                    Return Math.Abs(Me.Hours) & "°" & Me.Minutes.ToString("0#") & "'" & Math.Round(Me.Seconds, 4) & """S"
                Case DegreeIndicator.East
                    Return Math.Abs(Me.Hours) & "°" & Me.Minutes.ToString("0#") & "'" & Math.Round(Me.Seconds, 4) & """E"
                Case DegreeIndicator.West
                    Return Math.Abs(Me.Hours) & "°" & Me.Minutes.ToString("0#") & "'" & Math.Round(Me.Seconds, 4) & """W"
            End Select
        End Function

        ''' <summary>
        ''' Gets the value of this object as a string.
        ''' </summary>
        ''' <returns>A string representing the current object.</returns>
        ''' <remarks>A latitude or longitude measurement is printed in the form:
        ''' xxx°xx'xx.xxxx"
        ''' </remarks>
        <DispId(11)>
        Public Overrides Function ToString() As String Implements _Degree.ToString
            Return Me.ToSexagesimal
        End Function

        Private Sub SetSexagesimal()
            ' Hours are cut toward zero and the rest is counted as a magnitude, so -33.5 gives
            ' hours -33 and minutes 30, as the Indicator setter and SetDecimalDegrees expect. The
            ' split works on whole seconds rounded to a millionth, so 40°25'00" stays 25 minutes.
            Dim sec As Double = Math.Round(Math.Abs(dDecimalDegrees) * 3600, 6)
            lHours = Math.Sign(dDecimalDegrees) * Math.Floor(sec / 3600)
            lMinutes = Math.Floor(sec / 60) Mod 60
            dSeconds = sec Mod 60
        End Sub

        Private Sub SetDecimalDegrees()
            ' South and West count as negative also at 0 whole degrees.
            If Me.Hours < 0 Or Me.Indicator = DegreeIndicator.South Or Me.Indicator = DegreeIndicator.West Then
                dDecimalDegrees = -(Math.Abs(Me.Hours) + (Me.Minutes / 60) + (Me.Seconds / 3600))
            Else
                dDecimalDegrees = Me.Hours + (Me.Minutes / 60) + (Me.Seconds / 3600)
            End If
        End Sub

    End Class

End Namespace
