' Mirrors the four serial-port Handshake flow-control values; each member equals its Handshake
' counterpart, so casting preserves the mode.
Imports System.IO.Ports

Namespace FenbeRex.Gps
Friend Enum HandshakeModes
    None = IO.Ports.Handshake.None
    XOnXOff = IO.Ports.Handshake.XOnXOff
    RTS = IO.Ports.Handshake.RequestToSend
    RTSXOnXOff = IO.Ports.Handshake.RequestToSendXOnXOff
End Enum
End Namespace
