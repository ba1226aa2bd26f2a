' Provides a named exclusive lock that records which tags hold it and traces long waits, a helper
' for stopping threads and shutting down Trace, a high-resolution stopwatch, and a trading-date
' calculator. SyncController wraps one Monitor object: EnterLock and TryEnterLock push a tag onto
' a stack and append it to a text list, and ExitLock pops them before releasing the monitor, so
' each enter must be paired with an ExitLock using the same tag in reverse order. EnterLock times
' its own blocking with PerformanceTimer and writes escalating warnings and errors to Trace.
' TradeDate is built once from a default day-change time and an exceptions string, then maps any
' timestamp to the trading day it belongs to.
Imports System.Threading
Imports System.Runtime.InteropServices

Namespace T4

''' <summary>
''' One Monitor-based lock per instance; Name only labels trace output so that several controllers
''' can be told apart in logs.
''' </summary>
Public Class SyncController
  ''' <summary>
  ''' Milliseconds the first, silent attempt in EnterLock waits; only when it fails does the timed
  ''' and logged retry loop start.
  ''' </summary>
  Private Const cInitialTimeout As Integer = 1

  Public ReadOnly Name As String

  Public Sub New(ByVal psName As String)
    MyBase.New()

    Me.Name = psName

  End Sub

  ''' <summary>
  ''' The monitor object every method locks, pulses or waits on; it is never exposed, so outside
  ''' code can only take the lock through this class.
  ''' </summary>
  Private ReadOnly moSyncRoot As New Object
  Private moLockOwner As Thread
  ''' <summary>
  ''' Tags of the current holder joined as "tag, " text, kept alongside moLockOwnerTags so other
  ''' threads can read who blocks them as one string.
  ''' </summary>
  Private msLockOwnerTag As String
  ''' <summary>
  ''' Stack of tags, one entry per nested enter on the owning thread; ExitLock pops the last entry.
  ''' </summary>
  Private moLockOwnerTags As New List(Of String)

  ''' <summary>
  ''' Both this and EnterReadLock go through EnterLock and take the same exclusive monitor, so two
  ''' readers still block each other.
  ''' </summary>
  Public Sub EnterWriteLock(ByVal psTag As String, Optional ByVal piTimeout As Integer = -1)
    EnterLock(psTag)
  End Sub

  Public Sub EnterReadLock(ByVal psTag As String, Optional ByVal piTimeout As Integer = -1)
    EnterLock(psTag)
  End Sub

  ''' <summary>
  ''' Timeout 0 returns at once; on success it records the owner and tag exactly like EnterLock, so
  ''' a matching ExitLock is required.
  ''' </summary>
  Public Function TryEnterLock(ByVal psTag As String) As Boolean
    Dim lbLocked As Boolean = Monitor.TryEnter(moSyncRoot, 0)
    If lbLocked Then
      moLockOwner = System.Threading.Thread.CurrentThread
      moLockOwnerTags.Add(psTag)
      msLockOwnerTag &= psTag & ", "
    End If
    Return lbLocked
  End Function

  <Obsolete("Do not use", True)> _
  Public Function TryEnterLock(ByVal psTag As String, ByVal piMillisecondsTimeout As Integer) As Boolean
    Dim lbLocked As Boolean = Monitor.TryEnter(moSyncRoot, piMillisecondsTimeout)
    If lbLocked Then
      moLockOwner = System.Threading.Thread.CurrentThread
      moLockOwnerTags.Add(psTag)
      msLockOwnerTag &= psTag & ", "
    End If
    Return lbLocked
  End Function

  ''' <summary>
  ''' Blocks until the monitor is held, logging when the wait grows long, then records the calling
  ''' thread and pushes psTag.
  ''' </summary>
  Public Sub EnterLock(ByVal psTag As String)
    Dim lbLocked As Boolean
    ' Snapshot of the holder's tags taken before trying, so the success message can name who was
    ' blocking even after that holder has left.
    Dim lsLastBlocker As String = msLockOwnerTag

    lbLocked = Monitor.TryEnter(moSyncRoot, cInitialTimeout)
    If Not lbLocked Then
      Dim loLockTimer As New PerformanceTimer(True)
      Dim liLastBlockingLogged As Integer
      Dim lsPrevLockOwnerTag As String
      Dim liLockTimeout As Integer

      liLastBlockingLogged = 0
      lsPrevLockOwnerTag = msLockOwnerTag
      If Not String.IsNullOrEmpty(lsPrevLockOwnerTag) Then
        lsLastBlocker = lsPrevLockOwnerTag
      End If

      ' After the 1 ms attempt, each retry waits 10 ms, so the tag list and the timing checks are
      ' refreshed about every 10 ms.
      liLockTimeout = 10
      Do While Not lbLocked
        lbLocked = Monitor.TryEnter(moSyncRoot, liLockTimeout)
        ' StopMilliseconds measures from the timer's start without resetting it, so this is the
        ' total time blocked so far; the +1 keeps it at least 1 ms.
        Dim liWaitTime As Integer = CInt(loLockTimer.StopMilliseconds) + 1
        If lbLocked Then
          Trace.WriteLine(String.Format("SyncController::EnterLock [{0}] Thread [{1}, {2}] Tag [{3}] lock obtained after {4}ms. Was locked by [{5}]", _
                                        Me.Name, _
                                        Thread.CurrentThread.GetHashCode.ToString, _
                                        Thread.CurrentThread.Name, _
                                        psTag, _
                                        liWaitTime, _
                                        lsLastBlocker), _
                          "Warning")
        Else
          ' Only a non-empty tag text replaces lsLastBlocker, so a brief moment with no holder
          ' doesn't erase the last known blocker.
          lsPrevLockOwnerTag = msLockOwnerTag
          If Not String.IsNullOrEmpty(lsPrevLockOwnerTag) Then
            lsLastBlocker = lsPrevLockOwnerTag
          End If

          Dim loLockOwnerThread As Thread = moLockOwner

          Dim lsCurOwn As String
          ' Past 5 s errors with the caller's stack are written; from 1 s to 5 s lighter warnings
          ' are written; below 1 s nothing is logged.
          If liWaitTime > 5000 Then
            If loLockOwnerThread IsNot Nothing Then
              lsCurOwn = String.Format("[{0}, {1}]", loLockOwnerThread.GetHashCode.ToString, loLockOwnerThread.Name)
            Else
              lsCurOwn = "<error>"
            End If
            ' Throttles error lines to one per second: logged at 5,050 ms, the next comes only
            ' above 6,050 ms. The warning tier shares liLastBlockingLogged, so a warning at 4,990
            ' ms delays the first error until past 5,990 ms.
            If liWaitTime > liLastBlockingLogged + 1000 Then
              Trace.WriteLine(String.Format("SyncController::EnterLock [{0}] Thread [{1}, {2}] Tag [{3}] unable to obtain lock after {4}ms.{7}Lock owner: {5} {8}, Last blocked by: {9}{7}My stack: {6}", _
                                            Me.Name, _
                                            Thread.CurrentThread.GetHashCode.ToString, _
                                            Thread.CurrentThread.Name, _
                                            psTag, _
                                            liWaitTime, _
                                            lsCurOwn, _
                                            Environment.StackTrace, _
                                            Environment.NewLine, _
                                            msLockOwnerTag, _
                                            lsLastBlocker), _
                              "Error")
              liLastBlockingLogged = liWaitTime
            End If
          ElseIf liWaitTime > 1000 Then
            If loLockOwnerThread IsNot Nothing Then
              lsCurOwn = String.Format("[{0}, {1}]", loLockOwnerThread.GetHashCode.ToString, loLockOwnerThread.Name)
            Else
              lsCurOwn = "<error>"
            End If
            ' Throttles warnings to one per 100 ms: logged at 1,020 ms, the next comes only above
            ' 1,120 ms.
            If liWaitTime > liLastBlockingLogged + 100 Then
              Trace.WriteLine(String.Format("SyncController::EnterLock [{0}] Thread [{1}, {2}] Tag [{3}] unable to obtain lock after {4}ms.{6}Lock owner: {5}, Last blocked by: {7}", _
                                            Me.Name, _
                                            Thread.CurrentThread.GetHashCode.ToString, _
                                            Thread.CurrentThread.Name, _
                                            psTag, _
                                            liWaitTime, _
                                            lsCurOwn, _
                                            Environment.NewLine, _
                                            lsLastBlocker), _
                              "Warning")
              liLastBlockingLogged = liWaitTime
            End If
          End If
        End If
      Loop
    End If

    ' Reached on both the fast and the slow path; because Monitor is reentrant, a nested EnterLock
    ' on the owning thread gets here at once and pushes a second tag.
    moLockOwner = System.Threading.Thread.CurrentThread

    moLockOwnerTags.Add(psTag)
    msLockOwnerTag &= psTag & ", "

  End Sub

  ''' <summary>
  ''' Pops the most recent tag, trims the tag text, clears the owner when the stack empties, then
  ''' releases one level of the monitor.
  ''' </summary>
  Public Sub ExitLock(ByVal psTag As String)
    Dim liLockedIndex As Integer
    If moLockOwnerTags.Count = 0 Then
      Trace.WriteLine(String.Format("SyncController::ExitLock [{0}] Tag [{1}] Called without previous EnterLock!", Me.Name, psTag), "Error")
    Else
      Dim lsLastTag As String = moLockOwnerTags(moLockOwnerTags.Count - 1)
      ' A mismatched tag is only logged; the last entry is still popped, so the stack depth keeps
      ' matching the monitor's nesting count.
      If lsLastTag <> psTag Then
        Trace.WriteLine(String.Format("SyncController::ExitLock [{0}] Tag [{1}] Called but last tag is [{2}]!", Me.Name, psTag, lsLastTag), "Error")
      End If
      moLockOwnerTags.RemoveAt(moLockOwnerTags.Count - 1)
      If moLockOwnerTags.Count = 0 Then
        moLockOwner = Nothing
      End If
      ' Cuts the text at the last occurrence of psTag, removing it and everything after it: "A, B,
      ' " exiting "B" gives index 3 and leaves "A, ".
      liLockedIndex = msLockOwnerTag.LastIndexOf(psTag)
      If liLockedIndex >= 0 Then
        msLockOwnerTag = Left(msLockOwnerTag, liLockedIndex)
      End If
    End If

    ' Runs on every path, including when no tag was recorded, so one call always releases exactly
    ' one monitor level.
    Monitor.Exit(moSyncRoot)
  End Sub

  ''' <summary>
  ''' Like Monitor.Pulse, the caller must already hold the lock through EnterLock or TryEnterLock.
  ''' </summary>
  Public Sub Pulse()
    Monitor.Pulse(moSyncRoot)
  End Sub

  Public Sub PulseAll()
    Monitor.PulseAll(moSyncRoot)
  End Sub

  ''' <summary>
  ''' Releases the monitor until pulsed and then takes it back; the owner and tag fields are left as
  ''' they were during the wait.
  ''' </summary>
  Public Function Wait() As Boolean
    Return Monitor.Wait(moSyncRoot)
  End Function

  ''' <summary>
  ''' Returns False when piTimeout ms passed before the thread was pulsed and took the lock back.
  ''' </summary>
  Public Function Wait(ByVal piTimeout As Integer) As Boolean
    Return Monitor.Wait(moSyncRoot, piTimeout)
  End Function

End Class

Public Class ThreadUtil
  ''' <summary>
  ''' Uses a 10,000 ms grace period for the thread to finish on its own.
  ''' </summary>
  Public Shared Sub StopThread(ByRef poThread As Threading.Thread)
    StopThread(poThread, 10000)
  End Sub

  ''' <summary>
  ''' Joins for up to piTimeout ms, then calls Abort; errors from either step are swallowed so the
  ''' method always finishes.
  ''' </summary>
  Public Shared Sub StopThread(ByRef poThread As Threading.Thread, ByVal piTimeout As Integer)
    Try
      If poThread IsNot Nothing Then
        poThread.Join(piTimeout)
      End If
    Catch ex As Exception
      ' ok
    End Try

    Try
      If poThread IsNot Nothing Then
        poThread.Abort()
      End If
    Catch ex As Exception
      ' ok
    End Try

    ' ByRef, so the caller's own variable is set to Nothing and the same thread reference can't be
    ' stopped twice.
    poThread = Nothing
  End Sub

  ''' <summary>
  ''' HandleProcessCorruptedStateExceptions lets the bare Catch below also take corrupted-state
  ''' exceptions thrown while disposing listeners.
  ''' </summary>
  <System.Security.SecurityCritical(), System.Runtime.ExceptionServices.HandleProcessCorruptedStateExceptionsAttribute()> _
  Public Shared Sub ShutdownTrace()
    ' Pauses before and after removing listeners, giving other threads a second to finish writing
    ' their trace lines.
    Thread.Sleep(1000)
    Try
      ' Walks backwards so RemoveAt doesn't shift the indexes still to be visited; each listener
      ' is removed before it is disposed.
      For liIndex As Integer = Trace.Listeners.Count - 1 To 0 Step -1
        Dim loListener As TraceListener
        loListener = Trace.Listeners(liIndex)
        Trace.Listeners.RemoveAt(liIndex)
        loListener.Dispose()
      Next
    Catch
      ' ok
    End Try
    Thread.Sleep(1000)
  End Sub

End Class

''' <summary>
''' Stopwatch over the Windows performance counter: Start stores a raw count, Stop computes the
''' elapsed ticks and milliseconds, and the StopXxx functions do both in one call.
''' </summary>
Public Class PerformanceTimer
#Region "DLL Imports"
  <DllImport("kernel32.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
  Private Shared Function QueryPerformanceFrequency(ByRef frequency As Long) As Integer
  End Function

  <DllImport("kernel32.dll", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
  Private Shared Function QueryPerformanceCounter(ByRef tick As Long) As Integer
  End Function
#End Region ' DLL Imports

  Public Shared ReadOnly TicksPerSecond As Long
  Private _start As Long
  Private _stop As Long
  Private _ElapsedTicks As Long ' high resolution time difference measured between calls to Start() and Stop() 
  Private _ElapsedMilliseconds As Decimal ' time difference measured between calls to Start() and Stop() 

  Shared Sub New()
    ' Fills the shared frequency once per process; it stays 0 when the counter isn't available,
    ' which both constructors check.
    QueryPerformanceFrequency(PerformanceTimer.TicksPerSecond)
  End Sub
  Public Sub New()
    MyBase.New()
    ' Check in the case high res timer is not available
    If PerformanceTimer.TicksPerSecond = 0 Then
      Throw New InvalidOperationException("Computer does not support high resolution timing.")
    End If
  End Sub

  Public Sub New(ByVal pbAutoStart As Boolean)
    MyBase.New()

    ' Check in the case high res timer is not available
    If PerformanceTimer.TicksPerSecond = 0 Then
      Throw New InvalidOperationException("Computer does not support high resolution timing.")
    End If

    If pbAutoStart Then
      Me.Start()
    End If
  End Sub

#Region "Properties"
  Public ReadOnly Property [StartTime]() As Long
    Get
      Return Me._start
    End Get
  End Property

  Public ReadOnly Property [ElapsedTicks]() As Long
    Get
      Return Me._ElapsedTicks
    End Get
  End Property

  Public ReadOnly Property [ElapsedMicroseconds]() As Decimal
    Get
      Return (Me._ElapsedMilliseconds * 1000D)
    End Get
  End Property
  Public ReadOnly Property [ElapsedMilliseconds]() As Decimal
    Get
      Return Me._ElapsedMilliseconds
    End Get
  End Property
  Public ReadOnly Property [ElapsedSeconds]() As Decimal
    Get
      Return (Me._ElapsedMilliseconds / 1000D)
    End Get
  End Property

  Public ReadOnly Property [ElapsedTimeSpan]() As TimeSpan
    Get
      Return New TimeSpan(Me._ElapsedTicks)
    End Get
  End Property

#End Region ' Properties

#Region "Public Methods"
  Public Sub [Start]()
    QueryPerformanceCounter(Me._start)
  End Sub

  Public Sub [Stop]()
    QueryPerformanceCounter(Me._stop)
    ' Clamped to at least 1 tick. At 10,000,000 ticks per second, 25,000 ticks gives 25,000 /
    ' 10,000,000 * 1000 = 2.5 ms.
    Me._ElapsedTicks = Math.Max(Me._stop - Me._start, 1L)
    Me._ElapsedMilliseconds = (Convert.ToDecimal(Me._ElapsedTicks) / Convert.ToDecimal(PerformanceTimer.TicksPerSecond)) * 1000D
  End Sub

  Public Function StopSeconds() As Decimal
    Me.Stop()
    Return Me.ElapsedSeconds
  End Function

  ''' <summary>
  ''' Stop does not reset _start, so repeated calls give growing totals from the same start, as
  ''' EnterLock's wait loop relies on.
  ''' </summary>
  Public Function StopMilliseconds() As Decimal
    Me.Stop()
    Return Me._ElapsedMilliseconds
  End Function

  Public Function StopTicks() As Long
    Me.Stop()
    Return Me._ElapsedTicks
  End Function

#End Region ' Public Methods

End Class

''' <summary>
''' Maps a timestamp to its trading day: times after the day-change time count toward the next day,
''' and non-trading dates or weekdays are skipped forward.
''' </summary>
Public Class TradeDate
  Private ReadOnly mDayChangeTime As DateTime
  Private ReadOnly mChangeTimeWeekDays As New Dictionary(Of DayOfWeek, DateTime)
  Private ReadOnly mChangeTimeDays As New Dictionary(Of DateTime, DateTime)
  Private ReadOnly mNonTradingWeekDays As New HashSet(Of DayOfWeek)
  Private ReadOnly mNonTradingDays As New HashSet(Of DateTime)

  Public Sub New(ByVal pDayChangeTime As DateTime, ByVal pExceptions As String)
    mDayChangeTime = pDayChangeTime
    ' Entries are "key=value" separated by ";". The key is a case-insensitive weekday abbreviation
    ' or a date, and the value is either a change time or text starting with "N".
    For Each lsException As String In pExceptions.Split(New Char() {";"c})
      Dim lasEx As String() = lsException.Split(New Char() {"="c})
      If lasEx.Length = 2 Then
        Select Case lasEx(0).ToLower
          Case "mon" : ParseExceptionWeekDay(lasEx(1), DayOfWeek.Monday)
          Case "tue" : ParseExceptionWeekDay(lasEx(1), DayOfWeek.Tuesday)
          Case "wed" : ParseExceptionWeekDay(lasEx(1), DayOfWeek.Wednesday)
          Case "thu" : ParseExceptionWeekDay(lasEx(1), DayOfWeek.Thursday)
          Case "fri" : ParseExceptionWeekDay(lasEx(1), DayOfWeek.Friday)
          Case "sat" : ParseExceptionWeekDay(lasEx(1), DayOfWeek.Saturday)
          Case "sun" : ParseExceptionWeekDay(lasEx(1), DayOfWeek.Sunday)
          Case Else
            If IsDate(lasEx(0)) Then
              ParseExceptionDay(lasEx(1), CDate(lasEx(0)))
            End If
        End Select
      Else
        ' The whole exceptions string is logged, not the failing entry; an empty string splits
        ' into one empty entry and is logged here.
        Trace.WriteLine(String.Format("TradeDate(), Exception in invalid format: '{0}'", pExceptions), "Error")
      End If
    Next
  End Sub

  Private Sub ParseExceptionWeekDay(ByVal pEx As String, ByVal pDOW As DayOfWeek)
    ' Only an uppercase "N" at the start marks the day as non-trading; any other value is used
    ' when it parses as a date or time, and ignored otherwise.
    If Left(pEx, 1) = "N" Then
      mNonTradingWeekDays.Add(pDOW)
    ElseIf IsDate(pEx) Then
      mChangeTimeWeekDays(pDOW) = CDate(pEx)
    End If
  End Sub

  Private Sub ParseExceptionDay(ByVal pEx As String, ByVal pDay As Date)
    If Left(pEx, 1) = "N" Then
      mNonTradingDays.Add(pDay)
    ElseIf IsDate(pEx) Then
      mChangeTimeDays(pDay) = CDate(pEx)
    End If
  End Sub

  ''' <summary>
  ''' Chooses the change time from a specific-date override, else a weekday override, else the
  ''' default. Only its time of day counts.
  ''' </summary>
  Public Function GetTradeDate(ByVal pDateTime As Date) As Date
    Dim ldChangeTime As Date
    Dim ldTradeDate As Date = pDateTime.Date
    ldChangeTime = mDayChangeTime
    ' Both overrides are looked up by the input's own date and weekday, not by the trade date
    ' after rollover.
    If mChangeTimeDays.Count > 0 AndAlso mChangeTimeDays.ContainsKey(pDateTime.Date) Then
      ldChangeTime = mChangeTimeDays(pDateTime.Date)
    ElseIf mChangeTimeWeekDays.Count > 0 AndAlso mChangeTimeWeekDays.ContainsKey(pDateTime.DayOfWeek) Then
      ldChangeTime = mChangeTimeWeekDays(pDateTime.DayOfWeek)
    End If
    ' Strictly later moves to the next day, so a time equal to the change time stays on the same
    ' date. With 17:00, Friday 18:00 becomes Saturday.
    If pDateTime > pDateTime.Date.Add(ldChangeTime.TimeOfDay) Then
      ldTradeDate = ldTradeDate.AddDays(1.0)
    End If

    Try
      Dim lbAgain As Boolean = True
      ' Keeps stepping one day forward until the date is neither a listed non-trading date nor a
      ' non-trading weekday; with Saturday and Sunday marked "N", the Saturday above becomes
      ' Monday.
      While lbAgain
        lbAgain = False
        If mNonTradingDays.Count > 0 AndAlso mNonTradingDays.Contains(ldTradeDate) Then
          ldTradeDate = ldTradeDate.AddDays(1.0)
          lbAgain = True
        ElseIf mNonTradingWeekDays.Count > 0 AndAlso mNonTradingWeekDays.Contains(ldTradeDate.DayOfWeek) Then
          ldTradeDate = ldTradeDate.AddDays(1.0)
          lbAgain = True
        End If
      End While
    Catch ex As Exception
      Trace.WriteLine(String.Format("TradeDate.GetTradeDate(), Error: {0}", ex), "Error")
    End Try

    Return ldTradeDate
  End Function
End Class

End Namespace
