Namespace FenbeRex.GPS
''' <summary>
''' Contains arguments of the Comm event handler delegate.
''' </summary>
''' <remarks></remarks>
Friend Class CommEventArgs : Inherits System.EventArgs
  ''' <summary>
  ''' Codes 0 to 7 are ordinary line events and codes from 1001 up are error conditions, so a
  ''' listener can tell the two groups apart by range alone.
  ''' </summary>
  Friend Enum CommEvents
    None = 0 ' Indicates no event has occurred. 
    [Send] = 1 ' A character was sent. 
    Receive = 2 ' A character was received and is located in the input buffer. 
    CTS = 3 ' The Clear To Send (CTS) signal changed state. 
    DSR = 4 ' The Data Set Ready (DSR) signal changed state. 
    CD = 5 ' The Carrier Detect (CD) signal changed state. 
    Ring = 6 ' A ring was detected. 
    [EOF] = 7 ' An end-of-file (chr(26)) character has been received. 
    Break = 1001 ' A break condition was detected. 
    CTSTO = 1002 ' Clear To Send timeout. The transmission was halted for too long. 
    DSRTO = 1003 ' Data Set Ready timeout. The tranmission was halted for too long. 
    Frame = 1004 ' A framing error occurred. 
    Overrun = 1005 ' A character-buffer overrun has already occured. Characters were probably lost. 
    CDTO = 1006 ' Carrier detect timeout. The carrier was not detected and the timeout period elapsed. 
    RxOver = 1007 ' An input buffer overflow occured. There was no room in the input buffer 
    TxFull = 1008 ' The character transmission did not succeed because the buffer is full 
    DCB = 1009 ' An error occurred when attempting to get the Device-Control Block (DCB) 
    IOE = 1010 ' An I/O error occurred during communications with the device 
    Mode = 1011 ' The requested mode is unsupported 
    RxParity = 1012 ' The parity bit was incorrect when the byte was received 
  End Enum
  Private _event As CommEvents = CommEvents.None
  ''' <summary>
  ''' Stays 0 when the one-argument constructor is used, so a zero Length can mean either "not
  ''' supplied" or "no bytes".
  ''' </summary>
  Private _length As Integer = 0
  ''' <summary>
  ''' Creates a new instance of CommEventArgs
  ''' </summary>
  ''' <param name="event">The event that is being raised</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal [event] As CommEvents)
    _event = [event]
  End Sub
  ''' <summary>
  ''' Creates a new instance of CommEventArgs
  ''' </summary>
  ''' <param name="event">The event that is being raised</param>
  ''' <param name="length">The length of bytes associated with the event</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal [event] As CommEvents, ByVal length As Integer)
    ' Length is stored as given, with no check against zero or negative values.
    _event = [event]
    _length = length
  End Sub
  ''' <summary>
  ''' Gets the event that occurred
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  ReadOnly Property [Event]() As CommEvents
    Get
      Return _event
    End Get
  End Property
  ''' <summary>
  ''' Gets the length of the event
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  ReadOnly Property Length() As Integer
    Get
      Return _length
    End Get
  End Property
End Class
End Namespace
