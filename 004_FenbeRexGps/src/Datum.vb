' Describes a geodetic datum by name, code, DatumType and an Ellipsoid looked up from Geodesy when
' the datum is constructed. Public construction always produces a user-defined datum, while lookup
' by type or code is delegated to Geodesy. Equality and hashing use only the DatumType, whereas
' ordering uses the name.
Imports System.ComponentModel

Public NotInheritable Class Datum
	Implements IComparable

    Private pType As DatumType
    Private pEllipsoid As Ellipsoid
    Private pName As String
    Private pCode As String

    ''' <summary>
    ''' Public callers can only create datums of type UserDefined; the ellipsoid object is resolved
    ''' from the EllipsoidType right away.
    ''' </summary>
    Public Sub New(ByVal name As String, ByVal code As String, ByVal ellipsoid As EllipsoidType)
        Me.pType = DatumType.UserDefined
        Me.pEllipsoid = FenbeRex.Gps.Geodesy.GetEllipsoid(ellipsoid)
        Me.pName = name
        Me.pCode = code
    End Sub

    ''' <summary>
    ''' Friend access lets code inside the library assign any DatumType.
    ''' </summary>
    Friend Sub New(ByVal name As String, ByVal code As String, ByVal type As DatumType, ByVal ellipsoid As EllipsoidType)
        Me.pType = type
        Me.pEllipsoid = FenbeRex.Gps.Geodesy.GetEllipsoid(ellipsoid)
        Me.pName = name
        Me.pCode = code
    End Sub

    Public ReadOnly Property Code As String
        Get
            Return pCode
        End Get
    End Property

    Public Shared Function GetDatum(ByVal datumType As DatumType) As Datum
        Return Geodesy.GetDatum(datumType)
    End Function

    Public Shared Function GetDatum(ByVal code As String) As Datum
        Return Geodesy.GetDatum(code)
    End Function

    Public ReadOnly Property Type As DatumType
        Get
            Return pType
        End Get
    End Property

    Public ReadOnly Property Ellipsoid As Ellipsoid
        Get
            Return pEllipsoid
        End Get
    End Property

    ''' <summary>
    ''' Only the type is compared, so two user-defined datums with different names or ellipsoids are
    ''' considered equal.
    ''' </summary>
    Public Overloads Function Equals(ByVal value As FenbeRex.Gps.Datum) As Boolean
        If (value Is Nothing) Then
            Return False
        Else
            Return (pType = value.Type)
        End If
    End Function

    Public Overloads Function Equals(ByVal value As FenbeRex.Gps.DatumType) As Boolean
        Return (pType = value)
    End Function

    ''' <summary>
    ''' Consistent with Equals, because equal types give equal hash codes.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return CInt(pType)
    End Function

    Public ReadOnly Property Name As String
        Get
            Return pName
        End Get
    End Property

    ''' <summary>
    ''' Orders by name using String.CompareTo, which is culture-sensitive, so sorting may disagree
    ''' with Equals, which compares types. A Nothing argument matches neither TypeOf test and raises
    ''' the ArgumentException.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
        If ((TypeOf (obj) Is String) = True) Then
            Return (Name.CompareTo(CType(obj, String)))
        ElseIf ((TypeOf (obj) Is FenbeRex.Gps.Datum) = True) Then
            Return (Name.CompareTo(CType(obj, FenbeRex.Gps.Datum).Name))
        Else
            Throw New ArgumentException("A Datum can only be compared with a String value or Datum object.")
        End If
    End Function

End Class
