Imports FenbeRex.GPS

' Reads two positions as latitude/longitude pairs (default: Nashville to Los Angeles) and prints
' the great-circle distance and initial bearing that 003's Position computes.
Module Program
    Sub Main(ByVal args As String())
        If args.Length < 4 Then args = New String() {"36.12N", "86.67W", "33.94N", "118.40W"}
        Dim origin As New Position(args(0), args(1))
        Dim destination As New Position(args(2), args(3))
        Dim bearing As Azimuth = origin.InitialBearingTo(destination)
        Console.WriteLine("From " & origin.ToString() & " to " & destination.ToString())
        Console.WriteLine("Distance: " & origin.DistanceTo(destination).ToString() & " (" & origin.DistanceTo(destination).ToStatuteMiles().ToString() & ")")
        Console.WriteLine("Initial bearing: " & bearing.ToString() & " " & bearing.ToCardinalDirection().ToString())
    End Sub
End Module
