' Holds the mutable per-market state that ChartDataWriter keeps between calls. This covers the
' last price definition, the open bar or tick-change run, the pending TPO set, quote and session
' values, and the Last* fields. GetMarketState creates one instance per market ID and returns that
' same object on later calls. The Aggregate methods and SaveTPO update it in place, and the
' SaveCurrent* methods read it when they flush.
Option Compare Binary
Option Explicit On
Option Strict On


Namespace T4
  Public Class ChartDataState
    ''' <summary>
    ''' Read-only; GetMarketState compares it with the requested ID to decide whether its cached
    ''' state can be reused.
    ''' </summary>
    Public ReadOnly MarketID As String
    Public Numerator As Integer = 0
    Public Denominator As Integer = 0
    Public PriceCode As String = ""
    Public TickValue As Double = 0.0
    Public LastTTV As Integer = 0
    Public LastTimeTicks As Long = 0
    Public LastTicks As Integer = 0
    Public TradeVolume As Integer = 0
    Public AtBidOrOffer As BuySell = BuySell.Undefined
    Public DueToSpread As Boolean = False
    ''' <summary>
    ''' Starts at 0, so the first AggregateTrade for a market sees a different start time and calls
    ''' SaveCurrentBar on this default state before filling it.
    ''' </summary>
    Public BarStartTime As Long = 0
    Public BarCloseTime As Long = 0
    Public BarOpenTicks As Integer = 0
    Public BarHighTicks As Integer = 0
    Public BarLowTicks As Integer = 0
    ''' <summary>
    ''' AggregateTickChange reuses the Bar fields for a run of trades at one price, with this field
    ''' as that price. Because it defaults to 0, a first trade at 0 ticks extends the empty run
    ''' instead of starting a new one.
    ''' </summary>
    Public BarCloseTicks As Integer = 0
    Public BarVolume As Integer = 0
    Public BarBidVolume As Integer = 0
    Public BarOfferVolume As Integer = 0
    Public BarTrades As Integer = 0
    Public BarTradesAtBid As Integer = 0
    Public BarTradesAtOffer As Integer = 0
    ''' <summary>
    ''' Stays Nothing until AggregateTPO or SaveTPO first creates it. It is keyed by price in ticks,
    ''' with one entry per price level in the current TPO period.
    ''' </summary>
    Public PendingTPOs As Dictionary(Of Integer, ChartFormat.TPOValue)
    ''' <summary>
    ''' Starts at 0 like BarStartTime, so the first TPO call for a market flushes the default state
    ''' through SaveCurrentTPOSet.
    ''' </summary>
    Public TPOStartTime As Long = 0
    Public TPOOpenTicks As Integer = 0
    Public TPOCloseTicks As Integer = 0
    ''' <summary>
    ''' Lowest price in the current TPO set. It is reset to the first price when a new set starts
    ''' and only moves down afterwards.
    ''' </summary>
    Public TPOBaseTicks As Integer = 0
    Public TPOPriceTicks As Integer = 0
    Public TPOVolume As Integer = 0
    Public TPOVolumeAtBid As Integer = 0
    Public TPOVolumeAtOffer As Integer = 0
    Public TPOIsOpening As Boolean = False
    Public TPOIsClosing As Boolean = False
    Public BidTicks As Integer = 0
    Public BidRealVolume As Integer = 0
    Public BidImpliedVolume As Integer = 0
    Public OfferTicks As Integer = 0
    Public OfferRealVolume As Integer = 0
    Public OfferImpliedVolume As Integer = 0
    Public Mode As MarketMode = MarketMode.Undefined
    Public SettlementTicks As Integer = 0
    Public SettlementHeldTicks As Integer = 0
    Public ClearedVolume As Integer = 0
    Public OpenInterest As Integer = 0
    Public VWAP As Integer = 0
    Public RFQBuySell As BuySell = BuySell.Undefined
    Public RFQVolume As Integer = 0
    Public LastBarStartTime As Long = 0
    Public LastBarLowTicks As Integer = 0
    Public LastTPOStartTime As Long = 0
    Public LastTPOBaseTicks As Integer = 0
    Public LastBidTicks As Integer = 0
    Public Sub New(ByVal psMarketID As String)
      MarketID = psMarketID
    End Sub
  End Class
End Namespace
