Namespace FenbeRex.GPS

End Namespace
