Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.Win32

''' <summary>
''' Detector class for finding the baud rate, com port, and parity
''' settings of GPS receivers or other external USB, serial, Bluetooth,
''' etc. devices.
''' </summary>
''' <remarks>
''' <para>This class allows a developer using GPS.NET 2.0 to automatically detect the settings of a hard
''' wired device or a device connected via Bluetooth. </para>
''' <para>Many GPS receivers and GPS Bluetooth devices use well-known settings such as COM1
''' or COM2 for the com port and 4800 or 9600 baud. This class allows detection of the NMEA serial device
''' settings to avoid incorrectly detecting the serial connection on the device (the basic setting of the
''' port, baud rate, etc. that is used to transfer data on the port) and the actual device itself (a device
''' on the port that generates NMEA location data).</para>
''' </remarks>
Public Class DeviceSettingsDetector

#Region " Private Declarations "

    ''' <summary>
    ''' NotDetected means the port could not be opened or is not supported, SerialDevice means
    ''' it opened but gave no GPS data, and GpsDevice means a receiver answered.
    ''' </summary>
    Private Enum DeviceType
        NotDetected = 0
        GpsDevice = 1
        SerialDevice = 2
    End Enum

    Private IsDetectionCompleted As Boolean
    Private IsDetectionInProgress As Boolean
    Private IsDeviceDiscovered As Boolean
    Private DetectionThread(19) As Thread
    ''' <summary>
    ''' Shared by every detector instance, so results found by one instance count for all of
    ''' them in the same process.
    ''' </summary>
    Private Shared pItems As New Collection
    Private pDetectionMode As DeviceDetectionMode = DeviceDetectionMode.DetectOncePerSession
    ''' <summary>
    ''' Applies to each port and baud-rate attempt, not to a whole detection run.
    ''' </summary>
    Private pMillisecondsTimeout As Integer = 5000
    ''' <summary>
    ''' Opened writable in the user's hive, which needs no administrator rights; it is Nothing
    ''' when the key does not exist yet, and the constructor creates it then.
    ''' </summary>
    Private DeviceSettingsKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\FenbeRex Software\GPS.NET\Detected Devices", True)

#End Region

#Region " Constructor "

    Public Sub New()
        If DeviceSettingsKey Is Nothing Then DeviceSettingsKey = Registry.CurrentUser.CreateSubKey("Software\FenbeRex Software\GPS.NET\Detected Devices")
    End Sub

#End Region

#Region " Internal Detection Routines "

    ''' <summary>
    ''' Parameterless per-port wrappers, so each has the shape a ThreadStart delegate needs.
    ''' </summary>
    Private Sub DetectDevice1()
        DetectDevice(ComPort.COM1)
    End Sub

    Private Sub DetectDevice2()
        DetectDevice(ComPort.COM2)
    End Sub

    Private Sub DetectDevice3()
        DetectDevice(ComPort.COM3)
    End Sub

    Private Sub DetectDevice4()
        DetectDevice(ComPort.COM4)
    End Sub

    Private Sub DetectDevice5()
        DetectDevice(ComPort.COM5)
    End Sub

    Private Sub DetectDevice6()
        DetectDevice(ComPort.COM6)
    End Sub

    Private Sub DetectDevice7()
        DetectDevice(ComPort.COM7)
    End Sub

    Private Sub DetectDevice8()
        DetectDevice(ComPort.COM8)
    End Sub

    Private Sub DetectDevice9()
        DetectDevice(ComPort.COM9)
    End Sub

    Private Sub DetectDevice10()
        DetectDevice(ComPort.COM10)
    End Sub


    Private Sub DetectDevice11()
        DetectDevice(ComPort.COM11)
    End Sub

    Private Sub DetectDevice12()
        DetectDevice(ComPort.COM12)
    End Sub

    Private Sub DetectDevice13()
        DetectDevice(ComPort.COM13)
    End Sub

    Private Sub DetectDevice14()
        DetectDevice(ComPort.COM14)
    End Sub

    Private Sub DetectDevice15()
        DetectDevice(ComPort.COM15)
    End Sub

    Private Sub DetectDevice16()
        DetectDevice(ComPort.COM16)
    End Sub

    Private Sub DetectDevice17()
        DetectDevice(ComPort.COM17)
    End Sub

    Private Sub DetectDevice18()
        DetectDevice(ComPort.COM18)
    End Sub


    Private Sub DetectDevice19()
        DetectDevice(ComPort.COM19)
    End Sub

    Private Sub DetectDevice20()
        DetectDevice(ComPort.COM20)
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns a collection containing all detected devices.
    ''' </summary>
    Public Shared ReadOnly Property Items() As Collection
        Get
            Return pItems
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets how device detection is to be performed.
    ''' </summary>
    ''' <remarks>This can be one of the following values:
    '''<list type="bullet">
    '''	<item>
    '''		<description><b>DetectEachTime</b> indicates that the detector should always search connected com ports each time the Detect method is invoked. The previously detected device, if any, will be overwritten with the latest device search.</description>
    '''		</item>
    '''	<item>
    '''	<description><b>DetectOncePerSession</b> indicates that the detector should search for a connected GPS receiver only once in a given program run, even if the Detect method is invoked more than once.</description>
    '''	</item>
    '''	<item>
    '''		<description><b>UsePreviouslyDetectedDevices</b> causes the detector to first search the list of previously detected devices. If a previously detected device is found, the search will stop; otherwise, the available connected com ports will be searched.</description>
    '''		</item>
    '''	</list>
    ''' The default value is <b>DetectOncePerSession</b>.
    ''' </remarks>
    Public Property DetectionMode() As DeviceDetectionMode
        Get
            Return pDetectionMode
        End Get
        Set(ByVal Value As DeviceDetectionMode)
            pDetectionMode = Value
        End Set
    End Property

#End Region

#Region " Public Methods "

    ''' <summary>
    ''' Tries 4800, 9600, 19200 and 38400 baud in that order and stops at the first that finds a
    ''' receiver. A NotDetected result matches no case and falls through to the default return
    ''' value, which is also NotDetected, so no further rates are tried on that port. Once any
    ''' probe has found a device, later probes return SerialDevice without opening a port.
    ''' </summary>
    Private Function DetectDevice(ByVal port As ComPort) As DeviceType
        Try
            If IsDeviceDiscovered Then Return DeviceType.SerialDevice

            Select Case GetDeviceType(port, BaudRate.Baud4800)
                Case DeviceType.GpsDevice : Return DeviceType.GpsDevice
                Case DeviceType.SerialDevice
                    If IsDeviceDiscovered Then Return DeviceType.SerialDevice

                    Select Case GetDeviceType(port, BaudRate.Baud9600)
                        Case DeviceType.GpsDevice : Return DeviceType.GpsDevice
                        Case DeviceType.SerialDevice
                            If IsDeviceDiscovered Then Return DeviceType.SerialDevice


                            Select Case GetDeviceType(port, BaudRate.Baud19200)
                                Case DeviceType.GpsDevice : Return DeviceType.GpsDevice
                                Case DeviceType.SerialDevice
                                    If IsDeviceDiscovered Then Return DeviceType.SerialDevice


                                    Select Case GetDeviceType(port, BaudRate.Baud38400)
                                        Case DeviceType.GpsDevice : Return DeviceType.GpsDevice
                                        Case DeviceType.SerialDevice : Return DeviceType.SerialDevice
                                    End Select
                            End Select
                    End Select
            End Select
        Catch ex As NotSupportedException
            Return DeviceType.NotDetected
        Catch ex As GpsException
            ' The failure is recognized only by its message text, so changing that text where
            ' GpsException is thrown turns an unopenable port into an exception.
            If ex.Message = "The serial port could not be opened." Then
                Return DeviceType.NotDetected
            Else
                Throw ex
            End If
        End Try
    End Function

    Private Function GetDeviceType(ByVal port As ComPort, ByVal baudRate As BaudRate) As DeviceType
        Dim currentDevice As Receiver
        Dim waitUntil As DateTime
        currentDevice = New Receiver(New DeviceSettings(port, baudRate))

        Try
            currentDevice.Start()
            waitUntil = DateTime.Now.AddMilliseconds(pMillisecondsTimeout)
            ' Stops when another probe has found a device, when this receiver has stopped
            ' waiting for data, or when the timeout passes. DoEvents keeps the message loop
            ' running while this blocks.
            Do While Not Me.IsDeviceDiscovered And currentDevice.IsWaitingForData And waitUntil.Subtract(DateTime.Now).TotalMilliseconds > 0
                Application.DoEvents()
                Thread.Sleep(100)
            Loop

            ' If the wait ended only because a device was found elsewhere, this receiver may
            ' still be waiting and is reported as SerialDevice.
            If currentDevice.IsWaitingForData = False Then
                pItems.Add(currentDevice.Device.Settings)
                currentDevice.Stop()
                Me.IsDeviceDiscovered = True
                ' The port name is the value name, so there is one registry entry per port,
                ' and a later find on the same port overwrites it.
                DeviceSettingsKey.SetValue(port.ToString, currentDevice.Device.Settings.ToString)
                RaiseEvent DeviceDetected(Me, New DeviceSettingsEventArgs(currentDevice.Device.Settings))
                Return DeviceType.GpsDevice
            Else
                currentDevice.Stop()
                Return DeviceType.SerialDevice
            End If
        Catch ex As GpsException
            If ex.Message = "The serial port could not be opened." Then
                Return DeviceType.NotDetected
            Else
                Throw ex
            End If
        Catch ex As NotSupportedException
            Return DeviceType.NotDetected
        End Try
    End Function

    Private Function WaitForDetectionCompletion(ByVal millisecondsTimeout As Integer) As Boolean
        Dim waitUntil As DateTime = DateTime.Now.AddMilliseconds(millisecondsTimeout)
        Do While Me.IsDetectionInProgress And Not Me.IsDeviceDiscovered And waitUntil.Subtract(DateTime.Now).TotalMilliseconds > 0
            Application.DoEvents()
            Thread.Sleep(100)
        Loop
        Return Me.IsDeviceDiscovered
    End Function

    ''' <summary>
    ''' Initiates the automatic detection of a connected GPS device.
    ''' </summary>
    ''' <returns>A collection of detected device settings.</returns>
    ''' <remarks>
    ''' <para>If no GPS device is detected, this function will return an empty collection.</para>
    ''' <para>Detection can take a several seconds. Your application will block, just as with any other serial
    ''' device detection scheme. Therefore it is best in most cases to perform the Detect method in a background thread
    ''' with a marquee-style progress bar to indicate detection is progress.</para>
    ''' </remarks>
    Public Function Detect() As Collection
        Return Detect(pMillisecondsTimeout)
    End Function

    ''' <summary>
    ''' Initiates the automatic detection of a connected GPS device.
    ''' </summary>
    ''' <param name="millisecondsTimeout">The number of milliseconds to attempt to detect a GPS receiver.</param>
    ''' <returns>A collection of detected device settings.</returns>
    ''' <remarks>
    ''' <para>If no GPS device is detected, this function will return an empty collection.</para>
    ''' <para>Detection can take a several seconds. Your application will block, just as with any other serial
    ''' device detection scheme. Therefore it is best in most cases to perform the Detect method in a background thread
    ''' with a marquee-style progress bar to indicate detection is progress.</para>
    ''' </remarks>
    ''' <example> This example shows how to detect a connected GPS device using this class.
    ''' <code lang="VB">
    ''' Dim detector As New DeviceSettingsDetector
    ''' Dim devices As Collection
    ''' 
    ''' devices = detector.Detect()
    ''' 
    ''' If devices.Count > 0 Then
    '''		'Success!
    '''		Dim detectedReceiver As DeviceSettings = CType(devices.Item(1), DeviceSettings)
    '''		Return detectedReceiver
    ''' Else
    '''		'The user does not have a receiver plugged in.
    '''		Return Nothing
    ''' End If
    ''' 
    ''' </code>
    ''' </example>
    Public Function Detect(ByVal millisecondsTimeout As Integer) As Collection
        Try
            If IsDetectionInProgress Then
                ' While another detection runs, this waits a fixed 5 seconds regardless of the
                ' argument, then returns whatever has been collected.
                WaitForDetectionCompletion(5000)
            Else
                ' Worst case for one port that opens but sends nothing is 4 rates × 5000 ms =
                ' 20 seconds.
                pMillisecondsTimeout = millisecondsTimeout
                Call Refresh()
            End If

            ' This returns the shared collection itself. Refresh replaces it with a new one,
            ' so a reference returned earlier keeps its old contents.
            Return pItems
        Catch ex As InvalidOperationException
            ' Callers must handle Nothing here as well as an empty collection.
            Return Nothing
        Catch ex As Exception
            Throw ex
        End Try
    End Function

#End Region

#Region " Private Methods "

    Private Sub Refresh()
        Try
            ' Both modes reuse any earlier result in this process because pItems is shared;
            ' only DetectEachTime always scans again.
            If (DetectionMode = DeviceDetectionMode.DetectOncePerSession Or DetectionMode = DeviceDetectionMode.UsePreviouslyDetectedDevices) _
                And pItems.Count > 0 Then
                Exit Sub
            End If

            Dim isLicenseValid As Boolean = Receiver.IsLicenseValid
            pItems = New Collection
            Me.IsDeviceDiscovered = False
            Me.IsDetectionInProgress = True

            RaiseEvent DeviceDetectionStarted(Me, EventArgs.Empty)

            If DetectionMode = DeviceDetectionMode.UsePreviouslyDetectedDevices Then
                Try
                    Dim valueNames() As String = DeviceSettingsKey.GetValueNames
                    ' With no stored entries this falls through to a full scan.
                    If valueNames.Length = 0 Then GoTo DetectDevice
                    For Each value As String In valueNames
                        pItems.Add(DeviceSettings.Parse(DeviceSettingsKey.GetValue(value).ToString))
                    Next
                    Me.IsDeviceDiscovered = True
                Catch ex As Exception
                    Throw ex
                End Try
            End If

DetectDevice:
            If Me.IsDeviceDiscovered = False Then
                ' Stored entries are cleared before scanning, so the registry afterwards holds
                ' only the results of this scan.
                For Each value As String In DeviceSettingsKey.GetValueNames
                    DeviceSettingsKey.DeleteValue(value)
                Next

                For port As ComPort = ComPort.COM1 To ComPort.COM20
                    ' Ports with a Widcomm Bluetooth AutoConnect entry are probed first. The
                    ' key name is the port's integer value padded to four digits, so 5 becomes
                    ' "0005".
                    Dim portKey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\Widcomm\BtConfig\AutoConnect\" & CType(port, Integer).ToString.PadLeft(4, "0"c))
                    If portKey Is Nothing = False Then
                        portKey.Close()
                        If DetectDevice(port) = DeviceType.GpsDevice Then Exit Sub
                    End If
                Next

                ' This fallback order is probed even for ports already tried above, and COM11
                ' to COM20 are reached only through Bluetooth entries.
                If DetectDevice(ComPort.COM8) = DeviceType.GpsDevice Then Exit Sub
                If DetectDevice(ComPort.COM7) = DeviceType.GpsDevice Then Exit Sub
                If DetectDevice(ComPort.COM5) = DeviceType.GpsDevice Then Exit Sub
                If DetectDevice(ComPort.COM1) = DeviceType.GpsDevice Then Exit Sub
                If DetectDevice(ComPort.COM2) = DeviceType.GpsDevice Then Exit Sub
                If DetectDevice(ComPort.COM3) = DeviceType.GpsDevice Then Exit Sub
                If DetectDevice(ComPort.COM4) = DeviceType.GpsDevice Then Exit Sub
                If DetectDevice(ComPort.COM6) = DeviceType.GpsDevice Then Exit Sub
                If DetectDevice(ComPort.COM9) = DeviceType.GpsDevice Then Exit Sub
                If DetectDevice(ComPort.COM10) = DeviceType.GpsDevice Then Exit Sub
            End If

            ' Not reached when a receiver is found, because each Exit Sub above skips this
            ' flag; the Finally block below ends IsDetectionInProgress on every exit.
            Me.IsDetectionCompleted = True
        Catch ex As Exception
            Throw ex
        Finally
            ' This event is raised on every exit, including reuse of cached results and
            ' exceptions, so it can occur without a preceding DeviceDetectionStarted.
            Me.IsDetectionInProgress = False
            RaiseEvent DeviceDetectionCompleted(Me, EventArgs.Empty)
        End Try
    End Sub

#End Region

#Region " Events "

    ''' <summary>
    ''' Occurs when device detection is completed.
    ''' </summary>
    Public Event DeviceDetectionCompleted As EventHandler

    ''' <summary>
    ''' Occurs when device detection has started.
    ''' </summary>
    Public Event DeviceDetectionStarted As EventHandler

    ''' <summary>
    ''' Occurs when a new device is detected.
    ''' </summary>
    Public Event DeviceDetected As DeviceSettingsEventHandler

#End Region

End Class
