''' <summary>
''' Keeps an ordered list of Position objects and computes route figures from it. TotalDistance sums
''' the legs between consecutive positions, and MinimumTime and MinimumSpeed divide that sum by a
''' speed or by a time. Members that go through List run CollectionBase's OnInsert and OnRemove
''' hooks, while those that go through InnerList (AddRange, RemoveRange by index, and the Sort
''' overloads) skip them. Translate moves the stored positions themselves.
''' </summary>
Public Class PositionCollection
    Inherits System.Collections.CollectionBase

    Public ReadOnly Property First() As Position
        Get
            ' An empty collection makes this and Last throw ArgumentOutOfRangeException from the
            ' underlying ArrayList.
            Return Me(0)
        End Get
    End Property

    Public ReadOnly Property Last() As Position
        Get
            Return Me(List.Count - 1)
        End Get
    End Property

    Public Overridable Function Add(ByVal value As Position) As Integer
        ' Stores a new Position built from the argument's latitude, longitude and ellipsoid, not
        ' the passed instance. AddRange and Insert store the given objects themselves.
        Return List.Add(New Position(value.Latitude, value.Longitude, value.Ellipsoid))
    End Function

    Public Overridable Sub AddRange(ByVal c As System.Collections.ICollection)
        InnerList.AddRange(c)
    End Sub

    Default Public Overridable Shadows ReadOnly Property Item(ByVal index As Integer) As Position
        Get
            Return CType(List(index), Position)
        End Get
    End Property

    Public ReadOnly Property Items() As System.Collections.ArrayList
        Get
            Return InnerList
        End Get
    End Property

    Public Overridable Sub Remove(ByVal value As Position)
        Dim pos As Position

        ' The loop walks backwards so that RemoveAt does not shift indices still to be visited.
        ' Every entry equal to value is removed, not only the first.
        For index As Integer = List.Count - 1 To 0 Step -1
            pos = CType(List(index), Position)
            If pos.Equals(value) Then List.RemoveAt(index)
        Next
    End Sub

    Public Overridable Sub RemoveAt(ByVal index As Integer)
        List.RemoveAt(index)
    End Sub

    Public Overridable Sub RemoveRange(ByVal c As System.Collections.ICollection)
        Dim pos As Position

        For Each pos In c
            Me.Remove(pos)
        Next
    End Sub

    ''' <summary>
    ''' The second argument is passed to ArrayList.RemoveRange as its count.
    ''' </summary>
    Public Overridable Sub RemoveRange(ByVal start As Integer, ByVal index As Integer)
        InnerList.RemoveRange(start, index)
    End Sub

    Public Overridable Sub Sort()
        InnerList.Sort()
    End Sub

    Public Overridable Sub Sort(ByVal comparer As IComparer)
        InnerList.Sort(comparer)
    End Sub

    Public Overridable Sub Sort(ByVal index As Integer, ByVal count As Integer, ByVal comparer As IComparer)
        InnerList.Sort(index, count, comparer)
    End Sub

    ''' <summary>
    ''' Translates an entire collection of positions the specified distance in the
    ''' gixen bearing.
    ''' </summary>
    Public Sub Translate(ByVal bearing As Azimuth, ByVal distance As Distance)
        Dim pos As Position

        ' Each stored Position is translated in place, so any other holder of the same objects
        ' sees them move.
        For Each pos In List
            pos.Translate(bearing, distance)
        Next
    End Sub

    ''' <summary>
    ''' Example: a 1000 m route at 10 m/s gives 100 seconds, which becomes 100 times TicksPerSecond
    ''' ticks.
    ''' </summary>
    Public Function MinimumTime(ByVal speed As Speed) As TimeSpan
        'get distance in meters and speed in m/s, division yields time in seconds
        Dim value As Double = Me.TotalDistance.ToMeters().Value / speed.ToMetersPerSecond().Value

        'translate to timespan
        Return New TimeSpan(value * TimeSpan.TicksPerSecond)
    End Function

    ''' <summary>
    ''' Example: 1000 m over a 100 second TimeSpan gives a Speed of 10 m/s.
    ''' </summary>
    Public Function MinimumSpeed(ByVal time As TimeSpan) As Speed
        Dim totalMeters As Double = Me.TotalDistance.ToMeters().Value

        Return New Speed(totalMeters / time.TotalSeconds, SpeedUnit.MetersPerSecond)
    End Function

    ''' <exclude/>
    Public ReadOnly Property TotalDistance() As Distance
        Get
            Dim positions As System.Collections.ArrayList
            Dim pos As Position
            Dim prevPos As Position = Nothing
            ' The sum runs over a shallow copy of the list, so changing the collection during the
            ' loop does not break the enumeration.
            positions = CType(InnerList.Clone(), System.Collections.ArrayList)
            Dim result As Distance
            Dim total As Double

            Try
                total = 0

                ' Each position after the first adds the distance from the one before it. For
                ' positions A, B and C with legs of 3 m and 4 m the total is 7 m. Zero or one
                ' position gives 0 m.
                For Each pos In positions
                    'first loop, or first iteration
                    If (prevPos Is Nothing) Then
                        prevPos = pos
                    Else
                        total += prevPos.DistanceTo(pos).ToMeters().Value
                        prevPos = pos
                    End If
                Next

                'create result
                result = New Distance(total, DistanceUnit.Meters)

            Catch ex As Exception
                ' Any failure during the sum, including in DistanceTo, reaches the caller as a
                ' GpsException that wraps the original exception.
                Throw New GpsException("An error occurred while attempting to calculate the total distance of a position collection.", ex)
            End Try

            Return result
        End Get
    End Property

    Public Sub CopyTo(ByVal array() As Position, ByVal index As Integer)
        MyBase.List.CopyTo(array, index)
    End Sub

    Public Function Contains(ByVal item As Position) As Boolean
        Return List.Contains(item)
    End Function

    Public Function IndexOf(ByVal value As Position) As Integer
        Return List.IndexOf(value)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As Position)
        List.Insert(index, value)
    End Sub
End Class
