Namespace T4
''' <summary>
''' One worker delivers everything queued at each wakeup as one batch, in enqueue order.
''' </summary>
Public Class EventQueueLockFreeThread
    Inherits EventQueue

    Private moQueue As New LockFreeQueue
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

    Public Overrides Sub Dispose()
        MyBase.Dispose()

        mbQuit = True
        If (moThread IsNot Nothing) Then
            ' Dispose drops pending messages before waking the worker; JoinAndDispose keeps them.
            moQueue.Clear()
            moWaitHandle.Set()
            ThreadUtil.StopThread(moThread)
        End If
    End Sub


    Public Overloads Overrides Sub Enqueue(ByVal poMsg As Object)
        moQueue.Enqueue(poMsg)

        ' Signal thread
        moWaitHandle.Set()
    End Sub

    Public Overloads Overrides Sub EnqueueRange(ByVal poMsgs As ICollection)
        moQueue.EnqueueRange(poMsgs)

        ' Signal thread
        moWaitHandle.Set()
    End Sub


    Public Overrides ReadOnly Property Count() As Integer
        Get
            Return -1
        End Get
    End Property


    Private Sub OnThread()
        Dim iCount As Integer = 0
        Dim oCollection As ICollection
        Dim oArrayList As ArrayList


        ' Several Sets before a wait merge into one wakeup. That is enough because DequeueAll
        ' takes everything linked so far.
        ' Runs at least once, so messages queued before a quick JoinAndDispose are delivered.
        Do
            ' Wait for a signal; no wait once quitting, so the final passes cannot block.
            If (Not mbQuit) Then moWaitHandle.WaitOne()

            ' Get the next collection
            oCollection = moQueue.DequeueAll

            ' Quick check for cancel
            If (oCollection Is Nothing) Then
                iCount = 0
            Else
                iCount = 1

                ' Copy queue into an array
                oArrayList = New ArrayList
                ' DequeueAll returns IEnumerable but OnMessages takes ICollection, so the batch is
                ' copied into an ArrayList.
                Dim oObject As Object

                For Each oObject In oCollection
                    oArrayList.Add(oObject)
                Next

                ' Runs on the worker thread; the next batch is not taken until the callback
                ' returns.
                moCallbacks(oArrayList)
            End If
        Loop While (Not mbQuit OrElse iCount > 0)
    End Sub
End Class
End Namespace
