''' <summary>
''' Defines a type of information about the spacial orientation of the device.
''' </summary>
''' <remarks>
''' Depending on the Representation of the Axis Orientation you can
''' analyze the information in different formats.</remarks>
''' <seealso cref="AxisOrientation">AxisOrientation Class</seealso>
''' <seealso cref="AxisOrientationEnumeration">AxisOrientationEnumeration Enumeration</seealso>
''' <seealso cref="AxisOrientationStandards">AxisOrientationStandards Enumeration</seealso>
Public Enum AxisOrientationType
    ''' <summary>
    ''' Defines the azimuth and inclination of an Object
    ''' </summary>
    Orientation = 0
    ''' <summary>
    ''' Defines the vector components of an Object, where
    ''' the X coordinate is the East/West axis, the Y coordinate is the North/South
    '''  axis, and the Z axis is up.
    ''' </summary>
    VectorComponents = 1
    ''' <summary>
    ''' Defines the named axis of an Object raw.
    ''' </summary>
    ''' <remarks>This information is not directly usable. Therefore it is usefull to
    ''' represent the information as Orientation or VectorComponents.
    ''' </remarks>
    NamedAxis = 2
    ''' <summary>
    ''' An undefined Type of information is invalid.
    ''' </summary>
    Undefined = -1

End Enum

''' <summary>
''' Defines the spacial orientation of the Object. All PositionEventArgs contain an instance
''' of this class. 
''' </summary>
''' <seealso cref="Position"></seealso>
''' <seealso cref="AxisOrientationType"></seealso>
''' <seealso cref="AxisOrientationEnumeration"></seealso>
''' <seealso cref="AxisOrientationStandards"></seealso>
<System.CLSCompliant(False)> Public Class AxisOrientation
    Implements IComparable

#Region "Members"

    ''' <summary>
    ''' Components start as NaN, which stands for "not supplied". The constructors overwrite all
    ''' three, so NaN survives only where a caller passes it.
    ''' </summary>
    Private pStandard As AxisOrientationStandards
    Private pType As AxisOrientationType
    Private pZ As Single = Single.NaN
    Private pX As Single = Single.NaN
    Private pY As Single = Single.NaN

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates an instance of the AxisOrientation class.
    ''' </summary>
    ''' <param name="standard">AxisOrientationStandards  denoting the representation
    ''' of the orientation of the device.</param>
    ''' <param name="type">AxisOrientationType denoting the type 
    ''' of information being passed.</param>
    ''' <param name="v1">The Azimuth, X coordinate, or X component  of the device depending
    ''' upon the values of standard and type.</param>
    ''' <param name="v2">
    ''' The Inclination, Y Coordinate, or Y component of the device depending upon
    ''' the values of standard and type.</param>
    ''' <param name="v3">
    ''' The Z component of the device depending upon
    ''' the values of standard and type.</param>
    ''' <seealso cref="AxisOrientationStandards">AxisOrientationStandards Enumeration</seealso>
    ''' <seealso cref="AxisOrientationType">AxisOrientationType Enumeration</seealso>
    Friend Sub New(ByVal standard As AxisOrientationStandards, ByVal type As AxisOrientationType, ByVal v1 As Single, ByVal v2 As Single, ByVal v3 As Single)
        pStandard = standard
        pType = type
        pZ = v3
        pX = v1
        pY = v2
    End Sub

    ''' <summary>
    ''' Creates an instance of the AxisOrientation class.
    ''' </summary>
    ''' <param name="standard">AxisOrientationStandards denoting the representation
    ''' of the orientation of the device.</param>
    ''' <param name="type">AxisOrientationType denoting the type 
    ''' of information being passed.</param>
    ''' <param name="v1">The Azimuth, X coordinate, or X component  of the device depending
    ''' upon the values of standard and type.</param>
    ''' <param name="v2">
    ''' The Inclination, Y Coordinate, or Y component of the device depending upon
    ''' the values of standard and type.</param>
    ''' <seealso cref="AxisOrientationStandards">AxisOrientationStandards Enumeration</seealso>
    ''' <seealso cref="AxisOrientationType">AxisOrientationType Enumeration</seealso>
    Friend Sub New(ByVal standard As AxisOrientationStandards, ByVal type As AxisOrientationType, ByVal v1 As Single, ByVal v2 As Single)
        ' With only two values, Z is stored as NaN, so Z reads NaN and X and Y carry the data.
        Me.New(standard, type, v1, v2, Single.NaN)
    End Sub

#End Region

#Region "Public Properties"
    ''' <summary>
    ''' Gets a value denoting the standard used to describe the spatial 
    ''' orientation of the of the device.
    ''' </summary>
    Public ReadOnly Property Standard() As AxisOrientationStandards
        Get
            Return pStandard
        End Get
    End Property

    ''' <summary>
    ''' Gets the type of information represented by the current instance of the
    ''' AxisOrientation class.
    ''' </summary>
    Public ReadOnly Property Type() As AxisOrientationType
        Get
            Return pType
        End Get
    End Property

#Region "Orientation Properties"

    ''' <summary>
    ''' The absolute azimuth of the Object.
    ''' </summary>
    ''' <remarks>
    '''  0 (Zero) degrees denotes the Object is oriented at magnetic north. 
    ''' Usually, 90 degrees would denote magnetic east and 180 degrees
    ''' would denote magnetic south, 270 (-90) denotes magnetic west. However, in
    ''' practice, GPS devices will not be able to find each compass direction perfectly.
    ''' </remarks>
    Public ReadOnly Property Azimuth() As Single
        Get
            ' Only the Standard is checked here, not Type. Under either SAE standard the
            ' stored X value is returned as the azimuth, and under any other standard the
            ' result is NaN. Both sides of Or are always evaluated, which is harmless for two
            ' enum comparisons.
            If pStandard = AxisOrientationStandards.VehicleSAE Or _
                pStandard = AxisOrientationStandards.PortableAutomotiveSAE Then
                Return pX
            End If
            Return Single.NaN
        End Get
    End Property

    ''' <summary>
    ''' The inclination of the object relative to the earth.
    ''' </summary>
    ''' <remarks>90 degrees denotes the Object is pointing downward towards center of
    ''' the earth. -90 degrees denotes the Object is pointed upwards above the earth.
    ''' </remarks>
    Public ReadOnly Property Inclination() As Single
        Get
            ' This mirrors Azimuth. The inclination is the stored Y value under the two SAE
            ' standards and NaN otherwise.
            If pStandard = AxisOrientationStandards.VehicleSAE Or _
                pStandard = AxisOrientationStandards.PortableAutomotiveSAE Then
                Return pY
            End If
            Return Single.NaN
        End Get
    End Property

#End Region

#Region "VectorComponent Properties"
    ''' <summary>
    ''' The X vector component of the device.
    ''' </summary>
    Public ReadOnly Property X() As Single
        Get
            ' X has no check on Standard or Type, so it reads the same field that Azimuth
            ' exposes. For example, VehicleSAE with v1 = 90 gives both Azimuth and X as 90.
            Return pX
        End Get
    End Property

    ''' <summary>
    ''' The Y vector component of the device.
    ''' </summary>
    Public ReadOnly Property Y() As Single
        Get
            Return pY
        End Get
    End Property

    ''' <summary>
    ''' The Z vector component of the device.
    ''' </summary>
    Public ReadOnly Property Z() As Single
        Get
            Return pZ
        End Get
    End Property
#End Region

#End Region

#Region "Public Methods"

#Region "Equals"
    ''' <summary>
    ''' Compares the value of the current instance to another instance of the same type.
    ''' </summary>
    ''' <param name="value">A value to compare to.</param>
    ''' <returns>Returns True If they are equal, False otherwise.</returns>
    Public Overloads Function Equals(ByVal value As AxisOrientation) As Boolean
        ' The argument must not be Nothing, because its properties are read directly.
        ' Components compare with =, and NaN never equals NaN. So two instances whose Z is
        ' NaN, such as any built with the two-value constructor, are never equal, even when
        ' their other fields match.
        Return pType.Equals(value.Type) AndAlso pX = value.X AndAlso _
                pY = value.Y AndAlso pZ = value.Z AndAlso pStandard = value.Standard

    End Function

#End Region


    ''' <summary>
    ''' Returns a hash code for this instance.
    ''' </summary>
    ''' <returns>A hash code for this instance</returns>
    Public Overrides Function GetHashCode() As Integer
        ' XOR does not depend on order, so swapping X and Y gives the same hash. When two
        ' components hash alike, they cancel out. Equal instances still always hash alike.
        Dim componentHash As Integer = (pX.GetHashCode Xor pY.GetHashCode Xor pZ.GetHashCode)
        Return (componentHash Xor pStandard.GetHashCode Xor pType.GetHashCode)
    End Function


    ''' <summary>
    ''' Returns a string describing the value of the Axis Orientation.
    ''' </summary>
    ''' <returns>A the value of the current instance as a String</returns>
    Public Overrides Function ToString() As String
        Dim TypeName As String
        ' Any Type value outside the three named members, including -1, prints as "Undefined".
        If pType = AxisOrientationType.Orientation Then
            TypeName = "Orientation"
        ElseIf pType = AxisOrientationType.VectorComponents Then
            TypeName = "VectorComponents"
        ElseIf pType = AxisOrientationType.NamedAxis Then
            TypeName = "NamedAxis"
        Else
            TypeName = "Undefined"
        End If
        Dim StandardName As String
        ' Every standard other than the two SAE ones prints as "OtherStandard". The stored
        ' values are still shown unchanged.
        If pStandard = AxisOrientationStandards.VehicleSAE Then
            StandardName = "VehicleSAE"
        ElseIf pStandard = AxisOrientationStandards.PortableAutomotiveSAE Then
            StandardName = "PortableAutomotiveSAE"
        Else
            StandardName = "OtherStandard"
        End If
        ' For example, this yields "Form: VehicleSAE, Type: Orientation (90,10,NaN)".
        ' String.Format without a provider uses the current culture, so a comma decimal
        ' separator can mix with the commas between values.
        Return String.Format("Form: {0}, Type: {1} ({2},{3},{4})", StandardName, TypeName, pX, pY, pZ)
    End Function

#End Region

#Region "IComparable Members"

    ''' <summary>
    ''' Compares the Z component of the current instance to that of another instance 
    ''' of the same type and returns an integer that indicates 
    ''' whether the current instance precedes, follows, or occurs in the same 
    ''' position in the sort order as the other instance. 
    ''' </summary>
    ''' <param name="obj">An AxisOrientation to compare to the current instance.</param>
    ''' <returns>
    ''' <para>A value less than zero if the Z component of this instance is less than 
    ''' the Z component of the compared instance.</para>
    ''' <para>Zero if the value of this instance is equal to the value of 
    ''' compared to instance.</para>
    ''' <para>A value greater than zero if the value of this instance is
    ''' greater than the value of the compared instance.</para>
    ''' </returns>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        ' A non-AxisOrientation argument throws InvalidCastException, and Nothing throws when
        ' Z is read.
        Dim value As AxisOrientation = DirectCast(obj, AxisOrientation)
        ' Ordering uses Z alone. Single.CompareTo sorts NaN below every number and treats two
        ' NaNs as equal, so all two-value instances compare as 0 with each other while Equals
        ' returns False.
        Return Z.CompareTo(value.Z)
    End Function

#End Region

End Class
