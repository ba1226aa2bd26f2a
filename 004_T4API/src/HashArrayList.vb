''' <summary>
''' A list that keeps its items in the order they were added and also finds them by key. Item(index)
''' and the enumerator follow the insertion order; Item(key) returns Nothing for an unknown key.
''' Adding an existing key replaces that item in its place.
''' </summary>
Public Class HashArrayList
    Implements IEnumerable

    Private moHash As New Hashtable
    Private moItems As New ArrayList
    Private moKeys As New ArrayList

    Public Sub Add(ByVal poItem As Object, ByVal psKey As String)
        SyncLock moItems
            If moHash.ContainsKey(psKey) Then
                moItems(moKeys.IndexOf(psKey)) = poItem
            Else
                moItems.Add(poItem)
                moKeys.Add(psKey)
            End If
            moHash(psKey) = poItem
        End SyncLock
    End Sub

    Public Sub Remove(ByVal piIndex As Integer)
        SyncLock moItems
            moHash.Remove(moKeys(piIndex))
            moKeys.RemoveAt(piIndex)
            moItems.RemoveAt(piIndex)
        End SyncLock
    End Sub

    Public Function Contains(ByVal psKey As String) As Boolean
        Return moHash.ContainsKey(psKey)
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return moItems.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal piIndex As Integer) As Object
        Get
            Return moItems(piIndex)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal psKey As String) As Object
        Get
            Return moHash(psKey)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return moItems.GetEnumerator
    End Function

    ''' <summary>
    ''' A copy of the key to item table, safe to use while the list changes.
    ''' </summary>
    Public Function CloneHash() As Hashtable
        SyncLock moItems
            Return CType(moHash.Clone, Hashtable)
        End SyncLock
    End Function

    ''' <summary>
    ''' A copy of the items in insertion order, safe to sort or use while the list changes.
    ''' </summary>
    Public Function CloneArray() As ArrayList
        SyncLock moItems
            Return CType(moItems.Clone, ArrayList)
        End SyncLock
    End Function

    Public Sub CopyTo(ByVal poArray As Array, ByVal piIndex As Integer)
        moItems.CopyTo(poArray, piIndex)
    End Sub

End Class
