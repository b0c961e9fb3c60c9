''' <summary>
''' Keeps a bearing as a decimal-degree total and, in step with it, a split into whole degrees (held
''' as Hours), minutes and seconds. Setting DecimalDegrees reduces the value modulo 360 and
''' re-splits it through SetSexagesimal. The Hours, Minutes, Seconds and DecimalMinutes setters
''' rebuild the total through SetDecimalDegrees. Both paths raise ValueChanged when the new total
''' differs from the stored one. Parse builds an instance through these same setters, ToString
''' prints it from runs of H, M and S in a pattern, and the Equals overloads compare it by total or
''' by sixteenth of the compass.
''' </summary>
Public NotInheritable Class Azimuth
    Implements IFormattable

    Private Const MissingIndicatorError As String = "A degree indicator of ""N"", ""E"", ""S"", or ""W"" must be included to differentiate between a latitude or longitude."
    Private Const InvalidHoursError As String = "Value for hours/degrees must be numeric."
    Private Const InvalidMinutesError As String = "Value for minutes must be numeric."
    Private Const InvalidSecondsError As String = "Value for seconds must be numeric."
    Private Const InvalidFormatError As String = "Invalid string-based degree measurement format."

    ''' <summary>
    ''' Carries this instance as sender and wrapped in AzimuthEventArgs; constructing from a nonzero
    ''' value also raises it, before any handler can be attached.
    ''' </summary>
    Public Event ValueChanged As AzimuthEventHandler

    ''' <summary>
    ''' dDecimalDegrees is the total and lHours, lMinutes and dSeconds its split; each setter
    ''' refreshes the other side so both describe the same bearing.
    ''' </summary>
    Private dDecimalDegrees, dSeconds As Double
    Private lHours, lMinutes As Integer

    Public Sub New()
        ' Do nothing yet
    End Sub
    ''' <summary>
    ''' Goes through the property setter, so 370 is stored as 10 with Hours 10; a zero argument
    ''' leaves the fresh zero fields untouched.
    ''' </summary>
    Public Sub New(ByVal decimalDegrees As Double)
        Me.New()
        Me.DecimalDegrees = decimalDegrees
    End Sub

    Public Property DecimalDegrees() As Double
        Get
            Return dDecimalDegrees
        End Get
        Set(ByVal Value As Double)
            If dDecimalDegrees <> Value Then
                ' Mod keeps the sign of the dividend, so -370 is stored as -10 and 725 as 5;
                ' negative bearings survive here, and ToCardinalDirection folds them back into the
                ' compass.
                dDecimalDegrees = Value Mod 360
                ' Runs after the store because SetSexagesimal reads dDecimalDegrees, and before
                ' the event so handlers see matching Hours, Minutes and Seconds.
                SetSexagesimal()

                RaiseEvent ValueChanged(Me, New AzimuthEventArgs(Me))
            End If
        End Set
    End Property

    Public Property Hours() As Integer
        Get
            Return lHours
        End Get
        Set(ByVal Value As Integer)
            ' With 30 minutes and no seconds held, Hours = 10 rebuilds the total as 10.5; a total
            ' rebuilt this way is not reduced modulo 360.
            lHours = Value
            SetDecimalDegrees()
        End Set
    End Property
    Public Property Minutes() As Integer
        Get
            Return lMinutes
        End Get
        Set(ByVal Value As Integer)
            ' No range check or carry: 75 minutes stays 75 and adds 1.25 degrees to the total.
            lMinutes = Value
            SetDecimalDegrees()
        End Set
    End Property
    ''' <summary>
    ''' Accepts three text forms, each needing N, S, E or W: a symbol form such as 12°30'15.5"N, a
    ''' packed form of exactly eight characters with no point (dddmmss and a letter), and a decimal
    ''' form such as 12.5N with a point and no degree sign. Input is trimmed and upper-cased first.
    ''' The letter is required but never applied, so 12.5S and 12.5N give the same azimuth.
    ''' </summary>
    Public Shared Function Parse(ByVal value As String) As Azimuth
        Try
            Dim az As Azimuth
            Dim hasDegrees, hasMinutes, hasSeconds, hasIndicator As Boolean
            Dim degrees, minutes, seconds, indicator As String
            Dim iDegreeIndex, iIndicatorIndex, iMinutesIndex, iSecondsIndex As Integer

            ' Get new empty degree value
            az = New Azimuth

            ' Trim any extra spaces and determine if value contains
            ' any degree, minutes, seconds or indicator symbols
            value = value.Trim.ToUpper

            With value
                iDegreeIndex = .IndexOf("°")
                iMinutesIndex = .IndexOf("'")
                iSecondsIndex = .IndexOf("""")
                ' N is looked for first, then S, E and W, and the first letter found wins; in the
                ' decimal form its position also ends the number.
                iIndicatorIndex = .IndexOf("N")
                If iIndicatorIndex = -1 Then iIndicatorIndex = .IndexOf("S")
                If iIndicatorIndex = -1 Then iIndicatorIndex = .IndexOf("E")
                If iIndicatorIndex = -1 Then iIndicatorIndex = .IndexOf("W")

                hasDegrees = (iDegreeIndex > -1)
                hasMinutes = (iMinutesIndex > -1)
                hasSeconds = (iSecondsIndex > -1)
                hasIndicator = (iIndicatorIndex > -1)

                ' Thrown an error if an indicator is not found
                If Not (hasIndicator) Then Throw New GpsException(MissingIndicatorError)

                indicator = .Substring(iIndicatorIndex, 1)

                ' Format for Format str = "dd° mm' ss.s"""
                If hasDegrees Then
                    degrees = .Substring(0, iDegreeIndex)

                    ' Try to set hours
                    Try
                        ' CInt rounds a fractional text, but when no minutes follow, the
                        ' DecimalDegrees assignment further down replaces the total with the
                        ' unrounded value, so 12.6°N ends as 12.6.
                        az.Hours = CInt(degrees)
                    Catch ex As Exception
                        Throw New GpsException(InvalidHoursError, ex)
                    End Try

                    If hasMinutes Then
                        minutes = .Substring(iDegreeIndex + 1, iMinutesIndex - (iDegreeIndex + 1)).Trim

                        ' Try to set minutes
                        Try
                            az.Minutes = CInt(minutes)
                        Catch ex As Exception
                            Throw New GpsException(InvalidMinutesError, ex)
                        End Try

                        ' Without a seconds symbol the total is rebuilt from the raw texts, so 10°
                        ' 30'N ends as 10.5 through the DecimalDegrees setter and its modulo.
                        If hasSeconds Then
                            seconds = .Substring(iMinutesIndex + 1, iSecondsIndex - (iMinutesIndex + 1)).Trim
                            ' Try to set seconds
                            Try
                                az.Seconds = CDbl(seconds)
                            Catch ex As Exception
                                Throw New GpsException(InvalidSecondsError, ex)
                            End Try
                        Else
                            ' Set decimal degrees
                            az.DecimalDegrees = CDbl(degrees) + _
                                        (CDbl(minutes) / 60)
                        End If
                    Else
                        ' Set really simple decimal degrees
                        az.DecimalDegrees = CDbl(degrees)
                    End If
                Else
                    ' Format for string = "ddmmssia" (ie. "0351823N")
                    If .Length = 8 And .IndexOf(".") = -1 Then
                        ' Fixed positions: three digits of degrees, two of minutes, two of
                        ' seconds, then the letter; 0351823N gives 35, 18 and 23, a total of about
                        ' 35.3064.
                        degrees = .Substring(0, 3)
                        minutes = .Substring(3, 2)
                        seconds = .Substring(5, 2)
                        indicator = .Substring(7, 1)

                        ' Try to parse degrees
                        Try
                            With az
                                .Hours = CInt(degrees)
                                .Minutes = CInt(minutes)
                                .Seconds = CDbl(seconds)
                            End With
                        Catch ex As Exception
                            Throw New GpsException(InvalidFormatError, ex)
                        End Try
                    Else
                        ' Any other text without a degree sign needs a decimal point, so 35N is
                        ' refused while 35.0N is read as 35.
                        If .IndexOf(".") > -1 Then
                            ' Format is in decimal degrees format (without the symbol)
                            Try
                                degrees = Convert.ToDouble(.Substring(0, iIndicatorIndex))
                                az.DecimalDegrees = CDbl(degrees)
                            Catch ex As Exception
                                Throw New GpsException(InvalidFormatError, ex)
                            End Try
                        Else
                            ' Invalid format; throw error
                            Throw New GpsException(InvalidFormatError)
                        End If
                    End If
                End If
            End With

            Return az
        Catch ex As Exception
            ' Every failure above, including the specific hour, minute and second messages,
            ' reaches the caller as a GpsException with InvalidFormatError and no inner exception.
            Throw New GpsException(InvalidFormatError)
        End Try
    End Function

    Public Property DecimalMinutes() As Double
        Get
            Return Minutes + (Seconds / 60)
        End Get
        Set(ByVal Value As Double)
            ' Truncation splits 30.75 into 30 minutes and 45 seconds; Hours is kept, and the total
            ' is then rebuilt.
            lMinutes = IntegerPortion(Value)
            dSeconds = (Value - lMinutes) * 60

            SetDecimalDegrees()
        End Set
    End Property
    Public Property Seconds() As Double
        Get
            Return dSeconds
        End Get
        Set(ByVal Value As Double)
            dSeconds = Value

            SetDecimalDegrees()
        End Set
    End Property

    ''' <summary>
    ''' Truncates toward zero, so 12.9 gives 12 and -12.9 gives -12.
    ''' </summary>
    Private Function IntegerPortion(ByVal value As Double) As Integer
        Return Convert.ToInt32(System.Math.Truncate(value))
    End Function
    ''' <summary>
    ''' Works on the magnitude, then gives Hours the sign of the value. For example, 123.5125
    ''' becomes 123 hours, 30 minutes and 45 seconds, and -30.5 becomes -30 hours and 30
    ''' minutes. The split works on whole seconds rounded to a millionth, so 30.7 stays 42
    ''' minutes, not 41 minutes and 60 seconds.
    ''' </summary>
    Private Sub SetSexagesimal()
        Dim totalSeconds As Double = System.Math.Round(System.Math.Abs(dDecimalDegrees) * 3600, 6)
        lHours = IntegerPortion(totalSeconds / 3600)
        ' Mod 60 drops the minutes already counted as hours: for 123.5125 the total is 444645
        ' seconds, or 7410 whole minutes, and 7410 Mod 60 is 30, while 444645 Mod 60 leaves the 45
        ' seconds.
        lMinutes = IntegerPortion(totalSeconds / 60) Mod 60
        dSeconds = totalSeconds Mod 60
        If dDecimalDegrees < 0 Then lHours = -lHours
    End Sub
    ''' <summary>
    ''' A negative Hours makes the minutes and seconds count negative too, as does a zero Hours
    ''' on a negative value. For example, -12, 30 and 0 give -12.5 rather than -11.5, and
    ''' setting 15 minutes on -0.5 gives -0.25.
    ''' </summary>
    Private Sub SetDecimalDegrees()
        Dim dVal As Double = 0

        ' Calculate decimal degrees
        If Hours < 0 Or (Hours = 0 And dDecimalDegrees < 0) Then
            dVal = -(System.Math.Abs(Hours) + (Minutes / 60) + (Seconds / 3600))
        Else
            dVal = Hours + (Minutes / 60) + (Seconds / 3600)
        End If

        ' Check to see if values are differ
        If dVal <> dDecimalDegrees Then
            ' Set decimal degree value
            dDecimalDegrees = dVal
            ' Raise event
            RaiseEvent ValueChanged(Me, New AzimuthEventArgs(Me))
        End If
    End Sub

    Public Overloads Function Equals(ByVal value As Azimuth, ByVal precision As Integer) As Boolean
        Return Equals(value.DecimalDegrees, precision)
    End Function
    ''' <summary>
    ''' Dispatches on the runtime type: Degree, Azimuth and Double compare totals at four places, a
    ''' CardinalDirection compares compass bands, and anything else, including Nothing, is unequal.
    ''' </summary>
    Public Overloads Overrides Function Equals( _
        ByVal value As Object) As Boolean
        If TypeOf value Is Degree Then
            Return Equals(CType(value, Degree).DecimalDegrees, 4)
        ElseIf TypeOf value Is Azimuth Then
            Return Equals(CType(value, Azimuth).DecimalDegrees, 4)
        ElseIf TypeOf value Is Double Then
            Return Equals(CType(value, Double), 4)
        ElseIf TypeOf value Is CardinalDirection Then
            Return Equals(CType(value, CardinalDirection))
        Else
            Return False
        End If
    End Function
    Public Overloads Function Equals(ByVal value As Azimuth) As Boolean
        Return Equals(value.DecimalDegrees, 4)
    End Function
    ''' <summary>
    ''' Only the argument is reduced modulo 360, so 370 matches a held 10; both sides are then
    ''' rounded to four places, so 10.00001 matches 10.
    ''' </summary>
    Public Overloads Function Equals(ByVal value As Double) As Boolean
        Return System.Math.Round(DecimalDegrees, 4) = _
            System.Math.Round(value Mod 360, 4)
    End Function
    Public Overloads Function Equals(ByVal value As Double, ByVal precision As Integer) As Boolean
        Return System.Math.Round(DecimalDegrees, precision) = _
            System.Math.Round(value Mod 360, precision)
    End Function
    ''' <summary>
    ''' Equality by compass band, so 5 and 11 both count as North and match, while 11 and 12 do not.
    ''' </summary>
    Public Overloads Function Equals(ByVal value As CardinalDirection) As Boolean
        Return (Me.ToCardinalDirection = value)
    End Function

    ''' <summary>
    ''' Bands are tested in order, so a boundary shared by two bands goes to the earlier one.
    ''' For example, 11.25 is North. A negative bearing is read as the same bearing plus 360,
    ''' so -30 is NorthNorthWest.
    ''' </summary>
    Public Function ToCardinalDirection() As CardinalDirection
        Try
            ' Negative totals are lifted into the compass before testing: -390 Mod 360 is -30, and
            ' adding 360 gives 330, which is NorthNorthWest.
            If DecimalDegrees < 0 Then Return New Azimuth(DecimalDegrees Mod 360 + 360).ToCardinalDirection()
            ' Each band is 22.5 degrees wide and centred on a multiple of 22.5; North straddles
            ' zero, which is why it needs two ranges.
            If (DecimalDegrees >= 348.75 And DecimalDegrees < 360) _
                    Or (DecimalDegrees >= 0 And DecimalDegrees <= 11.25) Then
                Return CardinalDirection.North
            ElseIf DecimalDegrees >= 11.25 And DecimalDegrees < 33.75 Then
                Return CardinalDirection.NorthNorthEast
            ElseIf DecimalDegrees >= 33.75 And DecimalDegrees < 56.25 Then
                Return CardinalDirection.NorthEast
            ElseIf DecimalDegrees >= 56.25 And DecimalDegrees < 78.75 Then
                Return CardinalDirection.EastNorthEast
            ElseIf DecimalDegrees >= 78.75 And DecimalDegrees < 101.25 Then
                Return CardinalDirection.East
            ElseIf DecimalDegrees >= 101.25 And DecimalDegrees < 123.75 Then
                Return CardinalDirection.EastSouthEast
            ElseIf DecimalDegrees >= 123.75 And DecimalDegrees < 146.25 Then
                Return CardinalDirection.SouthEast
            ElseIf DecimalDegrees >= 146.25 And DecimalDegrees < 168.75 Then
                Return CardinalDirection.SouthSouthEast
            ElseIf DecimalDegrees >= 168.75 And DecimalDegrees < 191.25 Then
                Return CardinalDirection.South
            ElseIf DecimalDegrees >= 191.25 And DecimalDegrees < 213.75 Then
                Return CardinalDirection.SouthSouthWest
            ElseIf DecimalDegrees >= 213.75 And DecimalDegrees < 236.25 Then
                Return CardinalDirection.SouthWest
            ElseIf DecimalDegrees >= 236.25 And DecimalDegrees < 258.75 Then
                Return CardinalDirection.WestSouthWest
            ElseIf DecimalDegrees >= 258.75 And DecimalDegrees < 281.25 Then
                Return CardinalDirection.West
            ElseIf DecimalDegrees >= 281.25 And DecimalDegrees < 303.75 Then
                Return CardinalDirection.WestNorthWest
            ElseIf DecimalDegrees >= 303.75 And DecimalDegrees < 326.25 Then
                Return CardinalDirection.NorthWest
            ElseIf DecimalDegrees >= 326.25 And DecimalDegrees < 348.75 Then
                Return CardinalDirection.NorthNorthWest
            End If
        Catch ex As Exception
            Throw New GpsException("Error while converting azimuth to cardinal direction.")
        End Try
    End Function

    Public Overloads Overrides Function ToString() As String
        ' The default pattern prints the unsigned total to one place, zero-padded to three digits,
        ' so 45 gives 045.0°.
        Return ToString("g", Nothing)
    End Function
    Public Overloads Function ToString(ByVal format As String) As String
        Return ToString(format, Nothing)
    End Function
    ''' <summary>
    ''' "g" or Nothing expands to "hhh.h°", and each run of H, M or S letters becomes a numeric
    ''' pattern with the letters turned into zeros.
    ''' </summary>
    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As IFormatProvider) As String Implements IFormattable.ToString
        Try
            If format = "g" Or format Is Nothing Then format = "hhh.h°"

            ' d is an alias for h, and upper-casing also turns any literal h, m or s in the
            ' pattern into a marker.
            format = format.Replace("d", "h")
            format = format.ToUpper

            ' Ensure only one value will be formatted as decimal
            If format.IndexOf(".") <> format.LastIndexOf(".") Then
                Throw New ArgumentException("Only one decimal value is allowed when formatting an azimuth.")
            End If

            Dim iStartIndex, iLastIndex As Integer
            Dim numberFormat, replaceText As String
            Dim hasDecimal As Boolean

            ' Handle degrees
            iStartIndex = format.IndexOf("H")
            If iStartIndex > -1 Then
                iLastIndex = format.LastIndexOf("H")
                ' The run spans from the first to the last H, so everything between them becomes
                ' part of the number pattern.
                replaceText = format.Substring(iStartIndex, iLastIndex - iStartIndex + 1)
                numberFormat = replaceText.Replace("H", "0")

                ' A point in the degree run prints the whole total as a decimal and blocks a
                ' decimal in later runs; without one, only the whole Hours is printed.
                If numberFormat.IndexOf(".") > -1 Then
                    hasDecimal = True
                    ' Both branches drop the sign, so -30.5 formats like 30.5.
                    format = format.Replace(replaceText, System.Math.Abs(DecimalDegrees).ToString(numberFormat))
                Else
                    format = format.Replace(replaceText, _
                        System.Math.Abs(Hours).ToString(numberFormat))
                End If
            End If

            ' Handle minutes
            iStartIndex = format.IndexOf("M")
            If iStartIndex > -1 Then
                iLastIndex = format.LastIndexOf("M")
                replaceText = format.Substring(iStartIndex, iLastIndex - iStartIndex + 1)
                numberFormat = replaceText.Replace("M", "0")

                If numberFormat.IndexOf(".") > -1 Then
                    If hasDecimal Then
                        Throw New ArgumentException("Only the right-most value of a sexigesimal may be formatted as a decimal.")
                    End If

                    hasDecimal = True
                    ' A decimal minutes run folds the seconds in, so 30 minutes and 30 seconds
                    ' with MM.M give 30.5.
                    format = format.Replace(replaceText, Me.DecimalMinutes.ToString(numberFormat))
                Else
                    format = format.Replace(replaceText, Me.Minutes.ToString(numberFormat))
                End If
            End If

            ' Handle seconds
            iStartIndex = format.IndexOf("S")
            ' Both branches print the held Seconds, rounded to the run's pattern, so SS prints 45
            ' for 45.2.
            If iStartIndex > -1 Then
                iLastIndex = format.LastIndexOf("S")
                replaceText = format.Substring(iStartIndex, iLastIndex - iStartIndex + 1)
                numberFormat = replaceText.Replace("S", "0")

                If numberFormat.IndexOf(".") > -1 Then
                    If hasDecimal Then
                        Throw New ArgumentException("Only the right-most value of a sexigesimal may be formatted as a decimal.")
                    End If

                    hasDecimal = True
                    format = format.Replace(replaceText, Me.Seconds.ToString(numberFormat))
                Else
                    format = format.Replace(replaceText, Me.Seconds.ToString(numberFormat))
                End If
            End If

            Return format
        Catch ex As Exception
            ' Every formatting error, including the two ArgumentExceptions above, is passed on as
            ' the inner exception of this one.
            Throw New ArgumentException("Invalid string format for ToString method.", ex)
        End Try
    End Function
End Class
Public Delegate Sub AzimuthEventHandler(ByVal sender As Azimuth, ByVal e As AzimuthEventArgs)
