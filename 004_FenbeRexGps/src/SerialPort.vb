Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' Opens one COM port through coredll, configures it from Settings or from automatic detection,
''' and polls it on a background thread. DataReceived is raised with each batch of bytes found
''' waiting in the driver.
''' </summary>
Friend NotInheritable Class SerialPort
    Implements IDisposable

    Private SerialPortMonitorThread As Thread
    Public Event DeviceDetectionCompleted As EventHandler 'Raised when the search for COM devices completes.
    Public Event ErrorOccurred As ErrorEventHandler 'Raises an event for errors communicating with device.
    Public Event DataReceived As DataReceivedEventHandler 'Raised when data has been received from COM port.
    Public Event DeviceDetected As DeviceSettingsEventHandler 'Raised when the GPS device is detected.
    Public Event DeviceDetectionStarted As EventHandler 'Raised when device search starts.
    Public Event Connecting As DeviceSettingsEventHandler 'Called when connecting to the GPS device.
    Public Event Disconnecting As DeviceSettingsEventHandler 'Called when disconnecting from the GPS device.
    Public Event Connected As EventHandler 'Raised when connected to the GPS device.
    Public Event Disconnected As EventHandler 'Raised when disconnected to the GPS device.

    Private WithEvents Detector As New DeviceSettingsDetector
    Private Structure COMMCONFIG
        Dim Size As Integer
        Dim Version As Short
        Dim Reserved As Short
        Dim DCB As DCB
        Dim ProviderSubType As Integer
        Dim ProviderOffset As Integer
        Dim ProviderSize As Integer
        Dim ProviderData As Byte
    End Structure
    Private COMStatus As COMSTAT
    Private IsBreak As Boolean = False
    Private bIsCDHolding As Boolean = False
    Private CreateFileHandle As Integer = INVALID_HANDLE_VALUE

    Private bIsCTSHolding As Boolean = False
    Private bIsDSRHolding As Boolean = False
    Private bIsDTREnabled As Boolean = False
    Private bIsEOFEnabled As Boolean = False
    Private lHandshakeMode As HandshakeMode = HandshakeMode.None
    Private lInputBufferCount As Integer = 0
    Private lInputBufferSize As Integer = 1024
    Private lInputMode As InputModes = InputModes.Text
    Private bIsNullDiscard As Boolean = False
    Private lOutputBufferCount As Integer = 0
    Private lOutputBufferSize As Integer = 1024
    Private sParityReplace As String = ""
    Private bIsPortOpen As Boolean = False
    Private lReceiveThreshold As Integer = 64
    Private bIsReceiveThresholdReached As Boolean = False
    Private bIsRTSEnabled As Boolean = False
    Private lSendThreshold As Integer = 1
    ''' <summary>
    ''' Defaults are automatic port and baud with 8 data bits, no parity and one stop bit.
    ''' </summary>
    Private pSettings As New DeviceSettings(ComPort.Automatic, BaudRate.Automatic, DataBit.Size8, Parity.None, StopBit.Bit1)
    Private lInputLength As Integer = 512
    Private lMode As Modes = Modes.NonOverlapped
    Private lTimeout As Integer = 70
    Private bReceiveBuffer() As Byte

    Private Const CE_BREAK As Integer = 16
    Private Const CE_FRAME As Integer = 8
    Private Const CE_IOE As Integer = 1024
    Private Const CE_MODE As Integer = 32768
    Private Const CE_OVERRUN As Integer = 2
    Private Const CE_RXOVER As Integer = 1
    Private Const CE_RXPARITY As Integer = 4
    Private Const CE_TXFULL As Integer = 256
    Private Const PURGE_RXABORT As Integer = 2
    Private Const PURGE_RXCLEAR As Integer = 8
    Private Const PURGE_TXABORT As Integer = 1
    Private Const PURGE_TXCLEAR As Integer = 4
    Private Const GENERIC_READ As Integer = &H80000000
    Private Const GENERIC_WRITE As Integer = &H40000000
    Private Const OPEN_EXISTING As Integer = 3
    Private Const INVALID_HANDLE_VALUE As Integer = -1
    Private Const IO_BUFFER_SIZE As Integer = 1024
    Private Const FILE_ATTRIBUTE_NORMAL As Integer = &H80
    Private Const FILE_FLAG_OVERLAPPED As Integer = &H40000000
    Private Const ERROR_IO_PENDING As Integer = 997
    Private Const WAIT_OBJECT_0 As Integer = 0
    Private Const ERROR_IO_INCOMPLETE As Integer = 996
    Private Const WAIT_TIMEOUT As Integer = 258
    Private Const INFINITE As Integer = -1


    <Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function FormatMessage( _
        ByVal dwFlags As Integer, _
        ByVal lpSource As Integer, _
        ByVal dwMessageId As Integer, _
       ByVal dwLanguageId As Integer, _
        ByVal lpBuffer As System.Text.StringBuilder, _
        ByVal nSize As Integer, _
        ByVal Arguments As Integer _
        ) As Integer
    End Function

    <Runtime.InteropServices.DllImport("coredll.dll")> _
            Private Shared Function ClearCommError( _
                ByVal hFile As Integer, _
                ByVal lpErrors As Integer, _
                ByVal l As Integer _
                ) As Integer
    End Function

    <Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function CloseHandle(ByVal hObject As Integer) As Integer
    End Function

    <Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function CreateEvent( _
        ByVal lpEventAttributes As Integer, _
        ByVal bManualReset As Integer, _
        ByVal bInitialState As Integer, _
        ByVal lpName As String _
        ) As Integer
    End Function

    <Runtime.InteropServices.DllImport("coredll.dll")> _
            Private Shared Function CreateFileW( _
                ByVal lpFileName As String, _
                ByVal dwDesiredAccess As Integer, _
                ByVal dwShareMode As Integer, _
                ByVal lpSecurityAttributes As Integer, _
                ByVal dwCreationDisposition As Integer, _
                ByVal dwFlagsAndAttributes As Integer, _
                ByVal hTemplateFile As Integer _
                ) As Integer
    End Function

    <Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function EscapeCommFunction( _
        ByVal hFile As Integer, _
        ByVal ifunc As Long _
        ) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("coredll.dll")> _
            Private Shared Function ClearCommError( _
                ByVal hFile As Integer, _
                ByRef lpErrors As Integer, _
                ByRef lpStat As COMSTAT _
                ) As Integer
    End Function

    <Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function FormatMessage( _
        ByVal dwFlags As Integer, _
        ByVal lpSource As Integer, _
        ByVal dwMessageId As Integer, _
        ByVal dwLanguageId As Integer, _
        ByVal lpBuffer As String, _
        ByVal nSize As Integer, _
        ByVal Arguments As Integer _
        ) As Integer
    End Function

    <Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function GetCommModemStatus( _
        ByVal hFile As Integer, _
        ByRef lpModemStatus As Integer _
        ) As Boolean
    End Function

    <Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function GetCommState( _
        ByVal hCommDev As Integer, _
        ByRef lpDCB As DCB _
    ) As Integer
    End Function

    <Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function GetCommTimeouts( _
        ByVal hFile As Integer, _
        ByRef lpCommTimeouts As COMMTIMEOUTS _
        ) As Integer
    End Function

    <Runtime.InteropServices.DllImport("coredll.dll")> _
            Private Shared Function GetLastError() As Integer
    End Function

    <Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function GetOverlappedResult( _
        ByVal hFile As Integer, _
        ByRef lpOverlapped As OVERLAPPED, _
        ByRef lpNumberOfBytesTransferred As Integer, _
        ByVal bWait As Integer _
        ) As Integer
    End Function

    <Runtime.InteropServices.DllImport("coredll.dll")> _
        Private Shared Function PurgeComm( _
            ByVal hFile As Integer, _
            ByVal dwFlags As Integer _
        ) As Integer
    End Function

    <Runtime.InteropServices.DllImport("coredll.dll")> _
        Private Shared Function ReadFile( _
            ByVal hFile As Integer, _
            ByVal Buffer() As Byte, _
            ByVal nNumberOfBytesToRead As Integer, _
            ByRef lpNumberOfBytesRead As Integer, _
            ByRef lpOverlapped As OVERLAPPED _
    ) As Integer

    End Function

    <Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function SetCommTimeouts( _
            ByVal hFile As Integer, _
                ByRef lpCommTimeouts As COMMTIMEOUTS _
                ) As Integer

    End Function

    <Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function SetCommState( _
        ByVal hCommDev As Integer, _
        ByRef lpDCB As DCB _
    ) As Integer
    End Function

    <Runtime.InteropServices.DllImport("coredll.dll")> _
        Private Shared Function SetupComm( _
            ByVal hFile As Integer, _
            ByVal dwInQueue As Integer, _
            ByVal dwOutQueue As Integer _
    ) As Integer
    End Function

    <Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function SetCommMask( _
        ByVal hFile As Integer, _
        ByVal lpEvtMask As Integer _
        ) As Integer
    End Function

    <Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function WaitCommEvent( _
        ByVal hFile As Integer, _
        ByRef Mask As EventMasks, _
        ByRef lpOverlap As OVERLAPPED _
    ) As Integer
    End Function

    <Runtime.InteropServices.DllImport("coredll.dll", SetLastError:=True)> _
    Private Shared Function WaitForSingleObject( _
        ByVal hHandle As Integer, _
        ByVal dwMilliseconds As Integer _
        ) As Integer
    End Function


    <Runtime.InteropServices.DllImport("coredll.dll")> _
    Private Shared Function WriteFile( _
        ByVal hFile As Integer, _
        ByVal Buffer() As Byte, _
        ByVal nNumberOfBytesToWrite As Integer, _
        ByRef lpNumberOfBytesWritten As Integer, _
        ByRef lpOverlapped As OVERLAPPED _
        ) As Integer
    End Function

    Private Structure COMMTIMEOUTS
        Dim ReadIntervalTimeout As Integer
        Dim ReadTotalTimeoutMultiplier As Integer
        Dim ReadTotalTimeoutConstant As Integer
        Dim WriteTotalTimeoutMultiplier As Integer
        Dim WriteTotalTimeoutConstant As Integer
    End Structure

    Private Structure COMSTAT
        Dim Flags As COMSTATFlags
        Dim InQue As Integer
        Dim OutQue As Integer
    End Structure

    <Flags()> _
    Private Enum COMSTATFlags As Integer
        CTSHold = 1 'The transmission is waiting for the CTS (clear-to-send) signal to be sent.
        DSRHold = 2 'The transmission is waiting for the DSR (data-set-ready) signal to be sent.
        RLSDHold = 4 'The transmission is waiting for the RLSD (receive-line-signal-detect) signal to be sent.
        XOffHold = 8 'The transmission is waiting, because the XOFF character was received.
        XOffSent = 16 'The transmission is waiting, because the XOFF character was transmitted.
        EOF = 32 'The EOF character was received.
        Txim = 64 'A character is transmitting.
    End Enum
    ''' <summary>
    ''' Values are bit positions inside the native DCB flag word. DTR and RTS control each span
    ''' two bits, where the low bit alone (value 1) means the line is held on.
    ''' </summary>
    <Flags()> _
    Private Enum DCBFlags As Integer
        Binary = 1 '</summary>Indicates whether binary mode is enabled. Win32 does not support nonbinary mode transfers, so this member should be TRUE. </summary>
        Parity = 2
        OutXCTSFlow = 4 '</summary>Indicates whether the CTS (clear-to-send) signal is monitored for output flow control. If this member is TRUE and CTS is turned off, output is suspended until CTS is sent again.</summary>
        OutXDSRFlow = 8 '</summary>Indicates whether the DSR (data-set-ready) signal is monitored for output flow control. If this member is TRUE and DSR is turned off, output is suspended until DSR is sent again.</summary>
        DTRControl1 = 16 '</summary>Indicates whether the DTR (data-terminal-ready) signal is enabled</summary>
        DTRControl2 = 32 '</summary>Indicates whether the DTR (data-terminal-ready) signal is enabled</summary>
        DSRSensitivity = 64 '</summary>Indicates whether the communications driver is sensitive to the state of the DSR signal.</summary>
        TXContinueOnXOff = 128
        OutX = 256 '</summary>Indicates whether XON/XOFF flow control is used during transmission.</b>If this member is TRUE, transmission stops when the XOFF character is received and starts again when the XON character is received.</summary>
        InX = 512 '</summary>Indicates whether XON/XOFF flow control is used during reception. </summary>If this member is TRUE, the XOFF character is sent when the input buffer comes within XoffLimit bytes of being full, and the XON character is sent when the input buffer comes within XonLimit bytes of being empty.</summary>
        ErrorChar = 1024 '</summary>Indicates whether bytes received with parity errors are replaced with the character specified by the ErrorChar member.</summary>
        [Null] = 2048 '</summary>Indicates whether null bytes are discarded.</summary>
        RTSControl1 = 4096 '</summary>Indicates whether the RTS (request-to-send) signal is enabled.</summary>
        RTSControl2 = 8192 '</summary>Indicates whether the RTS (request-to-send) signal is enabled.</summary>
        AbortOnError = 16384 '</summary>Indicates whether read and write operations are terminated if an error occurs. </summary>If this member is TRUE, the driver terminates all read and write operations with an error status if an error occurs.
    End Enum
    ''' <summary>
    ''' Field order and sizes must match the native DCB, because the structure is passed ByRef
    ''' to GetCommState and SetCommState. The native bit fields are packed into the single Flags
    ''' integer.
    ''' </summary>
    Private Structure DCB
        Dim DCBlength As Integer '</summary>The length, in bytes, of the DCB structure.
        Dim BaudRate As Integer ' </summary>The baud rate at which the communications device operates.</summary>
        Dim Flags As DCBFlags
        Dim Reserved As Short
        Dim XonLimit As Short
        Dim XoffLimit As Short
        Dim ByteSize As Byte
        Dim Parity As Byte
        Dim StopBit As Byte
        Dim XonChar As Byte
        Dim XoffChar As Byte
        Dim ErrorChar As Byte
        Dim EofChar As Byte
        Dim EvtChar As Byte
        Dim Reserved1 As Short
    End Structure
    Public Delegate Sub DataReceivedEventHandler(ByVal source As Object, ByVal data() As Byte)
    <Flags()> _
    Private Enum ModemStatusBits As Integer
        ClearToSendOn = &H10
        DataSetReadyOn = &H20
        RingIndicatorOn = &H40
        CarrierDetect = &H80
    End Enum
    <Flags()> _
    Private Enum EventMasks As Integer
        RxChar = 1
        RXFlag = 2
        TxBufferEmpty = 4
        ClearToSend = 8
        DataSetReady = 16
        ReceiveLine = 32
        Break = 64
        StatusError = 128
        Ring = 256
    End Enum
    Private Enum Lines As Integer
        SetRts = 3
        ClearRts = 4
        SetDtr = 5
        ClearDtr = 6
        ResetDev = 7
        SetBreak = 8
        ClearBreak = 9
    End Enum
    Private Enum Modes As Integer
        NonOverlapped = 0
        Overlapped = 1
    End Enum
    Private Enum PurgeBuffers As Integer
        RXAbort = 2
        RXClear = 8
        TxAbort = 1
        TxClear = 4
    End Enum
    Private Structure OVERLAPPED
        Dim Internal As Integer
        Dim InternalHigh As Integer
        Dim Offset As Integer
        Dim OffsetHigh As Integer
        Dim [Event] As Integer
    End Structure

    ''' <summary>
    ''' Closes only an open port, so disposing an unopened or already closed instance raises no
    ''' events.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        If bIsPortOpen Then Close()
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' A count of 0 means "use lInputLength" (512). The handle must already be open. Anything
    ''' short of the full count within the read timeouts is reported as "Timeout error", wrapped
    ''' like every other failure in "Unable to read from serial port."
    ''' </summary>
    Private Function Read(ByVal Bytes As Integer) As Integer

        If Bytes = 0 Then 'no length is give 
            Bytes = lInputLength
        End If

        If CreateFileHandle = INVALID_HANDLE_VALUE Then
            Throw New ApplicationException("Please initialize and open port before using this method.")
        End If

        Try

            'Create byte array using the given length
            ReDim bReceiveBuffer(Bytes - 1)
            Dim iReadResult As Integer
            Dim iNumberOfBytesRead As Integer
            Dim ol As New OVERLAPPED

            'Read from the com port
            iReadResult = ReadFile(CreateFileHandle, bReceiveBuffer, Bytes, iNumberOfBytesRead, ol)

            If iReadResult = 0 Then
                Throw New ApplicationException("ReadFile error " & iReadResult.ToString)
            End If

            'Check for timeout
            If iNumberOfBytesRead < Bytes Then
                Throw New ApplicationException("Timeout error")
            Else
                Read = iNumberOfBytesRead
            End If

        Catch ex As Exception
            Throw New ApplicationException("Unable to read from serial port.", ex)
        End Try

    End Function

    ''' <summary>
    ''' WriteFile is called with a zeroed OVERLAPPED on a handle opened without
    ''' FILE_FLAG_OVERLAPPED by default, so the call blocks for up to the 10 ms write timeout. A
    ''' zero return is raised as a Win32Exception carrying the last Win32 error.
    ''' </summary>
    Public Sub Write(ByVal Buffer() As Byte)
        Dim iNumberOfBytesWritten As Integer
        Dim iWriteResult As Integer
        Dim ol As New OVERLAPPED
        Dim iWError As Integer

        ' Clear the current contents of both serial port driver buffers.
        Try

            ' Purging the receive buffer discards any bytes the monitor thread has not yet
            ' polled, so incoming data that arrives just before a write is lost.
            PurgeComm(CreateFileHandle, PurgeBuffers.TxClear Or PurgeBuffers.RXClear)

            iWriteResult = WriteFile(CreateFileHandle, Buffer, Buffer.Length, iNumberOfBytesWritten, ol)

            If iWriteResult = 0 Then
                iWError = 4
                Throw New ComponentModel.Win32Exception(Runtime.InteropServices.Marshal.GetLastWin32Error)
            End If

        Catch ex As ComponentModel.Win32Exception
            Throw ex
        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    ''' <summary>
    ''' Polls the driver once. ClearCommError also clears the port's error state so reception
    ''' can continue after a line error. Exactly the bytes reported waiting in InQue are then
    ''' read and passed to DataReceived. On a closed port the cached counters are reset to zero
    ''' and nothing is read.
    ''' </summary>
    Private Sub GetState()
        Dim ComEvent As Integer

        If Not (bIsPortOpen) Then
            ' Only get the state if the port is actually open
            bIsCTSHolding = False
            bIsDSRHolding = False
            lInputBufferCount = 0
            lOutputBufferCount = 0
            Exit Sub
        End If

        Try

            ' Any exception during the poll is swallowed below. A failed read therefore means
            ' no DataReceived for that cycle rather than an ErrorOccurred event.
            Dim Result As Integer = ClearCommError(CreateFileHandle, ComEvent, COMStatus)
            If Result Then

                If ComEvent Then
                    If (ComEvent And CE_BREAK) = CE_BREAK Then
                    End If
                    If (ComEvent And CE_FRAME) = CE_FRAME Then
                    End If
                    If (ComEvent And CE_IOE) = CE_IOE Then
                    End If
                    If (ComEvent And CE_MODE) = CE_MODE Then
                    End If
                    If (ComEvent And CE_OVERRUN) = CE_OVERRUN Then
                    End If
                    If (ComEvent And CE_RXOVER) = CE_RXOVER Then
                    End If
                    If (ComEvent And CE_RXPARITY) = CE_RXPARITY Then
                    End If
                    If (ComEvent And CE_TXFULL) = CE_TXFULL Then
                    End If
                End If

                ' Get and cache the current status of the Com port
                lInputBufferCount = COMStatus.InQue

                If (lInputBufferCount > 0) Then
                    Read(lInputBufferCount)
                    ' This runs on the monitor thread, not the caller's thread, so
                    ' DataReceived handlers must marshal to a UI thread themselves. Read
                    ' reallocates bReceiveBuffer with ReDim on every call, so a handler may
                    ' keep the array it was given; the next poll fills a new one.
                    RaiseEvent DataReceived(Me, bReceiveBuffer)
                End If
                lOutputBufferCount = COMStatus.OutQue

            End If

        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Runs on SerialPortMonitorThread. Exceptions from a single poll are ignored so the loop
    ''' keeps going, and the loop ends within about 300 ms after Close clears bIsPortOpen or
    ''' another thread takes its place, so an Open right after a Close leaves one poller.
    ''' </summary>
    Private Sub MonitorState()

        Try

            While bIsPortOpen And Thread.CurrentThread Is SerialPortMonitorThread

                Try
                    ' Get the state of the com port
                    GetState()
                Catch ex As Exception
                End Try

                ' Let other threads do some work
                Thread.Sleep(300)
            End While

        Catch ex As NullReferenceException
        End Try

    End Sub

    ''' <summary>
    ''' Passes straight through to the detector and governs how Detect behaves when Open runs
    ''' with ComPort.Automatic.
    ''' </summary>
    Public Property DetectionMode() As DeviceDetectionMode
        Get
            Return Detector.DetectionMode()
        End Get
        Set(ByVal value As DeviceDetectionMode)
            Detector.DetectionMode = value
        End Set
    End Property

    Public Sub Open()
        ' Calling Open on an open port does nothing. To apply new Settings, Close must be
        ' called first.
        If bIsPortOpen Then Exit Sub
        Dim ccState As New DCB
        Dim lFlags As Integer
        Dim lResult As Integer

        'If a file intended for overlapped I/O is opened by specifying the FILE_FLAG_OVERLAPPED flag, 
        '(FILE_FLAG_OVERLAPPED is defined in WINBASE.H as 0x40000000)
        'it should be specified as the dwFlagsAndAttributes parameter of the CreateFile function call.
        lFlags = IIf((lMode = Modes.Overlapped), FILE_FLAG_OVERLAPPED, 0)

        Try
            Dim iPort As Integer
            Dim iBaud As Integer

            Dim iBtBrowserEnabled As Integer

            Dim regKey As RegistryKey

            ' Explicit settings are used as given. Only ComPort.Automatic triggers detection,
            ' and in that case both port and baud come from the detected device.
            iPort = Settings.ComPort
            iBaud = Settings.BaudRate

            'Check if device should be detected
            If Settings.ComPort = ComPort.Automatic Then

                Dim coll As Collection = Detector.Detect

                If coll.Count = 0 Then
                    Throw New GpsException("No serial port devices could be automatically detected.  Please make sure devices are powered on and cables are connected.")
                Else
                    Dim pSet As DeviceSettings

                    ' A VB Collection is one-based, so Item(1) is the first device found. An
                    ' empty result aborts the open before the registry or the port is touched.
                    pSet = coll.Item(1)

                    iBaud = pSet.BaudRate
                    iPort = pSet.ComPort
                End If
            End If

            ' The key name is the port number padded to four digits, so port 8 opens
            ' "...\AutoConnect\0008". It is opened writable so BtBrowserEnabled can be set to
            ' 0 while CreateFileW runs and then written back. When the key is absent nothing
            ' is changed and the port opens as usual.
            regKey = Registry.LocalMachine.OpenSubKey("Software\Widcomm\BtConfig\AutoConnect\" & iPort.ToString.PadLeft(4, "0"c), True)
            If Not regKey Is Nothing Then
                iBtBrowserEnabled = regKey.GetValue("BtBrowserEnabled")
                regKey.SetValue("BtBrowserEnabled", 0)
            End If

            RaiseEvent Connecting(Me, New DeviceSettingsEventArgs(New DeviceSettings(iPort, iBaud)))

            ' Windows CE stream devices are named "COMn:" with a trailing colon. A share mode
            ' of 0 asks for exclusive access, so a port already held elsewhere fails here and
            ' surfaces as the Win32Exception below.
            CreateFileHandle = CreateFileW("COM" & iPort.ToString & ":", GENERIC_READ Or GENERIC_WRITE, 0, 0, OPEN_EXISTING, lFlags, 0)

            'Restore the Auto Connect 
            If Not regKey Is Nothing Then
                ' The saved value is written back before the handle is checked, so
                ' auto-connect is restored whether the open succeeded or failed.
                regKey.SetValue("BtBrowserEnabled", iBtBrowserEnabled)
            End If


            'If an error occurs during connection, we should end up with an invalid
            'handle.
            If CreateFileHandle <> INVALID_HANDLE_VALUE Then

                ' Clear the current contents of both serial port driver buffers.
                lResult = PurgeComm(CreateFileHandle, PurgeBuffers.TxClear Or PurgeBuffers.RXClear)
                ' Get the current state of the Com port
                lResult = GetCommState(CreateFileHandle, ccState)

                ' Set the Stop Bit
                Select Case Settings.StopBits

                    Case StopBit.Bit1

                        ' DCB stop-bit codes are 0 for one bit, 1 for one and a half, and 2
                        ' for two. A value not matched here keeps what GetCommState returned.
                        ccState.StopBit = 0

                    Case StopBit.Bit1Point5

                        ccState.StopBit = 1

                    Case StopBit.Bit2

                        ccState.StopBit = 2

                End Select

                ' Set the Parity 
                Select Case Settings.Parity

                    Case Parity.Even

                        ' DCB parity codes are 0 none, 1 odd, 2 even, 3 mark and 4 space.
                        ccState.Parity = 2

                    Case Parity.Mark

                        ccState.Parity = 3

                    Case Parity.None

                        ccState.Parity = 0

                    Case Parity.Odd

                        ccState.Parity = 1

                    Case Parity.Space

                        ccState.Parity = 4

                End Select

                ' A baud rate of zero, whether configured or detected, falls back to 4800, the
                ' common NMEA 0183 rate.
                If iBaud = 0 Then
                    iBaud = 4800
                End If

                ' Set the other specifics of the port
                ccState.BaudRate = iBaud
                ' The DataBits value is copied straight into ByteSize, so each DataBit value
                ' must equal its bit count, for example 8 for Size8.
                ccState.ByteSize = Settings.DataBits
                ' This replaces every flag returned by GetCommState: binary mode, DTR and RTS
                ' held on (control value 1), transmission continuing after XOFF, and abort on
                ' error. CTS, DSR and XON/XOFF flow control are all off.
                ccState.Flags = DCBFlags.Binary Or DCBFlags.DTRControl1 Or DCBFlags.TXContinueOnXOff Or DCBFlags.RTSControl1 Or DCBFlags.AbortOnError

                ' Set the overall state of the Component Port
                lResult = SetCommState(CreateFileHandle, ccState)
                ' Set the size of the send & receive buffers
                lResult = SetupComm(CreateFileHandle, lInputBufferSize, lOutputBufferSize)

                ' Timeouts are applied only after the handle is known to be valid. SetTimeout
                ' itself returns without effect on an invalid handle.
                SetTimeout()
                ' The flag is set before the monitor thread starts, because MonitorState
                ' polls only while it is True.
                bIsPortOpen = True
                ' Start a new thread to watch for any state changes
                SerialPortMonitorThread = New Thread(AddressOf MonitorState)
                With SerialPortMonitorThread
                    .Priority = ThreadPriority.Lowest

                    .Start()
                    ' Let other threads do some work
                    Thread.Sleep(0)
                End With

                ' Connected is raised only after a valid handle is configured. A failed
                ' CreateFileW raises Disconnected and then throws, with no Connecting
                ' counterpart undone.
                RaiseEvent Connected(Me, EventArgs.Empty)
            Else

                RaiseEvent Disconnected(Me, EventArgs.Empty)

                Throw New ComponentModel.Win32Exception(Runtime.InteropServices.Marshal.GetLastWin32Error)

            End If

        Catch ex As ComponentModel.Win32Exception
            ' Every failure, detection included, leaves this method as a GpsException. Win32
            ' failures get a fixed message and keep the original as the inner exception.
            Throw New GpsException("The serial port could not be opened.", ex)
        Catch ex As Exception
            Throw New GpsException(ex.Message, ex)
        End Try

    End Sub

    Private Sub SetTimeout()
        Dim CommTimes As COMMTIMEOUTS

        If CreateFileHandle = INVALID_HANDLE_VALUE Then
            Exit Sub
        End If

        ' Reads end after 1 ms of silence between bytes or 10 ms in total, because the
        ' per-byte multiplier is 0. For example, a 512-byte request still returns after about
        ' 10 ms with whatever arrived. Writes are likewise capped at 10 ms whatever their
        ' length.
        CommTimes.ReadIntervalTimeout = 1
        CommTimes.ReadTotalTimeoutMultiplier = 0
        CommTimes.ReadTotalTimeoutConstant = 10
        CommTimes.WriteTotalTimeoutMultiplier = 0
        CommTimes.WriteTotalTimeoutConstant = 10
        SetCommTimeouts(CreateFileHandle, CommTimes)
    End Sub

    ''' <summary>
    ''' Can be called repeatedly. Disconnecting and Disconnected are raised only when an open
    ''' handle is actually closed. The Disconnecting arguments carry Settings as configured,
    ''' which still say ComPort.Automatic when the port was detected.
    ''' </summary>
    Public Sub Close()

        If bIsPortOpen And (CreateFileHandle <> INVALID_HANDLE_VALUE) Then
            RaiseEvent Disconnecting(Me, New DeviceSettingsEventArgs(Me.Settings))
            CloseHandle(CreateFileHandle)
            CreateFileHandle = INVALID_HANDLE_VALUE
            bIsPortOpen = False
            RaiseEvent Disconnected(Me, EventArgs.Empty)
        End If

        ' The monitor thread is not joined. It notices on its next loop that the port is closed
        ' or that it is no longer SerialPortMonitorThread.
        SerialPortMonitorThread = Nothing
        ' Set the ComPort control flags to false
        bIsDTREnabled = False
        bIsRTSEnabled = False

    End Sub


    Public Property Settings() As DeviceSettings
        Get
            Return pSettings
        End Get
        Set(ByVal Value As DeviceSettings)
            pSettings = Value
        End Set
    End Property


    ''' <summary>
    ''' Detector events are re-raised with the detector as sender, not this SerialPort.
    ''' </summary>
    Private Sub Detector_DeviceDetectionCompleted(ByVal sender As Object, _
                                                 ByVal e As System.EventArgs) Handles Detector.DeviceDetectionCompleted

        RaiseEvent DeviceDetectionCompleted(sender, e)

    End Sub

    Private Sub Detector_DeviceDetectionStarted(ByVal sender As Object, _
                                                ByVal e As System.EventArgs) Handles Detector.DeviceDetectionStarted

        RaiseEvent DeviceDetectionStarted(sender, e)

    End Sub

    Private Sub Detector_DeviceDetected(ByVal sender As Object, _
                                        ByVal e As DeviceSettingsEventArgs) Handles Detector.DeviceDetected

        RaiseEvent DeviceDetected(sender, e)

    End Sub
End Class
