Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
''' <summary>
''' Dispatch-only COM interface; keep the GUID stable so existing clients still resolve it.
''' </summary>
<Guid("D467F5BA-4502-44d7-BCCE-B3E484F3F872"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _Satellites

   ''' <summary>
   ''' DispIds here are not in declaration order; late-bound callers depend only on the numbers.
   ''' </summary>
   <DispId(4)> Function ItemByPRC(ByVal PRC As Integer) As Satellite

   ''' <summary>
   ''' Redeclared so COM clients can reach ToString through DispId 6.
   ''' </summary>
   <DispId(6)> Function ToString() As String

   <DispId(1)> ReadOnly Property ActiveCount() As Integer

   <DispId(2)> ReadOnly Property FixedCount() As Integer

   <DispId(5)> ReadOnly Property Items() As System.Collections.IList

   ''' <summary>
   ''' Default property, so callers can index the object directly.
   ''' </summary>
   <DispId(3)> Default ReadOnly Property Item(ByVal Index As Integer) As Satellite

   <DispId(7)> ReadOnly Property TrackedCount() As Integer

End Interface
End Namespace
