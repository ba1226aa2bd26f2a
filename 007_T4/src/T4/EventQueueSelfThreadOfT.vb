' Generic form of the caller-thread queue, with at most one batch in flight. When idle, an enqueue
' swaps moList for a new List(Of T) and calls the callback with the old list under the SyncCtl
' lock. Messages added during a batch wait in moList. CallbackComplete(True) sends the next batch,
' and CallbackComplete(False) stops dispatch until a later enqueue restarts it. piPriority is
' accepted but not used.
Namespace T4
Public Class EventQueueSelfThread(Of T)
    Inherits EventQueue(Of T)

    Private moList As New List(Of T)
    Private mbAsyncThread As Boolean

    Public Sub New(ByVal psName As String, _
                           ByVal poCallbacks As OnMessages)
        MyBase.New(psName, poCallbacks)

    End Sub

    Public Overrides Sub JoinAndDispose()
        MyBase.JoinAndDispose()

        ' Waits in 5 ms steps until nothing is pending or no batch is active.
        While (moList.Count > 0 AndAlso mbAsyncThread)
            Threading.Thread.Sleep(5)
        End While
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()

        SyncCtl.EnterLock("EventQueueSelfThread::Dispose")
        Try
            moList.Clear()
        Finally
            SyncCtl.ExitLock("EventQueueSelfThread::Dispose")
        End Try
    End Sub


    Public Overrides Sub Enqueue(ByVal poMsg As T, ByVal piPriority As Integer)
        SyncCtl.EnterLock("EventQueueSelfThread::Enqueue")
        Try
            moList.Add(poMsg)
            If (Not mbAsyncThread) Then
                mbAsyncThread = OnAsyncThread()
            End If
        Finally
            SyncCtl.ExitLock("EventQueueSelfThread::Enqueue")
        End Try
    End Sub

    Public Overrides Sub EnqueueRange(ByVal poMsgs As System.Collections.Generic.IEnumerable(Of T), ByVal piPriority As Integer)
        SyncCtl.EnterLock("EventQueueSelfThread::EnqueueRange")
        Try
            moList.AddRange(poMsgs)
            If (Not mbAsyncThread) Then
                mbAsyncThread = OnAsyncThread()
            End If
        Finally
            SyncCtl.ExitLock("EventQueueSelfThread::EnqueueRange")
        End Try
    End Sub

    Public Overrides ReadOnly Property Count() As Integer
        Get
            ' Only messages not yet handed to the callback are counted.
            Return moList.Count
        End Get
    End Property

    ''' <summary>
    ''' An empty list returns False, so the caller marks dispatch idle. A non-empty one becomes the
    ''' batch, and moList restarts empty.
    ''' </summary>
    Private Function OnAsyncThread() As Boolean
        If (moList.Count > 0) Then
            Dim oNewList As List(Of T)

            ' Swap
            oNewList = moList
            moList = New List(Of T)

            mbAsyncThread = True
            moCallbacks.Invoke(oNewList)

            ' A CallbackComplete made inside the callback may already have changed the flag.
            Return mbAsyncThread
        End If

        Return False
    End Function

    ''' <summary>
    ''' Must be called once per delivered batch. Until then, newly enqueued messages only
    ''' accumulate.
    ''' </summary>
    Public Sub CallbackComplete(ByVal pbContinue As Boolean)
        SyncCtl.EnterLock("EventQueueSelfThread::CallbackComplete")
        Try
            If (pbContinue) Then
                mbAsyncThread = OnAsyncThread()
            Else
                mbAsyncThread = False
            End If
        Finally
            SyncCtl.ExitLock("EventQueueSelfThread::CallbackComplete")
        End Try
    End Sub
End Class
End Namespace
