' Declares the IDispatch members of a receiver: starting and stopping it, parsing a sentence,
' converting UTC to local time, and waiting for a fix or a position with a millisecond timeout,
' each wait having a matching Cancel method.
Imports System.Runtime.InteropServices
Namespace FenbeRex.Gps
    <Guid("BC3E5638-5E35-4376-AF86-B07370C3C9F6"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IReceiver
        <DispId(4)> _
        Sub CancelWaitForFix()
        <DispId(5)> _
        Sub CancelWaitForPosition()
        <DispId(19)> _
        Function Parse(ByVal sentence As String) As Boolean
        <DispId(24)> _
        Sub Start()
        <DispId(25)> _
        Sub [Stop]()
        <DispId(32)> _
        Function ToLocalTime(ByVal utcDateTime As Date) As Date
        <DispId(27)> _
        Function ToString() As String
        <DispId(30)> _
        Function WaitForFix(ByVal millisecondsTimeout As Integer) As Boolean
        <DispId(31)> _
        Function WaitForPosition(ByVal millisecondsTimeout As Integer) As Boolean
    End Interface
End Namespace
