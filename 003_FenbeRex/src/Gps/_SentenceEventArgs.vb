' Dispatch interface for sentence event arguments: the sentence text as a string and its
' SentenceType.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS
<Guid("84E27A5A-877B-44ab-8124-44ACAB98C967"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _SentenceEventArgs

   <DispId(1)> ReadOnly Property Sentence() As String

   <DispId(2)> ReadOnly Property SentenceType() As SentenceType

End Interface
End Namespace
