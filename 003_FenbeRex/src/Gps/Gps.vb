Imports System.IO.Ports
Imports System.Threading

Namespace FenbeRex.Gps
    ''' <summary>
    ''' Represents a base exception. All channel exceptions are inherited by this exception.
    ''' </summary>
    Friend Class IOChannelException : Inherits ApplicationException
        ''' <summary>
        ''' Creates a new exception with a custom message to the user.
        ''' </summary>
        ''' <param name="Message">Custom message to the user.</param>
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub

        ''' <summary>
        ''' Creates a new exception with a custom message to the user. The original (inner) exception is also included.
        ''' </summary>
        ''' <param name="Message">Custom message to the user.</param>
        ''' <param name="InnerException">Original exception.</param>
        ''' <remarks>In most cases, InnerException will be an error created by the Microsoft Framework or .Net Mobile.</remarks>
        Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
            ' The inner exception is kept so the framework error that caused this one stays
            ' reachable through InnerException.
            MyBase.New(Message, InnerException)
        End Sub
    End Class

    ''' <summary>
    ''' Represents a base timeout exception.
    ''' </summary>
    Friend Class IOTimeoutException : Inherits IOChannelException
        ''' <summary>
        ''' Creates a new exception with a custom message to the user.
        ''' </summary>
        ''' <param name="Message">Custom message to the user.</param>
        Public Sub New(ByVal Message As String)
            ' Derives from IOChannelException, so a Catch for that type also receives timeouts.
            MyBase.New(Message)
        End Sub

        ''' <summary>
        ''' Creates a new exception with a custom message to the user. The original (inner) exception is also included.
        ''' </summary>
        ''' <param name="Message">Custom message to the user.</param>
        ''' <param name="InnerException">Original exception.</param>
        Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
            MyBase.New(Message, InnerException)
        End Sub
    End Class

    ''' <summary>
    ''' Carries one CommEvents code and, for events that have one, a length; both are fixed at
    ''' construction and read-only afterwards.
    ''' </summary>
    Friend Class CommEventArgs : Inherits System.EventArgs
        ''' <summary>
        ''' Signal codes run from 1 to 7 and error codes start at &amp;H3E9 (1001), so the two
        ''' groups never share a value.
        ''' </summary>
        Friend Enum CommEvents
            ' Signal events
            None = 0                    ' No change.
            ''' <summary>
            ''' These are sequential codes, not bit flags: CTS (3) equals Send (1) and Receive (2)
            ''' combined, so never test them with And.
            ''' </summary>
            Send = &H1                  ' Send to remote host.
            Receive = &H2               ' Data received from local source.
            CTS = &H3                   ' Clear to Send signal change.
            DSR = &H4                   ' Data Set Ready signal change.
            CD = &H5                    ' Carrier detect change.
            Ring = &H6                  ' Ring indicator.
            EOF = &H7                   ' End of File reached.
            ' Error events
            Break = &H3E9               ' Break detected.
            CTSTO = &H3EA               ' CTS timeout.
            DSRTO = &H3EB               ' DSR timeout.
            Frame = &H3EC               ' Framing error.
            Overrun = &H3ED             ' Overrun.
            CDTO = &H3EE                ' CD timeout.
            RxOver = &H3EF              ' Receive buffer overflow.
            TxFull = &H3F0              ' Transmit buffer full.
            DCB = &H3F1                 ' Unrecoverable DCB generation failure.
            IOE = &H3F2                 ' I/O Exception.
            Mode = &H3F3                ' Unsupported mode.
            RxParity = &H3F4            ' Parity error in received data.
        End Enum

        ''' <summary>
        ''' Length stays 0 unless the two-argument constructor is used.
        ''' </summary>
        Private _event As CommEvents = CommEvents.None, _length As Integer = 0

        Public Sub New(ByVal [event] As CommEvents)
            Me._event = [event]
        End Sub
        Public Sub New(ByVal [event] As CommEvents, ByVal length As Integer)
            Me._event = [event]
            Me._length = length
        End Sub

        Public ReadOnly Property [Event]() As CommEvents
            Get
                Return _event
            End Get
        End Property
        Public ReadOnly Property Length() As Integer
            Get
                Return _length
            End Get
        End Property
    End Class

End Namespace
