''' <summary>
''' Represents a change between two datums, allowing adjustment of one datum to another datum.
''' You can utilize several built-in Molodensky Transform values.
''' </summary>
Public Class MolodenskyTransform : Implements IComparable

    ''' <summary>
    ''' Set only by the primary constructor; GetHashCode and both Type-based overloads of Equals and
    ''' TranslateTo read it.
    ''' </summary>
    Private pType As MolodenskyTransformType
    Private pDatum As DatumType
    ''' <summary>The Datum given to a constructor; a user-defined one is not in Geodesy.</summary>
    Private pGivenDatum As Datum
    Private pCode As String
    Private pName As String
    ''' <summary>
    ''' The six shift values are held as Integer, so the Double properties that expose them never
    ''' carry a fractional part.
    ''' </summary>
    Private pDX As Integer
    Private pDY As Integer
    Private pDZ As Integer
    Private pEX As Integer
    Private pEY As Integer
    Private pEZ As Integer
    Private pSatelliteStationCount As Integer

    ''' <summary>
    ''' Primary constructor: every other constructor chains here and then, at most, sets
    ''' pGivenDatum.
    ''' </summary>
    Sub New(ByVal name As String, ByVal code As String, ByVal molodenskyTransformType As MolodenskyTransformType, ByVal datumType As DatumType, ByVal dx As Integer, ByVal dy As Integer, ByVal dz As Integer, ByVal ex As Integer, ByVal ey As Integer, ByVal ez As Integer, ByVal satelliteStationCount As Integer)
        Me.pName = name
        Me.pCode = code
        Me.pType = molodenskyTransformType
        Me.pDatum = datumType
        Me.pDX = dx
        Me.pDY = dy
        Me.pDZ = dz
        Me.pEX = ex
        Me.pEY = ey
        Me.pEZ = ez
        Me.pSatelliteStationCount = satelliteStationCount
    End Sub

    Function TranslateTo(ByVal value As Position, ByVal transform As MolodenskyTransform) As Position
        ' Hands Position.TranslateTo the given transform followed by this instance.
        Return Position.TranslateTo(value, transform, Me)

    End Function

    Function TranslateTo(ByVal value As Position, ByVal transformType As MolodenskyTransformType) As Position
        ' Passes this instance's Type alongside the requested type rather than the instance
        ' itself.
        Return Position.TranslateTo(value, transformType, Type)
    End Function

    Sub New(ByVal name As String, ByVal code As String, ByVal molodenskyTransformType As MolodenskyTransformType, ByVal datum As Datum, ByVal dx As Integer, ByVal dy As Integer, ByVal dz As Integer, ByVal ex As Integer, ByVal ey As Integer, ByVal ez As Integer, ByVal satelliteStationCount As Integer)
        ' The given Datum is kept, so a user-defined one (which Geodesy does not hold) serves.
        Me.New(name, code, molodenskyTransformType, datum.Type, dx, dy, dz, ex, ey, ez, satelliteStationCount)
        ' Set after the chained call because Me.New must be the first statement, and the chained
        ' constructor leaves pGivenDatum untouched.
        Me.pGivenDatum = datum
    End Sub

    Sub New(ByVal name As String, ByVal code As String, ByVal datum As Datum, ByVal dx As Integer, ByVal dy As Integer, ByVal dz As Integer, ByVal ex As Integer, ByVal ey As Integer, ByVal ez As Integer, ByVal satelliteStationCount As Integer)
        ' The type is fixed to UserDefined; the Datum is kept so the Datum property returns it
        ' instead of a Geodesy lookup.
        Me.New(name, code, MolodenskyTransformType.UserDefined, datum.Type, dx, dy, dz, ex, ey, ez, satelliteStationCount)
        Me.pGivenDatum = datum
    End Sub

    Sub New(ByVal name As String, ByVal code As String, ByVal datumType As DatumType, ByVal dx As Integer, ByVal dy As Integer, ByVal dz As Integer, ByVal ex As Integer, ByVal ey As Integer, ByVal ez As Integer, ByVal satelliteStationCount As Integer)
        ' Leaves pGivenDatum as Nothing, so Datum is resolved through Geodesy.GetDatum from
        ' datumType.
        Me.New(name, code, MolodenskyTransformType.UserDefined, datumType, dx, dy, dz, ex, ey, ez, satelliteStationCount)
    End Sub

    Overloads Function Equals(ByVal value As MolodenskyTransform) As Boolean
        If value Is Nothing Then Return False
        ' Only the three D shifts are compared; name, code, type, datum and the E values play no
        ' part, so transforms with equal D shifts are equal.
        Return DX = value.DX And DY = value.DY And DZ = value.DZ
    End Function

    Overloads Function Equals(ByVal value As MolodenskyTransformType) As Boolean
        ' Matches on Type alone, ignoring every shift value.
        Return Type = value
    End Function

    Overrides Function GetHashCode() As Integer
        ' Built from Type only, so all transforms of one type share a hash code.
        Return CType(pType, Integer)
    End Function

    Public ReadOnly Property Type() As MolodenskyTransformType
        Get
            Return pType
        End Get
    End Property
    Public ReadOnly Property Datum() As Datum
        Get
            ' A Datum given to a constructor takes precedence over the lookup by type.
            If pGivenDatum IsNot Nothing Then Return pGivenDatum
            Return Geodesy.GetDatum(pDatum)
        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Return pName
        End Get
    End Property

    Public ReadOnly Property Code() As String
        Get
            Return pCode
        End Get
    End Property

    Public ReadOnly Property DX() As Double
        Get
            Return pDX
        End Get
    End Property

    Public ReadOnly Property DY() As Double
        Get
            Return pDY
        End Get
    End Property

    Public ReadOnly Property DZ() As Double
        Get
            Return pDZ
        End Get
    End Property

    Public ReadOnly Property EX() As Double
        Get
            Return pEX
        End Get
    End Property

    Public ReadOnly Property EY() As Double
        Get
            Return pEY
        End Get
    End Property

    Public ReadOnly Property EZ() As Double
        Get
            Return pEZ
        End Get
    End Property

    Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        ' Ordering is always by Name; a string argument is compared directly against Name.
        If TypeOf obj Is String Then
            Return Name.CompareTo(CType(obj, String))
        ElseIf TypeOf obj Is MolodenskyTransform Then
            Return Name.CompareTo(CType(obj, MolodenskyTransform).Name)
        ElseIf TypeOf obj Is Datum Then
            ' A Datum is ordered by its own Name against this transform's Name.
            Return Name.CompareTo(CType(obj, Datum).Name)
        Else
            ' Reached for any other type, and also for Nothing, since a TypeOf test on Nothing is
            ' False.
            Throw New ArgumentException("A MolodenskyTransform can only be compared with a string value or another MolodenskyTransform object.")
        End If
    End Function
End Class
