' Declares the IDispatch view of a position for COM clients, the arguments of its change events,
' and the sink that receives those events.
Imports System.Runtime.InteropServices
Namespace FenbeRex.Gps
    <Guid("460B5292-BA2B-4d12-99C1-C3A4B7A968AB"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IPosition
        ''' <summary>
        ''' DispIds 1, 2, 3 and 6 match those on Position's members. Numbers 4 and 5 are not used
        ''' here because Position gives them to Latitude and Longitude.
        ''' </summary>
        <DispId(1)> _
        Function DistanceTo(ByVal destination As Position) As Distance
        <DispId(2)> _
        Function Equals(ByVal latitude As String, ByVal longitude As String, ByVal precision As Integer) As Boolean
        <DispId(3)> _
        Function InitialBearingTo(ByVal destination As Position) As Azimuth
        <DispId(6)> _
        Function ToString(ByVal format As String) As String
    End Interface

    <Guid("DBE9A918-1FB7-4a41-A89D-6C7AE0E91BCA"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IPositionEventArgs
        <DispId(1)> _
        ReadOnly Property Position() As Position
    End Interface

    <Guid("F9C02C35-835F-4d2c-B44D-1BA72A2E063F"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IPositionEvents
        ''' <summary>
        ''' Position raises events with these names and argument types, firing PositionChanged first
        ''' on each coordinate change.
        ''' </summary>
        <DispId(1)> _
        Sub PositionChanged(ByVal sender As Object, ByVal e As PositionEventArgs)
        <DispId(2)> _
        Sub LatitudeChanged(ByVal sender As Object, ByVal e As DegreeEventArgs)
        <DispId(3)> _
        Sub LongitudeChanged(ByVal sender As Object, ByVal e As DegreeEventArgs)
    End Interface
End Namespace
