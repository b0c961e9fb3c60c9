' Stores a length as a number plus a unit, converts it between meters, kilometers, statute miles,
' feet and inches, and reads and writes text forms. Each To method returns a new Distance built
' with the (Double, DistanceUnits) constructor and leaves the source as it was. Every conversion
' uses a direct factor for its pair of units instead of passing through a base unit. Equals first
' converts the other distance into this one's units and then compares the rounded numbers. Only
' the Value and Units setters raise ValueChanged or UnitsChanged, and only on an actual change,
' because every constructor assigns the fields directly.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS

    <Guid("8DE21AEE-D16B-44df-BA21-90462C63600E")> _
    Public NotInheritable Class DistanceEventArgs
        Inherits EventArgs
        Implements _DistanceEventArgs

        ''' <summary>
        ''' This is the Distance that raised the event, held by reference, so handlers see its
        ''' current state.
        ''' </summary>
        Private oDistance As Distance

        Friend Sub New(ByVal Distance As Distance)
            oDistance = Distance
        End Sub

        <DispId(1)> _
        Public ReadOnly Property Distance() As Distance Implements _DistanceEventArgs.Distance
            Get
                Return oDistance
            End Get
        End Property
    End Class

    <ComSourceInterfaces(GetType(_DistanceEvents)), Guid("F95C7BFD-16CE-49ee-86F4-7C923090D140")> _
    Public NotInheritable Class Distance
        Implements _Distance

        Public Event ValueChanged As DistanceEventHandler
        Public Event UnitsChanged As DistanceEventHandler

        Private dValue As Double
        Private lUnits As DistanceUnits

        ''' <summary>
        ''' There is one factor for each ordered pair of units. The rounded factors make round trips
        ''' inexact: 1 ft becomes 12 in, and converting back gives 0.9999999996 ft. Equals absorbs
        ''' this by rounding to four places by default.
        ''' </summary>
        Private Const FeetPerMeter As Double = 3.2808399
        Private Const FeetPerStatuteMile As Integer = 5280
        Private Const FeetPerKilometer As Double = 3280.8399
        Private Const FeetPerInch As Double = 0.0833333333
        Private Const InchesPerMeter As Double = 39.3700787
        Private Const InchesPerStatuteMile As Double = 63360
        Private Const InchesPerKilometer As Double = 39370.0787
        Private Const InchesPerFoot As Integer = 12
        Private Const StatuteMilesPerMeter As Double = 0.000621371192
        Private Const StatuteMilesPerKilometer As Double = 0.621371192
        Private Const StatuteMilesPerInch As Double = 0.0000157828283
        Private Const StatuteMilesPerFoot As Double = 0.000189393939
        Private Const MetersPerStatuteMile As Double = 1609.344
        Private Const MetersPerKilometer As Integer = 1000
        Private Const MetersPerFoot As Double = 0.3048
        Private Const MetersPerInch As Double = 0.0254
        Private Const KilometersPerMeter As Double = 0.001
        Private Const KilometersPerStatuteMile As Double = 1.609344
        Private Const KilometersPerFoot As Double = 0.0003048
        Private Const KilometersPerInch As Double = 0.0000254

        Private Const InvalidIndicatorError As String = "Invalid indicator.  Must be N, S, E, or W."
        Private Const InvalidValueError As String = "Distance measurement is an invalid or unknown measurement type."
        Private Const InvalidUnitsError As String = "Distance unit type is invalid."
        Private Const InvalidFormatError As String = "Invalid string-based distance measurement format."

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Performs no validation and raises no event.
        ''' </summary>
        Public Sub New(ByVal Value As Double, ByVal Units As DistanceUnits)
            dValue = Value
            lUnits = Units
        End Sub

        ''' <summary>
        ''' Parses text such as "5 km" or "1,500 ft". The current culture's group separators are
        ''' removed first, so in English "1,500" becomes 1500, while a decimal comma stays. The last
        ''' digit splits the number from the unit. For "5 KM" that digit is at index 0, so the
        ''' number is "5" and the unit is "KM". The outer Catch turns every failure into
        ''' InvalidFormatError, including the value and unit errors thrown inside. That covers text
        ''' with no digit at all, where the Substring calls fail.
        ''' </summary>
        Public Sub New(ByVal Value As String)
            Dim iIndex As Integer
            Dim sNumber, sUnits As String
            Dim iDigit As Integer
            Try
                Value = Value.ToUpper().Replace(Globalization.NumberFormatInfo.CurrentInfo.NumberGroupSeparator, "")
                ' Scans from the end so that the last digit marks the split. Each character that
                ' CInt rejects throws an exception, which the empty Catch swallows before the loop
                ' moves left. For "1500 FT", the characters T, F and space fail, and the 0 at
                ' index 3 is the first one accepted.
                For iIndex = Value.Length - 1 To 0 Step -1
                    Try
                        iDigit = CInt(Value.Substring(iIndex, 1))
                        ' Moves the index one past the digit, so the number keeps that digit. Exit
                        ' For leaves right away, so the loop does not decrement the index again.
                        ' In "1500 FT" the index becomes 4.
                        iIndex += 1
                        Exit For
                    Catch
                    End Try
                Next
                sUnits = Value.Substring(iIndex).Trim()
                sNumber = Value.Substring(0, iIndex)
                Try
                    dValue = Convert.ToDouble(sNumber)
                Catch ex As Exception
                    Throw New GPSException(InvalidValueError, ex)
                End Try
                ' Accepts abbreviations, singular and plural names, and both the -er and -re
                ' spellings, plus a double quote for inches and a single quote for feet. That lets
                ' text such as 6" or 3' be read.
                Select Case sUnits.ToUpper().Trim()
                    Case "M", "METERS", "METRES", "METRE", "METER"
                        lUnits = DistanceUnits.Meters
                    Case "KM", "KILOMETRES", "KILOMETERS", "KILOMETRE", "KILOMETER"
                        lUnits = DistanceUnits.Kilometers
                    Case "MI", "MILE", "MILES", "STATUTE MILES"
                        lUnits = DistanceUnits.StatuteMiles
                    Case "IN", """", "INCHES", "INCH"
                        lUnits = DistanceUnits.Inches
                    Case "FT", "'", "FOOT", "FEET"
                        lUnits = DistanceUnits.Feet
                    Case Else
                        Throw New GPSException(InvalidUnitsError)
                End Select
            Catch ex As Exception
                Throw New GPSException(InvalidFormatError)
            End Try
        End Sub

        ''' <summary>
        ''' Uses the same unit table as the string constructor. Trimming and uppercasing let " km "
        ''' match. An unknown name throws GPSException, and a Nothing name throws
        ''' NullReferenceException.
        ''' </summary>
        Public Sub New(ByVal Value As Double, ByVal Units As String)
            dValue = Value
            Select Case Units.ToUpper().Trim()
                Case "M", "METERS", "METRES", "METRE", "METER"
                    lUnits = DistanceUnits.Meters
                Case "KM", "KILOMETERS", "KILOMETRES", "KILOMETRE", "KILOMETER"
                    lUnits = DistanceUnits.Kilometers
                Case "MI", "MILE", "MILES", "STATUTE MILES"
                    lUnits = DistanceUnits.StatuteMiles
                Case "IN", """", "INCHES", "INCH"
                    lUnits = DistanceUnits.Inches
                Case "FT", "'", "FEET", "FOOT"
                    lUnits = DistanceUnits.Feet
                Case Else
                    Throw New GPSException(InvalidUnitsError)
            End Select
        End Sub

        ''' <summary>
        ''' For example, if this distance is 1 km and the argument is 1000 m, ToKilometers gives
        ''' 1000 × 0.001 = 1, and both sides round to 1.0000. Math.Round accepts a precision from 0
        ''' to 15 and throws ArgumentOutOfRangeException outside that range. A Nothing argument
        ''' throws NullReferenceException.
        ''' </summary>
        Public Overloads Function Equals(ByVal Distance As Distance, Optional ByVal Precision As Integer = 4) As Boolean
            Dim dCompare As Double
            If Distance.Units = Units Then
                dCompare = Distance.Value
            Else
                Select Case Units
                    Case DistanceUnits.Feet
                        dCompare = Distance.ToFeet().Value
                    Case DistanceUnits.Inches
                        dCompare = Distance.ToInches().Value
                    Case DistanceUnits.Kilometers
                        dCompare = Distance.ToKilometers().Value
                    Case DistanceUnits.Meters
                        dCompare = Distance.ToMeters().Value
                    Case DistanceUnits.StatuteMiles
                        dCompare = Distance.ToStatuteMiles().Value
                End Select
            End If
            Return Math.Round(dCompare, Precision) = Math.Round(Value, Precision)
        End Function

        <DispId(1)> _
        Public Overloads Function Equals(ByVal Value As Double, ByVal Units As DistanceUnits, Optional ByVal Precision As Integer = 4) As Boolean Implements _Distance.Equals
            ' Wraps the raw pair in a temporary Distance so the unit conversion in the other
            ' overload applies.
            Return Equals(New Distance(Value, Units), Precision)
        End Function

        ''' <summary>
        ''' The same-unit case returns a new copy too, so a caller can change the result without
        ''' touching the source. For example, 2 mi gives 10560 ft.
        ''' </summary>
        <DispId(2)> _
        Public Function ToFeet() As Distance Implements _Distance.ToFeet
            Select Case Units
                Case DistanceUnits.Meters
                    Return New Distance(Value * FeetPerMeter, DistanceUnits.Feet)
                Case DistanceUnits.Feet
                    Return New Distance(Value, DistanceUnits.Feet)
                Case DistanceUnits.Inches
                    Return New Distance(Value * FeetPerInch, DistanceUnits.Feet)
                Case DistanceUnits.Kilometers
                    Return New Distance(Value * FeetPerKilometer, DistanceUnits.Feet)
                Case DistanceUnits.StatuteMiles
                    Return New Distance(Value * FeetPerStatuteMile, DistanceUnits.Feet)
            End Select
        End Function

        ''' <summary>
        ''' For example, 1 km gives 39370.0787 in.
        ''' </summary>
        <DispId(3)> _
        Public Function ToInches() As Distance Implements _Distance.ToInches
            Select Case Units
                Case DistanceUnits.Meters
                    Return New Distance(Value * InchesPerMeter, DistanceUnits.Inches)
                Case DistanceUnits.Feet
                    Return New Distance(Value * InchesPerFoot, DistanceUnits.Inches)
                Case DistanceUnits.Inches
                    Return New Distance(Value, DistanceUnits.Inches)
                Case DistanceUnits.Kilometers
                    Return New Distance(Value * InchesPerKilometer, DistanceUnits.Inches)
                Case DistanceUnits.StatuteMiles
                    Return New Distance(Value * InchesPerStatuteMile, DistanceUnits.Inches)
            End Select
        End Function

        ''' <summary>
        ''' For example, 5280 ft gives 5280 × 0.0003048 = 1.609344 km.
        ''' </summary>
        <DispId(4)> _
        Public Function ToKilometers() As Distance Implements _Distance.ToKilometers
            Select Case Units
                Case DistanceUnits.Meters
                    Return New Distance(Value * KilometersPerMeter, DistanceUnits.Kilometers)
                Case DistanceUnits.Feet
                    Return New Distance(Value * KilometersPerFoot, DistanceUnits.Kilometers)
                Case DistanceUnits.Inches
                    Return New Distance(Value * KilometersPerInch, DistanceUnits.Kilometers)
                Case DistanceUnits.Kilometers
                    Return New Distance(Value, DistanceUnits.Kilometers)
                Case DistanceUnits.StatuteMiles
                    Return New Distance(Value * KilometersPerStatuteMile, DistanceUnits.Kilometers)
            End Select
        End Function

        ''' <summary>
        ''' For example, 3 km gives 3000 m.
        ''' </summary>
        <DispId(5)> _
        Public Function ToMeters() As Distance Implements _Distance.ToMeters
            Select Case Units
                Case DistanceUnits.Meters
                    Return New Distance(Value, DistanceUnits.Meters)
                Case DistanceUnits.Feet
                    Return New Distance(Value * MetersPerFoot, DistanceUnits.Meters)
                Case DistanceUnits.Inches
                    Return New Distance(Value * MetersPerInch, DistanceUnits.Meters)
                Case DistanceUnits.Kilometers
                    Return New Distance(Value * MetersPerKilometer, DistanceUnits.Meters)
                Case DistanceUnits.StatuteMiles
                    Return New Distance(Value * MetersPerStatuteMile, DistanceUnits.Meters)
            End Select
        End Function

        ''' <summary>
        ''' For example, 10 km gives 6.21371192 mi.
        ''' </summary>
        <DispId(6)> _
        Public Function ToStatuteMiles() As Distance Implements _Distance.ToStatuteMiles
            Select Case Units
                Case DistanceUnits.Meters
                    Return New Distance(Value * StatuteMilesPerMeter, DistanceUnits.StatuteMiles)
                Case DistanceUnits.Feet
                    Return New Distance(Value * StatuteMilesPerFoot, DistanceUnits.StatuteMiles)
                Case DistanceUnits.Inches
                    Return New Distance(Value * StatuteMilesPerInch, DistanceUnits.StatuteMiles)
                Case DistanceUnits.Kilometers
                    Return New Distance(Value * StatuteMilesPerKilometer, DistanceUnits.StatuteMiles)
                Case DistanceUnits.StatuteMiles
                    Return New Distance(Value, DistanceUnits.StatuteMiles)
            End Select
        End Function

        <DispId(7)> _
        Public Overrides Function ToString() As String Implements _Distance.ToString
            ' Each branch converts into the units the value is already in, so only the rounding to
            ' six places changes the number. For example, 1.23456789 km prints as "1.234568km" in
            ' a culture that uses a decimal point. CStr and ToString format with the current
            ' culture, and every suffix is one of the unit names the string constructor accepts.
            Select Case Units
                Case DistanceUnits.Inches
                    Return Math.Round(ToInches().Value, 6).ToString() & "in"
                Case DistanceUnits.Meters
                    Return CStr(Math.Round(ToMeters().Value, 6)) & "m"
                Case DistanceUnits.Feet
                    Return CStr(Math.Round(ToFeet().Value, 6)) & "ft"
                Case DistanceUnits.Kilometers
                    Return CStr(Math.Round(ToKilometers().Value, 6)) & "km"
                Case DistanceUnits.StatuteMiles
                    Return CStr(Math.Round(ToStatuteMiles().Value, 6)) & "mi"
            End Select
        End Function

        <DispId(8)> _
        Public Property Units() As DistanceUnits Implements _Distance.Units
            Get
                Return lUnits
            End Get
            Set(ByVal value As DistanceUnits)
                ' The early exit keeps UnitsChanged from firing when the same unit is assigned
                ' again. Changing Units does not convert Value.
                If lUnits = value Then Exit Property
                lUnits = value
                RaiseEvent UnitsChanged(Me, New DistanceEventArgs(Me))
            End Set
        End Property

        <DispId(9)> _
        Public Property Value() As Double Implements _Distance.Value
            Get
                Return dValue
            End Get
            Set(ByVal value As Double)
                ' The early exit keeps ValueChanged from firing when the same value is assigned
                ' again.
                If dValue = value Then Exit Property
                dValue = value
                RaiseEvent ValueChanged(Me, New DistanceEventArgs(Me))
            End Set
        End Property

    End Class

End Namespace
