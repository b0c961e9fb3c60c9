' Declares the dispatch-only COM interfaces through which late-bound clients reach a distance, its
' event arguments and its ValueChanged event. Each Guid fixes an interface's identity and each
' DispId the member number clients call by, so changing or reusing either breaks compiled clients.
Imports System.Runtime.InteropServices
Namespace FenbeRex.Gps
    <Guid("C60C9D49-1BF4-40af-8B19-5D7FCAF4D90E"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IDistance
        <DispId(1)> _
        Function Equals(ByVal value As Double, ByVal units As DistanceUnits, ByVal precision As Integer) As Boolean
        <DispId(2)> _
        Function ToFeet() As Distance
        <DispId(3)> _
        Function ToInches() As Distance
        <DispId(4)> _
        Function ToKilometers() As Distance
        <DispId(5)> _
        Function ToMeters() As Distance
        <DispId(6)> _
        Function ToStatuteMiles() As Distance
        <DispId(7)> _
        Function ToString(ByVal format As String) As String
    End Interface

    ''' <summary>
    ''' A read-only view of the Distance an event carries.
    ''' </summary>
    <Guid("FC3F13A7-2391-4f61-BCBB-8A3D7842C77C"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IDistanceEventArgs
        <DispId(1)> _
        ReadOnly Property Distance() As Distance
    End Interface

    ''' <summary>
    ''' Event sink interface: clients implement ValueChanged to receive changes.
    ''' </summary>
    <Guid("8ED08607-10EF-4994-8ADF-327E9BCCD06D"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IDistanceEvents
        <DispId(1)> _
        Sub ValueChanged(ByVal sender As Object, ByVal e As DistanceEventArgs)
    End Interface
End Namespace
