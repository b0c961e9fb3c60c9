 '''<summary>
'''Represents a GPS device attached to the current computing device.
'''</summary>
'''<remarks>
'''Encapsulates serial port, firmware, hardware and communication attributes of a GPS device.
'''</remarks>
Public NotInheritable Class Device
    Implements IDisposable
#Region "Member Variables"

    ''' <summary>
    ''' Declared WithEvents so the Handles clauses on the private SerialPort_* methods subscribe to
    ''' it automatically. Connection settings, detection mode and raw writes all go through this
    ''' object.
    ''' </summary>
    Friend WithEvents SerialPort As New SerialPort
    Private pName As String
    Private pIsIdentified As Boolean
    ''' <summary>
    ''' The identity fields start as Unknown and are filled in one at a time by the Friend Set*
    ''' methods. Reset returns them to these starting values.
    ''' </summary>
    Private pDeviceType As DeviceType = DeviceType.Unknown
    Private pSoftwareVersion As String
    Private pManufacturer As Manufacturer = Manufacturer.Unknown
    Private pBatteryLife As TimeSpan
    Private pProtocol As Protocol = Protocol.Unknown
    Private bEnabled As Boolean
    Private pSupportsWaypoints As Boolean
    Private pSupportsRoutes As Boolean
    Private pSupportsTracks As Boolean
    Private pSupportsAlmanac As Boolean
    Private pSupportsDateTime As Boolean
    Private pSupportsPowerOff As Boolean
    Private pSupportsIdentification As Boolean
    Private pSupportsProximityWaypoints As Boolean
    Private pAlmanacType As AlmanacType
    Private pWaypointType As WaypointType
    Private pTrackpointType As TrackpointType
    Private pLinkProtocolType As LinkProtocolType
    Private pRouteHeaderType As RouteHeaderType
    Private pPositionVelocityTimeType As PositionVelocityTimeType
    Private pDeviceCommandProtocol As DeviceCommandProtocol
    ''' <summary>
    ''' Bit set of the waypoint fields the current waypoint format can carry. SetWaypointType
    ''' derives it and the SupportsWaypoint* properties read it. Nothing means no bits, so every
    ''' such property reports False.
    ''' </summary>
    Private pWaypointFeatures As WaypointFeatures
    Private pRouteHeaderFeatures As RouteHeaderFeatures
    Private pReceiver As Receiver
    Private pSupportsPositionVelocityTime As Boolean
    ''' <summary>
    ''' Backing value for IsTimeoutEnabled. The setter compares against it, so the timer is only
    ''' re-armed on a False-to-True change.
    ''' </summary>
    Private pIsTimeoutEnabled As Boolean
    ''' <summary>
    ''' Created disarmed, with both due time and period Infinite. It starts counting only when
    ''' IsTimeoutEnabled becomes True, and then fires once into OnTimeout.
    ''' </summary>
    Private TimeoutTimer As New Threading.Timer(AddressOf OnTimeout, TimeoutTimerState, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
    Private TimeoutTimerState As New TimerState(TimeoutTimer)
    Private BaudRateSwitchCount As Integer
    ''' <summary>
    ''' Progress flags for the identification and download sequence. Reset clears all of them
    ''' together with the identity fields.
    ''' </summary>
    Friend IsDeviceIdentified As Boolean
    Friend IsProtocolsIdentified As Boolean
    Friend IsPvtDataEnabled As Boolean
    Friend IsWaypointsReceived As Boolean
    Friend IsRoutesReceived As Boolean
    Friend IsTrackLogReceived As Boolean
    Friend IsAlmanacReceived As Boolean

#End Region

#Region "Constructors"

    '''<summary>
    '''Basic constructor, called when a device is discovered.
    '''</summary>
    '''<param name="receiver">Receiver which owns the device.</param>
    Friend Sub New(ByVal receiver As Receiver)
        ' Only this overload stores a receiver. Devices built from a port name keep Receiver as
        ' Nothing, yet Refresh, PowerOff and Send all reach the device through Receiver.
        pReceiver = receiver
    End Sub
    ''' <summary>
    ''' Name-only overload. The longer overloads chain down to it through Me.New, and each one adds
    ''' one more identity value.
    ''' </summary>
    Friend Sub New(ByVal name As String)
        pName = name
    End Sub
    '''<summary>
    ''' Called once device type is identified during login procedure.
    '''</summary>
    '''<param name="name">Name of the device's communications port.</param>
    '''<param name="type">Device type, derived or returned from GPS unit.</param>
    Friend Sub New(ByVal name As String, ByVal type As DeviceType)
        Me.New(name)
        pDeviceType = type
    End Sub
    '''<summary>
    '''Called once software version is identified, typically during device login.
    '''</summary>
    '''<param name="name">Name of the device's communications port.</param>
    '''<param name="type">Device type, derived or returned from GPS unit.</param>
    '''<param name="softwareVersion">Software version, typically returned from the GPS unit.</param>
    Friend Sub New(ByVal name As String, ByVal type As DeviceType, ByVal softwareVersion As String)
        Me.New(name, type)
        pSoftwareVersion = softwareVersion

    End Sub
    ''' <summary>
    ''' Called once device is completely identified.
    ''' </summary>
    ''' <param name="name">Name of the device's communications port.</param>
    ''' <param name="type">Device type.</param>
    ''' <param name="softwareVersion">Software version.</param>
    ''' <param name="manufacturer">Device manufacturer.</param>
    Friend Sub New(ByVal name As String, ByVal type As DeviceType, ByVal softwareVersion As String, ByVal manufacturer As Manufacturer)
        ' Chains through the three-, two- and one-argument overloads. Because the fields are
        ' assigned directly, a device built this way gets its name, type, version and manufacturer
        ' without raising any change events.
        Me.New(name, type, softwareVersion)
        pManufacturer = manufacturer
    End Sub

#End Region

#Region "Internal Methods"

    '''<summary>
    ''' Sets a flag indicatng whether or not the device has been identified.
    ''' </summary>
    ''' <remarks>This is separate from the actual <see cref="DeviceType" /> in order to allow two different device models to share the same type.</remarks>
    Friend Sub SetIsIdentified(ByVal value As Boolean)
        ' Setting the same value again returns here, so DeviceIdentified fires only on a
        ' False-to-True transition. Unlike the other setters, an exception thrown by a handler is
        ' not caught here and reaches the caller.
        If pIsIdentified = value Then Exit Sub
        pIsIdentified = value
        If pIsIdentified Then
            RaiseEvent DeviceIdentified(Me, New DeviceEventArgs(Me))
        End If

    End Sub

    Public ReadOnly Property IsIdentified() As Boolean
        Get
            Return pIsIdentified
        End Get
    End Property

    ''' <summary>
    ''' One-shot watchdog switch: True starts a 5000 ms countdown to OnTimeout, and False cancels
    ''' it.
    ''' </summary>
    Friend Property IsTimeoutEnabled() As Boolean
        Get
            Return pIsTimeoutEnabled
        End Get
        Set(ByVal Value As Boolean)
            ' Because of this early exit, setting True while already True does not restart the
            ' countdown. The 5 seconds run from the first arming until the property is set back to
            ' False.
            If pIsTimeoutEnabled = Value Then Exit Property
            pIsTimeoutEnabled = Value
            Try
                If pIsTimeoutEnabled Then
                    ' A period of Infinite makes the callback run at most once per arming.
                    TimeoutTimer.Change(5000, Threading.Timeout.Infinite)
                Else
                    TimeoutTimer.Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
                End If
            Catch ex As ObjectDisposedException
                'TimeoutTimer may be disposed if the COM port closed (e.g. a physical disconnect).  May be able to ignore this exception.
            End Try
        End Set
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Managed mirror of the Win32 COMMCONFIG structure, used only as the output buffer for
    ''' GetDefaultCommConfig. Field order and widths must stay as they are for marshalling to line
    ''' up.
    ''' </summary>
    Private Structure COMMCONFIG
        Public Size As Integer
        Public Version As Short
        Public Reserved As Short
        Public DCB As DCB
        Public ProviderSubType As Integer
        Public ProviderOffset As Integer
        Public ProviderSize As Integer
        Public ProviderData As Byte
    End Structure

    ''' <summary>
    ''' Flag bits packed into DCB.Flags. DTRControl1/2 and RTSControl1/2 each pair up into a two-bit
    ''' control mode rather than acting as independent switches.
    ''' </summary>
    <FlagsAttribute()> _
    Private Enum DCBFlags
        [Binary] = &H1&
        [Parity] = &H2&
        OutXCTSFlow = &H4&
        OutXDSRFlow = &H8&
        DTRControl1 = &H10&
        DTRControl2 = &H20&
        DSRSensitivity = &H40&
        TXContinueOnXOff = &H80&
        OutX = &H100&
        InX = &H200&
        ErrorChar = &H400&
        Null = &H800&
        RTSControl1 = &H1000&
        RTSControl2 = &H2000&
        AbortOnError = &H4000&
    End Enum

    ' This structure is divided in segments.
    Private Structure DCB
        ''' <summary>
        ''' Field order and widths follow the native DCB layout, which is embedded inside
        ''' COMMCONFIG. Adding, removing or reordering a field shifts every field after it,
        ''' including those of the enclosing structure.
        ''' </summary>
        Public DCBlength As Integer
        Public BaudRate As Integer
        Public Flags As DCBFlags
        Public Reserved As Short
        Public XonLimit As Short
        Public XoffLimit As Short
        Public ByteSize As Byte
        Public Parity As Byte
        Public StopBit As Byte
        Public XonChar As Byte
        Public XoffChar As Byte
        Public ErrorChar As Byte
        Public EofChar As Byte
        Public EvtChar As Byte
        Public Reserved1 As Short
    End Structure

    ''' <summary>
    ''' P/Invoke into coredll.dll, the Windows CE system library, through the ANSI entry point. The
    ''' port name is passed as text of the form "COMn".
    ''' </summary>
    Private Declare Function GetDefaultCommConfig Lib "coredll.dll" _
    Alias "GetDefaultCommConfigA" (ByVal lpszName As String, _
    ByRef lpCC As COMMCONFIG, ByRef lpdwSize As Integer) As Integer


    '''<summary>
    '''Returns available PC serial/COM ports.
    '''</summary>
    '''<remarks>
    ''' Obsolete.  Use the <see cref="FenbeRex.Gps.DeviceSettingsDetector">DeviceSettingsDetector</see> to detect the 
    ''' various configurations of the GPS unit.
    '''</remarks>
    '''<returns>Array of integers representing the name of the ports.</returns>
    <Obsolete("Use the DeviceSettingsDetector.Detect method instead.  The DeviceSettingsDetector can discover GPS devices much better than this method could.")> _
    Public Function GetAvailableComPorts() As Integer()
        ' Probes COM1 through COM20 in order and returns the port numbers whose configuration
        ' could be read, growing the array by one per hit. For example, if only COM1 and COM3
        ' answer, the result is {1, 3}; with none it is an empty array rather than Nothing.
        Dim portNumber As Integer
        Dim ports As Integer() = New Integer() {}
        For portNumber = 1 To 20
            If ComPortExists(portNumber) Then
                ' ReDim Preserve ports(ports.Length) raises the upper bound to the old length,
                ' adding exactly one slot, which the next line fills with the port number.
                ReDim Preserve ports(ports.Length)
                ports(ports.Length - 1) = portNumber
            End If
        Next
        Return ports
    End Function

    Private Function ComPortExists(ByVal port As Integer) As Boolean
        ' Size argument for the configuration buffer. It is passed ByRef, so the native call can
        ' write a size back into it.
        Dim ccsize As Integer = 52
        Dim comname As String = "COM" & port.ToString(Globalization.CultureInfo.InvariantCulture)
        Dim lpCC As COMMCONFIG
        Dim Result As Integer = GetDefaultCommConfig(comname, lpCC, ccsize)
        ' The native call returns nonzero on success, so any port whose default configuration can
        ' be read counts as present.
        Return Result <> 0
    End Function

    ''' <summary>
    ''' Switching on opens the serial port through Start, and switching off closes it through Stop.
    ''' bEnabled changes only after the open or close succeeds, so a failed Start leaves the
    ''' property False and the exception goes to the caller.
    ''' </summary>
    Friend Property Enabled() As Boolean
        Get
            Return bEnabled
        End Get
        Set(ByVal Value As Boolean)
            If bEnabled = Value Then Exit Property
            If Value Then
                Try
                    Start()
                Catch ex As GpsException
                    Throw ex
                Catch ex As Exception
                    Throw ex
                End Try
            Else
                [Stop]()
            End If
        End Set
    End Property

    '''<summary>
    ''' Tests whether or not two GPS <see cref="Device">objects</see> are of the same <see cref="DeviceType">GPS device type</see>.
    ''' </summary>
    Public Overloads Function Equals(ByVal value As Device) As Boolean
        ' Compares device types only. Two devices on different ports with the same model are
        ' equal, and so are two devices still at Unknown. Passing Nothing raises a
        ' NullReferenceException at value.Type.
        Return pDeviceType = value.Type
    End Function

    Public Overloads Function Equals(ByVal value As String) As Boolean
        ' Only the stored name is upper-cased, using the invariant culture; the argument is
        ' compared as given. It must therefore already be upper case to match: a stored name
        ' "com1" matches "COM1" but not "com1".
        Return pName.ToUpper(Globalization.CultureInfo.InvariantCulture) = value
    End Function

    '''<summary>
    ''' Shortcut to determine if two instances of GPS devices are of the same <see cref="DeviceType">GPS device type</see>.
    ''' </summary>
    Public Overloads Function Equals(ByVal value As DeviceType) As Boolean
        ' Same type-only comparison as the Device overload, without needing a second Device
        ' instance.
        Return pDeviceType = value
    End Function

    ''' <summary>
    ''' Strips "Software", "Version" and the known software version from the reported name, and
    ''' where the version was there, then drops a trailing "0" together with the character before
    ''' it, so a name such as "GPSMAP 60" with no version text keeps its digits. Example: "GPS 12
    ''' Software Version 4.60" with SoftwareVersion "4.6" becomes "GPS 12   0", then "GPS 12  ",
    ''' and after trimming "GPS 12". ProductNameChanged is raised only when the trimmed result
    ''' differs from the current name.
    ''' </summary>
    Friend Sub SetName(ByVal value As String)
        'Most GPS device's name property (QRY SOFTWARE, CMD Product?, etc) returns the protocol and the version.  Strip this out if present.
        value = value.Replace("Software", "")
        value = value.Replace("Version", "")
        If SoftwareVersion <> "" AndAlso value.Contains(SoftwareVersion) Then
            value = value.Replace(SoftwareVersion, "")
            If value.Substring(value.Length - 1, 1) = "0" Then
                value = value.Substring(0, value.Length - 2)
            End If
        End If
        ' Trimming after the replacements removes the gaps they leave. The comparison below uses
        ' the trimmed text, so a difference in surrounding whitespace alone never raises
        ' ProductNameChanged.
        value = value.Trim
        If pName = value Then Exit Sub
        pName = value
        Try
            ' Handler exceptions are caught and reported through ErrorOccurred instead, so a
            ' failing subscriber does not abort the caller that is setting the name.
            ' SetBatteryLife, SetDeviceType, SetManufacturer and SetProtocol use the same pattern.
            RaiseEvent ProductNameChanged(Me, EventArgs.Empty)
        Catch ex As Exception
            RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
        End Try

    End Sub
    Friend ReadOnly Property LinkProtocolType() As LinkProtocolType
        Get
            Return pLinkProtocolType
        End Get
    End Property
    Friend ReadOnly Property DeviceCommandProtocol() As DeviceCommandProtocol
        Get
            Return pDeviceCommandProtocol
        End Get
    End Property

    Friend Sub Refresh()
        ' The protocol check runs before the Try, so a wrong protocol surfaces as this exact
        ' GpsException. Failures during sending are wrapped with the "Unable to identify" message
        ' instead.
        If Protocol <> Protocol.GarminBinary Then Throw New GpsException("The device must be set to the Garmin® binary protocol in order to issue an identification command.")
        Try
            ' Only the request is sent here; no answer is read or applied in this method.
            Receiver.GarminBinaryInterpreter.Send(GarminCommandType.TransferDeviceInformation)
        Catch ex As Exception
            Throw New GpsException("Unable to identify the GPS device.", ex)
        End Try

    End Sub
    Public Sub PowerOff()
        ' Only the Garmin binary protocol is accepted here, which is also the only protocol for
        ' which SetProtocol marks SupportsPowerOff as True.
        If Protocol <> Protocol.GarminBinary Then Throw New GpsException("The device must be set to the Garmin® binary protocol in order for this method to function.")
        Try
            ' Order matters: the power-off command is sent while the link is still open, then the
            ' receiver is stopped and marked powered off. If the send throws, the receiver is
            ' neither stopped nor marked.
            Receiver.GarminBinaryInterpreter.Send(GarminCommandType.TurnOffPower)
            Receiver.Stop()
            Receiver.SetPoweredOff()
        Catch ex As Exception
            Throw New GpsException("Unable to shut down the GPS device.", ex)
        End Try

    End Sub

    Friend Sub SetBatteryLife(ByVal value As TimeSpan)
        ' TimeSpan.Equals compares durations, so reporting the same remaining life again raises no
        ' BatteryLifeChanged.
        If pBatteryLife.Equals(value) Then Exit Sub
        pBatteryLife = value
        Try
            RaiseEvent BatteryLifeChanged(Me, New TimeSpanEventArgs(pBatteryLife))
        Catch ex As Exception
            RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
        End Try

    End Sub

    ''' <summary>
    ''' Like the other plain Set* methods below, this stores the value silently. The equality check
    ''' only skips a redundant write, and no event is raised.
    ''' </summary>
    Friend Sub SetDeviceCommandProtocol(ByVal value As DeviceCommandProtocol)
        If pDeviceCommandProtocol = value Then Exit Sub
        pDeviceCommandProtocol = value
    End Sub

    Friend Sub SetSupportsWaypoints(ByVal value As Boolean)
        If pSupportsWaypoints = value Then Exit Sub
        pSupportsWaypoints = value
    End Sub

    Friend Sub SetSupportsProximityWaypoints(ByVal value As Boolean)
        If pSupportsProximityWaypoints = value Then Exit Sub
        pSupportsProximityWaypoints = value
    End Sub

    Friend Sub SetRouteHeaderType(ByVal value As RouteHeaderType)
        If pRouteHeaderType = value Then Exit Sub
        pRouteHeaderType = value
    End Sub

    ''' <summary>
    ''' Returns the device to its unidentified state without raising any events, because the fields
    ''' are written directly rather than through the Set* methods. The receiver, the serial port and
    ''' its settings are left as they are.
    ''' </summary>
    Friend Sub Reset()
        pName = ""
        pIsIdentified = False
        pDeviceType = DeviceType.Unknown
        pSoftwareVersion = ""
        pManufacturer = Manufacturer.Unknown
        pBatteryLife = New TimeSpan
        pProtocol = Protocol.Unknown
        pSupportsWaypoints = False
        pSupportsRoutes = False
        pSupportsTracks = False
        pSupportsAlmanac = False
        pSupportsDateTime = False
        pSupportsPowerOff = False
        pSupportsIdentification = False
        pSupportsProximityWaypoints = False
        ' pDatum is Shared, so this resets the datum for every Device instance, not only this one.
        pDatum = Geodesy.GetDatum(DatumType.Wgs1984)
        pAlmanacType = AlmanacType.Unidentified
        pWaypointType = WaypointType.Unidentified
        pTrackpointType = TrackpointType.Unidentified
        pLinkProtocolType = LinkProtocolType.Unidentified
        pRouteHeaderType = RouteHeaderType.Unidentified
        pPositionVelocityTimeType = FenbeRex.Gps.PositionVelocityTimeType.Unidentified
        pDeviceCommandProtocol = FenbeRex.Gps.DeviceCommandProtocol.Unidentified
        ' Nothing clears every waypoint feature bit, so all SupportsWaypoint* properties read
        ' False until SetWaypointType assigns a format again.
        pWaypointFeatures = Nothing
        pRouteHeaderFeatures = Nothing
        pSupportsPositionVelocityTime = False
        pIsTimeoutEnabled = False
        ' A new disarmed timer replaces the current one. Together with pIsTimeoutEnabled = False
        ' above, the next Send arms a fresh 5 second countdown on it.
        TimeoutTimer = New Threading.Timer(AddressOf OnTimeout, TimeoutTimerState, Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        BaudRateSwitchCount = 0
        IsDeviceIdentified = False
        IsProtocolsIdentified = False
        IsPvtDataEnabled = False
        IsWaypointsReceived = False
        IsRoutesReceived = False
        IsTrackLogReceived = False
        IsAlmanacReceived = False
    End Sub


    Friend Sub SetPositionVelocityTimeType(ByVal value As PositionVelocityTimeType)
        If pPositionVelocityTimeType = value Then Exit Sub
        pPositionVelocityTimeType = value
    End Sub

    Friend Sub SetLinkProtocol(ByVal value As LinkProtocolType)
        'value is used to determine this devices' capabilities such as #WpBYTES constraints.
        If pLinkProtocolType = value Then Exit Sub
        pLinkProtocolType = value
    End Sub


    ''' <summary>
    ''' Shared across all Device instances and initialised to WGS 1984. SetDatum and Reset both
    ''' write to this single field.
    ''' </summary>
    Private Shared pDatum As Datum = Geodesy.GetDatum(DatumType.Wgs1984)

    Friend Sub SetDatum(ByVal value As DatumType)
        'value is the A000 Datum.  If a package is sent from the GPS device to the PC, the PC must know which ellipsoid
        'ans projection to use.
        If pDatum.Equals(value) Then Exit Sub
        pDatum = Geodesy.GetDatum(value)
    End Sub

    Friend Sub SetSupportsTracks(ByVal value As Boolean)
        If pSupportsTracks = value Then Exit Sub
        pSupportsTracks = value
    End Sub

    Friend Sub SetSupportsRoutes(ByVal value As Boolean)
        If pSupportsRoutes = value Then Exit Sub
        pSupportsRoutes = value
    End Sub

    Friend Sub SetSupportsAlmanac(ByVal value As Boolean)
        If pSupportsAlmanac = value Then Exit Sub
        pSupportsAlmanac = value
    End Sub
    Friend Sub SetSupportsIdentification(ByVal value As Boolean)
        If pSupportsIdentification = value Then Exit Sub
        pSupportsIdentification = value
    End Sub

    Friend Sub SetSupportsPoweroff(ByVal value As Boolean)
        If pSupportsPowerOff = value Then Exit Sub
        pSupportsPowerOff = value
    End Sub

    Friend Sub SetSupportsPositionVelocityTime(ByVal value As Boolean)
        If pSupportsPositionVelocityTime = value Then Exit Sub
        pSupportsPositionVelocityTime = value
    End Sub

    Friend Sub SetSupportsDateTime(ByVal value As Boolean)
        If pSupportsDateTime = value Then Exit Sub
        pSupportsDateTime = value
    End Sub

    Friend Sub SetDeviceType(ByVal value As DeviceType)

        ' DeviceIdentified is raised on every change of type, including a change back to Unknown.
        ' This happens independently of the IsIdentified flag, which raises the same event from
        ' SetIsIdentified.
        If pDeviceType = value Then Exit Sub
        pDeviceType = value
        Try
            RaiseEvent DeviceIdentified(Me, New DeviceEventArgs(Me))
        Catch ex As Exception
            RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
        End Try
    End Sub

    Friend Sub SetSoftwareVersion(ByVal value As String)
        If pSoftwareVersion = value Then Exit Sub
        pSoftwareVersion = value
    End Sub

    Friend Sub SetAlmanacType(ByVal value As AlmanacType)
        'This is the type of almanac the receiver sends to the PC
        If pAlmanacType = value Then Exit Sub
        pAlmanacType = value

    End Sub

    Friend Sub SetWaypointType(ByVal value As WaypointType)
        If pWaypointType = value Then Exit Sub
        pWaypointType = value
        ' Derives the feature set from the waypoint format. A format not named in any Case, such
        ' as Unidentified, leaves pWaypointFeatures at its previous value. Example: Garmin107
        ' yields Symbol, Color, DisplayMode and Comment, so SupportsWaypointColor becomes True
        ' while SupportsWaypointAltitude stays False.
        Select Case pWaypointType
            Case WaypointType.Garmin100
                ' Garmin100 has no optional fields at all, so every SupportsWaypoint* property
                ' reports False for it.
                pWaypointFeatures = Nothing
            Case WaypointType.Garmin101
                pWaypointFeatures = WaypointFeatures.Symbol Or WaypointFeatures.Comment
            Case WaypointType.Garmin102
                pWaypointFeatures = WaypointFeatures.Symbol Or WaypointFeatures.Comment
            Case WaypointType.Garmin103
                pWaypointFeatures = WaypointFeatures.Symbol Or WaypointFeatures.DisplayMode Or WaypointFeatures.Comment
            Case WaypointType.Garmin104
                pWaypointFeatures = WaypointFeatures.Symbol Or WaypointFeatures.DisplayMode Or WaypointFeatures.Comment
            Case WaypointType.Garmin105
                pWaypointFeatures = WaypointFeatures.Symbol
            Case WaypointType.Garmin106
                pWaypointFeatures = WaypointFeatures.Symbol Or WaypointFeatures.Class Or WaypointFeatures.SubClass
            Case WaypointType.Garmin107
                pWaypointFeatures = WaypointFeatures.Symbol Or WaypointFeatures.Color Or WaypointFeatures.DisplayMode Or WaypointFeatures.Comment
            Case WaypointType.Garmin108
                ' Formats 108 and 109 share the widest feature set here and are the only ones
                ' given Depth, Address and IntersectingRoad.
                pWaypointFeatures = WaypointFeatures.Symbol Or WaypointFeatures.Color Or WaypointFeatures.Class Or WaypointFeatures.SubClass Or _
                     WaypointFeatures.Altitude Or WaypointFeatures.Depth Or WaypointFeatures.Address Or WaypointFeatures.City Or WaypointFeatures.State Or _
                     WaypointFeatures.Country Or WaypointFeatures.Facility Or WaypointFeatures.IntersectingRoad Or WaypointFeatures.DisplayMode Or WaypointFeatures.Comment
            Case WaypointType.Garmin109
                pWaypointFeatures = WaypointFeatures.Symbol Or WaypointFeatures.Color Or WaypointFeatures.Class Or WaypointFeatures.SubClass Or _
                     WaypointFeatures.Altitude Or WaypointFeatures.Depth Or WaypointFeatures.Address Or WaypointFeatures.City Or WaypointFeatures.State Or _
                     WaypointFeatures.Country Or WaypointFeatures.Facility Or WaypointFeatures.IntersectingRoad Or WaypointFeatures.DisplayMode Or WaypointFeatures.Comment
            Case WaypointType.Garmin150
                ' Formats 150, 151 and 152 carry location fields but no Symbol bit, matching their
                ' "(Not supported)" entry in GetSymbols.
                pWaypointFeatures = WaypointFeatures.Class Or WaypointFeatures.Altitude Or WaypointFeatures.City Or WaypointFeatures.State Or _
                     WaypointFeatures.Country Or WaypointFeatures.Facility Or WaypointFeatures.Comment
            Case WaypointType.Garmin151
                pWaypointFeatures = WaypointFeatures.Class Or WaypointFeatures.Altitude Or WaypointFeatures.City Or WaypointFeatures.State Or _
                     WaypointFeatures.Country Or WaypointFeatures.Facility Or WaypointFeatures.Comment
            Case WaypointType.Garmin152
                pWaypointFeatures = WaypointFeatures.Class Or WaypointFeatures.Altitude Or WaypointFeatures.City Or WaypointFeatures.State Or _
                    WaypointFeatures.Country Or WaypointFeatures.Facility Or WaypointFeatures.Comment
            Case WaypointType.Garmin154
                pWaypointFeatures = WaypointFeatures.Symbol Or WaypointFeatures.Class Or WaypointFeatures.Altitude Or WaypointFeatures.City Or WaypointFeatures.State Or _
                    WaypointFeatures.Country Or WaypointFeatures.Facility Or WaypointFeatures.Comment
            Case WaypointType.Garmin155
                pWaypointFeatures = WaypointFeatures.Symbol Or WaypointFeatures.Class Or WaypointFeatures.Altitude Or WaypointFeatures.City Or WaypointFeatures.State Or _
                    WaypointFeatures.Country Or WaypointFeatures.Facility Or WaypointFeatures.DisplayMode Or WaypointFeatures.Comment
        End Select
    End Sub
    ''' <summary>
    ''' Returns the constant names of an enum type through reflection. GetFields also returns
    ''' value__, the instance field holding an enum's underlying value, so the array starts with one
    ''' slot per field and drops its last slot when value__ is met. Example: an enum with three
    ''' constants gives four fields, a four-slot array, and after the shrink exactly the three
    ''' names.
    ''' </summary>
    Private Function GetNames(ByVal value As Type) As String()
        Dim count As Integer
        Dim members As System.Reflection.FieldInfo() = value.GetFields
        Dim names(members.Length - 1) As String
        For Each member As System.Reflection.FieldInfo In members
            If member.Name <> "value__" Then
                names(count) = member.Name
                count += 1
            Else
                ' Dropping the last slot is safe wherever value__ appears in the list. Only count
                ' entries are filled so far, and count is at most the new length, so no filled
                ' name is lost.
                ReDim Preserve names(names.Length - 2)
            End If
        Next
        Return names
    End Function

    '''<summary>
    ''' Returns an array of all valid colors for this device.
    '''</summary>
    '''<remarks>
    ''' Each device supports different colors.  This function will build an array of strings indicating all the acceptable color names supported by this
    ''' device.  Please see the <see cref="Waypoint.Color">Waypoint.Color</see> property for more information.
    '''</remarks>
    Public Function GetColors() As String()
        ' Color names exist only for formats 107, 108 and 109, the same formats that get the Color
        ' bit in SetWaypointType. Other known formats return a single "(Not supported)" entry, and
        ' an unidentified format returns "(Unknown)", so the result is never empty.
        Select Case Me.WaypointType
            Case FenbeRex.Gps.WaypointType.Garmin107
                Return GetNames(GetType(WaypointColor107))
            Case FenbeRex.Gps.WaypointType.Garmin108
                Return GetNames(GetType(WaypointColor108))
            Case FenbeRex.Gps.WaypointType.Garmin109
                Return GetNames(GetType(WaypointColor109))
            Case FenbeRex.Gps.WaypointType.Garmin100, FenbeRex.Gps.WaypointType.Garmin101, FenbeRex.Gps.WaypointType.Garmin102, FenbeRex.Gps.WaypointType.Garmin103, _
                 FenbeRex.Gps.WaypointType.Garmin104, FenbeRex.Gps.WaypointType.Garmin105, FenbeRex.Gps.WaypointType.Garmin106, FenbeRex.Gps.WaypointType.Garmin150, _
                 FenbeRex.Gps.WaypointType.Garmin151, FenbeRex.Gps.WaypointType.Garmin152, FenbeRex.Gps.WaypointType.Garmin154, FenbeRex.Gps.WaypointType.Garmin155
                Dim colorNames(0) As String
                colorNames(0) = "(Not supported)"
                Return colorNames
            Case Else
                Dim colorNames(0) As String
                colorNames(0) = "(Unknown)"
                Return colorNames
        End Select
    End Function
    '''<summary>
    ''' Returns an array of all valid color display modes for this device.
    '''</summary>
    '''<remarks>
    ''' Each device supports different display modes.  This function will build an array of strings indicating all the acceptable display mode names supported by this
    ''' device.  Please see the <see cref="Waypoint.DisplayMode">Waypoint.DisplayMode</see> property for more information.
    '''</remarks>
    Public Function GetDisplayModes() As String()
        ' The six formats in the first Case are exactly those that get the DisplayMode bit in
        ' SetWaypointType, and all of them share one list of display-mode names.
        Select Case Me.WaypointType
            Case FenbeRex.Gps.WaypointType.Garmin107, FenbeRex.Gps.WaypointType.Garmin108, FenbeRex.Gps.WaypointType.Garmin109, _
                 FenbeRex.Gps.WaypointType.Garmin155, FenbeRex.Gps.WaypointType.Garmin103, FenbeRex.Gps.WaypointType.Garmin104
                Return GetNames(GetType(WaypointSymbolDisplayMode103))
            Case FenbeRex.Gps.WaypointType.Garmin100, FenbeRex.Gps.WaypointType.Garmin101, FenbeRex.Gps.WaypointType.Garmin102, _
                  FenbeRex.Gps.WaypointType.Garmin105, FenbeRex.Gps.WaypointType.Garmin106, FenbeRex.Gps.WaypointType.Garmin150, FenbeRex.Gps.WaypointType.Garmin151, _
                  FenbeRex.Gps.WaypointType.Garmin152, FenbeRex.Gps.WaypointType.Garmin154
                Dim names(0) As String
                names(0) = "(Not supported)"
                Return names
            Case Else
                Dim names(0) As String
                names(0) = "(Unknown)"
                Return names
        End Select
    End Function
    '''<summary>
    ''' Returns an array of all valid waypoint symbols for this device.
    '''</summary>
    '''<remarks>
    ''' Each device supports different symbols.  This function will build an array of strings indicating all the acceptable symbol names supported by this
    ''' device.
    '''</remarks>
    Public Function GetSymbols() As String()
        ' A format not named in these cases, that is one not yet identified, falls through to
        ' "(Unknown)".
        Select Case Me.WaypointType
            ' These four formats are the ones without the Symbol bit in SetWaypointType.
            Case FenbeRex.Gps.WaypointType.Garmin151, FenbeRex.Gps.WaypointType.Garmin150, FenbeRex.Gps.WaypointType.Garmin100, FenbeRex.Gps.WaypointType.Garmin152
                Dim names(0) As String
                names(0) = "(Not supported)"
                Return names
            Case FenbeRex.Gps.WaypointType.Garmin101
                ' Garmin101 uses the 8-bit symbol set. Formats 103 and 107 share a separate set,
                ' and the remaining identified formats use the 16-bit set.
                Return GetNames(GetType(WaypointSymbolGarmin8Bit))
            Case FenbeRex.Gps.WaypointType.Garmin103, FenbeRex.Gps.WaypointType.Garmin107
                Return GetNames(GetType(WaypointSymbolGarmin103))
            Case FenbeRex.Gps.WaypointType.Garmin102, FenbeRex.Gps.WaypointType.Garmin104, FenbeRex.Gps.WaypointType.Garmin105, _
                 FenbeRex.Gps.WaypointType.Garmin106, FenbeRex.Gps.WaypointType.Garmin108, FenbeRex.Gps.WaypointType.Garmin109, _
                 FenbeRex.Gps.WaypointType.Garmin154, FenbeRex.Gps.WaypointType.Garmin155
                Return GetNames(GetType(WaypointSymbolGarmin16Bit))
            Case Else
                Dim names(0) As String
                names(0) = "(Unknown)"
                Return names
        End Select
    End Function

    Friend Sub SetManufacturer(ByVal value As Manufacturer)
        ' ManufacturerChanged is raised only when the value actually changes. SetProtocol also
        ' calls this method when it infers a manufacturer from the protocol.
        If pManufacturer = value Then Exit Sub
        pManufacturer = value
        Try
            RaiseEvent ManufacturerChanged(Me, New DeviceEventArgs(Me))
        Catch ex As Exception
            RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
        End Try

    End Sub

    Friend Sub SetProtocol(ByVal value As Protocol)
        ' Repeating the current protocol returns here, before ProtocolChanged is raised and before
        ' any of the inference below runs.
        If pProtocol = value Then Exit Sub
        pProtocol = value
        Try
            RaiseEvent ProtocolChanged(Me, New DeviceEventArgs(Me))
        Catch ex As Exception
            RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex)))
        End Try
        ' Inference runs only while the manufacturer is Unknown. Once a manufacturer is set, later
        ' protocol changes no longer alter it or the power-off and identification flags. Example:
        ' GarminBinary on a fresh device gives Garmin with both flags True, and a later switch to
        ' GarminText keeps both True.
        If Manufacturer = Manufacturer.Unknown Then
            'If the device is unknown and we know the manufacturer's protocol, set his manufacturer.
            Select Case pProtocol
                Case FenbeRex.Gps.Protocol.GarminBinary
                    SetManufacturer(Manufacturer.Garmin)
                    SetSupportsPoweroff(True)
                    SetSupportsIdentification(True)
                Case FenbeRex.Gps.Protocol.GarminText
                    SetManufacturer(Manufacturer.Garmin)
                    SetSupportsPoweroff(False)
                    SetSupportsIdentification(False)
                Case FenbeRex.Gps.Protocol.Lowrance
                    SetManufacturer(Manufacturer.Lowrance)
                    SetSupportsPoweroff(False)
                    SetSupportsIdentification(False)
                Case FenbeRex.Gps.Protocol.Magellan
                    SetManufacturer(Manufacturer.Magellan)
                    SetSupportsPoweroff(False)
                    SetSupportsIdentification(False)
                ' Nmea, Sirf and any other protocol leave the manufacturer Unknown and clear both
                ' flags, so inference can still happen on a later protocol change.
                Case Else
                    SetSupportsPoweroff(False)
                    SetSupportsIdentification(False)
            End Select
        End If

        ' A placeholder name is built only while no name is known, so a name already stored
        ' through SetName survives later protocol changes. Nmea and Sirf get a placeholder here
        ' even though they set no manufacturer above; Unknown gets none.
        If Name = "" Then
            'If the name is "" (setting to DeviceType.Unknown or Nothing would not set the name to "") and we know the protocol, start building the name with the protocol's information.
            Select Case pProtocol
                Case FenbeRex.Gps.Protocol.GarminBinary, FenbeRex.Gps.Protocol.GarminText
                    SetName("Unidentified Garmin® GPS Device")
                Case FenbeRex.Gps.Protocol.Nmea
                    SetName("Unidentified NMEA®-compliant GPS device")
                Case FenbeRex.Gps.Protocol.Lowrance
                    SetName("Unidentified Lowrance® GPS Device")
                Case FenbeRex.Gps.Protocol.Magellan
                    SetName("Unidentified Magellan® GPS Device")
                Case FenbeRex.Gps.Protocol.Sirf
                    SetName("Unidentified SiRF®-compliant GPS device")
            End Select
        End If
    End Sub

    Friend ReadOnly Property AlmanacType() As AlmanacType
        Get
            Return pAlmanacType
        End Get
    End Property

    ''' <summary>
    ''' GetColors, GetDisplayModes and GetSymbols read this to choose which name list to return.
    ''' </summary>
    Friend ReadOnly Property WaypointType() As WaypointType
        Get
            Return pWaypointType
        End Get
    End Property
    Friend ReadOnly Property PositionVelocityTimeType() As PositionVelocityTimeType
        Get
            Return pPositionVelocityTimeType
        End Get
    End Property


#End Region

#Region "Public Properties"
    '''<summary>
    ''' Returns the type of this GPS device.
    '''</summary>
   Public ReadOnly Property Type() As DeviceType
        Get
            Return pDeviceType
        End Get
    End Property
    Public ReadOnly Property Name() As String
        Get
            Return pName
        End Get
    End Property

    Public ReadOnly Property SupportsWaypoints() As Boolean
        Get
            Return pSupportsWaypoints
        End Get
    End Property

    Public ReadOnly Property SupportsTracks() As Boolean
        Get
            Return pSupportsTracks
        End Get
    End Property

    Public ReadOnly Property SupportsPowerOff() As Boolean
        Get
            Return pSupportsPowerOff
        End Get
    End Property

    Public ReadOnly Property SupportsIdentification() As Boolean
        Get
            Return pSupportsIdentification
        End Get
    End Property

    Public ReadOnly Property SupportsPositionVelocityTime() As Boolean
        Get
            Return pSupportsPositionVelocityTime
        End Get
    End Property

    Public ReadOnly Property SupportsRoutes() As Boolean
        Get
            Return pSupportsRoutes
        End Get
    End Property

    Public ReadOnly Property SupportsAlmanac() As Boolean
        Get
            Return pSupportsAlmanac
        End Get
    End Property

    Public ReadOnly Property SoftwareVersion() As String
        Get
            Return pSoftwareVersion
        End Get
    End Property

    ''' <summary>
    ''' The obsolete StopBits, BaudRate, ComPort, DataBits and Parity properties all read and write
    ''' members of the object returned by Settings.
    ''' </summary>
    <Obsolete("Use Device.Settings.StopBits instead of Device.StopBits.", False)> _
    Public Property StopBits() As StopBit
        Get
            Return Settings.StopBits
        End Get
        Set(ByVal Value As StopBit)
            Settings.StopBits = Value
        End Set
    End Property
    Public ReadOnly Property Manufacturer() As Manufacturer
        Get
            Return pManufacturer
        End Get
    End Property

    Public ReadOnly Property BatteryLife() As TimeSpan
        Get
            Return pBatteryLife
        End Get
    End Property

    Public Property Settings() As DeviceSettings
        Get
            Return SerialPort.Settings
        End Get
        Set(ByVal Value As DeviceSettings)
            ' Nothing is rejected because the obsolete forwarders dereference this object
            ' directly.
            If Value Is Nothing Then Throw New ArgumentNullException("Settings cannot be set to null.  Set to DeviceSettings.Automatic or another shared field.")
            SerialPort.Settings = Value
        End Set
    End Property

    <Obsolete("Use Device.Settings.BaudRate instead of Device.BaudRate.", False)> _
    Public Property BaudRate() As BaudRate
        Get
            Return Settings.BaudRate
        End Get
        Set(ByVal Value As BaudRate)
            ' Of the obsolete forwarders, only BaudRate raises an event, and only when the rate
            ' actually changes.
            If Settings.BaudRate = Value Then Exit Property
            Settings.BaudRate = Value
            RaiseEvent BaudRateChanged(Me, EventArgs.Empty)
        End Set
    End Property
    <Obsolete("Use Device.Settings.ComPort instead of Device.ComPort.", False)> _
    Public Property ComPort() As ComPort
        Get
            Return Settings.ComPort
        End Get
        Set(ByVal Value As ComPort)
            Settings.ComPort = Value
        End Set
    End Property
    <Obsolete("Use Device.Settings.DataBits instead of Device.DataBits.", False)> _
    Public Property DataBits() As DataBit
        Get
            Return Settings.DataBits
        End Get
        Set(ByVal Value As DataBit)
            Settings.DataBits = Value
        End Set
    End Property
    <Obsolete("Use Device.Settings.Parity instead of Device.Parity.", False)> _
    Public Property Parity() As Parity
        Get
            Return Settings.Parity
        End Get
        Set(ByVal Value As Parity)
            Settings.Parity = Value
        End Set
    End Property
    Public ReadOnly Property Protocol() As Protocol
        Get
            Return pProtocol
        End Get
    End Property

    Public ReadOnly Property Receiver() As Receiver
        Get
            Return pReceiver
        End Get
    End Property

    Public Sub Send(ByVal buffer As String)
        Try
            Dim Encoding As New Text.ASCIIEncoding
            ' ASCIIEncoding replaces any character outside 0–127 with "?", so non-ASCII text does
            ' not reach the device unchanged. The bytes then pass through the byte overload and
            ' its connection check.
            Send(Encoding.GetBytes(buffer))
            Encoding = Nothing

        Catch ex As Exception
            Throw ex
        End Try

    End Sub

    Public Sub Send(ByVal buffer As Byte())
        ' The check is on the receiver, not on this device's own Enabled flag. A device created
        ' without a receiver fails here with a NullReferenceException.
        If Receiver.Enabled = False Then Throw New GpsException("You must be connected to the GPS device before attempting to send commands.")
        Try
            ' The timeout is armed before writing, so OnTimeout fires 5 seconds later unless
            ' something sets IsTimeoutEnabled back to False. If Write throws, the countdown stays
            ' armed.
            IsTimeoutEnabled = True
            SerialPort.Write(buffer)

        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    Public ReadOnly Property SupportsWaypointSymbol() As Boolean
        Get
            ' Each SupportsWaypoint* property masks pWaypointFeatures with one flag, and CBool
            ' turns any nonzero result into True. For example, with Garmin105 only Symbol is set,
            ' so this returns True while SupportsWaypointComment returns False.
            Return CBool(pWaypointFeatures And WaypointFeatures.Symbol)
        End Get
    End Property

    Public ReadOnly Property SupportsWaypointColor() As Boolean
        Get
            Return CBool(pWaypointFeatures And WaypointFeatures.Color)
        End Get
    End Property

    Public ReadOnly Property SupportsWaypointComment() As Boolean
        Get
            Return CBool(pWaypointFeatures And WaypointFeatures.Comment)
        End Get
    End Property

    Public ReadOnly Property SupportsWaypointClass() As Boolean
        Get
            Return CBool(pWaypointFeatures And WaypointFeatures.Class)
        End Get
    End Property

    Public ReadOnly Property SupportsWaypointSubClass() As Boolean
        Get
            Return CBool(pWaypointFeatures And WaypointFeatures.SubClass)
        End Get
    End Property

    Public ReadOnly Property SupportsWaypointAltitude() As Boolean
        Get
            Return CBool(pWaypointFeatures And WaypointFeatures.Altitude)
        End Get
    End Property

    Public ReadOnly Property SupportsWaypointDepth() As Boolean
        Get
            Return CBool(pWaypointFeatures And WaypointFeatures.Depth)
        End Get
    End Property

    Public ReadOnly Property SupportsWaypointAddress() As Boolean
        Get
            Return CBool(pWaypointFeatures And WaypointFeatures.Address)
        End Get
    End Property

    Public ReadOnly Property SupportsWaypointCity() As Boolean
        Get
            Return CBool(pWaypointFeatures And WaypointFeatures.City)
        End Get
    End Property

    Public ReadOnly Property SupportsWaypointState() As Boolean
        Get
            Return CBool(pWaypointFeatures And WaypointFeatures.State)
        End Get
    End Property

    Public ReadOnly Property SupportsWaypointCountry() As Boolean
        Get
            Return CBool(pWaypointFeatures And WaypointFeatures.Country)
        End Get
    End Property

    Public ReadOnly Property SupportsWaypointFacility() As Boolean
        Get
            Return CBool(pWaypointFeatures And WaypointFeatures.Facility)
        End Get
    End Property

    Public ReadOnly Property SupportsWaypointIntersectingRoad() As Boolean
        Get
            Return CBool(pWaypointFeatures And WaypointFeatures.IntersectingRoad)
        End Get
    End Property

    Public ReadOnly Property SupportsWaypointDisplayMode() As Boolean
        Get
            Return CBool(pWaypointFeatures And WaypointFeatures.DisplayMode)
        End Get
    End Property
    ''' <summary>
    ''' Translates a Garmin product ID into a DeviceType through a fixed table. Several IDs share
    ''' one type: 13, 23 and 42 all give GarminGps75, and 77, 87 and 96 give GarminGps12Or12XL. Each
    ''' branch goes through SetDeviceType, so DeviceIdentified fires only when the resulting type
    ''' differs from the current one.
    ''' </summary>
    Friend Sub SetGarminProductID(ByVal productID As Integer)

        Select Case productID
            Case 7 : SetDeviceType(DeviceType.GarminGps50)
            Case 13 : SetDeviceType(DeviceType.GarminGps75)
            Case 14 : SetDeviceType(DeviceType.GarminGps55)
            Case 15 : SetDeviceType(DeviceType.GarminGps55Avd)
            Case 18 : SetDeviceType(DeviceType.GarminGps65)
            Case 20 : SetDeviceType(DeviceType.GarminGps150)
            Case 22 : SetDeviceType(DeviceType.GarminGps95Avd)
            Case 23 : SetDeviceType(DeviceType.GarminGps75)
            Case 24 : SetDeviceType(DeviceType.GarminGps95)
            Case 25 : SetDeviceType(DeviceType.GarminGps85)
            Case 29 : SetDeviceType(DeviceType.GarminGpsMap205Or210Or220)
            Case 31 : SetDeviceType(DeviceType.GarminGps40Or45)
            Case 33 : SetDeviceType(DeviceType.GarminGnc300)
            Case 34 : SetDeviceType(DeviceType.GarminGps155Or165)
            Case 35 : SetDeviceType(DeviceType.GarminGps95)
            Case 36 : SetDeviceType(DeviceType.GarminGps95AvdOr95XL)
            Case 39 : SetDeviceType(DeviceType.GarminGps89)
            Case 41 : SetDeviceType(DeviceType.GarminGps38Or40Or45Or45XL)
            Case 42 : SetDeviceType(DeviceType.GarminGps75)
            Case 44 : SetDeviceType(DeviceType.GarminGpsMap205)
            Case 45 : SetDeviceType(DeviceType.GarminGps90)
            Case 47 : SetDeviceType(DeviceType.GarminGps120)
            Case 48 : SetDeviceType(DeviceType.GarminGpsMap195)
            Case 49 : SetDeviceType(DeviceType.GarminGpsMap130Or135SounderOr175Or230Or235Sounder)
            Case 50 : SetDeviceType(DeviceType.GarminGpsCom170)
            Case 52 : SetDeviceType(DeviceType.GarminGnc250)
            Case 53 : SetDeviceType(DeviceType.GarminGpsCom190)
            Case 55 : SetDeviceType(DeviceType.GarminGps120Chinese)
            Case 56 : SetDeviceType(DeviceType.GarminGps38ChineseOr40ChineseOr45Chinese)
            Case 59 : SetDeviceType(DeviceType.GarminGpsII)
            Case 61 : SetDeviceType(DeviceType.GarminGps125Sounder)
            Case 62 : SetDeviceType(DeviceType.GarminGps38JapaneseOr40Japanese)
            Case 64 : SetDeviceType(DeviceType.GarminGnc150XLOr250XL)
            Case 71 : SetDeviceType(DeviceType.GarminGpsIiiPilot)
            Case 72 : SetDeviceType(DeviceType.GarminGpsIii)
            Case 73 : SetDeviceType(DeviceType.GarminGpsIIPlus)
            Case 74 : SetDeviceType(DeviceType.GarminGps120XL)
            Case 76 : SetDeviceType(DeviceType.GarminGpsMap130ChineseOr230Chinese)
            Case 77, 87, 96 : SetDeviceType(DeviceType.GarminGps12Or12XL)
            Case 88 : SetDeviceType(DeviceType.GarminGpsMap215Or225)
            Case 95 : SetDeviceType(DeviceType.GarminGps126Or128)
            Case 97 : SetDeviceType(DeviceType.GarminGpsIIPlus)
            Case 98 : SetDeviceType(DeviceType.GarminGps155XLOr300XL)
            Case 105 : SetDeviceType(DeviceType.GarminGps12XLJapanese)
            Case 106 : SetDeviceType(DeviceType.GarminGps12XLChinese)
            Case 100 : SetDeviceType(DeviceType.GarminGps126ChineseOr128Chinese)
            Case 112 : SetDeviceType(DeviceType.GarminGps92)
            Case 118 : SetDeviceType(DeviceType.GarminStreetPilotColorMap)
            Case 169 : SetDeviceType(DeviceType.GarmineTrexVista)
            Case 154 : SetDeviceType(DeviceType.GarmineTrexVenture)
            ' An unlisted ID arriving after a known one changes the type back to Unknown and
            ' therefore also raises DeviceIdentified.
            Case Else
                SetDeviceType(DeviceType.Unknown)

        End Select


    End Sub
#End Region

#Region "Private Methods"

    Private Sub SerialPort_DataReceived(ByVal source As Object, ByVal data As Byte()) Handles SerialPort.DataReceived
        ' Wraps the raw bytes and re-raises them with this Device as sender. The other forwarded
        ' SerialPort events keep the serial port as their sender.
        RaiseEvent DataReceived(Me, New ArrayEventArgs(data))
    End Sub

    Private Sub SerialPort_DeviceDetected(ByVal sender As Object, ByVal e As DeviceSettingsEventArgs) Handles SerialPort.DeviceDetected
        ' Passed on with its original sender and arguments, as are the detection and connection
        ' events forwarded in the Events region.
        RaiseEvent DeviceDetected(sender, e)
    End Sub

    Friend Sub SwitchBaudRate()

        Try

        Catch ex As Exception
            Try

                RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("Unable to automatically change the baud rate in order to detect device protocol.", ex)))
            Catch ex2 As Exception
                RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("User application raised an error during a GPS event handler.", ex2)))
            End Try
        End Try

    End Sub

    Friend Sub [Stop]()
        Try
            ' bEnabled is cleared only after Close returns without error. A failing Close leaves
            ' the device marked enabled and rethrows.
            SerialPort.Close()
            bEnabled = False
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Friend Sub Start()
        Try
            ' Only GpsException is named in the Catch, but any other exception from Open also
            ' propagates. In both cases bEnabled stays False.
            SerialPort.Open()

            bEnabled = True
        Catch ex As GpsException
            Throw ex
        End Try

    End Sub
    '''<summary>
    '''Configures whether or not the <see cref="Device">Device</see> class will automatically detect the GPS unit, including baud rate, port and protocol.
    '''</summary>
    Public Property DetectionMode() As DeviceDetectionMode
        Get
            ' The detection mode lives on the serial port object; this property only forwards to
            ' it.
            Return SerialPort.DetectionMode
        End Get
        Set(ByVal Value As DeviceDetectionMode)
            SerialPort.DetectionMode = Value
        End Set
    End Property


    ''' <summary>
    ''' Runs as a System.Threading.Timer callback on a thread-pool thread. Handlers for Timeout and
    ''' ErrorOccurred raised from here are therefore not on a UI thread and must marshal before
    ''' touching controls.
    ''' </summary>
    Private Sub OnTimeout(ByVal state As Object)
        Try
            RaiseEvent Timeout(Me, EventArgs.Empty)
            ' If a Timeout handler throws, SwitchBaudRate is skipped and the failure is reported
            ' through ErrorOccurred with the not-responding message.
            SwitchBaudRate()

        Catch ex As Exception
            RaiseEvent ErrorOccurred(Me, New ErrorEventArgs(New GpsException("The device did not respond in a timely manner, even after attempts to re-connect.  Please verify the serial port and baud rate settings.", ex)))
        End Try
    End Sub


#End Region

#Region "IDisposable Support"

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The timer is disposed before the port. After this, IsTimeoutEnabled swallows the
        ' ObjectDisposedException that Timer.Change throws on a disposed timer.
        TimeoutTimer.Dispose()
        SerialPort.Dispose()
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "Events"

    ''' <summary>
    ''' Friend, so only code in this assembly can subscribe to the raw byte stream.
    ''' </summary>
    Friend Event DataReceived As ArrayEventHandler

    Public Event DeviceDetectionCompleted As EventHandler
    Public Event DeviceDetected As DeviceSettingsEventHandler
    Public Event DeviceDetectionStarted As EventHandler
    Public Event Disconnecting As DeviceSettingsEventHandler
    Public Event Timeout As EventHandler
    Public Event Disconnected As EventHandler
    Public Event Connected As EventHandler
    Friend Event DataReset As EventHandler
    Public Event Connecting As DeviceSettingsEventHandler
    ''' <summary>
    ''' The detection and connection events of the serial port are re-raised here unchanged, with
    ''' the serial port as sender.
    ''' </summary>
    Private Sub SerialPort_DetectionStarted(ByVal sender As Object, ByVal e As System.EventArgs) Handles SerialPort.DeviceDetectionStarted
        RaiseEvent DeviceDetectionStarted(sender, e)
    End Sub
    Private Sub SerialPort_DetectionCompleted(ByVal sender As Object, ByVal e As System.EventArgs) Handles SerialPort.DeviceDetectionCompleted
        RaiseEvent DeviceDetectionCompleted(sender, e)
    End Sub
    Private Sub SerialPort_Connected(ByVal sender As Object, ByVal e As System.EventArgs) Handles SerialPort.Connected
        RaiseEvent Connected(sender, e)
    End Sub
    Private Sub SerialPort_Connecting(ByVal sender As Object, ByVal e As DeviceSettingsEventArgs) Handles SerialPort.Connecting
        RaiseEvent Connecting(sender, e)
    End Sub
    Private Sub SerialPort_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles SerialPort.Disconnected
        RaiseEvent Disconnected(sender, e)
    End Sub
    Private Sub SerialPort_Disconnecting(ByVal sender As Object, ByVal e As DeviceSettingsEventArgs) Handles SerialPort.Disconnecting
        RaiseEvent Disconnecting(sender, e)
    End Sub
    ''' <summary>
    ''' Raised only by the obsolete BaudRate setter, not by changes made through Settings.BaudRate.
    ''' </summary>
    Public Event BaudRateChanged As EventHandler
    ''' <summary>
    ''' Raised only from SetName, including when SetProtocol assigns a placeholder name.
    ''' </summary>
    Public Event ProductNameChanged As EventHandler
    Public Event BatteryLifeChanged As TimeSpanEventHandler

    Public Event ProtocolChanged As DeviceEventHandler
    ''' <summary>
    ''' Raised from two places: SetIsIdentified on its False-to-True change, and SetDeviceType on
    ''' any type change.
    ''' </summary>
    Public Event DeviceIdentified As DeviceEventHandler
    ''' <summary>
    ''' Also carries exceptions thrown by subscribers of other events, wrapped in a GpsException
    ''' with the handler's exception as the inner exception.
    ''' </summary>
    Public Event ErrorOccurred As ErrorEventHandler
    Public Event ManufacturerChanged As DeviceEventHandler
#End Region


End Class
