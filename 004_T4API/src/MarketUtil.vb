''' <summary>
''' Shared helpers for markets: depth subscription levels, trade dates and contract kinds.
''' </summary>
Public Class MarketUtil

    Private Sub New()
    End Sub

#Region " Depth "

    ''' <summary>
    ''' Orders the depth buffers by how much they deliver: none, trades only, the trade feeds from
    ''' slow to fast, the smart depth buffers from slow to fast, then every update.
    ''' </summary>
    Private Shared Function Rank(ByVal penBuffer As DepthBuffer) As Integer
        Select Case penBuffer
            Case DepthBuffer.NoSubscription : Return 0
            Case DepthBuffer.TradeOnly : Return 1
            Case DepthBuffer.SlowTrade : Return 2
            Case DepthBuffer.SmartTrade : Return 3
            Case DepthBuffer.FastTrade : Return 4
            Case DepthBuffer.SlowSmart : Return 5
            Case DepthBuffer.Smart : Return 6
            Case DepthBuffer.FastSmart : Return 7
            Case Else : Return 8
        End Select
    End Function

    ''' <summary>
    ''' The current buffer when it delivers at least the required one, otherwise the required one.
    ''' </summary>
    Public Shared Function DepthSubscribeAtLeast(ByVal penRequired As DepthBuffer, ByVal penCurrent As DepthBuffer) As DepthBuffer
        If Rank(penCurrent) >= Rank(penRequired) Then Return penCurrent
        Return penRequired
    End Function

    ''' <summary>
    ''' The larger of the required and the current number of levels.
    ''' </summary>
    Public Shared Function DepthSubscribeAtLeast(ByVal penRequired As DepthLevels, ByVal penCurrent As DepthLevels) As DepthLevels
        If penCurrent >= penRequired Then Return penCurrent
        Return penRequired
    End Function

    ''' <summary>
    ''' True when the buffer penCheckIn already delivers what penCheckFor asks for.
    ''' </summary>
    Public Shared Function IsDepthBufferSet(ByVal penCheckFor As DepthBuffer, ByVal penCheckIn As DepthBuffer) As Boolean
        Return Rank(penCheckIn) >= Rank(penCheckFor)
    End Function

    ''' <summary>
    ''' True for the buffers that carry an explicit trade feed.
    ''' </summary>
    Public Shared Function IsDepthTradeFeed(ByVal penDepthBuffer As DepthBuffer) As Boolean
        Select Case penDepthBuffer
            Case DepthBuffer.TradeOnly, DepthBuffer.SlowTrade, DepthBuffer.SmartTrade, DepthBuffer.FastTrade
                Return True
        End Select
        Return False
    End Function

#End Region

#Region " Contracts "

    ''' <summary>
    ''' The trade date of pdNow for a contract whose day changes at pdDayChangeTime, with the
    ''' exceptions read by TradeDate ("mon=17:00;12/24/2024=N").
    ''' </summary>
    Public Shared Function GetTradeDate(ByVal pdDayChangeTime As Date, ByVal psExceptions As String, ByVal pdNow As Date) As Date
        Return New TradeDate(pdDayChangeTime, If(psExceptions, "")).GetTradeDate(pdNow)
    End Function

    Public Shared Function IsEMiniContract(ByVal psDescription As String) As Boolean
        If psDescription Is Nothing Then Return False
        Return psDescription.IndexOf("E-mini", StringComparison.OrdinalIgnoreCase) >= 0 OrElse _
               psDescription.IndexOf("Emini", StringComparison.OrdinalIgnoreCase) >= 0
    End Function

#End Region

End Class
