''' <summary>
''' The exception this library throws for its own errors.
''' </summary>
<Serializable()> _
Public Class GpsException
    Inherits ApplicationException

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class

''' <summary>
''' Thrown when data from a device cannot be parsed. Sentence holds the text that failed, when known.
''' </summary>
<Serializable()> _
Public Class ParsingException
    Inherits GpsException

    Private sSentence As String

    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Public Sub New(ByVal message As String, ByVal innerException As Exception, ByVal sentence As String)
        MyBase.New(message, innerException)
        sSentence = sentence
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub

    Public ReadOnly Property Sentence() As String
        Get
            Return sSentence
        End Get
    End Property
End Class

''' <summary>
''' Thrown when a value marked immutable, such as a shared constant, would be changed.
''' </summary>
<Serializable()> _
Public Class ImmutableObjectException
    Inherits GpsException

    Public Sub New()
        MyBase.New("This object is immutable and cannot be changed.")
    End Sub

    Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context)
    End Sub
End Class
