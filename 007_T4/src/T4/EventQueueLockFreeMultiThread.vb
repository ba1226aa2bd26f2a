' Delivers queued messages one at a time through a pool of background workers that share one
' lock-free queue and one AutoResetEvent. Enqueue and EnqueueRange add items under moSync and set
' the event. Each idle worker dequeues a single item and calls the callback with a one-element
' array, or waits on the event while the queue is empty. Shutdown sets mbQuit under the same lock,
' so nothing can be added afterwards, then wakes the workers, which drain what is left. Several
' workers can run callbacks at once, so deliveries may overlap and finish out of enqueue order.
Namespace T4
Public Class EventQueueLockFreeMultiThread
    Inherits EventQueue

    Private moQueue As New LockFreeQueue
    Private moThreads As New List(Of Threading.Thread)
    Private mbQuit As Boolean = False
    Private moWaitHandle As New Threading.AutoResetEvent(False)
    Private moSync As New Object

    Public Sub New(ByVal psName As String, _
                   ByVal poCallbacks As OnMessages, _
                   ByVal iThreadCount As Integer)
        MyBase.New(psName, poCallbacks)
        Dim i As Integer
        Dim oThread As Threading.Thread
        ' A thread count of 0 or less starts no worker, and queued messages are then never
        ' delivered.
        For i = 0 To iThreadCount - 1
            oThread = New Threading.Thread(AddressOf OnThread)
            oThread.IsBackground = True
            oThread.Name = String.Format("EventQueue-{0}-{1}", psName, i + 1)
            Me.moThreads.Add(oThread)
            oThread.Start()
        Next


    End Sub

    Public Overrides Sub JoinAndDispose()
        Dim oThread As Threading.Thread
        MyBase.JoinAndDispose()

        If (Not mbQuit) Then
            SyncLock moSync
                mbQuit = True
            End SyncLock

            ' Exit loop lock
            For Each oThread In moThreads
                ' Sets sent back to back may wake only one worker; each worker that leaves its loop
                ' sets the event again to wake the next.
                moWaitHandle.Set()
            Next

            ' Signal stop
            For Each oThread In moThreads
                moWaitHandle.Set()
                ThreadUtil.StopThread(oThread)
            Next

            moThreads.Clear()
            moWaitHandle.Close()
        End If
    End Sub

    ''' <summary>
    ''' Follows the same steps as JoinAndDispose and does not clear the queue, so the workers still
    ''' drain the remaining messages before they stop.
    ''' </summary>
    Public Overrides Sub Dispose()
        Dim oThread As Threading.Thread
        MyBase.Dispose()

        If (Not mbQuit) Then
            SyncLock moSync
                mbQuit = True
            End SyncLock

            ' Exit loop lock
            For Each oThread In moThreads
                moWaitHandle.Set()
            Next

            ' Signal stop
            For Each oThread In moThreads
                moWaitHandle.Set()
                ThreadUtil.StopThread(oThread)
            Next

            moThreads.Clear()
            moWaitHandle.Close()
        End If
    End Sub

    Public Overloads Overrides Sub Enqueue(ByVal poMsg As Object)
        SyncLock moSync
            If (mbQuit) Then Return

            moQueue.Enqueue(poMsg)

            ' Signal thread
            moWaitHandle.Set()
        End SyncLock
    End Sub

    Public Overloads Overrides Sub EnqueueRange(ByVal poMsgs As ICollection)
        SyncLock moSync
            If (mbQuit) Then Return

            moQueue.EnqueueRange(poMsgs)

            ' Signal thread
            moWaitHandle.Set()
        End SyncLock
    End Sub

    Public Overrides ReadOnly Property Count() As Integer
        Get
            ' No count is kept for this queue, so -1 is always returned.
            Return -1
        End Get
    End Property


    Private Sub OnThread()
        Dim oData As Object

        oData = Nothing

        While (Not mbQuit)
            oData = moQueue.Dequeue
            If (oData Is Nothing) Then
                moWaitHandle.WaitOne()
            Else
                moCallbacks(New Object() {oData})
            End If

        End While
        moWaitHandle.Set()

        ' After quit, each worker keeps taking single items until the queue is empty. Enqueue
        ' refuses new items once mbQuit is set, so this drain has an end.
        oData = moQueue.Dequeue
        While (oData IsNot Nothing)
            moCallbacks(New Object() {oData})
            oData = moQueue.Dequeue
        End While

    End Sub

End Class
End Namespace
