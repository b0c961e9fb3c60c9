' Carries the data for a satellite-count event: a count paired with the kind of count it is.
' Values are fixed when the object is built, and only code in this assembly can build one. COM
' clients read them through the DispId-tagged properties.
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("B18BBD50-A440-4b2d-8132-6D7685D4D7FB")> _
Public NotInheritable Class SatelliteCountEventArgs : Inherits EventArgs : Implements _SatelliteCountEventArgs
  Private lCount As Integer
  Private lCountType As SatelliteCountType
  Friend Sub New(ByVal CountType As SatelliteCountType, ByVal Count As Integer)
    lCount = Count
    lCountType = CountType
  End Sub
  <DispId(1)> _
  Public ReadOnly Property Count() As Integer Implements _SatelliteCountEventArgs.Count
    Get
      Return lCount
    End Get
  End Property
  <DispId(2)> _
  Public ReadOnly Property CountType() As SatelliteCountType Implements _SatelliteCountEventArgs.CountType
    Get
      Return lCountType
    End Get
  End Property
End Class
End Namespace
