' An IDispatch interface that exposes to COM clients the date and time an event carries.
Imports System.Runtime.InteropServices
Namespace FenbeRex.Gps
    <Guid("46A83846-DB40-41fd-B6C8-35E0205A2F55"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
    Public Interface IDateTimeEventArgs
        <DispId(1)> _
        ReadOnly Property DateTime() As Date
    End Interface
End Namespace
