''' <summary>
''' Hemisphere of a Degree. North and South mark latitude, East and West longitude.
''' </summary>
Public Enum DegreeIndicator
    North
    South
    East
    West
End Enum

''' <summary>
''' Upper bound of each dilution-of-precision band.
''' </summary>
Public Enum DilutionOfPrecisionRating
    Ideal = 1
    Excellent = 3
    Good = 6
    Moderate = 8
    Fair = 20
    Poor = 50
End Enum

Public Enum DilutionOfPrecisionType
    Position
    Horizontal
    Vertical
End Enum

''' <summary>
''' Sixteen compass points in clockwise order from North.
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

Public NotInheritable Class AzimuthEventArgs
    Inherits System.EventArgs

    Private oAzimuth As Azimuth

    Public Sub New(ByVal azimuth As Azimuth)
        oAzimuth = azimuth
    End Sub

    Public ReadOnly Property Azimuth() As Azimuth
        Get
            Return oAzimuth
        End Get
    End Property
End Class

Public NotInheritable Class DilutionOfPrecisionEventArgs
    Inherits System.EventArgs

    Private oDilutionOfPrecision As DilutionOfPrecision

    Public Sub New(ByVal dilutionOfPrecision As DilutionOfPrecision)
        oDilutionOfPrecision = dilutionOfPrecision
    End Sub

    Public ReadOnly Property DilutionOfPrecision() As DilutionOfPrecision
        Get
            Return oDilutionOfPrecision
        End Get
    End Property
End Class

''' <summary>
''' Raised when a measurement cannot be read or converted.
''' </summary>
Public Class GpsException
    Inherits System.ApplicationException

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub
    Public Sub New(ByVal message As String, ByVal innerException As System.Exception)
        MyBase.New(message, innerException)
    End Sub
End Class
