''' <summary>
''' The tables of ellipsoids, datums and Molodensky datum shifts. Ellipsoid dimensions and
''' shifts to WGS 1984 are the published values (NIMA TR8350.2; the shifts are the mean
''' values with their error estimates and the number of stations they were derived from).
''' </summary>
Public NotInheritable Class Geodesy

    Private Shared ReadOnly pEllipsoids() As Ellipsoid = { _
        New Ellipsoid("WGS 1984", EllipsoidType.Wgs1984, 6378137.0#, 298.257223563#), _
        New Ellipsoid("Clarke 1866", EllipsoidType.Clarke1866, 6378206.4#, 294.9786982#)}

    Private Shared pDatums() As Datum
    Private Shared pTransforms() As MolodenskyTransform

    Private Sub New()
    End Sub

    Public Shared Function GetEllipsoid(ByVal ellipsoidType As EllipsoidType) As Ellipsoid
        For Each item As Ellipsoid In pEllipsoids
            If item.Type = ellipsoidType Then Return item
        Next
        Throw New ArgumentException("No ellipsoid of type " & ellipsoidType.ToString() & " is known.", "ellipsoidType")
    End Function

    Private Shared Function Datums() As Datum()
        ' Built on first use: each Datum looks up its ellipsoid in the table above.
        If pDatums Is Nothing Then
            pDatums = New Datum() { _
                New Datum("World Geodetic System 1984", "WGE", DatumType.Wgs1984, EllipsoidType.Wgs1984), _
                New Datum("North American 1927", "NAS", DatumType.NorthAmerican1927, EllipsoidType.Clarke1866)}
        End If
        Return pDatums
    End Function

    Public Shared Function GetDatum(ByVal datumType As DatumType) As Datum
        For Each item As Datum In Datums()
            If item.Type = datumType Then Return item
        Next
        Throw New ArgumentException("No datum of type " & datumType.ToString() & " is known.", "datumType")
    End Function

    ''' <summary>
    ''' Returns the datum with the given code, such as "WGE" or "NAS", ignoring case.
    ''' </summary>
    Public Shared Function GetDatum(ByVal code As String) As Datum
        For Each item As Datum In Datums()
            If String.Compare(item.Code, code, StringComparison.OrdinalIgnoreCase) = 0 Then Return item
        Next
        Throw New ArgumentException("No datum with the code """ & code & """ is known.", "code")
    End Function

    ''' <summary>
    ''' Returns the shift from the given datum to WGS 1984. UserDefined has no table entry.
    ''' </summary>
    Public Shared Function GetMolodenskyTransform(ByVal molodenskyTransformType As MolodenskyTransformType) As MolodenskyTransform
        If pTransforms Is Nothing Then
            pTransforms = New MolodenskyTransform() { _
                New MolodenskyTransform("World Geodetic System 1984", "WGE", MolodenskyTransformType.Wgs1984, DatumType.Wgs1984, 0, 0, 0, 0, 0, 0, 0), _
                New MolodenskyTransform("North American 1927, mean for CONUS", "NAS-C", MolodenskyTransformType.NorthAmerican1927ContinentalUS, DatumType.NorthAmerican1927, -8, 160, 176, 5, 5, 6, 405)}
        End If
        For Each item As MolodenskyTransform In pTransforms
            If item.Type = molodenskyTransformType Then Return item
        Next
        Throw New ArgumentException("No Molodensky transform of type " & molodenskyTransformType.ToString() & " is known.", "molodenskyTransformType")
    End Function
End Class
