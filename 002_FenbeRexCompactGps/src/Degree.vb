Public NotInheritable Class Degree
    Implements IFormattable

    Private Const MissingIndicatorError As String = "A degree indicator of ""N"", ""E"", ""S"", or ""W"" must be included to differentiate between a latitude or longitude."
    Private Const InvalidHoursError As String = "Value for hours/degrees must be numeric."
    Private Const InvalidMinutesError As String = "Value for minutes must be numeric."
    Private Const InvalidSecondsError As String = "Value for seconds must be numeric."
    Private Const InvalidFormatError As String = "Invalid string-based degree measurement format."

    Public Event ValueChanged As DegreeEventHandler

    ''' <summary>
    ''' dDecimalDegrees is the signed total and lHours, lMinutes and dSeconds its split; lIndicator
    ''' decides the sign of both.
    ''' </summary>
    Private dDecimalDegrees, dSeconds As Double
    Private lIndicator As DegreeIndicator
    Private lHours, lMinutes As Integer

    Public Sub New()
        ' Do nothing yet
    End Sub
    ''' <summary>
    ''' Value first, indicator last: the Indicator setter then resets the sign, so 33.75 with South
    ''' ends as -33.75 and -33.75 with North as 33.75.
    ''' </summary>
    Public Sub New(ByVal decimalDegrees As Double, ByVal indicator As DegreeIndicator)
        Me.New()
        Me.DecimalDegrees = decimalDegrees
        Me.Indicator = indicator
    End Sub
    ''' <summary>
    ''' Each part setter rebuilds the total in turn, and the indicator fixes its sign at the end;
    ''' 35, 18, 23 and West give about -35.3064.
    ''' </summary>
    Public Sub New(ByVal hours As Integer, ByVal minutes As Integer, ByVal seconds As Double, ByVal indicator As DegreeIndicator)
        Me.New()
        Me.Hours = hours
        Me.Minutes = minutes
        Me.Seconds = seconds
        Me.Indicator = indicator
    End Sub
    ''' <summary>
    ''' Minutes may carry a fraction here; 40 and 25.5 give 40.425 before the indicator sets the
    ''' sign.
    ''' </summary>
    Public Sub New(ByVal hours As Integer, ByVal minutes As Double, ByVal indicator As DegreeIndicator)
        Me.New()
        Me.DecimalDegrees = hours + (minutes / 60)
        Me.Indicator = indicator
    End Sub
    Public Sub New(ByVal measurement As String)
        Me.New()
        ' Parses into a temporary instance and copies its total and then its indicator, so text
        ' that Parse rejects throws its GpsException from this constructor.
        Dim degree As Degree = Parse(measurement)

        ' Set values
        Me.DecimalDegrees = degree.DecimalDegrees
        Me.Indicator = degree.Indicator
    End Sub

    ''' <summary>
    ''' Reads the same three forms as the azimuth parser (symbol, packed eight-character, and
    ''' decimal with a point), each needing N, S, E or W. Unlike there, the letter found is applied
    ''' at the end, so 51.5W gives -51.5.
    ''' </summary>
    Public Shared Function Parse(ByVal value As String) As Degree
        Try
            Dim degree As Degree
            Dim hasDegrees, hasMinutes, hasSeconds, hasIndicator As Boolean
            Dim degrees, minutes, seconds, indicator As String
            Dim iDegreeIndex, iIndicatorIndex, iMinutesIndex, iSecondsIndex As Integer

            ' Get new empty degree value
            degree = New Degree

            ' Trim any extra spaces and determine if value contains
            ' any degree, minutes, seconds or indicator symbols
            value = value.Trim.ToUpper

            With value
                iDegreeIndex = .IndexOf("°")
                iMinutesIndex = .IndexOf("'")
                iSecondsIndex = .IndexOf("""")
                ' N is looked for first, then S, E and W, so the first of those in that order
                ' wins; in the decimal form its position also ends the number.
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
                        ' CInt rounds a fractional text, and any minus sign typed here lasts only
                        ' until the indicator is applied below.
                        degree.Hours = CInt(degrees)
                    Catch ex As Exception
                        Throw New GpsException(InvalidHoursError, ex)
                    End Try

                    If hasMinutes Then
                        ' The minutes text lies between the degree sign and the apostrophe,
                        ' trimmed.
                        minutes = .Substring(iDegreeIndex + 1, iMinutesIndex - (iDegreeIndex + 1)).Trim

                        ' Try to set minutes
                        Try
                            degree.Minutes = CInt(minutes)
                        Catch ex As Exception
                            Throw New GpsException(InvalidMinutesError, ex)
                        End Try

                        ' Without seconds, the total comes from the raw texts through
                        ' DecimalDegrees, so 40° 25'N is about 40.4167 before the indicator is
                        ' applied.
                        If hasSeconds Then
                            seconds = .Substring(iMinutesIndex + 1, iSecondsIndex - (iMinutesIndex + 1)).Trim
                            ' Try to set seconds
                            Try
                                degree.Seconds = CDbl(seconds)
                            Catch ex As Exception
                                Throw New GpsException(InvalidSecondsError, ex)
                            End Try
                        Else
                            ' Set decimal degrees
                            degree.DecimalDegrees = CDbl(degrees) + _
                                        (CDbl(minutes) / 60)
                        End If
                    Else
                        ' Set really simple decimal degrees
                        degree.DecimalDegrees = CDbl(degrees)
                    End If
                Else
                    ' Format for string = "ddmmssia" (ie. "0351823N")
                    If .Length = 8 And .IndexOf(".") = -1 Then
                        ' Fixed positions, with the letter taken from the eighth character:
                        ' 0351823S gives 35, 18 and 23, ending near -35.3064 once South is
                        ' applied.
                        degrees = .Substring(0, 3)
                        minutes = .Substring(3, 2)
                        seconds = .Substring(5, 2)
                        indicator = .Substring(7, 1)

                        ' Try to parse degrees
                        Try
                            With degree
                                .Hours = CInt(degrees)
                                .Minutes = CInt(minutes)
                                .Seconds = CDbl(seconds)
                            End With
                        Catch ex As Exception
                            Throw New GpsException(InvalidFormatError, ex)
                        End Try
                    Else
                        ' Any other symbol-free text needs a decimal point; the number is
                        ' everything before the letter, so 35N is refused and 35.0N gives 35.
                        If .IndexOf(".") > -1 Then
                            ' Format is in decimal degrees format (without the symbol)
                            Try
                                degrees = Convert.ToDouble(.Substring(0, iIndicatorIndex))
                                degree.DecimalDegrees = CDbl(degrees)
                            Catch ex As Exception
                                Throw New GpsException(InvalidFormatError, ex)
                            End Try
                        Else
                            ' Invalid format; throw error
                            Throw New GpsException(InvalidFormatError)
                        End If
                    End If
                End If

                ' Get degree indicator
                Select Case indicator
                    ' The letter decides the final sign whatever the numbers said, because the
                    ' Indicator setter rewrites Hours and rebuilds the total: -12°30'00"N ends as
                    ' 12.5 and 12°30'00"S as -12.5.
                    Case "N"
                        degree.Indicator = DegreeIndicator.North
                    Case "E"
                        degree.Indicator = DegreeIndicator.East
                    Case "S"
                        degree.Indicator = DegreeIndicator.South
                    Case "W"
                        degree.Indicator = DegreeIndicator.West
                End Select
            End With

            Return degree
        Catch ex As Exception
            ' Every failure above reaches the caller as a GpsException with InvalidFormatError and
            ' no inner exception.
            Throw New GpsException(InvalidFormatError)
        End Try
    End Function

    Public Property DecimalDegrees() As Double
        Get
            Return dDecimalDegrees
        End Get
        Set(ByVal Value As Double)
            If dDecimalDegrees <> Value Then
                ' Mod keeps the dividend's sign, so 370 is stored as 10 and -370 as -10.
                dDecimalDegrees = Value Mod 360
                SetSexagesimal()
            End If
        End Set
    End Property
    Public Function ToRadians() As Double
        ' Uses the signed total, so South and West values give negative angles; 180 gives pi.
        Return Me.DecimalDegrees * System.Math.PI / 180
    End Function
    ''' <summary>
    ''' Drops the fraction without rounding; DecimalMinutes passes its argument straight in, so -2.5
    ''' gives -2.
    ''' </summary>
    Private Function IntegerPortion(ByVal value As Double) As Integer
        Return Convert.ToInt32(System.Math.Truncate(value))
    End Function
    ''' <summary>
    ''' Magnitudes come from the absolute value, so the sign is restored from the indicator
    ''' afterwards. For example, -33.75 with South gives -33 hours and 45 minutes. The split
    ''' works on whole seconds rounded to a millionth, so 40°25'00" stays 25 minutes, not 24
    ''' minutes and 60 seconds.
    ''' </summary>
    Private Sub SetSexagesimal()
        Dim totalSeconds As Double = System.Math.Round(System.Math.Abs(dDecimalDegrees) * 3600, 6)
        lHours = IntegerPortion(totalSeconds / 3600)
        lMinutes = IntegerPortion(totalSeconds / 60) Mod 60
        dSeconds = totalSeconds Mod 60

        ' The indicator held at this moment decides the sign; constructors set it after the value
        ' and rely on the Indicator setter to re-sign Hours and rebuild the total.
        If Me.Indicator = DegreeIndicator.West _
                Or Me.Indicator = DegreeIndicator.South Then
            lHours = System.Math.Abs(lHours) * -1
        End If
    End Sub
    Private Sub SetDecimalDegrees()
        ' The total is negative for negative Hours or a South or West indicator (so 0°13'S is
        ' below zero too), and Minutes and Seconds are always treated as magnitudes.
        If Hours < 0 Or lIndicator = DegreeIndicator.South Or lIndicator = DegreeIndicator.West Then
            dDecimalDegrees = -(System.Math.Abs(Hours) + (Minutes / 60) + (Seconds / 3600))
        Else
            ' North or East with non-negative Hours: the parts add, so 40, 25 and 30 give 40.425,
            ' and the result is not reduced modulo 360.
            dDecimalDegrees = System.Math.Abs(Hours) + (Minutes / 60) + (Seconds / 3600)
        End If
    End Sub

    Public Property Indicator() As DegreeIndicator
        Get
            Return lIndicator
        End Get
        Set(ByVal Value As DegreeIndicator)
            ' Only the sign of Hours is changed; the Hours setter then rebuilds the total, so
            ' switching 40.425 from North to South gives -40.425.
            lIndicator = Value
            If lIndicator = FenbeRex.Compact.Gps.DegreeIndicator.South _
                    Or lIndicator = FenbeRex.Compact.Gps.DegreeIndicator.West Then
                Me.Hours = -System.Math.Abs(Me.Hours)
            ElseIf lIndicator = FenbeRex.Compact.Gps.DegreeIndicator.North _
                    Or lIndicator = FenbeRex.Compact.Gps.DegreeIndicator.East Then
                Me.Hours = System.Math.Abs(Me.Hours)
            End If
        End Set
    End Property
    Public Property Hours() As Integer
        Get
            Return lHours
        End Get
        Set(ByVal Value As Integer)
            ' The sign of the rebuilt total follows both Hours and the indicator, so Hours = 10
            ' while South is held gives a negative total even though lHours stays 10.
            lHours = Value
            SetDecimalDegrees()
        End Set
    End Property
    Public Property Minutes() As Integer
        Get
            Return lMinutes
        End Get
        Set(ByVal Value As Integer)
            ' Added as a magnitude, with no range check or carry.
            lMinutes = Value
            SetDecimalDegrees()
        End Set
    End Property
    Public Property DecimalMinutes() As Double
        Get
            Return Minutes + (Seconds / 60)
        End Get
        Set(ByVal Value As Double)
            ' Truncation splits 25.5 into 25 minutes and 30 seconds, keeping Hours and the
            ' indicator.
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
    ''' Neither side is reduced modulo 360 and the indicator is ignored; only the signed totals at
    ''' four places count, so a South value holding -40.5 matches -40.5 and not 40.5.
    ''' </summary>
    Public Overloads Function Equals(ByVal value As Double) As Boolean
        Return System.Math.Round(DecimalDegrees, 4) = _
            System.Math.Round(value, 4)
    End Function
    Public Overloads Function Equals(ByVal value As Double, ByVal precision As Integer) As Boolean
        Return System.Math.Round(DecimalDegrees, precision) = _
            System.Math.Round(value, precision)
    End Function
    Public Overloads Function Equals(ByVal value As Degree) As Boolean
        Return Equals(value.DecimalDegrees, 4)
    End Function
    Public Overloads Function Equals(ByVal value As Degree, ByVal precision As Integer) As Boolean
        Return Equals(value.DecimalDegrees, precision)
    End Function
    ''' <summary>
    ''' The value must carry the sign already held in the total, so a South -40.5 matches -40.5 with
    ''' South.
    ''' </summary>
    Public Overloads Function Equals(ByVal value As Double, ByVal indicator As DegreeIndicator) As Boolean
        Return (System.Math.Round(DecimalDegrees, 4) = _
            System.Math.Round(value, 4)) And Me.Indicator = indicator
    End Function
    Public Overloads Function Equals(ByVal value As Double, ByVal indicator As DegreeIndicator, ByVal precision As Integer) As Boolean
        Return (System.Math.Round(DecimalDegrees, precision) = _
            System.Math.Round(value, precision)) And Me.Indicator = indicator
    End Function
    ''' <summary>
    ''' Parses the text first, so text that Parse rejects throws a GpsException instead of giving
    ''' False.
    ''' </summary>
    Public Overloads Function Equals(ByVal value As String) As Boolean
        Return Equals(New Degree(value))
    End Function

    Public Overloads Overrides Function ToString() As String
        Return ToString("g", Nothing)
    End Function
    Public Overloads Function ToString(ByVal format As String) As String
        Return ToString(format, Nothing)
    End Function
    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As IFormatProvider) As String Implements IFormattable.ToString
        Try
            ' "g" or Nothing gives degrees, minutes, seconds and the first letter of the
            ' hemisphere. For example, 35, 18 and 23 North become 035°18'23.000"N.
            If format = "g" Or format Is Nothing Then format = "hhh°mm'ss.sss""i"

            ' d is an alias for h, and upper-casing means a literal h, m, s or i in the pattern is
            ' read as a marker.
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
                replaceText = format.Substring(iStartIndex, iLastIndex - iStartIndex + 1)
                numberFormat = replaceText.Replace("H", "0")

                If numberFormat.IndexOf(".") > -1 Then
                    hasDecimal = True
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
                    ' A decimal minutes run folds in the seconds, so 25 minutes and 30 seconds
                    ' with MM.M give 25.5.
                    format = format.Replace(replaceText, Me.DecimalMinutes.ToString(numberFormat))
                Else
                    format = format.Replace(replaceText, Me.Minutes.ToString(numberFormat))
                End If
            End If

            ' Handle seconds
            iStartIndex = format.IndexOf("S")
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
                    ' Both branches print the held Seconds rounded to the run's pattern.
                    format = format.Replace(replaceText, Me.Seconds.ToString(numberFormat))
                End If
            End If

            ' Handle degree indicator
            iStartIndex = format.IndexOf("I")
            If iStartIndex > -1 Then
                iLastIndex = format.LastIndexOf("I")
                replaceText = format.Substring(iStartIndex, iLastIndex - iStartIndex + 1)

                Select Case replaceText.Length
                    Case 1
                        format = format.Replace("I", Me.Indicator.ToString.Substring(0, 1))
                    Case 3
                        format = format.Replace("III", Me.Indicator.ToString)
                End Select
            End If

            Return format
        Catch ex As Exception
            ' Errors from the steps above become the inner exception of this one.
            Throw New ArgumentException("Invalid string format for ToString method.", ex)
        End Try
    End Function
End Class

''' <summary>
''' Event data holding a reference to the Degree it was built with.
''' </summary>
Public Class DegreeEventArgs
    Inherits System.EventArgs

    Private lDegree As Degree

    Public Sub New(ByVal value As Degree)
        lDegree = value
    End Sub

    Public ReadOnly Property Value() As Degree
        Get
            Return lDegree
        End Get
    End Property
End Class
Public Delegate Sub DegreeEventHandler(ByVal sender As Degree, ByVal e As DegreeEventArgs)
