Imports System.Threading

''' <summary>
''' Counters of the host's work: subscribed accounts and markets, account, order and market updates
''' received, and order round trips per exchange and request kind. While performance tracing is on
''' (the "Performance_TraceLevelSwitch" switch) it writes them every minute under the "Performance"
''' category and starts the update counts and round trips afresh.
''' </summary>
Friend Class Performance
    Implements IDisposable

    Private Const mciIntervalMs As Integer = 60000

    Private miAccountCount As Integer
    Private miMarketCount As Integer
    Private miAccountUpdates As Integer
    Private miOrderUpdates As Integer
    Private miMarketUpdates As Integer
    ' Key "ExchangeID ResponsePending" to {count, total ms, max ms}.
    Private ReadOnly moOrderSpeed As New Dictionary(Of String, Long())
    Private moTimer As Timer

    Public Sub New()
        moTimer = New Timer(AddressOf OnTimer, Nothing, mciIntervalMs, mciIntervalMs)
    End Sub

#Region " Counters "

    Public Sub IncrementAccountCount()
        Interlocked.Increment(miAccountCount)
    End Sub

    Public Sub DecrementAccountCount()
        Interlocked.Decrement(miAccountCount)
    End Sub

    Public Sub IncrementMarketCount()
        Interlocked.Increment(miMarketCount)
    End Sub

    Public Sub DecrementMarketCount()
        Interlocked.Decrement(miMarketCount)
    End Sub

    Public Sub IncrementAccountUpdates()
        Interlocked.Increment(miAccountUpdates)
    End Sub

    Public Sub IncrementOrderUpdates()
        Interlocked.Increment(miOrderUpdates)
    End Sub

    Public Sub IncrementMarketUpdates()
        Interlocked.Increment(miMarketUpdates)
    End Sub

    ''' <summary>
    ''' Records one order round trip of plMilliseconds for the exchange and request kind.
    ''' </summary>
    Public Sub UpdateOrderSpeed(ByVal plMilliseconds As Long, ByVal psExchangeID As String, ByVal penResponsePending As ResponsePending)
        Dim lsKey As String = psExchangeID & " " & penResponsePending.ToString
        SyncLock moOrderSpeed
            Dim llSpeed() As Long = Nothing
            If Not moOrderSpeed.TryGetValue(lsKey, llSpeed) Then
                llSpeed = New Long(2) {}
                moOrderSpeed(lsKey) = llSpeed
            End If
            llSpeed(0) += 1
            llSpeed(1) += plMilliseconds
            llSpeed(2) = Math.Max(llSpeed(2), plMilliseconds)
        End SyncLock
    End Sub

#End Region

    Private Sub OnTimer(ByVal poState As Object)
        Try
            If Not Tracing.TracePerformance Then Return

            Dim loText As New StringBuilder
            loText.AppendFormat("Accounts: {0}, Markets: {1}, Updates in {2}s: Accounts {3}, Orders {4}, Markets {5}", _
                miAccountCount, miMarketCount, mciIntervalMs \ 1000, _
                Interlocked.Exchange(miAccountUpdates, 0), Interlocked.Exchange(miOrderUpdates, 0), Interlocked.Exchange(miMarketUpdates, 0))
            SyncLock moOrderSpeed
                For Each loPair As KeyValuePair(Of String, Long()) In moOrderSpeed
                    loText.AppendFormat(", Order speed [{0}]: {1} x avg {2}ms max {3}ms", loPair.Key, loPair.Value(0), loPair.Value(1) \ loPair.Value(0), loPair.Value(2))
                Next
                moOrderSpeed.Clear()
            End SyncLock
            Trace.WriteLine("Performance::OnTimer " & loText.ToString, "Performance")
        Catch ex As Exception
            Trace.WriteLine("Performance::OnTimer Error: " & ex.ToString, "Error")
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If moTimer IsNot Nothing Then
            moTimer.Dispose()
            moTimer = Nothing
        End If
    End Sub

End Class
