Namespace FenbeRex.GPS
''' <summary>
''' Raised when an I/O exception has occured.
''' </summary>
''' <remarks></remarks>
Friend Class IOChannelException : Inherits ApplicationException
  ''' <summary>
  ''' Creates a new instance of IOChannelException
  ''' </summary>
  ''' <param name="Message">The message associated with the exception</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal Message As String)
    ' Base type for I/O channel faults. IOTimeoutException derives from it, so catching this type
    ' also catches timeouts.
    MyBase.New(Message)
  End Sub

  ''' <summary>
  ''' Creates a new instance of IOChannelException
  ''' </summary>
  ''' <param name="Message">The message associated with the exception</param>
  ''' <param name="InnerException">The original exception that was raised</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal Message As String, ByVal InnerException As System.Exception)
    ' The original exception is kept as InnerException, so its stack trace stays available to
    ' handlers.
    MyBase.New(Message, InnerException)
  End Sub
End Class
End Namespace
