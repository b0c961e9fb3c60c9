' Late-bound COM surface of a GPS receiver. Callers can set the serial settings and use Start,
' Stop and Enabled for control. Parse takes one sentence string and returns a Boolean. Read-only
' results cover position, speed, altitude, bearing, magnetic variation, satellites, UTC time, fix
' state and three dilution-of-precision values. WaitForFix and WaitForPosition each take a
' millisecond timeout, return a Boolean, and have a matching Cancel call and IsWaiting flag.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
''' <summary>
''' The Guid is the interface id that registered COM clients look up. Changing it, or the IDispatch
''' interface type, leaves those clients unable to bind.
''' </summary>
<Guid("BC3E5638-5E35-4376-AF86-B07370C3C9F6"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _Receiver

   <DispId(4)> Sub CancelWaitForFix()

   <DispId(5)> Sub CancelWaitForPosition()

   <DispId(19)> Function Parse(ByVal Sentence As String) As Boolean

   <DispId(24)> Sub Start()

   ''' <summary>
   ''' Brackets are required because Stop is a Visual Basic keyword; the exposed member name is
   ''' still Stop.
   ''' </summary>
   <DispId(25)> Sub [Stop]()

   ''' <summary>
   ''' Takes and returns System.DateTime, which COM interop passes as a DATE value.
   ''' </summary>
   <DispId(32)> Function ToLocalTime(ByVal UTCDateTime As System.DateTime) As System.DateTime

   <DispId(27)> Function ToString() As String

   ''' <summary>
   ''' When the caller omits it, the timeout is 300000 ms, or five minutes. WaitForPosition below
   ''' defaults to 60000 ms, or one minute.
   ''' </summary>
   <DispId(30)> Function WaitForFix(Optional ByVal MillisecondsTimeout As Integer = 300000) As Boolean

   <DispId(31)> Function WaitForPosition(Optional ByVal MillisecondsTimeout As Integer = 60000) As Boolean

   ''' <summary>
   ''' Members are listed out of DispId order. Ids 1 through 32 are all used, so a new member must
   ''' take 33 or above to keep existing clients bound.
   ''' </summary>
   <DispId(1)> ReadOnly Property Altitude() As Distance

   ''' <summary>
   ''' Six properties are settable: BaudRate, COMPort, DataBits, Enabled, Parity and StopBits. Every
   ''' other property is read-only to COM callers.
   ''' </summary>
   <DispId(2)> Property BaudRate() As BaudRates

   <DispId(3)> ReadOnly Property Bearing() As Azimuth

   <DispId(6)> Property COMPort() As COMPort

   <DispId(7)> Property DataBits() As DataBits

   <DispId(8)> Property Enabled() As Boolean

   <DispId(9)> ReadOnly Property FixMethod() As FixMethod

   <DispId(10)> ReadOnly Property FixMode() As FixMode

   <DispId(11)> ReadOnly Property FixQuality() As FixQuality

   <DispId(12)> ReadOnly Property HorizontalDilutionOfPrecision() As DilutionOfPrecision

   <DispId(13)> ReadOnly Property IsFixObtained() As Boolean

   <DispId(14)> ReadOnly Property IsPositionObtained() As Boolean

   <DispId(15)> ReadOnly Property IsWaitingForFix() As Boolean

   <DispId(16)> ReadOnly Property IsWaitingForPosition() As Boolean

   <DispId(17)> ReadOnly Property MagneticVariation() As Degree

   <DispId(18)> Property Parity() As Parities

   <DispId(20)> ReadOnly Property Position() As Position

   <DispId(21)> ReadOnly Property PositionDilutionOfPrecision() As DilutionOfPrecision

   <DispId(22)> ReadOnly Property Satellites() As Satellites

   <DispId(23)> ReadOnly Property Speed() As Speed

   <DispId(26)> Property StopBits() As StopBits

   <DispId(28)> ReadOnly Property UTCDateTime() As System.DateTime

   <DispId(29)> ReadOnly Property VerticalDilutionOfPrecision() As DilutionOfPrecision

End Interface
End Namespace
