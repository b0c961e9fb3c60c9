''' <summary>
''' A reference ellipsoid, given by its semi-major axis and flattening. Geodesy.GetEllipsoid
''' returns the known ones.
''' </summary>
Public NotInheritable Class Ellipsoid

    Private pType As EllipsoidType
    Private pName As String
    Private dSemiMajorAxis As Double
    Private dInverseFlattening As Double

    Friend Sub New(ByVal name As String, ByVal type As EllipsoidType, ByVal semiMajorAxis As Double, ByVal inverseFlattening As Double)
        pName = name
        pType = type
        dSemiMajorAxis = semiMajorAxis
        dInverseFlattening = inverseFlattening
    End Sub

    Public ReadOnly Property Type() As EllipsoidType
        Get
            Return pType
        End Get
    End Property

    ''' <summary>The semi-major axis (equatorial radius), in meters.</summary>
    Public ReadOnly Property SemiMajorAxis() As Distance
        Get
            Return New Distance(dSemiMajorAxis, DistanceUnit.Meters)
        End Get
    End Property

    ''' <summary>The equatorial radius, which is the semi-major axis.</summary>
    Public ReadOnly Property EquatorialRadius() As Distance
        Get
            Return SemiMajorAxis
        End Get
    End Property

    ''' <summary>f = (a - b) / a.</summary>
    Public ReadOnly Property Flattening() As Double
        Get
            Return 1.0# / dInverseFlattening
        End Get
    End Property

    ''' <summary>e² = 2f - f².</summary>
    Public ReadOnly Property EccentricitySquared() As Double
        Get
            Return 2.0# * Flattening - Flattening * Flattening
        End Get
    End Property

    Public ReadOnly Property Eccentricity() As Double
        Get
            Return Math.Sqrt(EccentricitySquared)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return pName
    End Function
End Class
