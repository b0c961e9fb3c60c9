''' <summary>
''' An angular measurement in degrees, readable as decimal degrees or as degrees (hours), minutes
''' and seconds. Azimuth, Latitude and Longitude inherit it.
''' </summary>
''' <remarks>The sexagesimal parts carry the sign of the value: -20.5 is -20 hours and -30
''' minutes. Setting minutes or seconds keeps the other parts and continues the magnitude in
''' the direction of the degrees' sign: -33 hours, then 51 minutes and 54 seconds, is -33.865.</remarks>
<Serializable()> _
Public Class Angle

    Private dDecimalDegrees As Double
    ''' <summary>
    ''' Set by derived classes for their shared constant instances; the setters then throw
    ''' ImmutableObjectException.
    ''' </summary>
    Protected pIsImmutable As Boolean

#Region " Constructors "

    Public Sub New()
    End Sub

    Public Sub New(ByVal decimalDegrees As Double)
        dDecimalDegrees = decimalDegrees
    End Sub

    Public Sub New(ByVal hours As Integer, ByVal minutes As Integer, ByVal seconds As Double)
        dDecimalDegrees = hours + minutes / 60.0# + seconds / 3600.0#
    End Sub

    Public Sub New(ByVal hours As Integer, ByVal minutes As Double)
        dDecimalDegrees = hours + minutes / 60.0#
    End Sub

    ''' <summary>
    ''' Reads a decimal ("45.5") or sexagesimal ("45°30'00""", "45 30", "45 30 0") value.
    ''' </summary>
    Public Sub New(ByVal value As String)
        dDecimalDegrees = Angle.Parse(value).DecimalDegrees
    End Sub

#End Region

#Region " Properties "

    Public Overridable ReadOnly Property IsImmutable() As Boolean
        Get
            Return pIsImmutable
        End Get
    End Property

    Public Overridable Property DecimalDegrees() As Double
        Get
            Return dDecimalDegrees
        End Get
        Set(ByVal value As Double)
            If IsImmutable Then Throw New ImmutableObjectException()
            dDecimalDegrees = value
        End Set
    End Property

    ''' <summary>
    ''' The whole degrees, truncated toward zero.
    ''' </summary>
    Public Overridable Property Hours() As Integer
        Get
            Return CInt(Math.Truncate(dDecimalDegrees))
        End Get
        Set(ByVal value As Integer)
            Me.DecimalDegrees = value + (dDecimalDegrees - Math.Truncate(dDecimalDegrees))
        End Set
    End Property

    ''' <summary>
    ''' The whole minutes after the whole degrees.
    ''' </summary>
    Public Overridable Property Minutes() As Integer
        Get
            Return CInt(Math.Truncate(Math.Round((dDecimalDegrees - Math.Truncate(dDecimalDegrees)) * 60.0#, 9)))
        End Get
        Set(ByVal value As Integer)
            Me.DecimalDegrees = Math.Truncate(dDecimalDegrees) + If(dDecimalDegrees < 0, -1, 1) * (value / 60.0# + Math.Abs(Seconds) / 3600.0#)
        End Set
    End Property

    ''' <summary>
    ''' The seconds after the whole degrees and minutes.
    ''' </summary>
    Public Overridable Property Seconds() As Double
        Get
            Return Math.Round((dDecimalDegrees - Math.Truncate(dDecimalDegrees)) * 3600.0# - Minutes * 60.0#, 9)
        End Get
        Set(ByVal value As Double)
            Me.DecimalDegrees = Math.Truncate(dDecimalDegrees) + If(dDecimalDegrees < 0, -1, 1) * (Math.Abs(Minutes) / 60.0# + value / 3600.0#)
        End Set
    End Property

    ''' <summary>
    ''' The minutes after the whole degrees, with their fraction.
    ''' </summary>
    Public Overridable Property DecimalMinutes() As Double
        Get
            Return Math.Round((dDecimalDegrees - Math.Truncate(dDecimalDegrees)) * 60.0#, 9)
        End Get
        Set(ByVal value As Double)
            Me.DecimalDegrees = Math.Truncate(dDecimalDegrees) + If(dDecimalDegrees < 0, -1, 1) * value / 60.0#
        End Set
    End Property

#End Region

#Region " Methods "

    Public Function ToRadians() As Radian
        Return New Radian(dDecimalDegrees * Math.PI / 180.0#)
    End Function

    ''' <summary>
    ''' Returns the largest whole number not greater than the value (floor), as used by the UTM
    ''' zone arithmetic.
    ''' </summary>
    Public Shared Function Int(ByVal value As Double) As Integer
        Return CInt(Math.Floor(value))
    End Function

    Public Overridable Overloads Function Equals(ByVal value As Angle) As Boolean
        If value Is Nothing Then Return False
        Return Equals(value.DecimalDegrees)
    End Function

    Public Overridable Overloads Function Equals(ByVal value As Double) As Boolean
        Return Equals(value, 4)
    End Function

    ''' <summary>
    ''' Compares the decimal degrees, both rounded to the given number of decimal places.
    ''' </summary>
    Public Overridable Overloads Function Equals(ByVal value As Double, ByVal precision As Integer) As Boolean
        Return Math.Round(Me.DecimalDegrees, precision) = Math.Round(value, precision)
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If TypeOf obj Is Angle Then Return Equals(DirectCast(obj, Angle))
        If TypeOf obj Is Double Then Return Equals(CDbl(obj))
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return dDecimalDegrees.GetHashCode()
    End Function

    ''' <summary>
    ''' Parses a decimal or sexagesimal value: "45.5", "-45.5", "45°30'15.5""", "45 30.25" or
    ''' "45 30 15.5". The sign of the degrees applies to the whole value.
    ''' </summary>
    Public Shared Function Parse(ByVal value As String) As Angle
        If value Is Nothing OrElse value.Trim() = "" Then Throw New ArgumentNullException("value", "The Parse method requires a decimal or sexagesimal measurement.")
        Try
            Dim text As String = value.Replace("°", " ").Replace("'", " ").Replace("""", " ").Trim()
            Dim pieces() As String = text.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            Dim sign As Double = 1.0#
            If pieces(0).StartsWith("-") Then sign = -1.0#
            Dim total As Double = Math.Abs(CDbl(Receiver.ToLocalCulture(pieces(0))))
            Select Case pieces.Length
                Case 1
                Case 2
                    total += Math.Abs(CDbl(Receiver.ToLocalCulture(pieces(1)))) / 60.0#
                Case 3
                    total += Math.Abs(CDbl(Receiver.ToLocalCulture(pieces(1)))) / 60.0# + Math.Abs(CDbl(Receiver.ToLocalCulture(pieces(2)))) / 3600.0#
                Case Else
                    Throw New ArgumentException("Extra characters were encountered while parsing an angular measurement.  Only hours, minutes, and seconds are allowed.")
            End Select
            Return New Angle(sign * total)
        Catch ex As Exception
            Throw New ArgumentException("The specified text was not identified as a valid angle.", ex)
        End Try
    End Function

    Public Overrides Function ToString() As String
        Return ToString("g")
    End Function

    Public Overridable Overloads Function ToString(ByVal format As String) As String
        Return ToString(format, Globalization.CultureInfo.CurrentCulture)
    End Function

    ''' <summary>
    ''' Formats the value. Letters (either case) are placeholders, their count the width:
    ''' D decimal degrees, T decimal minutes, H hours (degrees), M minutes, S seconds,
    ''' U/V/W/X the tenths/hundredths/thousandths/ten-thousandths of a minute, Y/Z the
    ''' tenths/hundredths of a second. A run of the same letter after a decimal point gives
    ''' that many decimals ("ss.ss"). I is kept as "I" for the hemisphere, which Latitude and
    ''' Longitude fill in. \ makes the next character literal; other characters are literals.
    ''' "G" is "hhh°mm'ss.ssss""". Values are written without sign when the format has an I,
    ''' otherwise a negative value gets a leading "-".
    ''' </summary>
    Public Overloads Function ToString(ByVal format As String, ByVal formatProvider As IFormatProvider) As String
        Dim numbers As Globalization.NumberFormatInfo = Globalization.NumberFormatInfo.GetInstance(formatProvider)
        If format.ToUpper(Globalization.CultureInfo.InvariantCulture) = "G" Then format = "hhh°mm'ss.ssss"""

        ' Split the format into tokens: a placeholder letter with its width and decimals, or a
        ' literal text.
        Dim letters As New List(Of Char)
        Dim widths As New List(Of Integer)
        Dim decimals As New List(Of Integer)
        Dim literals As New List(Of String)
        Dim i As Integer = 0
        Dim hasHemisphere As Boolean = False
        While i < format.Length
            Dim c As Char = Char.ToUpper(format(i), Globalization.CultureInfo.InvariantCulture)
            If format(i) = "\"c AndAlso i + 1 < format.Length Then
                letters.Add(Nothing) : widths.Add(0) : decimals.Add(0) : literals.Add(format(i + 1).ToString())
                i += 2
            ElseIf "DTHMSUVWXYZI".IndexOf(c) >= 0 Then
                Dim width As Integer = RunLength(format, i, c)
                i += width
                Dim places As Integer = 0
                If "DTHMS".IndexOf(c) >= 0 AndAlso i + 1 < format.Length AndAlso (format(i) = "."c OrElse format(i) = ","c) _
                   AndAlso Char.ToUpper(format(i + 1), Globalization.CultureInfo.InvariantCulture) = c Then
                    places = RunLength(format, i + 1, c)
                    i += 1 + places
                End If
                If c = "I"c Then hasHemisphere = True
                letters.Add(c) : widths.Add(width) : decimals.Add(places) : literals.Add(Nothing)
            Else
                letters.Add(Nothing) : widths.Add(0) : decimals.Add(0) : literals.Add(format(i).ToString())
                i += 1
            End If
        End While

        ' Round the value once, to the smallest unit the format shows, so that a rounded-up
        ' part carries into the next one (59.99996" shown with two decimals becomes 1' 00.00").
        Dim secondPlaces As Integer = -1, minutePlaces As Integer = -1
        For j As Integer = 0 To letters.Count - 1
            Select Case letters(j)
                Case "S"c : secondPlaces = Math.Max(secondPlaces, decimals(j))
                Case "Y"c : secondPlaces = Math.Max(secondPlaces, 1)
                Case "Z"c : secondPlaces = Math.Max(secondPlaces, 2)
                Case "M"c, "T"c : minutePlaces = Math.Max(minutePlaces, decimals(j))
                Case "U"c : minutePlaces = Math.Max(minutePlaces, 1)
                Case "V"c : minutePlaces = Math.Max(minutePlaces, 2)
                Case "W"c : minutePlaces = Math.Max(minutePlaces, 3)
                Case "X"c : minutePlaces = Math.Max(minutePlaces, 4)
            End Select
        Next
        Dim magnitude As Double = Math.Abs(Me.DecimalDegrees)
        Dim totalSeconds As Double
        If secondPlaces >= 0 Then
            totalSeconds = Math.Round(magnitude * 3600.0#, secondPlaces)
        ElseIf minutePlaces >= 0 Then
            totalSeconds = Math.Round(magnitude * 60.0#, minutePlaces) * 60.0#
        Else
            totalSeconds = magnitude * 3600.0#
        End If
        Dim wholeHours As Double = Math.Floor(Math.Round(totalSeconds / 3600.0#, 9))
        Dim decimalMinutes As Double = Math.Round((totalSeconds - wholeHours * 3600.0#) / 60.0#, 9)
        Dim wholeMinutes As Double = Math.Floor(decimalMinutes)
        Dim secs As Double = Math.Round(totalSeconds - wholeHours * 3600.0# - wholeMinutes * 60.0#, 9)

        Dim result As New System.Text.StringBuilder
        Dim signWritten As Boolean = hasHemisphere OrElse Me.DecimalDegrees >= 0
        For j As Integer = 0 To letters.Count - 1
            If letters(j) = Nothing Then
                result.Append(literals(j))
                Continue For
            End If
            Dim part As String
            Select Case letters(j)
                Case "D"c : part = FormatNumber(magnitude, widths(j), decimals(j), numbers)
                Case "H"c
                    If decimals(j) > 0 Then
                        part = FormatNumber(magnitude, widths(j), decimals(j), numbers)
                    Else
                        part = FormatNumber(wholeHours, widths(j), 0, numbers)
                    End If
                Case "M"c
                    If decimals(j) > 0 Then
                        part = FormatNumber(decimalMinutes, widths(j), decimals(j), numbers)
                    Else
                        part = FormatNumber(wholeMinutes, widths(j), 0, numbers)
                    End If
                Case "T"c : part = FormatNumber(decimalMinutes, widths(j), decimals(j), numbers)
                Case "S"c : part = FormatNumber(secs, widths(j), decimals(j), numbers)
                Case "U"c : part = FractionDigits(decimalMinutes, 1)
                Case "V"c : part = FractionDigits(decimalMinutes, 2)
                Case "W"c : part = FractionDigits(decimalMinutes, 3)
                Case "X"c : part = FractionDigits(decimalMinutes, 4)
                Case "Y"c : part = FractionDigits(secs, 1)
                Case "Z"c : part = FractionDigits(secs, 2)
                Case Else : part = New String("I"c, widths(j))
            End Select
            If Not signWritten AndAlso letters(j) <> "I"c Then
                part = numbers.NegativeSign & part
                signWritten = True
            End If
            result.Append(part)
        Next
        Return result.ToString()
    End Function

    Private Shared Function RunLength(ByVal format As String, ByVal start As Integer, ByVal letter As Char) As Integer
        Dim count As Integer = 0
        While start + count < format.Length AndAlso Char.ToUpper(format(start + count), Globalization.CultureInfo.InvariantCulture) = letter
            count += 1
        End While
        Return count
    End Function

    Private Shared Function FormatNumber(ByVal value As Double, ByVal width As Integer, ByVal places As Integer, ByVal numbers As Globalization.NumberFormatInfo) As String
        Dim pattern As String = New String("0"c, Math.Max(width, 1))
        If places > 0 Then pattern &= "." & New String("0"c, places)
        Return value.ToString(pattern, numbers)
    End Function

    Private Shared Function FractionDigits(ByVal value As Double, ByVal digits As Integer) As String
        Dim scaled As Double = Math.Round((value - Math.Floor(value)) * Math.Pow(10, digits), 6)
        Return CLng(Math.Floor(scaled)).ToString(New String("0"c, digits), Globalization.CultureInfo.InvariantCulture)
    End Function

#End Region

End Class
