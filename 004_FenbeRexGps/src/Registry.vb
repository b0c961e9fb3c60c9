' Exposes the registry root hives as shared read-only keys, created once, from which callers such
' as the trial form open or create subkeys.
Imports System.Security.Permissions

Public NotInheritable Class Registry

    ''' <summary>
    ''' Every key is Shared, so an instance holds no state.
    ''' </summary>
    Public Sub New()
    End Sub

#Region " LocalMachine "
    ''' <summary>
    ''' The first argument is the Win32 predefined handle for this hive.
    ''' </summary>
    Public Shared ReadOnly LocalMachine As New RegistryKey(&H80000002, "\\HKEY_LOCAL_MACHINE", True, True)
#End Region

#Region " CurrentUser "
    Public Shared ReadOnly CurrentUser As New RegistryKey(&H80000001, "\\HKEY_CURRENT_USER", True, True)
#End Region

#Region " ClassesRoot "
    Public Shared ReadOnly ClassesRoot As New RegistryKey(&H80000000, "\\HKEY_CLASSES_ROOT", True, True)
#End Region

#Region " Users "
    Public Shared ReadOnly Users As New RegistryKey(&H80000003, "\\HKEY_USERS", True, True)
#End Region


End Class
