' Event-argument classes that each carry one value from the code raising an event to its handlers:
' a date and time, a sentence with its recognition status, a GPS exception, a fix method, a fix
' mode or a fix quality. Each class takes its value in the constructor, stores it in a private
' field and returns it through a read-only property, so handlers can't change it. The COM-visible
' classes have fixed Guids and implement interfaces whose properties are numbered with DispId for
' late-bound COM callers. ErrorEventArgs is kept out of COM.
Imports System.Runtime.InteropServices

Namespace FenbeRex.GPS

    ''' <summary>
    ''' The fixed Guid keeps the COM class identity the same from build to build.
    ''' </summary>
    <Guid("04E359A4-34CC-4e41-960D-BC78580155F8")> _
    Public NotInheritable Class DateTimeEventArgs
        Inherits EventArgs
        Implements _DateTimeEventArgs

        Private dDateTime As Date

        ''' <summary>
        ''' The constructor is Friend, so code outside the assembly can read these arguments but
        ''' can't create them.
        ''' </summary>
        Friend Sub New(ByVal DateTime As Date)
            dDateTime = DateTime
        End Sub

        ''' <summary>
        ''' COM late-bound callers reach this property through dispatch id 1.
        ''' </summary>
        <DispId(1)> _
        Public ReadOnly Property DateTime() As Date Implements _DateTimeEventArgs.DateTime
            Get
                Return dDateTime
            End Get
        End Property
    End Class

    <Guid("67A55FC0-36AC-48cc-99C3-0AFFFDC3AC9F")> _
    Public NotInheritable Class SentenceEventArgs
        Inherits EventArgs
        Implements _SentenceEventArgs

        Private sSentence As String
        Private lSentenceType As SentenceType

        ''' <summary>
        ''' The text is paired with whether an interpreter understood it, so handlers can tell
        ''' recognized sentences from unrecognized ones.
        ''' </summary>
        Friend Sub New(ByVal Sentence As String, ByVal SentenceType As SentenceType)
            sSentence = Sentence
            lSentenceType = SentenceType
        End Sub

        <DispId(1)> _
        Public ReadOnly Property Sentence() As String Implements _SentenceEventArgs.Sentence
            Get
                Return sSentence
            End Get
        End Property

        ''' <summary>
        ''' Dispatch id 2 keeps this property apart from Sentence, which uses 1.
        ''' </summary>
        <DispId(2)> _
        Public ReadOnly Property SentenceType() As SentenceType Implements _SentenceEventArgs.SentenceType
            Get
                Return lSentenceType
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Because it is hidden from COM, this class has no Guid, interface or DispIds.
    ''' </summary>
    <ComVisible(False)> _
    Public NotInheritable Class ErrorEventArgs
        Inherits EventArgs

        Private oGPSException As GPSException

        ''' <summary>
        ''' Unlike the other constructors this one is public. No check is made, so a Nothing
        ''' exception is stored and returned as it is.
        ''' </summary>
        Public Sub New(ByVal GPSException As GPSException)
            oGPSException = GPSException
        End Sub

        Public ReadOnly Property GPSException() As GPSException
            Get
                Return oGPSException
            End Get
        End Property
    End Class

    <Guid("6D329EAA-7922-448a-A431-1D646E05BCF7")> _
    Public NotInheritable Class FixMethodEventArgs
        Inherits EventArgs
        Implements _FixMethodEventArgs

        Private oFixMethod As FixMethod

        Friend Sub New(ByVal FixMethod As FixMethod)
            oFixMethod = FixMethod
        End Sub

        <DispId(1)> _
        Public ReadOnly Property FixMethod() As FixMethod Implements _FixMethodEventArgs.FixMethod
            Get
                Return oFixMethod
            End Get
        End Property
    End Class

    <Guid("E6D6E1E4-A140-452a-80E4-CF492358347D")> _
    Public NotInheritable Class FixModeEventArgs
        Inherits EventArgs
        Implements _FixModeEventArgs

        Private oFixMode As FixMode

        Friend Sub New(ByVal FixMode As FixMode)
            oFixMode = FixMode
        End Sub

        <DispId(1)> _
        Public ReadOnly Property FixMode() As FixMode Implements _FixModeEventArgs.FixMode
            Get
                Return oFixMode
            End Get
        End Property
    End Class

    <Guid("1634C3D9-8B38-4224-A487-3DAEDEDB9E98")> _
    Public NotInheritable Class FixQualityEventArgs
        Inherits EventArgs
        Implements _FixQualityEventArgs

        Private oFixQuality As FixQuality

        Friend Sub New(ByVal FixQuality As FixQuality)
            oFixQuality = FixQuality
        End Sub

        <DispId(1)> _
        Public ReadOnly Property FixQuality() As FixQuality Implements _FixQualityEventArgs.FixQuality
            Get
                Return oFixQuality
            End Get
        End Property
    End Class

End Namespace
