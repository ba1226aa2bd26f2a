Imports System.Threading

Public Class QueueTests

    ''' <summary>
    ''' Sends 202 messages through each queue kind. It checks that each message arrives once and in
    ''' order (after sorting for the two-worker queue), and that JoinAndDispose returns within two
    ''' seconds.
    ''' </summary>
    <Fact>
    Public Sub EachEventQueueDeliversInOrderAndJoinsPromptly()
        ' Which of two waiting workers a Set wakes varies, so the two-worker queue is tried six times.
        For Each lsKind In {"Thread", "LockFree", "Self"}.Concat(Enumerable.Repeat("LockFreeMulti", 6))
            Dim loGot As New List(Of Object)
            ' The lock is needed because the two-worker queue calls this callback from both
            ' threads at the same time.
            Dim loCallback As EventQueue.OnMessages = Sub(c)
                                                          SyncLock loGot
                                                              loGot.AddRange(c.Cast(Of Object))
                                                          End SyncLock
                                                      End Sub
            Dim loQueue As EventQueue
            Select Case lsKind
                Case "Thread" : loQueue = New EventQueueThread(lsKind, loCallback)
                Case "LockFree" : loQueue = New EventQueueLockFreeThread(lsKind, loCallback)
                ' Two workers share the one lock-free queue.
                Case "LockFreeMulti" : loQueue = New EventQueueLockFreeMultiThread(lsKind, loCallback, 2)
                Case Else : loQueue = New EventQueueSelfThread(lsKind, loCallback)
            End Select
            For i = 1 To 200
                loQueue.Enqueue(i)
            Next
            ' The last two messages arrive as one range, and they must still follow 200 in order.
            loQueue.EnqueueRange(New Object() {201, 202})
            ' The self-thread queue hands out only its first batch on Enqueue. Each
            ' CallbackComplete(True) hands over everything pending as the next batch, so the loop
            ' ends when Count reaches 0.
            If TypeOf loQueue Is EventQueueSelfThread Then
                While loQueue.Count > 0
                    DirectCast(loQueue, EventQueueSelfThread).CallbackComplete(True)
                End While
            End If
            If lsKind = "LockFreeMulti" Then Thread.Sleep(50) ' both workers wait on the event
            Dim loWatch = Stopwatch.StartNew()
            ' Only the join is timed, so the limit covers shutdown alone.
            loQueue.JoinAndDispose()
            Assert.True(loWatch.ElapsedMilliseconds < 2000, lsKind & " took " & loWatch.ElapsedMilliseconds & "ms")
            ' Two workers deliver every message once but not in order.
            If lsKind = "LockFreeMulti" Then loGot = loGot.OrderBy(Function(o) CInt(o)).ToList()
            ' The failure message lists everything received, so a gap or a duplicate is visible.
            Assert.True(Enumerable.Range(1, 202).Cast(Of Object).SequenceEqual(loGot), lsKind & ": " & String.Join(",", loGot))
        Next
    End Sub

    <Fact>
    Public Sub SelfThreadDeliversNextBatchOnlyAfterCallbackComplete()
        Dim loBatches As New List(Of Integer)
        ' The callback records batch sizes, not the messages.
        Dim loQueue As New EventQueueSelfThread("Self", Sub(c) loBatches.Add(c.Count))
        loQueue.Enqueue(1)
        loQueue.Enqueue(2)
        loQueue.Enqueue(3)
        ' Enqueue(1) delivered a batch of one and marked a batch as out, so 2 and 3 only
        ' accumulated.
        Assert.Equal({1}, loBatches)
        loQueue.CallbackComplete(True)
        ' CallbackComplete handed over 2 and 3 together, as one batch of size 2.
        Assert.Equal({1, 2}, loBatches)

        ' A consumer that completes inside the callback gets every later message at once.
        Dim loGot As New List(Of Object)
        Dim loSync As EventQueueSelfThread = Nothing
        loSync = New EventQueueSelfThread("Sync", Sub(c)
                                                       loGot.AddRange(c.Cast(Of Object))
                                                       loSync.CallbackComplete(True)
                                                   End Sub)
        Dim loGotOfT As New List(Of Integer)
        Dim loSyncOfT As EventQueueSelfThread(Of Integer) = Nothing
        ' Completing inside the callback re-enters the lock on the same thread. It finds the
        ' freshly swapped-in list empty and clears the flag, so each later Enqueue is delivered at
        ' once as a batch of one.
        loSyncOfT = New EventQueueSelfThread(Of Integer)("SyncOfT", Sub(c)
                                                                      loGotOfT.AddRange(c)
                                                                      loSyncOfT.CallbackComplete(True)
                                                                  End Sub)
        For i = 1 To 3
            loSync.Enqueue(i)
            loSyncOfT.Enqueue(i)
        Next
        Assert.Equal(New Object() {1, 2, 3}, loGot)
        Assert.Equal({1, 2, 3}, loGotOfT)
    End Sub

    <Fact>
    Public Sub LockFreeQueueTakesEachItemOnceFromTwoProducers()
        Dim loQueue As New LockFreeQueue(Of String)
        ' Two producers each enqueue 20000 strings of the form "producer:index".
        Dim loProducers = Enumerable.Range(0, 2).Select(Function(p) New Thread(Sub()
                                                                                  For i = 0 To 19999
                                                                                      loQueue.Enqueue(p & ":" & i)
                                                                                  Next
                                                                              End Sub)).ToList()
        loProducers.ForEach(Sub(t) t.Start())
        Dim loGot As New List(Of String)
        ' The loop keeps draining until both producers are done and all 40000 items are taken. It
        ' mixes DequeueAll with single Dequeue calls.
        While loProducers.Any(Function(t) t.IsAlive) OrElse loGot.Count < 40000
            loGot.AddRange(loQueue.DequeueAll())
            Dim lsOne = loQueue.Dequeue()
            If lsOne IsNot Nothing Then loGot.Add(lsOne)
        End While
        For p = 0 To 1
            Dim lsPrefix = p & ":"
            ' The items from each producer must come out complete and in that producer's order.
            Assert.Equal(Enumerable.Range(0, 20000).Select(Function(i) lsPrefix & i), loGot.Where(Function(s) s.StartsWith(lsPrefix)))
        Next
        Assert.Empty(loQueue.DequeueAll())

        Dim loUntyped As New LockFreeQueue
        ' An empty untyped queue returns Nothing from DequeueAll, while the typed queue above
        ' returns an empty sequence.
        Assert.Null(loUntyped.DequeueAll())
        loUntyped.EnqueueRange(New Object() {"a", "b"})
        Assert.Equal(New Object() {"a", "b"}, loUntyped.DequeueAll())
    End Sub

    <Fact>
    Public Sub SyncControllerExcludesOtherThreadsUntilLastExit()
        Dim loSync As New SyncController("Test")
        Dim lbOther As Boolean = True
        ' Tries the lock from a fresh thread and joins that thread, so lbOther is set before the
        ' assert reads it.
        Dim TryOther As Action = Sub()
                                     Dim loThread As New Thread(Sub()
                                                                    lbOther = loSync.TryEnterLock("other")
                                                                    If lbOther Then loSync.ExitLock("other")
                                                                End Sub)
                                     loThread.Start()
                                     loThread.Join()
                                 End Sub
        loSync.EnterLock("outer")
        loSync.EnterLock("inner")
        loSync.ExitLock("inner")
        TryOther()
        ' Two enters and one exit leave the lock still held, so another thread cannot take it.
        Assert.False(lbOther)
        loSync.ExitLock("outer")
        TryOther()
        ' After the last exit, another thread gets the lock.
        Assert.True(lbOther)
        ' Exiting a lock this thread does not hold throws.
        Assert.Throws(Of SynchronizationLockException)(Sub() loSync.ExitLock("none"))
    End Sub

End Class
