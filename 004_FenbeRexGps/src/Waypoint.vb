''' <summary>
''' A named position stored in a device, with the descriptive fields of the Garmin waypoint
''' formats. Color, Symbol and DisplayMode hold the names from the Garmin tables
''' (WaypointColor107 and so on) for the format the waypoint came in.
''' </summary>
Public Class Waypoint
    Inherits Position

    ''' <summary>
    ''' The text fields start as empty strings rather than Nothing, so reading a field the record
    ''' never set gives "".
    ''' </summary>
    Private pName As String = ""
    Private pDescription As String = ""
    Private pAddress As String = ""
    Private pCity As String = ""
    Private pState As String = ""
    Private pCountry As String = ""
    Private pFacility As String = ""
    Private pIntersectingRoad As String = ""
    Private pLink As String = ""
    ''' <summary>
    ''' Altitude and depth stay at zero meters until something sets them.
    ''' </summary>
    Private pAltitude As New Distance(0, DistanceUnit.Meters)
    Private pDepth As New Distance(0, DistanceUnit.Meters)
    Private pColor As String = ""
    Private pDisplayMode As String = ""
    Private pSymbol As String = ""
    ''' <summary>The raw class byte of the Garmin record (0 is a user waypoint in most formats).</summary>
    Private pClass As Integer
    ''' <summary>
    ''' Holds the raw subclass bytes exactly as assigned. It is Nothing until SubClass is set.
    ''' </summary>
    Private pSubClass() As Byte
    Private pDevice As Device
    ''' <summary>False while the waypoint matches what the device holds.</summary>
    Private bIsDirty As Boolean

    ''' <summary>
    ''' Builds a waypoint from a name alone. Its position comes from Position's parameterless
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal name As String)
        MyBase.New()
        pName = name
    End Sub

    ''' <summary>
    ''' Copies the latitude and longitude as decimal degrees, plus the ellipsoid type, from the
    ''' given position. The name stays "". NmeaInterpreter.ParseRmb builds its waypoints this way
    ''' and sets Name afterwards.
    ''' </summary>
    Public Sub New(ByVal position As Position)
        MyBase.New(position.Latitude.DecimalDegrees, position.Longitude.DecimalDegrees, position.Ellipsoid.Type)
    End Sub

#Region " Properties "

    Public Property Name() As String
        Get
            Return pName
        End Get
        Set(ByVal value As String)
            pName = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return pDescription
        End Get
        Set(ByVal value As String)
            pDescription = value
        End Set
    End Property

    Public Property Address() As String
        Get
            Return pAddress
        End Get
        Set(ByVal value As String)
            pAddress = value
        End Set
    End Property

    Public Property City() As String
        Get
            Return pCity
        End Get
        Set(ByVal value As String)
            pCity = value
        End Set
    End Property

    Public Property State() As String
        Get
            Return pState
        End Get
        Set(ByVal value As String)
            pState = value
        End Set
    End Property

    Public Property Country() As String
        Get
            Return pCountry
        End Get
        Set(ByVal value As String)
            pCountry = value
        End Set
    End Property

    Public Property Facility() As String
        Get
            Return pFacility
        End Get
        Set(ByVal value As String)
            pFacility = value
        End Set
    End Property

    Public Property IntersectingRoad() As String
        Get
            Return pIntersectingRoad
        End Get
        Set(ByVal value As String)
            pIntersectingRoad = value
        End Set
    End Property

    Public Property Link() As String
        Get
            Return pLink
        End Get
        Set(ByVal value As String)
            pLink = value
        End Set
    End Property

    Public Property Altitude() As Distance
        Get
            Return pAltitude
        End Get
        Set(ByVal value As Distance)
            pAltitude = value
        End Set
    End Property

    Public Property Depth() As Distance
        Get
            Return pDepth
        End Get
        Set(ByVal value As Distance)
            pDepth = value
        End Set
    End Property

    Public Property Color() As String
        Get
            Return pColor
        End Get
        Set(ByVal value As String)
            pColor = value
        End Set
    End Property

    Public Property DisplayMode() As String
        Get
            Return pDisplayMode
        End Get
        Set(ByVal value As String)
            pDisplayMode = value
        End Set
    End Property

    Public Property Symbol() As String
        Get
            Return pSymbol
        End Get
        Set(ByVal value As String)
            pSymbol = value
        End Set
    End Property

    Public Property SubClass() As Byte()
        Get
            Return pSubClass
        End Get
        Set(ByVal value As Byte())
            pSubClass = value
        End Set
    End Property

    ''' <summary>The device the waypoint was read from.</summary>
    Public Property Device() As Device
        Get
            Return pDevice
        End Get
        Set(ByVal value As Device)
            pDevice = value
        End Set
    End Property

#End Region

#Region " Friend setters "

    ''' <summary>
    ''' This class only stores the flag. The code that reads from or writes to the device is what
    ''' sets it.
    ''' </summary>
    Friend Sub SetIsDirty(ByVal value As Boolean)
        bIsDirty = value
    End Sub

    ''' <summary>
    ''' Passes straight through to Position.SetEllipsoid. Shadows hides the base member of the same
    ''' name on Waypoint.
    ''' </summary>
    Friend Shadows Sub SetEllipsoid(ByVal value As Ellipsoid)
        MyBase.SetEllipsoid(value)
    End Sub

    Friend Sub SetGarminSymbol8Bit(ByVal value As Integer)
        ' Casts the integer to the enum and stores that member's name. A value with no matching
        ' member is stored as its number in text, because that is what Enum.ToString does.
        pSymbol = CType(value, WaypointSymbolGarmin8Bit).ToString()
    End Sub

    ''' <summary>
    ''' Same as the 8-bit setter, but the name comes from the WaypointSymbolGarmin16Bit table.
    ''' </summary>
    Friend Sub SetGarminSymbol16Bit(ByVal value As Integer)
        pSymbol = CType(value, WaypointSymbolGarmin16Bit).ToString()
    End Sub

    Friend Sub SetGarminD103Symbol(ByVal value As Integer)
        pSymbol = CType(value, WaypointSymbolGarmin103).ToString()
    End Sub

    Friend Sub SetGarminD103DisplayMode(ByVal value As Integer)
        pDisplayMode = CType(value, WaypointSymbolDisplayMode103).ToString()
    End Sub

    ''' <summary>D104 codes: 0 nothing, 1 symbol only, 3 symbol with name, 5 symbol with comment.</summary>
    Friend Sub SetGarminD104DisplayMode(ByVal value As Integer)
        ' Only 3 and 5 get their own modes. Every other code, including 0 and 1, becomes
        ' SymbolOnly.
        Select Case value
            Case 3 : pDisplayMode = WaypointSymbolDisplayMode103.SymbolAndName.ToString()
            Case 5 : pDisplayMode = WaypointSymbolDisplayMode103.SymbolAndComment.ToString()
            Case Else : pDisplayMode = WaypointSymbolDisplayMode103.SymbolOnly.ToString()
        End Select
    End Sub

    Friend Sub SetGarminD106Class(ByVal value As Integer)
        ' All the D1xx class setters write this same field, so whichever is called last decides
        ' the value.
        pClass = value
    End Sub

    Friend Sub SetGarminD107Color(ByVal value As Integer)
        pColor = CType(value, WaypointColor107).ToString()
    End Sub

    Friend Sub SetGarminD108Class(ByVal value As Integer)
        pClass = value
    End Sub

    Friend Sub SetGarminD108Color(ByVal value As Integer)
        ' D108 colors come from their own table, WaypointColor108, not from D107's.
        pColor = CType(value, WaypointColor108).ToString()
    End Sub

    ''' <summary>D108 codes: 0 symbol with name, 1 symbol only, 2 symbol with comment, as in D103.</summary>
    Friend Sub SetGarminD108DisplayMode(ByVal value As Integer)
        ' The raw code is cast to the D103 display-mode enum without any translation.
        pDisplayMode = CType(value, WaypointSymbolDisplayMode103).ToString()
    End Sub

    ''' <summary>The D109 byte holds the color in bits 0 to 4.</summary>
    Friend Sub SetGarminD109Color(ByVal value As Integer)
        ' For example, the byte &H65 (0110 0101) gives &H65 And &H1F = 5 as the color.
        pColor = CType(value And &H1F, WaypointColor109).ToString()
    End Sub

    ''' <summary>The D109 byte holds the display mode in bits 5 and 6, coded as in D103.</summary>
    Friend Sub SetGarminD109DisplayMode(ByVal value As Integer)
        ' For the same byte &H65, shifting right by 5 gives 3, and 3 And 3 = 3. The mask drops bit
        ' 7.
        pDisplayMode = CType((value >> 5) And &H3, WaypointSymbolDisplayMode103).ToString()
    End Sub

    Friend Sub SetGarminD150Class(ByVal value As Integer)
        pClass = value
    End Sub

    Friend Sub SetGarminD151Class(ByVal value As Integer)
        pClass = value
    End Sub

    Friend Sub SetGarminD152Class(ByVal value As Integer)
        pClass = value
    End Sub

    Friend Sub SetGarminD154Class(ByVal value As Integer)
        pClass = value
    End Sub

    Friend Sub SetGarminD155Class(ByVal value As Integer)
        pClass = value
    End Sub

    ''' <summary>D155 codes: 1 symbol only, 3 symbol with name, 5 symbol with comment.</summary>
    Friend Sub SetGarminD155DisplayMode(ByVal value As Integer)
        ' D155 reuses the D104 mapping: 3 and 5 become their own modes, and every other code
        ' becomes SymbolOnly.
        SetGarminD104DisplayMode(value)
    End Sub

#End Region

    ''' <summary>
    ''' Two waypoints are equal when their names and positions are.
    ''' </summary>
    Public Overloads Function Equals(ByVal value As Waypoint) As Boolean
        ' A Nothing argument is never equal. The name check runs before the position check.
        If value Is Nothing Then Return False
        ' The cast to Position selects the base class's Equals for the position part. Description,
        ' symbol, color and the other fields do not affect equality.
        Return pName = value.Name AndAlso MyBase.Equals(CType(value, Position))
    End Function
End Class
