Namespace FenbeRex.GPS

    ''' <summary>
    ''' Represents the method that handles the <see cref="Azimuth.ValueChanged"/> event of the <see cref="Azimuth"/> class.
    ''' </summary>
    ''' <param name="sender">The event source.</param>
    ''' <param name="e">The data for the event.</param>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Delegate Sub AzimuthEventHandler(ByVal sender As Object, ByVal e As AzimuthEventArgs)

    ''' <summary>
    ''' The event consumer method signature for the <see cref="Degree"/> class.</summary>
    ''' <param name="sender">Reference to the <see cref="Degree"/> instance raising the event.</param>
    ''' <param name="e">A <see cref="DegreeEventArgs"/> that contains the event data.</param>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Delegate Sub DegreeEventHandler(ByVal sender As Object, ByVal e As DegreeEventArgs)
    ''' <summary>
    ''' Each delegate below follows the same sender and event-data signature and, like the two
    ''' above, is kept out of the COM type library by ComVisible(False).
    ''' </summary>
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Delegate Sub DistanceEventHandler(ByVal sender As Object, ByVal e As DistanceEventArgs)
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Delegate Sub ErrorEventHandler(ByVal sender As Object, ByVal e As ErrorEventArgs)
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Delegate Sub FixMethodEventHandler(ByVal sender As Object, ByVal e As FixMethodEventArgs)
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Delegate Sub FixModeEventHandler(ByVal sender As Object, ByVal e As FixModeEventArgs)
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Delegate Sub FixQualityEventHandler(ByVal sender As Object, ByVal e As FixQualityEventArgs)
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Delegate Sub PositionEventHandler(ByVal sender As Object, ByVal e As PositionEventArgs)
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Delegate Sub SatelliteEventHandler(ByVal sender As Object, ByVal e As SatelliteEventArgs)
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Delegate Sub SatelliteCountEventHandler(ByVal sender As Object, ByVal e As SatelliteCountEventArgs)
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Delegate Sub SentenceEventHandler(ByVal sender As Object, ByVal e As SentenceEventArgs)
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Delegate Sub SpeedEventHandler(ByVal sender As Object, ByVal e As SpeedEventArgs)
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Delegate Sub SignalToNoiseRatioEventHandler(ByVal sender As Object, ByVal e As SignalToNoiseRatioEventArgs)
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Delegate Sub DateTimeEventHandler(ByVal sender As Object, ByVal e As DateTimeEventArgs)
    <System.Runtime.InteropServices.ComVisible(False)>
    Public Delegate Sub DilutionOfPrecisionEventHandler(ByVal sender As Object, ByVal e As DilutionOfPrecisionEventArgs)


    ''' <summary>
    ''' Enumerates possible serial port baud rates.
    ''' </summary>
    Public Enum BaudRates
        ''' <summary>
        ''' 110 bits per second
        ''' </summary>
        Baud110 = 110

        ''' <summary>
        ''' 300 bits per second.
        ''' </summary>
        Baud300 = 300

        ''' <summary>
        ''' 600 bits per second.
        ''' </summary>
        Baud600 = 600

        ''' <summary>
        ''' 1,200 bits per second.
        ''' </summary>
        Baud1200 = 1200

        ''' <summary>
        ''' 2,400 bits per second.
        ''' </summary>
        Baud2400 = 2400

        ''' <summary>
        ''' 4,800 bits per second.
        ''' </summary>
        Baud4800 = 4800

        ''' <summary>
        ''' 9,600 bits per second.
        ''' </summary>
        Baud9600 = 9600

        ''' <summary>
        ''' 14,400 bits per second.
        ''' </summary>
        Baud14400 = 14400

        ''' <summary>
        ''' 19,200 bits per second.
        ''' </summary>
        Baud19200 = 19200

        ''' <summary>
        ''' 38,400 bits per second.
        ''' </summary>
        Baud38400 = 38400

        ''' <summary>
        ''' 56,000 bits per second.
        ''' </summary>
        Baud56000 = 56000

        ''' <summary>
        ''' 57,600 bits per second.
        ''' </summary>
        Baud57600 = 57600

        ''' <summary>
        ''' 115,200 bits per second.
        ''' </summary>
        Baud115200 = 115200

        ''' <summary>
        ''' 128,000 bits per second.
        ''' </summary>
        Baud128000 = 128000

        ''' <summary>
        ''' 256,000 bits per second.
        ''' </summary>
        Baud256000 = 256000
    End Enum

    ''' <summary>
    ''' Each member's value is its port number, so COM3 is 3 and an integer port number casts
    ''' straight to a member.
    ''' </summary>
    Public Enum COMPort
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
    End Enum

    ''' <summary>
    ''' Enumerates GPS serial port data bits.
    ''' </summary>
    Public Enum DataBits
        ''' <summary>
        ''' 4-bit data.
        ''' </summary>
        Size4 = 4

        ''' <summary>
        ''' 5-bit data.
        ''' </summary>
        Size5 = 5

        ''' <summary>
        ''' 6-bit data.
        ''' </summary>
        Size6 = 6

        ''' <summary>
        ''' 7-bit data.
        ''' </summary>
        Size7 = 7

        ''' <summary>
        ''' 8-bit data.
        ''' </summary>
        Size8 = 8
    End Enum

    ''' <summary>
    ''' North and South mark latitude, East and West longitude. Assigning South or West to
    ''' Degree.Indicator makes its hours negative; North and East make them positive.
    ''' </summary>
    Public Enum DegreeIndicator
        ''' <summary>
        ''' Forces degree measurement as Northern latitude.
        ''' </summary>
        North

        ''' <summary>
        ''' Forces degree measurement as Southern latitude.
        ''' </summary>
        South

        ''' <summary>
        ''' Forces degree measurement as Eastern longitude.
        ''' </summary>
        East

        ''' <summary>
        ''' Forces degree measurement as Western longitude.
        ''' </summary>
        West
    End Enum

    Public Enum DegreeType
        ''' <summary>
        ''' Represents magnetic variation.
        ''' </summary>
        MagneticVariation

        ''' <summary>
        ''' Represents latitude.
        ''' </summary>
        Latitude

        ''' <summary>
        ''' Represents longitude.
        ''' </summary>
        Longitude
    End Enum

    ''' <summary>
    ''' Represents a specific level of dilution of precision.
    ''' </summary>
    Public Enum DilutionOfPrecisionRating
        ''' <summary>
        ''' Ideal measurements.
        ''' </summary>
        Ideal = 1

        ''' <summary>
        ''' Excellent measurements.
        ''' </summary>
        Excellent = 3

        ''' <summary>
        ''' Good measurements.
        ''' </summary>
        Good = 6

        ''' <summary>
        ''' Moderate measurements.
        ''' </summary>
        Moderate = 8

        ''' <summary>
        ''' Less than ideal measurements.
        ''' </summary>
        ''' <remarks>Measurements should be taken with caution.</remarks>
        Fair = 20

        ''' <summary>
        ''' Poor measurements.
        ''' </summary>
        ''' <remarks>Measurements have a high margin of error.</remarks>
        Poor = 50
    End Enum

    ''' <summary>
    ''' Represents a collection of dilution of precision measurement units.
    ''' </summary>
    Public Enum DilutionOfPrecisionType
        ''' <summary>
        ''' Dilution of precision of a position.
        ''' </summary>
        Position

        ''' <summary>
        ''' Dilution of precision for latitudinal or longitudinal measurements only.
        ''' </summary>
        Horizontal

        ''' <summary>
        ''' Dilution of precision for altitudinal measurements only.
        ''' </summary>
        Vertical
    End Enum

    ''' <summary>
    ''' Members without explicit values number from 0 in the order written. Inserting or reordering
    ''' members changes any number already stored or compared. The same holds for the other
    ''' unnumbered enums below.
    ''' </summary>
    Public Enum DistanceUnits
        Kilometers
        StatuteMiles
        Meters
        Feet
        Inches
    End Enum

    Public Enum FixMethod
        NoFix
        Fix2D
        Fix3D
    End Enum

    Public Enum FixMode
        Automatic
        Manual
    End Enum

    ''' <summary>
    ''' The values are explicit, so reordering members does not change the numbers they carry.
    ''' </summary>
    Public Enum FixQuality
        NoFix = 0
        GPSFix = 1
        DifferentialGPSFix = 2
        Estimated = 3
    End Enum

    ''' <summary>
    ''' FixedCount is 0, so a new variable of this type starts as FixedCount.
    ''' </summary>
    Public Enum SatelliteCountType
        FixedCount = 0
        ActiveCount = 1
        TrackedCount = 2
    End Enum

    Public Enum SentenceType
        Recognized
        Unrecognized
    End Enum

    ''' <summary>
    ''' Members ascend from None to Good, so numeric comparisons rank them from weakest to
    ''' strongest.
    ''' </summary>
    Public Enum SignalToNoiseRatioRating
        None
        Poor
        Moderate
        Good
    End Enum

    Public Enum SpeedUnits
        Knots
        StatuteMilesPerHour
        KilometersPerHour
        KilometersPerSecond
        FeetPerSecond
        MetersPerSecond
    End Enum

    ''' <summary>
    ''' Sixteen compass points in clockwise order from North. North is 0 and therefore the default
    ''' value of this enum, which Azimuth.ToCardinalDirection returns when no range matches.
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
    ''' Explicit values 0 to 4; reordering members does not change them.
    ''' </summary>
    Public Enum Parities
        None = 0
        Odd = 1
        Even = 2
        Mark = 3
        Space = 4
    End Enum

    ''' <summary>
    ''' Enum values must be integers, so one and a half stop bits is stored as 3 rather than 1.5.
    ''' </summary>
    Public Enum StopBits
        Bit1 = 1
        Bit2 = 2
        Bit1_5 = 3
    End Enum

    ''' <summary>
    ''' Friend keeps this enum inside the assembly. RTSXOnXOff is 3, the value of XOnXOff Or RTS.
    ''' </summary>
    Friend Enum HandshakeModes
        None = 0
        XOnXOff = 1
        RTS = 2
        RTSXOnXOff = 3
    End Enum

    Friend Enum InputModes
        Text
        Binary
    End Enum

End Namespace
