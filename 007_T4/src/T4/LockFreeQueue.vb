#If _MyType <> "Empty" Then

Namespace T4
''' <summary>
''' LockFreeQueue
''' </summary>
''' <typeparam name="T">The type of item to be stored in the queue</typeparam>
Public NotInheritable Class LockFreeQueue(Of T As {Class})
    ''' <summary>
    ''' mHead is always a sentinel node whose Item is never returned; the first queued item is
    ''' mHead.Next. Head and tail start on the same sentinel, so head Is tail with a Nothing Next
    ''' means empty.
    ''' </summary>
    Private mHead As New LockFreeQueueNode(Of T)
    Private mTail As LockFreeQueueNode(Of T) = mHead

    ''' <summary>
    ''' Enqueues an item on the tail
    ''' </summary>
    ''' <param name="item">Item to be added</param>
    Public Sub Enqueue(ByVal item As T)
        Dim oSelfNode As LockFreeQueueNode(Of T) = Nothing
        Dim oNewNode As LockFreeQueueNode(Of T)
        Dim bInserted As Boolean

        oNewNode = New LockFreeQueueNode(Of T)
        oNewNode.Item = item

        bInserted = False
        While (Not bInserted)
            oSelfNode = mTail
            Dim oNextNode As LockFreeQueueNode(Of T) = oSelfNode.Next

            ' Expected mTail.Next
            If mTail Is oSelfNode Then
                If oNextNode Is Nothing Then
                    ' Links the new node only if the tail's Next is still Nothing. If another
                    ' producer linked first, the CAS fails and the loop retries against the new
                    ' tail.
                    bInserted = CAS(mTail.Next, oNewNode, Nothing)
                Else
                    ' The tail lags behind a node another producer already linked. Move it forward
                    ' before retrying, so this thread never waits on that producer.
                    CAS(mTail, oNextNode, oSelfNode)
                End If
            End If
        End While

        ' Expected mTail
        CAS(mTail, oNewNode, oSelfNode)
    End Sub

    ''' <summary>
    ''' Items are enqueued one at a time, so other producers' items may land between them.
    ''' </summary>
    Public Sub EnqueueRange(ByVal c As IEnumerable(Of T))
        For Each o In c
            Enqueue(o)
        Next
    End Sub

    ''' <summary>
    ''' Dequeues an item from the head, or null of no data is available
    ''' </summary>
    ''' <returns>Item that we read from queue</returns>
    Public Function Dequeue() As T
        ' Nothing means the queue was empty, so an enqueued Nothing cannot be told apart from an
        ' empty queue.
        Dim oItem As T
        oItem = Nothing
        Dequeue(oItem)
        Return oItem
    End Function

    ''' <summary>
    ''' Dequeues an item from the head, or null of no data is available.
    ''' </summary>
    ''' <param name="item">Output object representing the item we dequeue</param>
    ''' <returns>True if we read an item from queue. False otherwise</returns>
    Public Function Dequeue(ByRef item As T) As Boolean
        Dim bRead As Boolean
        Dim oSelfNode As LockFreeQueueNode(Of T)
        Dim oNextNode As LockFreeQueueNode(Of T)
        Dim oTailNode As LockFreeQueueNode(Of T)

        item = Nothing
        bRead = False
        While (Not bRead)
            oSelfNode = mHead
            oTailNode = mTail
            oNextNode = oSelfNode.Next

            ' Expected mHead
            If oSelfNode Is mHead Then
                ' Empty?
                If oSelfNode Is oTailNode Then
                    ' Empty
                    If oNextNode Is Nothing Then
                        item = Nothing
                        Return False
                    End If
                    ' The tail lags behind the head's successor. Advance it first so the head
                    ' never moves past the tail.
                    CAS(mTail, oNextNode, oTailNode)
                Else
                    ' Dequeue
                    item = oNextNode.Item
                    ' The item is read before the CAS. If another consumer wins the CAS, the loop
                    ' runs again and overwrites item, or clears it if the queue is then empty. The
                    ' dequeued node becomes the new sentinel.
                    bRead = CAS(mHead, oNextNode, oSelfNode)
                End If
            End If
        End While

        Return True
    End Function

    ''' <summary>
    ''' Dequeues all items from the queue
    ''' </summary>
    ''' <returns>List object containing all items</returns>
    ''' <remarks>
    ''' This method is thread-safe, and will 
    ''' only capture those items added at the time the method is called
    ''' </remarks>
    Public Function DequeueAll() As IEnumerable(Of T)
        Dim oStart As LockFreeQueueNode(Of T) = Nothing
        Dim oEnd As LockFreeQueueNode(Of T) = Nothing
        Dim oList As List(Of T)
        Dim oStartNext As LockFreeQueueNode(Of T)
        Dim oSelfNode As LockFreeQueueNode(Of T)
        Dim oTailNode As LockFreeQueueNode(Of T)

        Dim bRead As Boolean

        bRead = False
        While (Not bRead)
            oSelfNode = mHead
            oTailNode = mTail
            oStartNext = oSelfNode.Next

            ' Expected mHead
            If oSelfNode Is mHead Then
                ' Empty?
                If oSelfNode Is oTailNode Then
                    If oStartNext Is Nothing Then
                        ' An empty queue gives a new empty list, never Nothing.
                        Return New List(Of T)
                    End If
                    ' Move Tail Forward
                    CAS(mTail, oStartNext, oTailNode)
                Else
                    ' Dequeue all
                    bRead = CAS(mHead, oTailNode, oSelfNode)

                    ' Save for return
                    oStart = oSelfNode
                    ' The tail snapshot bounds the batch. Nodes linked after it stay queued for a
                    ' later call.
                    oEnd = oTailNode
                End If
            End If
        End While
        ' Return list
        oList = New List(Of T)
        ' Walk from the old sentinel to the snapshot tail, taking each Next item. The old
        ' sentinel's own Item is not included.
        While oStart IsNot oEnd
            oList.Add(oStart.Next.Item)
            oStart = oStart.Next
        End While

        Return oList
    End Function

    ''' <summary>
    ''' Clears the queue
    ''' </summary>
    Public Sub Clear()
        ' Removes only what is linked when the call runs. Items enqueued concurrently may survive.
        DequeueAll()
    End Sub

    Private Function CAS(ByRef location As LockFreeQueueNode(Of T), ByVal newvalue As LockFreeQueueNode(Of T), ByVal comparand As LockFreeQueueNode(Of T)) As Boolean
        ' CompareExchange returns the previous value, so getting the comparand back means the swap
        ' happened.
        Return (comparand Is System.Threading.Interlocked.CompareExchange(location, newvalue, comparand))
    End Function

    Friend NotInheritable Class LockFreeQueueNode(Of Q As {Class})
        Public [Next] As LockFreeQueueNode(Of Q)
        Public Item As Q
    End Class
End Class

''' <summary>
''' LockFreeQueue of untyped items, for the non-generic event queues.
''' </summary>
Public NotInheritable Class LockFreeQueue
    Private moQueue As New LockFreeQueue(Of Object)

    Public Sub Enqueue(ByVal poItem As Object)
        moQueue.Enqueue(poItem)
    End Sub

    Public Sub EnqueueRange(ByVal poItems As ICollection)
        moQueue.EnqueueRange(poItems.Cast(Of Object)())
    End Sub

    ''' <summary>
    ''' Dequeues an item from the head, or Nothing if no data is available
    ''' </summary>
    Public Function Dequeue() As Object
        Return moQueue.Dequeue()
    End Function

    ''' <summary>
    ''' Dequeues all items from the queue, or Nothing if it is empty
    ''' </summary>
    Public Function DequeueAll() As ICollection
        Dim loList As List(Of Object) = CType(moQueue.DequeueAll(), List(Of Object))
        If loList.Count = 0 Then Return Nothing
        Return loList
    End Function

    Public Sub Clear()
        moQueue.Clear()
    End Sub
End Class
End Namespace
#End If
