#If _MyType <> "Empty" Then

Imports System.Threading

Namespace T4
''' <summary>
''' Typed base for queues that hand batches to moCallbacks. Subclasses choose the delivery thread.
''' </summary>
Public MustInherit Class EventQueue(Of T)
    Implements IDisposable

    Public Delegate Sub OnMessages(ByVal poMsgs As IEnumerable(Of T))

    ' Members
    Public ReadOnly Name As String
    Protected ReadOnly moCallbacks As OnMessages
    Protected ReadOnly SyncCtl As SyncController

    Public Sub New(ByVal psName As String, ByVal poCallbacks As OnMessages)

        ' Checked once here, so subclasses invoke moCallbacks without null checks.
        If (poCallbacks Is Nothing) Then
            Throw New Exception("Callback cannot be Nothing")
        End If

        moCallbacks = poCallbacks

        Name = psName
        SyncCtl = New SyncController(String.Format("EventQueue-{0}", Name))
    End Sub

    Public MustOverride Sub Enqueue(ByVal poMsg As T, ByVal piPriority As Integer)
    Public MustOverride Sub EnqueueRange(ByVal poMsgs As IEnumerable(Of T), ByVal piPriority As Integer)
    Public MustOverride ReadOnly Property Count() As Integer

    Public Overridable Sub JoinAndDispose()
        DisposeTimer()
    End Sub

    Public Overridable Sub Dispose() Implements System.IDisposable.Dispose
        DisposeTimer()
    End Sub

    ''' <summary>
    ''' Any exception from disposing the timer is swallowed.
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

    ''' <summary>
    ''' Passes priority 0.
    ''' </summary>
    Public Sub Enqueue(ByVal poMsg As T)
        Enqueue(poMsg, 0)
    End Sub

    Public Sub EnqueueRange(ByVal poMsgs As System.Collections.Generic.IEnumerable(Of T))
        EnqueueRange(poMsgs, 0)
    End Sub

    Private moTimer As Threading.Timer
    ''' <summary>
    ''' Only one timer per queue; a running one is replaced. Times are in milliseconds.
    ''' </summary>
    Public Sub StartTimer(ByVal piDueTime As Integer, ByVal piPeriod As Integer, ByVal poMsg As T)
        If (moTimer IsNot Nothing) Then
            DisposeTimer()
        End If

        ' The lambda captures poMsg and ignores state, so every tick enqueues the same instance
        ' from a thread-pool thread.
        moTimer = New Threading.Timer(Sub(state As Object) Enqueue(poMsg), poMsg, piDueTime, piPeriod)
    End Sub

    Public Sub StopTimer()
        DisposeTimer()
    End Sub
End Class
End Namespace
#End If
