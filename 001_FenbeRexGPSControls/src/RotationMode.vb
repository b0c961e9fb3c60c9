''' <summary>
''' Two rotation choices, stored as 0 and 1: rotate the bearing arrow, or rotate the control to the
''' bearing.
''' </summary>
Public Enum RotationMode
    RotateBearingArrow = 0
    RotateControlToBearing = 1
End Enum
