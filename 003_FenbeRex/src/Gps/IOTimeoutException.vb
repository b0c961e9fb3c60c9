Namespace FenbeRex.GPS
''' <summary>
''' Transmission exceeded the specified timeout period.
''' </summary>
''' <remarks></remarks>
Friend Class IOTimeoutException : Inherits IOChannelException
  ''' <summary>
  ''' Creates a new instance of IOTimeoutException
  ''' </summary>
  ''' <param name="Message">The message associated with the exception</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal Message As String)
    ' A handler for IOChannelException also receives this type. Put the handler for this type
    ' first to treat timeouts separately.
    MyBase.New(Message)
  End Sub

  ''' <summary>
  ''' Creates a new instance of IOTimeoutException
  ''' </summary>
  ''' <param name="Message">The message associated with the exception</param>
  ''' <param name="InnerException">The original exception that was raised</param>
  ''' <remarks></remarks>
  Public Sub New(ByVal Message As String, ByVal InnerException As System.Exception)
    ' The underlying fault is passed on as InnerException.
    MyBase.New(Message, InnerException)
  End Sub
End Class
End Namespace
