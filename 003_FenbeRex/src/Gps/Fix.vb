' Declares three IDispatch interfaces for COM clients, each with a single read-only property at
' DispId 1 that exposes the fix method, fix mode or fix quality carried by an event's arguments.
Imports System.Runtime.InteropServices
Namespace FenbeRex.Gps
    <Guid("EC6847EF-CB68-4b08-9801-5153CC72D86D"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IFixMethodEventArgs
        <DispId(1)> _
        ReadOnly Property FixMethod() As FixMethod
    End Interface

    <Guid("492D8654-E56A-43a7-9662-849EC1B706B8"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IFixModeEventArgs
        <DispId(1)> _
        ReadOnly Property FixMode() As FixMode
    End Interface

    <Guid("390D4219-3358-4b43-A7FF-15D2F6B4B3A6"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IFixQualityEventArgs
        <DispId(1)> _
        ReadOnly Property FixQuality() As FixQuality
    End Interface
End Namespace
