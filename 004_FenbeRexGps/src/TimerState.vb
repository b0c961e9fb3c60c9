' Holds a System.Threading.Timer in a public, settable field; the parameterless constructor leaves
' it Nothing.
Imports System.Threading
Class TimerState

#Region "Class Constructors"
    Public Sub New()
    End Sub

    Public Sub New(ByVal timer As System.Threading.Timer)
        Me.Timer = timer
    End Sub
#End Region

#Region "Class Variables"
    Public Timer As System.Threading.Timer
#End Region

End Class
