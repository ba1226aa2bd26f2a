' Base class for chart data writers; the factory returns the binary subclass for T4Bin and the
' text subclass otherwise. It keeps one ChartDataState per market ID, reached through
' GetMarketState, which caches the last state and calls SwitchMarket on market changes when
' consolidated. The public Save* methods resolve the state, run CheckForDataChange for the price
' definition, then merge input into a bar, a same-price run or a TPO set. A period is keyed by
' GetBarStartTime, and the subclass's SaveCurrent* method writes out the previous one when the key
' changes. Dispose writes out whatever is still open for every market.
Option Compare Binary
Option Explicit On
Option Strict On


Namespace T4
  Public MustInherit Class ChartDataWriter
    Implements IDisposable
    ''' <summary>
    ''' One state per market ID. The constructor that takes a market ID seeds it, and GetMarketState
    ''' adds the rest on first use.
    ''' </summary>
    Private moMarketState As New Dictionary(Of String, ChartDataState)

    Public ReadOnly FormatType As ChartDataFormat
    Public ReadOnly DataType As ChartDataType

    Public MustOverride Sub SaveTrade(ByVal psMarketID As String, ByVal pTimeTicks As Long, ByVal pLastTradeVolume As Integer, ByVal pLastTradeTicks As Integer, ByVal pTotalTradedVolume As Integer, ByVal pNumerator As Integer, ByVal pDenominator As Integer, ByVal pPriceCode As String, ByVal pTickValue As Double, ByVal pDueToSpread As Boolean, ByVal pAtBidOrOffer As BuySell)
    Public MustOverride Sub SaveMarketMode(ByVal psMarketID As String, ByVal pTimeTicks As Long, ByVal pMode As MarketMode)
    Public MustOverride Sub SaveQuote(ByVal psMarketID As String, ByVal pTimeTicks As Long, ByVal pBidTicks As Integer, ByVal pBidRealVolume As Integer, ByVal pBidImpliedVolume As Integer, ByVal pOfferTicks As Integer, ByVal pOfferRealVolume As Integer, ByVal pOfferImpliedVolume As Integer, ByVal pNumerator As Integer, ByVal pDenominator As Integer, ByVal pPriceCode As String, ByVal pTickValue As Double)
    Public MustOverride Sub SaveSettlement(ByVal psMarketID As String, ByVal pTimeTicks As Long, ByVal pSettlementTicks As Integer, ByVal pNumerator As Integer, ByVal pDenominator As Integer, ByVal pPriceCode As String, ByVal pTickValue As Double)
    Public MustOverride Sub SaveHeldSettlement(ByVal psMarketID As String, ByVal pTimeTicks As Long, ByVal piSettlementHeldTicks As Integer, ByVal pNumerator As Integer, ByVal pDenominator As Integer, ByVal pPriceCode As String, ByVal pTickValue As Double)
    Public MustOverride Sub SaveClearedVolume(ByVal psMarketID As String, ByVal pTimeTicks As Long, ByVal piClearedVolume As Integer)
    Public MustOverride Sub SaveOpenInterest(ByVal psMarketID As String, ByVal pTimeTicks As Long, ByVal piOpenInterest As Integer)
    Public MustOverride Sub SaveVWAP(ByVal psMarketID As String, ByVal pTimeTicks As Long, ByVal piVWAP As Integer)
    Public MustOverride Sub SaveRFQ(ByVal psMarketID As String, ByVal pTimeTicks As Long, ByVal pBuySell As BuySell, ByVal pVolume As Integer)
    ''' <summary>
    ''' Called with the state that is about to be overwritten, both when a period or price changes
    ''' and from Dispose. The first call for a market gets a state still at its defaults.
    ''' </summary>
    Protected Friend MustOverride Sub SaveCurrentBar(ByVal poMktState As ChartDataState)
    Protected Friend MustOverride Sub SaveCurrentTickChange(ByVal poMktState As ChartDataState)
    Protected Friend MustOverride Sub SaveCurrentTPOSet(ByVal poMktState As ChartDataState)
    ''' <summary>
    ''' SaveTradeBar and SaveTickChange call this before aggregating; SaveMarketDef calls it on its
    ''' own.
    ''' </summary>
    Protected MustOverride Sub CheckForDataChange(ByVal poMktState As ChartDataState, ByVal pNumerator As Integer, ByVal pDenominator As Integer, ByVal pPriceCode As String, ByVal pTickValue As Double)
    ''' <summary>
    ''' Called only from GetMarketState, and only when the writer is consolidated and the requested
    ''' market differs from the cached one.
    ''' </summary>
    Protected MustOverride Sub SwitchMarket(ByVal psMarketID As String)

    ''' <summary>
    ''' Any format other than ChartDataFormat.T4Bin gets the text writer.
    ''' </summary>
    Public Shared Function CreateChartDataWriter(ByVal poStream As IO.Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, Optional ByVal pbConsolidated As Boolean = False) As ChartDataWriter
      If penFormatType = ChartDataFormat.T4Bin Then
        Return New ChartDataWriterBin(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, pbConsolidated)
      Else
        Return New ChartDataWriterText(poStream, pdTradeDate, psMarketID, penFormatType, penDataType, pbConsolidated)
      End If
    End Function
    ''' <summary>
    ''' This overload seeds no market state, so every market's state is created on its first
    ''' GetMarketState call.
    ''' </summary>
    Public Shared Function CreateChartDataWriter(ByVal poStream As IO.Stream, ByVal pdTradeDate As Date, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, Optional ByVal pbConsolidated As Boolean = False) As ChartDataWriter
      If penFormatType = ChartDataFormat.T4Bin Then
        Return New ChartDataWriterBin(poStream, pdTradeDate, penFormatType, penDataType, pbConsolidated)
      Else
        Return New ChartDataWriterText(poStream, pdTradeDate, penFormatType, penDataType, pbConsolidated)
      End If
    End Function

    Protected Sub New(ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pbConsolidated As Boolean)
      mdtTradeDate = pdTradeDate
      FormatType = penFormatType
      DataType = penDataType
      ' Dictionary.Add throws ArgumentNullException if psMarketID is Nothing.
      moMarketState.Add(psMarketID, New ChartDataState(psMarketID))
      mbConsolidated = pbConsolidated
    End Sub
    Protected Sub New(ByVal pdTradeDate As Date, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pbConsolidated As Boolean)
      mdtTradeDate = pdTradeDate
      FormatType = penFormatType
      DataType = penDataType
      mbConsolidated = pbConsolidated
    End Sub


    ''' <summary>
    ''' Writes out the last open period of every market. TickChange flushes runs, TPO flushes TPO
    ''' sets, and every other type except Tick flushes bars. Tick data writes nothing here, because
    ''' the aggregation entry points never build state for it.
    ''' </summary>
    Public Overridable Sub Dispose() Implements IDisposable.Dispose
      If DataType = ChartDataType.TickChange Then
        For Each loItem As ChartDataState In moMarketState.Values
          SaveCurrentTickChange(loItem)
        Next
      ElseIf DataType = ChartDataType.TPO Then
        For Each loItem As ChartDataState In moMarketState.Values
          SaveCurrentTPOSet(loItem)
        Next
      ElseIf DataType <> ChartDataType.Tick Then
        For Each loItem As ChartDataState In moMarketState.Values
          SaveCurrentBar(loItem)
        Next
      End If
    End Sub

#Region "Implementation"
    Protected mbSOF As Boolean = False
    Private mdtTradeDate As Date
    Private mbConsolidated As Boolean
    ''' <summary>
    ''' Cache of the state most recently returned, which lets repeated calls for the same market
    ''' skip the dictionary lookup.
    ''' </summary>
    Private moMktState As ChartDataState = Nothing

    Protected ReadOnly Property TradeDate() As Date
      Get
        Return mdtTradeDate
      End Get
    End Property

    Protected ReadOnly Property Consolidated() As Boolean
      Get
        Return mbConsolidated
      End Get
    End Property

    ''' <summary>
    ''' Uses the cached state when the ID matches; Option Compare Binary makes the comparison
    ''' case-sensitive. Otherwise TryGetValue writes the found state, or Nothing, into the cache,
    ''' and a missing market gets a new state that is stored in the dictionary. With consolidation,
    ''' calls for A, A, B, A call SwitchMarket for A, B and A. The first lookup counts as a change
    ''' because the cache starts as Nothing.
    ''' </summary>
    Protected Function GetMarketState(ByVal psMarketID As String) As ChartDataState
      If moMktState Is Nothing OrElse psMarketID <> moMktState.MarketID Then
        If Not moMarketState.TryGetValue(psMarketID, moMktState) Then
          moMktState = New ChartDataState(psMarketID)
          moMarketState.Add(psMarketID, moMktState)
        End If
        If mbConsolidated Then
          SwitchMarket(psMarketID)
        End If
      End If
      Return moMktState
    End Function
    ''' <summary>
    ''' Trades from spreads are dropped entirely. Each bar is keyed by its GetBarStartTime bucket.
    ''' </summary>
    Protected Sub AggregateTrade(ByVal psMarketID As String, ByVal plTimeTicks As Long, ByVal plCloseTimeTicks As Long, ByVal piOpenTicks As Integer, ByVal piHighTicks As Integer, ByVal piLowTicks As Integer, ByVal piCloseTicks As Integer, ByVal piVolume As Integer, ByVal piBidVolume As Integer, ByVal piOfferVolume As Integer, ByVal piTradeCount As Integer, ByVal piTradesAtBid As Integer, ByVal piTradesAtOffer As Integer, ByVal pbDueToSpread As Boolean)
      If Not pbDueToSpread Then
        Dim loState As ChartDataState = GetMarketState(psMarketID)
        Dim llBarStartTime As Long = GetBarStartTime(plTimeTicks)
        ' A new bucket writes out the old bar, then replaces every field with the incoming values.
        ' For Minute data, inputs at 10:00:15 and 10:00:45 merge into one bar, and 10:01:02
        ' flushes it.
        If loState.BarStartTime <> llBarStartTime Then
          SaveCurrentBar(loState)

          loState.BarStartTime = llBarStartTime
          loState.BarCloseTime = plCloseTimeTicks
          loState.BarOpenTicks = piOpenTicks
          loState.BarHighTicks = piHighTicks
          loState.BarLowTicks = piLowTicks
          loState.BarCloseTicks = piCloseTicks
          loState.BarVolume = piVolume
          loState.BarBidVolume = piBidVolume
          loState.BarOfferVolume = piOfferVolume
          loState.BarTrades = piTradeCount
          loState.BarTradesAtBid = piTradesAtBid
          loState.BarTradesAtOffer = piTradesAtOffer
        Else
          loState.BarCloseTime = plCloseTimeTicks
          loState.BarHighTicks = If(piHighTicks > loState.BarHighTicks, piHighTicks, loState.BarHighTicks)
          loState.BarLowTicks = If(piLowTicks < loState.BarLowTicks, piLowTicks, loState.BarLowTicks)
          loState.BarCloseTicks = piCloseTicks
          loState.BarVolume += piVolume
          loState.BarBidVolume += piBidVolume
          loState.BarOfferVolume += piOfferVolume
          loState.BarTrades += piTradeCount
          loState.BarTradesAtBid += piTradesAtBid
          loState.BarTradesAtOffer += piTradesAtOffer
        End If
      End If
    End Sub
    ''' <summary>
    ''' Groups consecutive trades at the same price into one run, whatever their time. With prices
    ''' 100, 100, 101, the first two merge with summed volumes and counts. The 101 trade then writes
    ''' out the 100 run and starts a new one.
    ''' </summary>
    Protected Sub AggregateTickChange(ByVal psMarketID As String, ByVal plTimeTicks As Long, ByVal piTradeTicks As Integer, ByVal piVolume As Integer, ByVal piBidVolume As Integer, ByVal piOfferVolume As Integer, ByVal piTradeCount As Integer, ByVal piTradesAtBid As Integer, ByVal piTradesAtOffer As Integer, ByVal pbDueToSpread As Boolean)
      If Not pbDueToSpread Then
        Dim loState As ChartDataState = GetMarketState(psMarketID)
        If loState.BarCloseTicks <> piTradeTicks Then
          SaveCurrentTickChange(loState)

          ' A run's start and close times both begin at its first trade; only the close time moves
          ' on later trades.
          loState.BarStartTime = plTimeTicks
          loState.BarCloseTime = plTimeTicks
          loState.BarCloseTicks = piTradeTicks
          loState.BarVolume = piVolume
          loState.BarBidVolume = piBidVolume
          loState.BarOfferVolume = piOfferVolume
          loState.BarTrades = piTradeCount
          loState.BarTradesAtBid = piTradesAtBid
          loState.BarTradesAtOffer = piTradesAtOffer
        Else
          loState.BarCloseTime = plTimeTicks
          loState.BarVolume += piVolume
          loState.BarBidVolume += piBidVolume
          loState.BarOfferVolume += piOfferVolume
          loState.BarTrades += piTradeCount
          loState.BarTradesAtBid += piTradesAtBid
          loState.BarTradesAtOffer += piTradesAtOffer
        End If
      End If
    End Sub
    ''' <summary>
    ''' Builds a per-price volume profile for each bucket; for TPO data the bucket is a minute.
    ''' Volume counts toward bid when penAtBidOrOffer is Buy and toward offer when it is Sell. An
    ''' Undefined side adds to total volume only.
    ''' </summary>
    Protected Sub AggregateTPO(ByVal psMarketID As String, ByVal plTimeTicks As Long, ByVal piTradeTicks As Integer, ByVal piVolume As Integer, ByVal pbDueToSpread As Boolean, ByVal penAtBidOrOffer As BuySell)
      If Not pbDueToSpread Then
        Dim loState As ChartDataState = GetMarketState(psMarketID)
        If loState.PendingTPOs Is Nothing Then
          loState.PendingTPOs = New Dictionary(Of Integer, ChartFormat.TPOValue)
        End If
        Dim llTPOStartTime As Long = GetBarStartTime(plTimeTicks)
        ' A new bucket writes out the old set first. The following Add relies on SaveCurrentTPOSet
        ' having emptied PendingTPOs, because a price key left from the previous set makes Add
        ' throw ArgumentException.
        If loState.TPOStartTime <> llTPOStartTime Then
          SaveCurrentTPOSet(loState)

          Dim loTPOValue As New ChartFormat.TPOValue
          loTPOValue.Ticks = piTradeTicks
          loTPOValue.Volume = piVolume
          loTPOValue.BidVolume = If(penAtBidOrOffer = BuySell.Buy, piVolume, 0)
          loTPOValue.OfferVolume = If(penAtBidOrOffer = BuySell.Sell, piVolume, 0)

          ' Open, close and base all start at the first trade's price.
          loState.TPOStartTime = llTPOStartTime
          loState.TPOOpenTicks = piTradeTicks
          loState.TPOCloseTicks = piTradeTicks
          loState.TPOBaseTicks = piTradeTicks
          loState.PendingTPOs.Add(piTradeTicks, loTPOValue)
        Else
          Dim loTPOValue As ChartFormat.TPOValue = Nothing
          ' A price already in the set accumulates volume; a new price gets its own entry. Either
          ' way, close follows the latest trade and base keeps the lowest price.
          If loState.PendingTPOs.TryGetValue(piTradeTicks, loTPOValue) Then
            loTPOValue.Volume += piVolume
            loTPOValue.BidVolume += If(penAtBidOrOffer = BuySell.Buy, piVolume, 0)
            loTPOValue.OfferVolume += If(penAtBidOrOffer = BuySell.Sell, piVolume, 0)
            loState.TPOCloseTicks = piTradeTicks
            loState.TPOBaseTicks = If(piTradeTicks < loState.TPOBaseTicks, piTradeTicks, loState.TPOBaseTicks)
          Else
            loTPOValue = New ChartFormat.TPOValue
            loTPOValue.Ticks = piTradeTicks
            loTPOValue.Volume = piVolume
            loTPOValue.BidVolume = If(penAtBidOrOffer = BuySell.Buy, piVolume, 0)
            loTPOValue.OfferVolume = If(penAtBidOrOffer = BuySell.Sell, piVolume, 0)
            loState.TPOCloseTicks = piTradeTicks
            loState.TPOBaseTicks = If(piTradeTicks < loState.TPOBaseTicks, piTradeTicks, loState.TPOBaseTicks)
            loState.PendingTPOs.Add(piTradeTicks, loTPOValue)
          End If
        End If
      End If
    End Sub
    ''' <summary>
    ''' Loads TPO data that is already split into bid and offer volume. Unlike AggregateTPO, it
    ''' applies no spread filter and no data-type check. Open and close change only when pbIsOpen or
    ''' pbIsClose is set, so on a new bucket they keep their earlier values unless flagged.
    ''' </summary>
    Public Sub SaveTPO(ByVal psMarketID As String, ByVal plTimeTicks As Long, ByVal piTradeTicks As Integer, ByVal piVolume As Integer, ByVal piBidVolume As Integer, ByVal piOfferVolume As Integer, ByVal pbIsOpen As Boolean, ByVal pbIsClose As Boolean)
      Dim loState As ChartDataState = GetMarketState(psMarketID)
      If loState.PendingTPOs Is Nothing Then
        loState.PendingTPOs = New Dictionary(Of Integer, ChartFormat.TPOValue)
      End If
      ' Uses the same minute bucket as AggregateTPO, so both paths share one set per period and
      ' per market.
      Dim llTPOStartTime As Long = GetBarStartTime(plTimeTicks)
      If loState.TPOStartTime <> llTPOStartTime Then
        SaveCurrentTPOSet(loState)
        Dim loTPOValue As New ChartFormat.TPOValue
        loTPOValue.Ticks = piTradeTicks
        loTPOValue.Volume = piVolume
        loTPOValue.BidVolume = piBidVolume
        loTPOValue.OfferVolume = piOfferVolume
        loState.TPOStartTime = llTPOStartTime
        loState.TPOBaseTicks = piTradeTicks
        If pbIsOpen Then loState.TPOOpenTicks = piTradeTicks
        If pbIsClose Then loState.TPOCloseTicks = piTradeTicks
        loState.PendingTPOs.Add(piTradeTicks, loTPOValue)
      Else
        Dim loTPOValue As ChartFormat.TPOValue = Nothing
        If loState.PendingTPOs.TryGetValue(piTradeTicks, loTPOValue) Then
          loTPOValue.Volume += piVolume
          loTPOValue.BidVolume += piBidVolume
          loTPOValue.OfferVolume += piOfferVolume
          loState.TPOBaseTicks = If(piTradeTicks < loState.TPOBaseTicks, piTradeTicks, loState.TPOBaseTicks)
          If pbIsOpen Then loState.TPOOpenTicks = piTradeTicks
          If pbIsClose Then loState.TPOCloseTicks = piTradeTicks
        Else
          loTPOValue = New ChartFormat.TPOValue
          loTPOValue.Ticks = piTradeTicks
          loTPOValue.Volume = piVolume
          loTPOValue.BidVolume = piBidVolume
          loTPOValue.OfferVolume = piOfferVolume
          loState.TPOBaseTicks = If(piTradeTicks < loState.TPOBaseTicks, piTradeTicks, loState.TPOBaseTicks)
          If pbIsOpen Then loState.TPOOpenTicks = piTradeTicks
          If pbIsClose Then loState.TPOCloseTicks = piTradeTicks
          loState.PendingTPOs.Add(piTradeTicks, loTPOValue)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Buckets by this writer's own data type and trade date.
    ''' </summary>
    Protected Function GetBarStartTime(ByVal plTimeTicks As Long) As Long
      Return GetBarStartTime(plTimeTicks, DataType, mdtTradeDate)
    End Function

    ''' <summary>
    ''' As above for the given data type and trade date; the readers use it for bars stored with
    ''' their close time only.
    ''' </summary>
    Friend Shared Function GetBarStartTime(ByVal plTimeTicks As Long, ByVal penDataType As ChartDataType, ByVal pdTradeDate As Date) As Long
      ' Time of day is truncated to the data type's unit. For 10:37:42.5, Second gives 10:37:42,
      ' Minute and TPO give 10:37:00, and Hour gives 10:00:00.
      Dim ldtCombinedTime As New Date(plTimeTicks)
      Select Case penDataType
        Case ChartDataType.Second
          Return New Date(ldtCombinedTime.Year, ldtCombinedTime.Month, ldtCombinedTime.Day, ldtCombinedTime.Hour, ldtCombinedTime.Minute, ldtCombinedTime.Second, 0).Ticks
        Case ChartDataType.Minute, ChartDataType.TPO
          Return New Date(ldtCombinedTime.Year, ldtCombinedTime.Month, ldtCombinedTime.Day, ldtCombinedTime.Hour, ldtCombinedTime.Minute, 0, 0).Ticks
        Case ChartDataType.Hour
          Return New Date(ldtCombinedTime.Year, ldtCombinedTime.Month, ldtCombinedTime.Day, ldtCombinedTime.Hour, 0, 0, 0).Ticks
        Case ChartDataType.Day
          ' Day ignores the timestamp and returns midnight of the trade date. Every input
          ' therefore lands in one bar, including trades after midnight.
          Return pdTradeDate.Date.Ticks
      End Select
      ' Tick, TickChange and any other type return the time unchanged, so each distinct timestamp
      ' is its own bucket.
      Return plTimeTicks

    End Function

#End Region

    Public Sub SaveTradeBar(ByVal psMarketID As String, ByVal plTimeTicks As Long, ByVal plCloseTimeTicks As Long, ByVal piOpenTicks As Integer, ByVal piHighTicks As Integer, ByVal piLowTicks As Integer, ByVal piCloseTicks As Integer, ByVal piVolume As Integer, ByVal piBidVolume As Integer, ByVal piOfferVolume As Integer, ByVal piTradeCount As Integer, ByVal piTradesAtBid As Integer, ByVal piTradesAtOffer As Integer, ByVal piNumerator As Integer, ByVal piDenominator As Integer, ByVal psPriceCode As String, ByVal pdblTickValue As Double)
      ' Bars with zero or negative volume are skipped, and so is everything when the data type is
      ' Tick. The bar is passed on as a non-spread trade, so AggregateTrade never filters it.
      If piVolume > 0 AndAlso DataType <> ChartDataType.Tick Then
        ' Resolving the state first lets CheckForDataChange see the right market before the bar is
        ' merged.
        Dim loMktState As ChartDataState = GetMarketState(psMarketID)
        CheckForDataChange(loMktState, piNumerator, piDenominator, psPriceCode, pdblTickValue)
        AggregateTrade(psMarketID, plTimeTicks, plCloseTimeTicks, piOpenTicks, piHighTicks, piLowTicks, piCloseTicks, piVolume, piBidVolume, piOfferVolume, piTradeCount, piTradesAtBid, piTradesAtOffer, False)
      End If
    End Sub
    Public Sub SaveTickChange(ByVal psMarketID As String, ByVal plTimeTicks As Long, ByVal piTradeTicks As Integer, ByVal piVolume As Integer, ByVal piBidVolume As Integer, ByVal piOfferVolume As Integer, ByVal piTradeCount As Integer, ByVal piTradesAtBid As Integer, ByVal piTradesAtOffer As Integer, ByVal piNumerator As Integer, ByVal piDenominator As Integer, ByVal psPriceCode As String, ByVal pdblTickValue As Double)
      ' Same guards as SaveTradeBar; the run is merged as a non-spread trade.
      If piVolume > 0 AndAlso DataType <> ChartDataType.Tick Then
        Dim loMktState As ChartDataState = GetMarketState(psMarketID)
        CheckForDataChange(loMktState, piNumerator, piDenominator, psPriceCode, pdblTickValue)
        AggregateTickChange(psMarketID, plTimeTicks, piTradeTicks, piVolume, piBidVolume, piOfferVolume, piTradeCount, piTradesAtBid, piTradesAtOffer, False)
      End If
    End Sub
    ''' <summary>
    ''' Records only the price definition. Like every lookup, it creates the market's state if
    ''' needed and may call SwitchMarket.
    ''' </summary>
    Public Sub SaveMarketDef(ByVal psMarketID As String, ByVal pNumerator As Integer, ByVal pDenominator As Integer, ByVal pPriceCode As String, ByVal pTickValue As Double)
      Dim loMktState As ChartDataState = GetMarketState(psMarketID)
      CheckForDataChange(loMktState, pNumerator, pDenominator, pPriceCode, pTickValue)
    End Sub
  End Class

End Namespace
