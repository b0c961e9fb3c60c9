' Carries the SignalToNoiseRatio whose value changed. It holds the instance itself, not a copy of
' its value, so a handler sees whatever the ratio holds at the moment it reads it.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("720BA62D-ECC0-4851-B1AC-C5FE5BB71ED5")> _
Public NotInheritable Class SignalToNoiseRatioEventArgs : Inherits EventArgs : Implements _SignalToNoiseRatioEventArgs
  Private oSignalToNoiseRatio As SignalToNoiseRatio
  Friend Sub New(ByVal SignalToNoiseRatio As SignalToNoiseRatio)
    oSignalToNoiseRatio = SignalToNoiseRatio
  End Sub
  <DispId(1)> _
  Public ReadOnly Property SignalToNoiseRatio() As SignalToNoiseRatio Implements _SignalToNoiseRatioEventArgs.SignalToNoiseRatio
    Get
      Return oSignalToNoiseRatio
    End Get
  End Property
End Class
End Namespace
