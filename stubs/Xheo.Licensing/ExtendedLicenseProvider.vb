' Stand-in for the third-party licensing library Xheo.Licensing (ExtendedLicenseProvider and
' ExtendedLicense), which no package registry serves. It holds only what FenbeRex.GPS.Controls
' uses. Like the stand-in of a licence server that cannot be reached, it grants no licence:
' every request is refused, and no key or licence file is read or made.

Namespace Xheo.Licensing

    ''' <summary>
    ''' The provider named by a LicenseProvider attribute. It refuses every request.
    ''' </summary>
    Public Class ExtendedLicenseProvider
        Inherits LicenseProvider

        ''' <summary>
        ''' Throws LicenseException when allowExceptions is True (LicenseManager.Validate), and
        ''' returns Nothing otherwise (LicenseManager.IsValid).
        ''' </summary>
        Public Overrides Function GetLicense(ByVal context As LicenseContext, ByVal type As Type, _
                ByVal instance As Object, ByVal allowExceptions As Boolean) As License
            If allowExceptions Then
                Throw New LicenseException(type, instance, "No licence is granted for " & _
                    type.FullName & ": Xheo.Licensing here is a stand-in that refuses every request.")
            End If
            Return Nothing
        End Function

    End Class

    ''' <summary>
    ''' The licence an ExtendedLicenseProvider would grant. The stand-in grants none, so no
    ''' instance exists.
    ''' </summary>
    Public MustInherit Class ExtendedLicense
        Inherits License

        Public MustOverride Function ShowRegistrationForm() As Boolean

    End Class

End Namespace
