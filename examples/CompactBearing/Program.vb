Imports FenbeRex.Compact.Gps

' Reads a latitude, a longitude and a bearing in degrees (default: Sydney, heading 30.1),
' prints the coordinates as 002 formats them and the bearing's compass point.
Module Program
    Sub Main(ByVal args As String())
        If args.Length < 3 Then args = New String() {"33°51'54""S", "151°12'33""E", "30.1"}
        Dim lat As Degree = Degree.Parse(args(0))
        Dim lon As Degree = Degree.Parse(args(1))
        Dim heading As New Azimuth(Double.Parse(args(2), Globalization.CultureInfo.InvariantCulture))
        Console.WriteLine("Position: " & lat.ToString() & " " & lon.ToString() & " (" & lat.ToRadians().ToString("0.000000") & ", " & lon.ToRadians().ToString("0.000000") & " rad)")
        Console.WriteLine("Heading:  " & heading.ToString() & " " & heading.ToCardinalDirection().ToString())
    End Sub
End Module
