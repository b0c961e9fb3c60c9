' Declares the dispatch-only COM interfaces through which Azimuth, Degree and their event-argument
' classes are reached by late-bound clients. Each class implements its matching interface and puts
' the same DispId on each member, so a DispId changed on one side only stops matching the other.
' _AzimuthEvents is the source interface named on Azimuth, so COM sinks receive its ValueChanged
' event through it.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS

    <Guid("4F774240-7C9B-455f-B66D-EA3432DD0D1E")>
    <InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
    Public Interface _Azimuth
        <DispId(4)>
        Property Seconds() As Double
        <DispId(3)>
        Property Minutes() As Integer
        <DispId(2)>
        Property Hours() As Integer
        <DispId(1)>
        Property DecimalDegrees() As Double
        ''' <summary>
        ''' Only the Double overload is exposed here. The Azimuth and CardinalDirection overloads
        ''' stay .NET-only. Value is reduced Mod 360 before both sides are rounded to Precision
        ''' places, so 361 compares as 1.
        ''' </summary>
        <DispId(5)>
        Function Equals(ByVal Value As Double, Optional ByVal Precision As Integer = 4) As Boolean
        <DispId(6)>
        Function ToCardinalDirection() As CardinalDirection
        <DispId(7)>
        Function ToSexagesimal() As String
        <DispId(8)>
        Function ToString() As String
    End Interface

    <InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
    <Guid("AC2F6838-2655-4b6f-AC43-4CC5675341A7")>
    Public Interface _AzimuthEventArgs
        <DispId(1)>
        ReadOnly Property Azimuth() As Azimuth
    End Interface

    <Guid("9BB5AD0C-7C53-4dc2-8A0C-C50087C5E620")>
    <InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
    Public Interface _AzimuthEvents
        ''' <summary>
        ''' Its parameters follow AzimuthEventHandler, so the sink gets the same sender and
        ''' AzimuthEventArgs that the .NET event passes.
        ''' </summary>
        <DispId(1)>
        Sub ValueChanged(ByVal sender As Object, ByVal e As AzimuthEventArgs)
    End Interface

    <Guid("46A83846-DB40-41fd-B6C8-35E0205A2F55")>
    <InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
    Public Interface _DateTimeEventArgs
        <DispId(1)>
        ReadOnly Property DateTime() As Date
    End Interface

    <Guid("FA687424-C945-44bf-ACC6-26F3C859B8C4")>
    <InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
    Public Interface _Degree
        <DispId(4)>
        Property Hours() As Integer
        <DispId(7)>
        Property Seconds() As Double
        <DispId(6)>
        Property Minutes() As Integer
        <DispId(2)>
        Property DecimalDegrees() As Double
        <DispId(5)>
        Property Indicator() As DegreeIndicator
        ''' <summary>
        ''' Returns a new Degree and leaves the called instance unchanged. Any failure surfaces as a
        ''' GPSException.
        ''' </summary>
        <DispId(1)>
        Function Parse(ByVal Measurement As String) As Degree
        ''' <summary>
        ''' Both rounded DecimalDegrees and the Indicator must match.
        ''' </summary>
        <DispId(3)>
        Function Equals(ByVal DecimalDegrees As Double, ByVal Indicator As DegreeIndicator, Optional ByVal Precision As Integer = 4) As Boolean
        <DispId(8)>
        Function ToDecimalDegrees() As String
        <DispId(9)>
        Function ToRadians() As Double
        <DispId(10)>
        Function ToSexagesimal() As String
        <DispId(11)>
        Function ToString() As String
    End Interface

    <Guid("753A3B33-F912-42f3-957E-897E101A2A5E")>
    <InterfaceType(ComInterfaceType.InterfaceIsIDispatch)>
    Public Interface _DegreeEventArgs
        <DispId(1)>
        ReadOnly Property Degree() As Degree
        <DispId(2)>
        ReadOnly Property DegreeType() As DegreeType
    End Interface

End Namespace
