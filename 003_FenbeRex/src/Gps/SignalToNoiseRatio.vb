' Holds a signal-to-noise ratio as a whole number of dB and raises ValueChanged whenever SetValue
' stores a different value. SetValue accepts only 0 to 99. Rating groups the value into bands. The
' Equals overloads compare either by exact value or by band. Only code inside the assembly can
' change the value, so outside callers observe it through Value, Rating and the event.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("0B3C2EBF-10D6-47ac-8DFB-24D21FBCC53D")> _
<ComSourceInterfaces(GetType(_SignalToNoiseRatioEvents))> _
Public NotInheritable Class SignalToNoiseRatio : Implements _SignalToNoiseRatio
#Region " Public Events "
  Public Event ValueChanged As SignalToNoiseRatioEventHandler
#End Region

#Region " Private Variables "
  ''' <summary>
  ''' A default instance starts at 0 dB, which Rating reports as None.
  ''' </summary>
  Private dValue As Integer
#End Region

#Region " Class New() "
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Goes through SetValue so the 0 to 99 check also applies at construction. Any event raised here
  ''' has no subscribers yet.
  ''' </summary>
  Friend Sub New(ByVal Value As Integer)
    SetValue(Value)
  End Sub
#End Region

#Region " Methods "
  Friend Sub SetValue(ByVal NewValue As Integer)
    ' Returning early keeps ValueChanged from firing when nothing changes. Because dValue always
    ' stays within 0 to 99, an equal value never needs the range check.
    If dValue = NewValue Then Exit Sub
    ' An out-of-range value throws before dValue changes, so the old value and Rating stay as they
    ' were.
    If NewValue < 0 Or NewValue > 99 Then Throw New GPSException("Signal-to-noise ratio must be between 0 and 99.")
    dValue = NewValue
    ' The event args hold this instance, so handlers read the new Value and Rating through it.
    RaiseEvent ValueChanged(Me, New SignalToNoiseRatioEventArgs(Me))
  End Sub
  <DispId(1)> _
  Public Function Equals(ByVal Value As Integer) As Boolean Implements _SignalToNoiseRatio.Equals
    Return Me.Value = Value
  End Function
  Public Function Equals(ByVal SignalToNoiseRatio As SignalToNoiseRatio) As Boolean
    Return Me.Equals(SignalToNoiseRatio.Value)
  End Function
  ''' <summary>
  ''' Matches on band rather than number. For example, 20 and 30 dB both rate Moderate, so they
  ''' compare equal here.
  ''' </summary>
  Public Function Equals(ByVal Rating As SignalToNoiseRatioRating) As Boolean
    Return Me.Rating = Rating
  End Function
#End Region

#Region " Properties "
  <DispId(2)> _
  Public ReadOnly Property Rating() As SignalToNoiseRatioRating Implements _SignalToNoiseRatio.Rating
    Get
      ' Bands: 0 gives None, 1 to 15 gives Poor, 16 to 30 gives Moderate, and 31 to 99 gives Good.
      ' For example, 15 is Poor, 16 is Moderate and 31 is Good.
      If Value > 0 Then
        If Value <= 15 Then
          Return SignalToNoiseRatioRating.Poor
        ElseIf Value <= 30 Then
          Return SignalToNoiseRatioRating.Moderate
        Else
          Return SignalToNoiseRatioRating.Good
        End If
      Else
        Return SignalToNoiseRatioRating.None
      End If
    End Get
  End Property
  <DispId(3)> _
  Public Overrides Function ToString() As String Implements _SignalToNoiseRatio.ToString
    ' Integer concatenation, for example 25 becomes "25 dB".
    Return dValue & " dB"
  End Function
  <DispId(4)> _
  Public ReadOnly Property Value() As Integer Implements _SignalToNoiseRatio.Value
    Get
      Return dValue
    End Get
  End Property
#End Region
End Class
End Namespace
