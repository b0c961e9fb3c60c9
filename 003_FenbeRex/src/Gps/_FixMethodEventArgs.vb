Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
''' <summary>
''' Exposed to COM as a dispatch-only interface, so clients bind late through IDispatch.
''' </summary>
<Guid("EC6847EF-CB68-4b08-9801-5153CC72D86D"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _FixMethodEventArgs

   ''' <summary>
   ''' COM callers reach this property by DispId 1, so that number must stay fixed.
   ''' </summary>
   <DispId(1)> ReadOnly Property FixMethod() As FixMethod

End Interface
End Namespace
