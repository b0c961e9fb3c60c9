' Declares an enumeration whose two named values distinguish rotation modes.
Imports System
Imports FenbeRex.GPS

Public Enum RotationMode
    RotateBearingArrow
    RotateControlToBearing
End Enum
