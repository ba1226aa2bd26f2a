' Abstract base for the untyped event queues. It checks and keeps the delivery callback and a
' named SyncController for subclasses, and it can feed a fixed message into the queue from a
' timer. Subclasses supply Enqueue, EnqueueRange and Count, and they call the base JoinAndDispose
' or Dispose so the timer is stopped first.
#If _MyType <> "Empty" Then

Imports System.Threading

Namespace T4
Public MustInherit Class EventQueue
    Implements IDisposable

    Public Delegate Sub OnMessages(ByVal poMsgs As ICollection)

    ' Members
    Public ReadOnly Name As String
    Protected ReadOnly moCallbacks As OnMessages
    Protected ReadOnly SyncCtl As SyncController

    Public Sub New(ByVal psName As String, ByVal poCallbacks As OnMessages)

        If (poCallbacks Is Nothing) Then
            Throw New Exception("Callback cannot be Nothing")
        End If

        moCallbacks = poCallbacks

        Name = psName
        SyncCtl = New SyncController(String.Format("EventQueue-{0}", Name))
    End Sub

    Public MustOverride Sub Enqueue(ByVal poMsg As Object)
    Public MustOverride Sub EnqueueRange(ByVal poMsgs As ICollection)
    Public MustOverride ReadOnly Property Count() As Integer

    Public Overridable Sub JoinAndDispose()
        DisposeTimer()
    End Sub

    Public Overridable Sub Dispose() Implements System.IDisposable.Dispose
        DisposeTimer()
    End Sub

    ''' <summary>
    ''' Stops and drops the timer. Any exception from disposing it is swallowed, so shutdown carries
    ''' on.
    ''' </summary>
    Private Sub DisposeTimer()
        Try
            If (moTimer IsNot Nothing) Then
                moTimer.Dispose()
                moTimer = Nothing
            End If
        Catch oEx As Exception

        End Try
    End Sub

    Private moTimer As Threading.Timer
    ''' <summary>
    ''' Only one timer is kept, so a second call replaces the first. Each tick enqueues the same
    ''' poMsg through the subclass Enqueue, on a thread-pool thread.
    ''' </summary>
    Public Sub StartTimer(ByVal piDueTime As Integer, ByVal piPeriod As Integer, ByVal poMsg As Object)
        If (moTimer IsNot Nothing) Then
            DisposeTimer()
        End If

        moTimer = New Threading.Timer(AddressOf OnTimer, poMsg, piDueTime, piPeriod)
    End Sub

    Private Sub OnTimer(ByVal state As Object)
        Enqueue(state)
    End Sub

    Public Sub StopTimer()
        DisposeTimer()
    End Sub
End Class
End Namespace
#End If
