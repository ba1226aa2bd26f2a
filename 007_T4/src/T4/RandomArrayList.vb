' List that keeps its items in a random order. Each added value gets a Single key from Rnd and is
' stored in a SortedList, so enumeration, indexing and CopyTo all follow key order rather than
' insertion order. Index-based members map directly to SortedList positions, and value lookups
' search the stored values.
#If _MyType <> "Empty" Then

Namespace T4
Public Class RandomArrayList
    Implements System.Collections.IList

    ''' <summary>
    ''' Seeds the generator once per process from the system timer, so orders differ between runs.
    ''' </summary>
    Shared Sub New()
        Randomize()
    End Sub

    Private moSorted As New SortedList

    ''' <summary>
    ''' Returns the position of the new item in key order.
    ''' </summary>
    Public Function Add(ByVal value As Object) As Integer Implements System.Collections.IList.Add
        ' Rnd gives a key in [0, 1). On a collision the key is raised by Count, then by 1 until it
        ' is free. For example, 0.5 with 3 items becomes 3.5, or 4.5 if 3.5 is taken. Such keys
        ' are at least 1, so the item sorts after every Rnd key.
        Dim vnum As Single = Rnd()
        If Not moSorted.Contains(vnum) Then
            moSorted.Add(vnum, value)
        Else
            vnum = vnum + moSorted.Count
            Do While moSorted.Contains(vnum)
                vnum = vnum + 1
            Loop
            moSorted.Add(vnum, value)
        End If
        Return moSorted.IndexOfKey(vnum)
    End Function

    ''' <summary>
    ''' The index is ignored, and the value lands at a random position as with Add.
    ''' </summary>
    Public Sub Insert(ByVal index As Integer, ByVal value As Object) Implements System.Collections.IList.Insert
        Add(value)
    End Sub

    ''' <summary>
    ''' Copies the stored values in key order.
    ''' </summary>
    Public Sub CopyTo(ByVal array As System.Array, ByVal index As Integer) Implements System.Collections.ICollection.CopyTo
        moSorted.Values.CopyTo(array, index)
    End Sub

    Public ReadOnly Property Count() As Integer Implements System.Collections.ICollection.Count
        Get
            Return moSorted.Count
        End Get
    End Property

    Public ReadOnly Property IsSynchronized() As Boolean Implements System.Collections.ICollection.IsSynchronized
        Get
            Return moSorted.IsSynchronized
        End Get
    End Property

    Public ReadOnly Property SyncRoot() As Object Implements System.Collections.ICollection.SyncRoot
        Get
            Return moSorted.SyncRoot
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator

        Return moSorted.Values.GetEnumerator

    End Function

    Public Sub Clear() Implements System.Collections.IList.Clear
        moSorted.Clear()
    End Sub

    Public Function Contains(ByVal value As Object) As Boolean Implements System.Collections.IList.Contains
        ' Matches by the values' Equals. IndexOf and Remove use the first match in key order.
        Return moSorted.ContainsValue(value)
    End Function

    Public Function IndexOf(ByVal value As Object) As Integer Implements System.Collections.IList.IndexOf
        Return moSorted.IndexOfValue(value)
    End Function

    Public ReadOnly Property IsFixedSize() As Boolean Implements System.Collections.IList.IsFixedSize
        Get
            Return moSorted.IsFixedSize
        End Get
    End Property

    Public ReadOnly Property IsReadOnly() As Boolean Implements System.Collections.IList.IsReadOnly
        Get
            Return moSorted.IsReadOnly
        End Get
    End Property

    Default Public Property Item(ByVal index As Integer) As Object Implements System.Collections.IList.Item
        Get
            Return moSorted.GetByIndex(index)
        End Get
        Set(ByVal value As Object)
            ' Replaces the value at that sorted position and keeps its key, so the order does not
            ' change.
            moSorted.SetByIndex(index, value)
        End Set
    End Property

    Public Sub Remove(ByVal value As Object) Implements System.Collections.IList.Remove
        Dim piIndex As Integer

        ' A value not in the list gives -1, in which case nothing is removed.
        piIndex = moSorted.IndexOfValue(value)
        If piIndex >= 0 Then
            RemoveAt(piIndex)
        End If
    End Sub

    Public Sub RemoveAt(ByVal index As Integer) Implements System.Collections.IList.RemoveAt
        ' Later items shift down one position, and the order of the remaining items is unchanged.
        moSorted.RemoveAt(index)
    End Sub
End Class
End Namespace
#End If
