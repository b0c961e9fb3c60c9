''' <summary>
''' The control's constructor validates its licence through its LicenseProvider before it
''' builds anything. No licence is granted here, so the check must refuse.
''' </summary>
Public Class SatelliteViewerTests

    <Fact>
    Public Sub ConstructingOutsideDesignTimeIsRefusedByTheLicenceCheck()
        Dim ex As LicenseException = Assert.Throws(Of LicenseException)( _
            Sub()
                Dim viewer As New SatelliteViewer()
            End Sub)
        Assert.Equal(GetType(SatelliteViewer), ex.LicensedType)
    End Sub

End Class
