' Defines a compass azimuth as an Angle that also knows which of sixteen 22.5-degree compass
' sectors it falls in. Shared immutable instances mark the centre of each sector and back both the
' CardinalDirection constructor and Parse, which return fresh mutable copies of those values. The
' setters for DecimalDegrees, DecimalMinutes, Hours, Minutes and Seconds all follow one pattern:
' read the sector, let the base class store the value, read the sector again, and raise
' CardinalDirectionChanged only when it differs. The CardinalDirection getter maps degrees to a
' sector.
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis

Public NotInheritable Class Azimuth
    Inherits Angle

#Region "Class Variables"
    ' [145.L.010]
    Public Shared ReadOnly North As New Azimuth(0.0#, True)
    ' [145.L.011]
    Public Shared ReadOnly NorthNorthEast As New Azimuth(22.5, True)
    ' [145.L.012]
    Public Shared ReadOnly NorthEast As New Azimuth(45.0#, True)
    ' [145.L.013]
    Public Shared ReadOnly EastNorthEast As New Azimuth(67.5, True)
    ' [145.L.014]
    Public Shared ReadOnly East As New Azimuth(90.0#, True)
    ' [145.L.015]
    Public Shared ReadOnly EastSouthEast As New Azimuth(112.5, True)
    ' [145.L.016]
    Public Shared ReadOnly SouthEast As New Azimuth(135.0#, True)
    ' [145.L.017]
    Public Shared ReadOnly SouthSouthEast As New Azimuth(157.5, True)
    ' [145.L.018]
    Public Shared ReadOnly South As New Azimuth(180.0#, True)
    ' [145.L.019]
    Public Shared ReadOnly SouthSouthWest As New Azimuth(202.5, True)
    ' [145.L.020]
    Public Shared ReadOnly SouthWest As New Azimuth(225.0#, True)
    ' [145.L.021]
    Public Shared ReadOnly WestSouthWest As New Azimuth(247.5, True)
    ' [145.L.022] 
    Public Shared ReadOnly West As New Azimuth(270, True)
    ' [145.L.023]
    Public Shared ReadOnly WestNorthWest As New Azimuth(292.5, True)
    ' [145.L.024]
    Public Shared ReadOnly NorthWest As New Azimuth(315.0#, True)
    ' [145.L.025]
    Public Shared ReadOnly NorthNorthWest As New Azimuth(337.5, True)

#Region "Class Events"
    ''' <summary>
    ''' Raised by the shadowed setters only when a new value moves the azimuth into a different
    ''' sector, for example 10 to 12 degrees (North to NorthNorthEast), but not 12 to 30 degrees.
    ''' </summary>
    Public Event CardinalDirectionChanged As AzimuthEventHandler
#End Region

#Region "Class Constructor"
    ''' <summary>
    ''' Leaves the value to the base class's parameterless constructor.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal azimuth As Azimuth)
        MyBase.New(azimuth.DecimalDegrees)
    End Sub

    ''' <summary>
    ''' The value is stored through Me.New before pIsImmutable is set, so the initial assignment
    ''' happens while the object is still mutable.
    ''' </summary>
    Public Sub New(ByVal value As Double, ByVal isImmutable As Boolean)
        Me.New(value)
        pIsImmutable = isImmutable
    End Sub

    Public Sub New(ByVal angle As Angle)
        MyBase.New(angle.DecimalDegrees)
    End Sub

    Public Sub New(ByVal decimalDegrees As Double)
        MyBase.New(decimalDegrees)
    End Sub

    ''' <summary>
    ''' Copies the degrees of the matching shared instance through the shadowed DecimalDegrees
    ''' setter, and the result stays mutable. No handler can be attached yet, so no event is raised.
    ''' A CardinalDirection value with no Case leaves the degrees the parameterless base
    ''' construction produced.
    ''' </summary>
    Public Sub New(ByVal cardinalDirection As CardinalDirection)
        Select Case cardinalDirection
            Case FenbeRex.Gps.CardinalDirection.East
                DecimalDegrees = East.DecimalDegrees
            Case FenbeRex.Gps.CardinalDirection.EastNorthEast
                DecimalDegrees = EastNorthEast.DecimalDegrees
            Case FenbeRex.Gps.CardinalDirection.EastSouthEast
                DecimalDegrees = EastSouthEast.DecimalDegrees
            Case FenbeRex.Gps.CardinalDirection.North
                DecimalDegrees = North.DecimalDegrees
            Case FenbeRex.Gps.CardinalDirection.NorthEast
                DecimalDegrees = NorthEast.DecimalDegrees
            Case FenbeRex.Gps.CardinalDirection.NorthNorthEast
                DecimalDegrees = NorthNorthEast.DecimalDegrees
            Case FenbeRex.Gps.CardinalDirection.NorthNorthWest
                DecimalDegrees = NorthNorthWest.DecimalDegrees
            Case FenbeRex.Gps.CardinalDirection.NorthWest
                DecimalDegrees = NorthWest.DecimalDegrees
            Case FenbeRex.Gps.CardinalDirection.South
                DecimalDegrees = South.DecimalDegrees
            Case FenbeRex.Gps.CardinalDirection.SouthEast
                DecimalDegrees = SouthEast.DecimalDegrees
            Case FenbeRex.Gps.CardinalDirection.SouthSouthEast
                DecimalDegrees = SouthSouthEast.DecimalDegrees
            Case FenbeRex.Gps.CardinalDirection.SouthSouthWest
                DecimalDegrees = SouthSouthWest.DecimalDegrees
            Case FenbeRex.Gps.CardinalDirection.SouthWest
                DecimalDegrees = SouthWest.DecimalDegrees
            Case FenbeRex.Gps.CardinalDirection.West
                DecimalDegrees = West.DecimalDegrees
            Case FenbeRex.Gps.CardinalDirection.WestNorthWest
                DecimalDegrees = WestNorthWest.DecimalDegrees
            Case FenbeRex.Gps.CardinalDirection.WestSouthWest
                DecimalDegrees = WestSouthWest.DecimalDegrees
        End Select
    End Sub

    ''' <summary>
    ''' All three parts are forwarded unchanged to the base constructor.
    ''' </summary>
    Public Sub New(ByVal hours As Integer, ByVal minutes As Integer, ByVal seconds As Double)
        MyBase.New(hours, minutes, seconds)
    End Sub

    Public Sub New(ByVal hours As Integer, ByVal minutes As Double)
        MyBase.New(hours, minutes)
    End Sub

    Public Sub New(ByVal value As String)
        MyBase.New(value)
    End Sub
#End Region

#End Region


    ''' <summary>
    ''' Delegates to Receiver.Bearing; the shared member adds nothing to it.
    ''' </summary>
    Public Shared ReadOnly Property CurrentBearing As Azimuth
        Get
            Return Receiver.Bearing
        End Get
    End Property

    ''' <summary>
    ''' The copy is built with the single-value constructor, so it is mutable even when cloning a
    ''' shared point such as North, and it carries none of the original's event handlers.
    ''' </summary>
    Public Function Clone() As Azimuth
        Return (New Azimuth(DecimalDegrees))
    End Function


    Public Shared ReadOnly Property CurrentMagneticBearing As Azimuth
        Get
            Return Receiver.MagneticBearing
        End Get
    End Property

    ''' <summary>
    ''' These setters shadow rather than override the base properties, so assigning through a
    ''' variable typed as Angle skips the sector check and the event.
    ''' </summary>
    Public Shadows Property DecimalDegrees As Double
        Get
            Return MyBase.DecimalDegrees
        End Get
        Set(ByVal value As Double)
            Try
                ' Snapshot the sector first; it is compared with the sector after the base setter
                ' has stored the new value.
                Dim oldcardinaldirection As CardinalDirection = Me.CardinalDirection
                MyBase.DecimalDegrees = value
                ' CardinalDirectionChangedEvent is the delegate field VB declares for the event;
                ' checking it means the event arguments are only built when someone listens.
                If ((Me.CardinalDirection <> oldcardinaldirection) AndAlso _
                    (Not (CardinalDirectionChangedEvent) Is Nothing) _
                ) Then
                    RaiseEvent CardinalDirectionChanged(Me, New AzimuthEventArgs(Me))
                End If
            Catch ice As ImmutableObjectException
                Throw ice
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Same before/after sector comparison as DecimalDegrees, applied when only the minutes part
    ''' changes.
    ''' </summary>
    Public Shadows Property DecimalMinutes As Double
        Get
            Return MyBase.DecimalMinutes
        End Get
        Set(ByVal value As Double)
            Try
                Dim oldcardinaldirection As CardinalDirection = Me.CardinalDirection
                MyBase.DecimalMinutes = value
                If ((Me.CardinalDirection <> oldcardinaldirection) AndAlso _
                   (Not (CardinalDirectionChangedEvent) Is Nothing) _
               ) Then
                    RaiseEvent CardinalDirectionChanged( _
                        Me, _
                        New AzimuthEventArgs(Me) _
                    )
                End If
            Catch ice As ImmutableObjectException
                Throw ice
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Same pattern for the whole-number part; changing it by one can cross a sector boundary, such
    ''' as 11 to 12 degrees.
    ''' </summary>
    Public Shadows Property Hours As Integer
        Get
            Return MyBase.Hours
        End Get
        Set(ByVal value As Integer)
            Try
                Dim oldcardinaldirection As CardinalDirection = Me.CardinalDirection
                MyBase.Hours = value
                If ((Me.CardinalDirection <> oldcardinaldirection) AndAlso _
                   (Not (CardinalDirectionChangedEvent) Is Nothing) _
               ) Then
                    RaiseEvent CardinalDirectionChanged( _
                        Me, _
                        New AzimuthEventArgs(Me) _
                    )
                End If
            Catch ice As ImmutableObjectException
                Throw ice
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Same before/after sector comparison, applied to the minutes part.
    ''' </summary>
    Public Shadows Property Minutes As Integer
        Get
            Return MyBase.Minutes
        End Get
        Set(ByVal value As Integer)
            Try
                Dim oldcardinaldirection As CardinalDirection = Me.CardinalDirection
                MyBase.Minutes = value
                If ((Me.CardinalDirection <> oldcardinaldirection) AndAlso _
                   (Not (CardinalDirectionChangedEvent) Is Nothing) _
               ) Then
                    RaiseEvent CardinalDirectionChanged( _
                        Me, _
                        New AzimuthEventArgs(Me) _
                    )
                End If
            Catch ice As ImmutableObjectException
                Throw ice
            End Try
        End Set
    End Property

#Region "Azimuth Parse Override"

    ''' <summary>
    ''' Accepts compass abbreviations and full names in any letter case, including hyphen and space
    ''' forms such as "north-east". Matching is exact after upper-casing, so " N" with a leading
    ''' space falls through to Angle.Parse. Each match returns a new mutable Azimuth rather than the
    ''' shared instance. A Nothing value throws when ToUpper is called.
    ''' </summary>
    Public Overloads Function Parse(ByVal value As String) As Azimuth
        Select Case (value.ToUpper(System.Globalization.CultureInfo.InvariantCulture))
            Case "N", "NORTH"
                Return New Azimuth(North.DecimalDegrees)
            Case "NNE", "NORTHNORTHEAST", "NORTH-NORTHEAST", "NORTH NORTHEAST"
                Return New Azimuth(NorthNorthEast.DecimalDegrees)
            Case "NE", "NORTHEAST", "NORTH-EAST", "NORTH EAST"
                Return New Azimuth(NorthEast.DecimalDegrees)
            Case "ENE", "EASTNORTHEAST", "EAST-NORTHEAST", "EAST NORTHEAST"
                Return New Azimuth(EastNorthEast.DecimalDegrees)
            Case "E", "EAST"
                Return New Azimuth(East.DecimalDegrees)
            Case "ESE", "EASTSOUTHEAST", "EAST-SOUTHEAST", "EAST SOUTHEAST"
                Return New Azimuth(EastSouthEast.DecimalDegrees)
            Case "SE", "SOUTHEAST", "SOUTH-EAST", "SOUTH EAST"
                Return New Azimuth(SouthEast.DecimalDegrees)
            Case "SSE", "SOUTHSOUTHEAST", "SOUTH-SOUTHEAST", "SOUTH SOUTHEAST"
                Return New Azimuth(SouthSouthEast.DecimalDegrees)
            Case "S", "SOUTH"
                Return New Azimuth(South.DecimalDegrees)
            Case "SSW", "SOUTHSOUTHWEST", "SOUTH-SOUTHWEST", "SOUTH SOUTHWEST"
                Return New Azimuth(SouthSouthWest.DecimalDegrees)
            Case "SW", "SOUTHWEST", "SOUTH-WEST", "SOUTH WEST"
                Return New Azimuth(SouthWest.DecimalDegrees)
            Case "WSW", "WESTSOUTHWEST", "WEST-SOUTHWEST", "WEST SOUTHWEST"
                Return New Azimuth(WestSouthWest.DecimalDegrees)
            Case "W", "WEST"
                Return New Azimuth(West.DecimalDegrees)
            Case "WNW", "WESTNORTHWEST", "WEST-NORTHWEST", "WEST NORTHWEST"
                Return New Azimuth(WestNorthWest.DecimalDegrees)
            Case "NW", "NORTHWEST", "NORTH-WEST", "NORTH WEST"
                Return New Azimuth(NorthWest.DecimalDegrees)
            Case "NNW", "NORTHNORTHWEST", "NORTH-NORTHWEST", "NORTH NORTHWEST"
                Return New Azimuth(NorthNorthWest.DecimalDegrees)
        End Select
        ' Text that is not a compass name is parsed as a plain angle and wrapped.
        Return New Azimuth(Angle.Parse(value))
    End Function
#End Region

    ''' <summary>
    ''' Same before/after sector comparison, applied when only the seconds part changes.
    ''' </summary>
    Public Shadows Property Seconds As Double
        Get
            Return MyBase.Seconds
        End Get
        Set(ByVal value As Double)
            Try
                Dim oldcardinaldirection As CardinalDirection = Me.CardinalDirection
                MyBase.Seconds = value
                If ((Me.CardinalDirection <> oldcardinaldirection) AndAlso _
                   (Not (CardinalDirectionChangedEvent) Is Nothing) _
               ) Then
                    RaiseEvent CardinalDirectionChanged( _
                        Me, _
                        New AzimuthEventArgs(Me) _
                    )
                End If
            Catch ice As ImmutableObjectException
                Throw ice
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Passes a precision of 4 to the base comparison. Reading value.DecimalDegrees throws if value
    ''' is Nothing.
    ''' </summary>
    Public Overloads Function Equals(ByVal value As Azimuth) As Boolean
        Return (MyBase.Equals(value.DecimalDegrees, 4))
    End Function

    Public Overloads Function Equals(ByVal value As Azimuth, ByVal precision As Int32) As Boolean
        Return (MyBase.Equals(value.DecimalDegrees, precision))
    End Function

    ''' <summary>
    ''' Compares sectors, not degrees, so an azimuth of 5 degrees equals CardinalDirection.North.
    ''' </summary>
    Public Overloads Function Equals(ByVal value As CardinalDirection) As Boolean
        Return (Me.CardinalDirection = value)
    End Function

    ''' <summary>
    ''' Each sector spans 22.5 degrees centred on its compass point, with the lower bound included.
    ''' VB's And binds tighter than Or, so the North test reads as [348.75, 360) or [0, 11.25].
    ''' Because that test runs first, exactly 11.25 counts as North even though NorthNorthEast's
    ''' range starts there. A value below 0 or at or above 360 matches no branch, and the getter
    ''' then returns the enum's default value. Any exception raised while evaluating is wrapped in a
    ''' GpsException.
    ''' </summary>
    <SuppressMessage("Microsoft.Usage", "CA2201:DoNotRaiseReservedExceptionTypes")> _
    Public ReadOnly Property CardinalDirection As CardinalDirection
        Get
            Try
                If (Me.DecimalDegrees >= 348.75 And Me.DecimalDegrees < 360 Or _
                    Me.DecimalDegrees >= 0 And Me.DecimalDegrees <= 11.25) Then
                    Return FenbeRex.Gps.CardinalDirection.North
                ElseIf (Me.DecimalDegrees >= 11.25 And Me.DecimalDegrees < 33.75) Then
                    Return FenbeRex.Gps.CardinalDirection.NorthNorthEast
                ElseIf (Me.DecimalDegrees >= 33.75 And Me.DecimalDegrees < 56.25) Then
                    Return FenbeRex.Gps.CardinalDirection.NorthEast
                ElseIf (Me.DecimalDegrees >= 56.25 And Me.DecimalDegrees < 78.75) Then
                    Return FenbeRex.Gps.CardinalDirection.EastNorthEast
                ElseIf (Me.DecimalDegrees >= 78.75 And Me.DecimalDegrees < 101.25) Then
                    Return FenbeRex.Gps.CardinalDirection.East
                ElseIf (Me.DecimalDegrees >= 101.25 And Me.DecimalDegrees < 123.75) Then
                    Return FenbeRex.Gps.CardinalDirection.EastSouthEast
                ElseIf (Me.DecimalDegrees >= 123.75 And Me.DecimalDegrees < 146.25) Then
                    Return FenbeRex.Gps.CardinalDirection.SouthEast
                ElseIf (Me.DecimalDegrees >= 146.25 And Me.DecimalDegrees < 168.75) Then
                    Return FenbeRex.Gps.CardinalDirection.SouthSouthEast
                ElseIf (Me.DecimalDegrees >= 168.75 And Me.DecimalDegrees < 191.25) Then
                    Return FenbeRex.Gps.CardinalDirection.South
                ElseIf (Me.DecimalDegrees >= 191.25 And Me.DecimalDegrees < 213.75) Then
                    Return FenbeRex.Gps.CardinalDirection.SouthSouthWest
                ElseIf (Me.DecimalDegrees >= 213.75 And Me.DecimalDegrees < 236.25) Then
                    Return FenbeRex.Gps.CardinalDirection.SouthWest
                ElseIf (Me.DecimalDegrees >= 236.25 And Me.DecimalDegrees < 258.75) Then
                    Return FenbeRex.Gps.CardinalDirection.WestSouthWest
                ElseIf (Me.DecimalDegrees >= 258.75 And Me.DecimalDegrees < 281.25) Then
                    Return FenbeRex.Gps.CardinalDirection.West
                ElseIf (Me.DecimalDegrees >= 281.25 And Me.DecimalDegrees < 303.75) Then
                    Return FenbeRex.Gps.CardinalDirection.WestNorthWest
                ElseIf (Me.DecimalDegrees >= 303.75 And Me.DecimalDegrees < 326.25) Then
                    Return FenbeRex.Gps.CardinalDirection.NorthWest
                ElseIf (Me.DecimalDegrees >= 326.25 And Me.DecimalDegrees < 348.75) Then
                    Return FenbeRex.Gps.CardinalDirection.NorthNorthWest
                End If
            Catch ex As Exception
                Throw New GpsException("Error while converting azimuth to cardinal direction.", ex)
            End Try
        End Get
    End Property

End Class
