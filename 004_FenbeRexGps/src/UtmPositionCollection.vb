Public Class UtmPositionCollection
    Inherits CollectionBase


    ''' <summary>
    ''' Gets element at index 0
    ''' </summary>
    Public ReadOnly Property First() As UtmPosition
        Get
            ' Throws ArgumentOutOfRangeException when the list is empty.
            Return Item(0)
        End Get
    End Property

    ''' <summary>
    ''' Gets element at list.Count - 1
    ''' </summary>
    Public ReadOnly Property Last() As UtmPosition
        Get
            Return Item(InnerList.Count - 1)
        End Get
    End Property

    ''' <summary>
    ''' Add item to end of list
    ''' </summary>
    Public Overridable Function Add(ByVal value As UtmPosition) As Integer
        ' Writes straight to InnerList, so CollectionBase's OnInsert and OnRemove hooks never
        ' run for this class's own methods.
        Return Me.InnerList.Add(value)
    End Function

    ''' <summary>
    ''' Add a group of items at one time.
    ''' </summary>
    Public Overridable Sub AddRange(ByVal c As ICollection)
        ' Elements are not type-checked here; one that isn't a UtmPosition fails only when
        ' Item casts it.
        Me.InnerList.AddRange(c)
    End Sub

    ''' <summary>
    ''' Get the item at the specified index.
    ''' </summary>
    Default Public Overridable ReadOnly Property Item(ByVal index As Integer) As UtmPosition
        Get
            Return CType(Me.InnerList.Item(index), UtmPosition)
        End Get
    End Property

    ''' <summary>
    ''' Returns this collection as a ArrayList object.
    ''' </summary>
    Public ReadOnly Property Items() As ArrayList
        Get
            ' This is the live list, so changes through it change this collection.
            Return Me.InnerList
        End Get
    End Property

    ''' <summary>
    ''' Remove a representation item.
    ''' </summary>
    Public Overridable Sub Remove(ByVal value As UtmPosition)
        Dim cur As UtmPosition

        ' Enumerates a copy because removing from InnerList while enumerating it would fail;
        ' every entry equal to value is removed, not only the first.
        For Each cur In CType(InnerList.Clone(), ArrayList)
            If cur.Equals(value) Then Call Me.InnerList.Remove(cur)
        Next
    End Sub

    ''' <summary>
    ''' Remove the item at the specified index.
    ''' </summary>
    Public Overridable Sub RemoveAt(ByVal index As Integer)
        Me.InnerList.RemoveAt(index)
    End Sub

    ''' <summary>
    ''' Removes a range of items in the list.
    ''' </summary>
    Public Overridable Sub RemoveRange(ByVal c As ICollection)
        Dim entry As UtmPosition

        For Each entry In c
            Call Me.Remove(entry)
        Next
    End Sub

    ''' <summary>
    ''' Removes a range of items from the list.
    ''' </summary>
    Public Overridable Sub RemoveRange(ByVal start As Integer, ByVal index As Integer)
        ' The second argument is passed to ArrayList as the number of items to remove.
        Me.InnerList.RemoveRange(start, index)
    End Sub

    ''' <summary>
    ''' Sort the inner list
    ''' </summary>
    Public Overridable Sub Sort()
        Me.InnerList.Sort()
    End Sub

    ''' <summary>
    ''' Sort the inner list
    ''' </summary>
    Public Overridable Sub Sort(ByVal comparer As IComparer)
        Me.InnerList.Sort(comparer)
    End Sub

    ''' <summary>
    ''' Sort the inner list
    ''' </summary>
    Public Overridable Sub Sort(ByVal index As Integer, ByVal count As Integer, ByVal comparer As IComparer)
        Me.InnerList.Sort(index, count, comparer)
    End Sub

    ''' <summary>
    ''' Translates all the UTM positions in this collection by the given distance and bearing.
    ''' </summary>
    Public Sub Translate(ByVal bearing As Angle, ByVal distance As Distance)
        Dim pos As UtmPosition

        For Each pos In InnerList
            pos.Translate(bearing, distance)
        Next
    End Sub

    Public Function MinimumTime(ByVal speed As Speed) As System.TimeSpan
        Dim dist As Double = Me.TotalDistance.ToMeters().Value
        Dim mps As Double = speed.ToMetersPerSecond().Value
        ' Example: 1000 m at 10 m/s is 100 s, or 1,000,000,000 ticks. A zero speed gives an
        ' infinite or NaN quotient, which CLng rejects with an overflow.
        Return New System.TimeSpan(CLng(dist / mps * TimeSpan.TicksPerSecond))
    End Function

    Public Function MinimumSpeed(ByVal time As TimeSpan) As Speed
        Dim dist As Double = Me.TotalDistance.ToMeters().Value
        ' Example: 1000 m in 200 s needs 5 m/s. A zero time gives an infinite or NaN speed
        ' rather than an error.
        Return New Speed(dist / time.TotalSeconds, SpeedUnit.MetersPerSecond)
    End Function

    ''' <summary>
    ''' Gets total distance between all positions
    ''' </summary>
    Public ReadOnly Property TotalDistance() As Distance
        Get
            Dim pos As UtmPosition = Nothing
            Dim lastPos As UtmPosition = Nothing
            Dim list As ArrayList = CType(Me.InnerList.Clone(), ArrayList)
            Dim meters As Double

            Try
                meters = 0.0

                ' Sums leg lengths between neighbours in list order, so sorting or inserting
                ' changes the total; an empty or one-item list gives 0 meters.
                For Each pos In list
                    If lastPos Is Nothing Then
                        lastPos = pos
                    Else
                        meters += lastPos.DistanceTo(pos).ToMeters().Value
                        lastPos = pos
                    End If
                Next

                Return New Distance(meters, DistanceUnit.Meters)
            Catch ex As Exception
                ' Any failure in a leg is rethrown as a GpsException with the original as
                ' inner exception.
                Throw New GpsException("An error occurred while attempting to calculate the total distance of a UTM position collection.", ex)
            End Try
        End Get
    End Property

    Public Sub CopyTo(ByVal array() As UtmPosition, ByVal index As Integer)
        MyBase.InnerList.CopyTo(array, index)
    End Sub

    Public Function Contains(ByVal item As UtmPosition) As Boolean
        Return MyBase.InnerList.Contains(item)
    End Function

    Public Function IndexOf(ByVal value As UtmPosition) As Integer
        Return MyBase.InnerList.IndexOf(value)
    End Function

    Public Sub Insert(ByVal index As Integer, ByVal value As UtmPosition)
        MyBase.InnerList.Insert(index, value)
    End Sub
End Class
