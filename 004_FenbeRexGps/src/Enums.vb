''' <summary>
''' Serial port speeds. Each value is the number of bits per second, which SerialPort passes to the port as is; Automatic (0) asks for detection.
''' </summary>
Public Enum BaudRate
    Automatic = 0
    Baud110 = 110
    Baud300 = 300
    Baud600 = 600
    Baud1200 = 1200
    Baud2400 = 2400
    Baud4800 = 4800
    Baud9600 = 9600
    Baud14400 = 14400
    Baud19200 = 19200
    Baud38400 = 38400
    Baud56000 = 56000
    Baud57600 = 57600
    Baud115200 = 115200
    Baud128000 = 128000
    Baud256000 = 256000
End Enum

''' <summary>
''' Serial ports. Each value is the port number, used to build the port name; Automatic (0) asks for detection.
''' </summary>
Public Enum ComPort
    Automatic = 0
    COM1 = 1
    COM2 = 2
    COM3 = 3
    COM4 = 4
    COM5 = 5
    COM6 = 6
    COM7 = 7
    COM8 = 8
    COM9 = 9
    COM10 = 10
    COM11 = 11
    COM12 = 12
    COM13 = 13
    COM14 = 14
    COM15 = 15
    COM16 = 16
    COM17 = 17
    COM18 = 18
    COM19 = 19
    COM20 = 20
End Enum

''' <summary>
''' Serial data bits per byte. Each value is the number of bits, copied into the port's byte size.
''' </summary>
Public Enum DataBit
    Size4 = 4
    Size5 = 5
    Size6 = 6
    Size7 = 7
    Size8 = 8
End Enum

''' <summary>
''' Serial port parity.
''' </summary>
Public Enum Parity
    None = 0
    Odd = 1
    Even = 2
    Mark = 3
    Space = 4
End Enum

''' <summary>
''' Serial port stop bits. Enum values are integers, so one and a half stop bits is 3.
''' </summary>
Public Enum StopBit
    Bit1 = 1
    Bit2 = 2
    Bit1Point5 = 3
End Enum

''' <summary>
''' Serial port flow control.
''' </summary>
Public Enum HandshakeMode
    None = 0
End Enum

''' <summary>
''' How the serial port hands over received data.
''' </summary>
Friend Enum InputModes
    Text
End Enum

''' <summary>
''' The protocol a device speaks.
''' </summary>
Public Enum Protocol
    Unknown
    Nmea
    GarminBinary
    GarminText
    Lowrance
    Magellan
    Sirf
End Enum

''' <summary>
''' Device makers.
''' </summary>
Public Enum Manufacturer
    Unknown
    Garmin
    Lowrance
    Magellan
End Enum

''' <summary>
''' When the serial settings of a device are detected.
''' </summary>
Public Enum DeviceDetectionMode
    DetectOncePerSession
    UsePreviouslyDetectedDevices
    DetectEachTime
End Enum

''' <summary>
''' Device models that the identification records name. Unknown (0) is the value before identification.
''' </summary>
Public Enum DeviceType
    Unknown
    NotDetected
    SerialDevice
    GpsDevice
    GarminGnc150XLOr250XL
    GarminGnc250
    GarminGnc300
    GarminGps120
    GarminGps120Chinese
    GarminGps120XL
    GarminGps125Sounder
    GarminGps126ChineseOr128Chinese
    GarminGps126Or128
    GarminGps12Or12XL
    GarminGps12XLChinese
    GarminGps12XLJapanese
    GarminGps150
    GarminGps155Or165
    GarminGps155XLOr300XL
    GarminGps38ChineseOr40ChineseOr45Chinese
    GarminGps38JapaneseOr40Japanese
    GarminGps38Or40Or45Or45XL
    GarminGps40Or45
    GarminGps50
    GarminGps55
    GarminGps55Avd
    GarminGps65
    GarminGps75
    GarminGps85
    GarminGps89
    GarminGps90
    GarminGps92
    GarminGps95
    GarminGps95Avd
    GarminGps95AvdOr95XL
    GarminGpsCom170
    GarminGpsCom190
    GarminGpsII
    GarminGpsIIPlus
    GarminGpsIii
    GarminGpsIiiPilot
    GarminGpsMap130ChineseOr230Chinese
    GarminGpsMap130Or135SounderOr175Or230Or235Sounder
    GarminGpsMap195
    GarminGpsMap205
    GarminGpsMap205Or210Or220
    GarminGpsMap215Or225
    GarminStreetPilotColorMap
    GarmineTrexVenture
    GarmineTrexVista
End Enum

''' <summary>
''' Garmin binary record kinds. Unknown (0) is what an unrecognized record id maps to.
''' </summary>
Public Enum GarminRecordType
    Unknown = 0
    Almanac
    Command
    DateTime
    [Event]
    Position
    PositionVelocityTime
    ProductData
    ProximityWaypoint
    Records
    RouteHeader
    RouteLink
    RouteWaypoint
    Track
    TrackHeader
    TransferComplete
    TransferDeviceProtocols
    Waypoint
End Enum

''' <summary>
''' Garmin binary commands. None (0) is no command.
''' </summary>
Public Enum GarminCommandType
    None = 0
    AbortTransfer
    StartPositionVelocityTimeData
    StopPositionVelocityTimeData
    TransferAlmanac
    TransferDateTime
    TransferDeviceInformation
    TransferDeviceProtocols
    TransferPosition
    TransferProximityWaypoints
    TransferRoutes
    TransferTracks
    TransferWaypoints
    TurnOffPower
End Enum

''' <summary>
''' Garmin waypoint record formats (D1xx).
''' </summary>
Public Enum WaypointType
    Unidentified
    Garmin100
    Garmin101
    Garmin102
    Garmin103
    Garmin104
    Garmin105
    Garmin106
    Garmin107
    Garmin108
    Garmin109
    Garmin150
    Garmin151
    Garmin152
    Garmin154
    Garmin155
End Enum

''' <summary>
''' Garmin almanac record formats (D5xx).
''' </summary>
Public Enum AlmanacType
    Unidentified
    Garmin500
    Garmin501
    Garmin550
    Garmin551
End Enum

''' <summary>
''' Garmin route header formats (D2xx).
''' </summary>
Public Enum RouteHeaderType
    Unidentified
    Garmin200
    Garmin201
    Garmin202
End Enum

''' <summary>
''' Garmin track point formats.
''' </summary>
Public Enum TrackpointType
    Unidentified
End Enum

''' <summary>
''' Garmin link protocols.
''' </summary>
Public Enum LinkProtocolType
    Unidentified
    GarminL001
    GarminL002
End Enum

''' <summary>
''' Garmin device command protocols.
''' </summary>
Public Enum DeviceCommandProtocol
    Unidentified
    GarminA010
    GarminA011
End Enum

''' <summary>
''' Garmin position, velocity and time record formats (D8xx).
''' </summary>
Public Enum PositionVelocityTimeType
    Unidentified
    Garmin800
    Garmin802
End Enum

''' <summary>
''' The waypoint fields a device's waypoint format carries.
''' </summary>
<Flags()> _
Public Enum WaypointFeatures
    Symbol = 1
    Comment = 2
    DisplayMode = 4
    [Class] = 8
    SubClass = 16
    Color = 32
    Altitude = 64
    Depth = 128
    Address = 256
    City = 512
    State = 1024
    Country = 2048
    Facility = 4096
    IntersectingRoad = 8192
End Enum

''' <summary>
''' The route header fields a device's route format carries. No route format is read, so Device only ever holds None.
''' </summary>
<Flags()> _
Public Enum RouteHeaderFeatures
    None = 0
End Enum

''' <summary>
''' Reference ellipsoids; Geodesy.GetEllipsoid holds their dimensions.
''' </summary>
Public Enum EllipsoidType
    Wgs1984
    Clarke1866
End Enum

''' <summary>
''' Geodetic datums; Geodesy.GetDatum holds their ellipsoids and codes. UserDefined is a datum made
''' with Datum's public constructor.
''' </summary>
Public Enum DatumType
    Wgs1984
    NorthAmerican1927
    UserDefined
End Enum

''' <summary>
''' Datum shifts to WGS 1984; Geodesy.GetMolodenskyTransform holds their parameters. UserDefined has no table entry.
''' </summary>
Public Enum MolodenskyTransformType
    UserDefined
    Wgs1984
    NorthAmerican1927ContinentalUS
End Enum

''' <summary>
''' UTM latitude bands, 8 degrees each from C (80 S) to X (84 N); I and O are not used.
''' </summary>
Public Enum UtmZone
    C
    D
    E
    F
    G
    H
    J
    K
    L
    M
    N
    P
    Q
    R
    S
    T
    U
    V
    W
    X
End Enum

''' <summary>
''' Latitude hemispheres.
''' </summary>
Public Enum LatitudeHemisphere
    North = 1
    South = 2
End Enum

''' <summary>
''' Longitude hemispheres.
''' </summary>
Public Enum LongitudeHemisphere
    East = 1
    West = 2
End Enum

''' <summary>
''' Which way to steer to get back on course.
''' </summary>
Public Enum RecommendedSteeringDirection
    None
    Left
    Right
End Enum

''' <summary>
''' The kind of position error an estimate describes.
''' </summary>
Public Enum PositionErrorType
    Mean
    Horizontal
    Vertical
End Enum

''' <summary>
''' The kind of dilution of precision a value describes.
''' </summary>
Public Enum DilutionOfPrecisionType
    Mean
    Horizontal
    Vertical
End Enum

''' <summary>
''' Dilution of precision bands; each value is the band's upper limit.
''' </summary>
Public Enum DilutionOfPrecisionRating
    Ideal = 1
    Excellent = 3
    Good = 6
    Moderate = 8
    Fair = 20
    Poor = 50
End Enum

''' <summary>
''' Signal strength bands, from weakest to strongest.
''' </summary>
Public Enum SignalToNoiseRatioRating
    None
    Poor
    Moderate
    Good
    Excellent
End Enum

''' <summary>
''' Whether a fix has altitude.
''' </summary>
Public Enum FixMethod
    NoFix
    Fix2D
    Fix3D
End Enum

''' <summary>
''' Whether the device chooses 2D or 3D fixes itself.
''' </summary>
Public Enum FixMode
    Automatic
    Manual
End Enum

''' <summary>
''' The kind of fix.
''' </summary>
Public Enum FixQuality
    NoFix = 0
    GpsFix = 1
    DifferentialGpsFix = 2
    Estimated = 3
End Enum

''' <summary>
''' How likely a fix is, judged from the satellite signals.
''' </summary>
Public Enum FixLikelihood
    Unlikely
    Possible
    Likely
    Certain
End Enum

''' <summary>
''' Which satellite count changed.
''' </summary>
Public Enum SatelliteCountType
    FixedCount = 0
    ActiveCount = 1
    TrackedCount = 2
End Enum

''' <summary>
''' Whether an interpreter understood a sentence.
''' </summary>
Public Enum SentenceType
    Recognized
    Unrecognized
End Enum

''' <summary>
''' Units of distance.
''' </summary>
Public Enum DistanceUnit
    Kilometers
    StatuteMiles
    Meters
    Feet
    Inches
    NauticalMiles
End Enum

''' <summary>
''' Units of speed.
''' </summary>
Public Enum SpeedUnit
    Knots
    KilometersPerHour
    MetersPerSecond
End Enum

''' <summary>
''' Sixteen compass points, clockwise from North.
''' </summary>
Public Enum CardinalDirection
    North
    NorthNorthEast
    NorthEast
    EastNorthEast
    East
    EastSouthEast
    SouthEast
    SouthSouthEast
    South
    SouthSouthWest
    SouthWest
    WestSouthWest
    West
    WestNorthWest
    NorthWest
    NorthNorthWest
End Enum

''' <summary>
''' Axis conventions for orientation data.
''' </summary>
Public Enum AxisOrientationStandards
    VehicleSAE
    PortableAutomotiveSAE
End Enum
