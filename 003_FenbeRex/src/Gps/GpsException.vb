Namespace FenbeRex.GPS

    ''' <summary>
    ''' Raised when a measurement cannot be read, converted or calculated.
    ''' </summary>
    Public Class GpsException : Inherits ApplicationException
        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub

        Public Sub New(ByVal Message As String, ByVal InnerException As Exception)
            MyBase.New(Message, InnerException)
        End Sub
    End Class

    ''' <summary>
    ''' Number of decimal places a new reading must differ by before a stored value is replaced.
    ''' </summary>
    Friend Enum DecimalPlaces
        Thousandths = 3
    End Enum

End Namespace
