' Declares the IDispatch members a COM client sees on a dilution-of-precision reading, its
' change-event arguments and its event sink.
Imports System.Runtime.InteropServices
Namespace FenbeRex.Gps
    <Guid("FAB5E6E9-FC1C-4311-A432-F46A03D52CF2"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IDilutionOfPrecision
        ''' <summary>
        ''' These DispId numbers match the ones the DilutionOfPrecision class places on its Value,
        ''' Type, Rating, Equals and ToString members.
        ''' </summary>
        <DispId(5)> _
        ReadOnly Property Value() As Integer
        <DispId(4)> _
        ReadOnly Property [Type]() As DilutionOfPrecisionType
        <DispId(2)> _
        ReadOnly Property Rating() As DilutionOfPrecisionRating
        <DispId(1)> _
        Function Equals(ByVal value As Integer) As Boolean
        <DispId(3)> _
        Function ToString() As String
    End Interface

    <Guid("B82B8646-B270-463b-9134-0F17AF8412CC"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IDilutionOfPrecisionEventArgs
        <DispId(1)> _
        ReadOnly Property DilutionOfPrecision() As DilutionOfPrecision
    End Interface

    <Guid("52FBC13F-7E26-4b7d-A72E-CB19224DF707"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IDilutionOfPrecisionEvents
        <DispId(1)> _
        Sub DilutionOfPrecisionChanged(ByVal sender As Object, ByVal e As DilutionOfPrecisionEventArgs)
    End Interface
End Namespace
