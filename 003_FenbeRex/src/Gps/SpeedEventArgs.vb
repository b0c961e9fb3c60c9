' Carries the Speed whose Units or Value changed. It holds a reference, so handlers read that
' Speed's current state when they access it.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("39FFF162-00AF-4493-8F73-FDE4A585469E")> _
Public NotInheritable Class SpeedEventArgs : Inherits EventArgs : Implements _SpeedEventArgs
  Private oSpeed As Speed
  Friend Sub New(ByVal Speed As Speed)
    oSpeed = Speed
  End Sub
  <DispId(1)> _
  Public ReadOnly Property Speed() As Speed Implements _SpeedEventArgs.Speed
    Get
      Return oSpeed
    End Get
  End Property
End Class
End Namespace
