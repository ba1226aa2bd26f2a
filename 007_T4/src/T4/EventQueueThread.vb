' Delivers messages in batches from one dedicated thread, coordinated by the SyncCtl lock and its
' Wait and PulseAll. Enqueue and EnqueueRange add to moList under the lock and pulse. Under the
' same lock, the worker swaps moList for a new list, or waits while it is empty. It then calls the
' callback with the swapped batch outside the lock. JoinAndDispose stops the loop but keeps
' pending messages for the final passes, while Dispose clears them first.
Namespace T4
Public Class EventQueueThread
    Inherits EventQueue

    Private moList As New ArrayList
    Private moThread As New Threading.Thread(AddressOf OnThread)
    Private mbQuit As Boolean = False

    Public Sub New(ByVal psName As String, ByVal poCallbacks As OnMessages)
        MyBase.New(psName, poCallbacks)
        Me.moThread.Name = String.Format("EventQueue-{0}", psName)
        Me.moThread.Start()
    End Sub

    Public Overrides Sub JoinAndDispose()
        MyBase.JoinAndDispose()

        'dont clear the list, just stop the loop
        mbQuit = True
        ' Pulsing under the lock wakes the worker from Wait so it observes mbQuit.
        If (moThread IsNot Nothing) Then
            SyncCtl.EnterLock("EventQueueThread::JoinAndDispose")
            Try
                SyncCtl.PulseAll()
            Finally
                SyncCtl.ExitLock("EventQueueThread::JoinAndDispose")
            End Try
            ThreadUtil.StopThread(moThread)
        End If
    End Sub

    Public Overrides Sub Dispose()
        MyBase.Dispose()

        mbQuit = True
        If (moThread IsNot Nothing) Then
            SyncCtl.EnterLock("EventQueueThread::Dispose")
            Try
                ' Cleared under the lock so the worker's last pass finds an empty list and ends.
                moList.Clear()
                SyncCtl.PulseAll()
            Finally
                SyncCtl.ExitLock("EventQueueThread::Dispose")
            End Try
            ThreadUtil.StopThread(moThread)
        End If
    End Sub

    Public Overrides Sub Enqueue(ByVal poMsg As Object)
        ' Synchronize
        SyncCtl.EnterLock("EventQueueThread::Enqueue")
        Try
            moList.Add(poMsg)
            SyncCtl.PulseAll()
        Finally
            SyncCtl.ExitLock("EventQueueThread::Enqueue")
        End Try
    End Sub

    Public Overrides Sub EnqueueRange(ByVal poMsgs As ICollection)
        ' Synchronize
        SyncCtl.EnterLock("EventQueueThread::EnqueueRange")
        Try
            moList.AddRange(poMsgs)
            SyncCtl.PulseAll()
        Finally
            SyncCtl.ExitLock("EventQueueThread::EnqueueRange")
        End Try
    End Sub

    Public Overrides ReadOnly Property Count() As Integer
        Get
            ' Read without taking the lock, so the value may already be out of date.
            Return moList.Count
        End Get
    End Property

    Private Sub OnThread()
        Dim oNewList As ArrayList
        Dim iCount As Integer = 0

        ' After quit, passes continue until one finds nothing. For example, a last batch of 3
        ' forces one more pass; a batch of 0 ends the loop.
        ' Runs at least once, so messages queued before a quick JoinAndDispose are delivered.
        Do
            SyncCtl.EnterLock("EventQueueThread::OnThread")
            Try
                If (moList.Count > 0) Then
                    ' Swap
                    oNewList = moList
                    moList = New ArrayList
                Else
                    ' Wait for a message
                    If (Not mbQuit) Then
                        ' The wakeup can come while the list is still empty, as with a shutdown
                        ' pulse. The empty batch swapped below is not passed to the callback.
                        SyncCtl.Wait()
                    End If

                    ' Sanity check, still empty ?
                    oNewList = moList
                    moList = New ArrayList
                End If
            Finally
                SyncCtl.ExitLock("EventQueueThread::OnThread")
            End Try

            iCount = oNewList.Count
            If (oNewList.Count > 0) Then
                ' Called outside the lock, so Enqueue can add to the new moList while the callback
                ' runs.
                moCallbacks(oNewList)
            End If
        Loop While (Not mbQuit OrElse iCount > 0)
    End Sub
End Class
End Namespace
