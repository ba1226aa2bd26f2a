' Delivers messages in batches from one background thread. Enqueue and EnqueueRange push onto a
' lock-free queue and set an AutoResetEvent. The thread then wakes and passes everything taken by
' DequeueAll to the callback. Several sets before one wait collapse into a single wakeup, which is
' enough because DequeueAll takes every item linked so far.
Namespace T4
Public Class EventQueueLockFreeThread(Of T As Class)
    Inherits EventQueue(Of T)

    Private moQueue As New LockFreeQueue(Of T)
    Private moThread As New Threading.Thread(AddressOf OnThread)
    Private mbQuit As Boolean = False
    Private moWaitHandle As New Threading.AutoResetEvent(False)

    Public Sub New(ByVal psName As String, ByVal poCallbacks As OnMessages)
        MyBase.New(psName, poCallbacks)
        Me.moThread.Name = String.Format("EventQueue-{0}", psName)
        Me.moThread.Start()
    End Sub

    Public Overrides Sub JoinAndDispose()
        MyBase.JoinAndDispose()

        mbQuit = True
        If (moThread IsNot Nothing) Then
            moWaitHandle.Set()
            ThreadUtil.StopThread(moThread)
        End If
    End Sub

    ''' <summary>
    ''' Clears pending items before waking the thread, so its final drain has little or nothing to
    ''' deliver. JoinAndDispose leaves them to be delivered.
    ''' </summary>
    Public Overrides Sub Dispose()
        MyBase.Dispose()

        mbQuit = True
        If (moThread IsNot Nothing) Then
            moQueue.Clear()
            moWaitHandle.Set()
            ThreadUtil.StopThread(moThread)
        End If
    End Sub


    Public Overrides Sub Enqueue(ByVal poMsg As T, ByVal piPriority As Integer)
        moQueue.Enqueue(poMsg)

        ' Signal thread
        moWaitHandle.Set()
    End Sub

    Public Overrides Sub EnqueueRange(ByVal poMsgs As System.Collections.Generic.IEnumerable(Of T), ByVal piPriority As Integer)
        moQueue.EnqueueRange(poMsgs)

        ' Signal thread
        moWaitHandle.Set()
    End Sub


    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return -1
        End Get
    End Property


    ''' <summary>
    ''' When the queue is empty, DequeueAll returns an empty list, not Nothing. The callback can
    ''' therefore receive an empty batch, for example on the wakeup sent at shutdown.
    ''' </summary>
    Private Sub OnThread()
        While (Not mbQuit)
            ' Wait for a signal
            moWaitHandle.WaitOne()

            ' Get the next collection
            moCallbacks.Invoke(moQueue.DequeueAll)
        End While

        ' Clear pending
        moCallbacks.Invoke(moQueue.DequeueAll)
    End Sub
End Class
End Namespace
