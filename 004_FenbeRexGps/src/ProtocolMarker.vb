''' <summary>
''' Links a data interpreter to a protocol and an integer index. CompareTo orders markers by
''' ascending Index, which lets a sort of markers follow that index.
''' </summary>
Friend Class ProtocolMarker
    Implements IComparable

    Public Type As Protocol
    Public Index As Integer
    Public Interpreter As IGpsDataInterpreter

    Public Sub New(ByVal interpreter As IGpsDataInterpreter, ByVal type As Protocol, ByVal index As Integer)
        Me.Interpreter = interpreter
        Me.Type = type
        Me.Index = index
    End Sub

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        ' An object of any other type throws InvalidCastException here.
        Dim marker As ProtocolMarker = CType(obj, ProtocolMarker)

        Return Index.CompareTo(marker.Index)
    End Function
End Class
