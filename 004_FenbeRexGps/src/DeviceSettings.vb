''' <summary>
''' Defines the settings and parameter of a GPS receiver or other serial device.
''' </summary>
Public Class DeviceSettings

    ''' <summary>
    ''' Defaults here are what every constructor overload and Parse fall back to for any value
    ''' not given.
    ''' </summary>
    Private pComPort As ComPort = ComPort.Automatic
    Private pBaudRate As BaudRate = BaudRate.Automatic
    Private pParity As Parity = Parity.None
    Private pDataBits As DataBit = DataBit.Size8
    Private pStopBits As StopBit = StopBit.Bit1

    ''' <summary>
    ''' Gets or sets which communications or serial port is used to connect to the device.
    ''' </summary>
    ''' <remarks>Defaults to "automatic".</remarks>
    Public Property ComPort() As ComPort
        Get
            Return pComPort
        End Get
        Set(ByVal Value As ComPort)
            If pComPort = Value Then Exit Property
            pComPort = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the BaudRate of communications between the PDA and the GPS receiver.
    ''' </summary>
    ''' <remarks>Defaults to "automatic".</remarks>
    Public Property BaudRate() As BaudRate
        Get
            Return pBaudRate
        End Get
        Set(ByVal Value As BaudRate)
            If pBaudRate = Value Then Exit Property
            pBaudRate = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the parity scheme used when communicating with the GPS receiver.
    ''' </summary>
    ''' <remarks>Defaults to "none".</remarks>
    Public Property Parity() As Parity
        Get
            Return pParity
        End Get
        Set(ByVal Value As Parity)
            If pParity = Value Then Exit Property
            pParity = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the number of data bits used for communicating with the GPS receiver.
    ''' </summary>
    ''' <remarks>Defaults to 8 data bits.</remarks>
    Public Property DataBits() As DataBit
        Get
            Return pDataBits
        End Get
        Set(ByVal Value As DataBit)
            If pDataBits = Value Then Exit Property
            pDataBits = Value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the number of stop bits used when communicating with the GPS receiver;
    ''' defaults to one stop bit.
    ''' </summary>
    Public Property StopBits() As StopBit
        Get
            Return pStopBits
        End Get
        Set(ByVal Value As StopBit)
            If pStopBits = Value Then Exit Property
            pStopBits = Value
        End Set
    End Property

    ''' <summary>
    ''' Initializes a new instance of the DeviceSettings class using
    ''' the default settings.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the DeviceSettings class using
    ''' the specified device and communications port.
    ''' </summary>
    Public Sub New(ByVal comPort As ComPort)
        pComPort = comPort
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the DeviceSettings class using
    ''' the specified device, communications port, and baud rate.
    ''' </summary>
    Public Sub New(ByVal comPort As ComPort, ByVal baudRate As BaudRate)
        ' Each overload chains to the one with one fewer argument, so any setting not passed
        ' keeps its field default.
        MyClass.New(comPort)
        pBaudRate = baudRate
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the DeviceSettings class using
    ''' the specified device, communications port, baud rate, and
    ''' data bit length.
    ''' </summary>
    Public Sub New(ByVal comPort As ComPort, ByVal baudRate As BaudRate, ByVal dataBits As DataBit)
        MyClass.New(comPort, baudRate)
        pDataBits = dataBits
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the DeviceSettings class using
    ''' the specified device, communications port, baud rate, data bit
    '''length, and parity scheme.
    ''' </summary>
    Public Sub New(ByVal comPort As ComPort, ByVal baudRate As BaudRate, ByVal dataBits As DataBit, ByVal parity As Parity)
        MyClass.New(comPort, baudRate, dataBits)
        pParity = parity
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the DeviceSettings class using
    ''' the specified device, communications port, baud rate, data bit
    ''' length, parity scheme, and the number of stop bits per second.
    ''' </summary>
    Public Sub New(ByVal comPort As ComPort, ByVal baudRate As BaudRate, ByVal dataBits As DataBit, ByVal parity As Parity, ByVal stopBits As StopBit)
        MyClass.New(comPort, baudRate, dataBits, parity)
        pStopBits = stopBits
    End Sub

    ''' <summary>
    ''' Returns the device settings in string format.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Produces the comma-separated form Parse reads back, such as "COM1,4800,8,N,1"; the
        ' parity is written as the first letter of its name, which is the letter Parse
        ' matches, and one and a half stop bits as "1.5".
        Return Me.ComPort.ToString & "," & Me.BaudRate & "," & DataBits & "," & Me.Parity.ToString.Substring(0, 1) & "," & If(StopBits = StopBit.Bit1Point5, "1.5", CInt(StopBits).ToString)
    End Function

    ''' <summary>
    ''' Returns a DeviceSettings object by parsing the specified
    ''' value string.
    ''' </summary>
    ''' <param name="value">The string containing the device settings.</param>
    ''' <returns>
    '''  A <see cref="FenbeRex.Gps.DeviceSettings">DeviceSettings</see> object, or Nothing (null) if the string could not be parsed.
    ''' <example>COM1,4800,8,N,1</example>
    ''' </returns>
    Public Shared Function Parse(ByVal value As String) As DeviceSettings
        Try
            ' Tokens are classified by their content, not their position, so their order is
            ' free; if a kind repeats, the last token wins.
            Dim settings As String() = value.Split(",".ToCharArray)
            Dim portValue As ComPort = ComPort.Automatic
            Dim baudRateValue As BaudRate = BaudRate.Automatic
            Dim dataBitValue As DataBit = DataBit.Size8
            Dim parityValue As Parity = Parity.None
            Dim stopBits As StopBit = StopBit.Bit1

            For Each item As String In settings

                ' The match is case-sensitive, so "com1" is not taken as a port and is
                ' ignored.
                If item.IndexOf("COM") > -1 Then
                    ' The digits after the three-letter prefix become the port number, so
                    ' "COM12" gives 12; a non-numeric remainder throws and Parse returns
                    ' Nothing.
                    portValue = CInt(item.Trim.Substring(3))
                Else
                    ' Tokens matching no case are skipped silently; a string with no
                    ' recognized tokens yields the default settings rather than Nothing.
                    Select Case item.Trim
                        Case "110", "300", "600", "1200", "2400", "4800", "9600", "14400", "19200", "38400", "56000", "57600", "115200", "128000", "256000"
                            baudRateValue = CInt(item)
                        ' Data-bit values 6 to 8 never overlap the stop-bit values 1, 2 and
                        ' 1.5, so a bare number is unambiguous.
                        Case "6", "7", "8"
                            dataBitValue = CInt(item)
                        Case "1", "2"
                            stopBits = CInt(item)
                        Case "1.5"
                            stopBits = StopBit.Bit1Point5
                        Case "E"
                            parityValue = Parity.Even
                        Case "M"
                            parityValue = Parity.Mark
                        Case "S"
                            parityValue = Parity.Space
                        Case "N"
                            parityValue = Parity.None
                        Case "O"
                            parityValue = Parity.Odd
                    End Select
                End If
            Next

            Return New DeviceSettings(portValue, baudRateValue, dataBitValue, parityValue, stopBits)
        Catch ex As Exception
            ' Any failure, including a Nothing input or a non-numeric port, is reported as
            ' Nothing rather than thrown.
            Return Nothing
        End Try
    End Function

End Class
