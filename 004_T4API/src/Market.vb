' Holds one market's details and live state, and turns its tick prices into prices, display
' strings, cash values and yields. An owning MarketData builds the object and feeds it messages
' through the Process methods. Each of these stores the message in a nested holder (Depth,
' Settlement, HighLow, PriceLimits, TradeVolume, TradeHistory), recomputes the cached trade, bid
' and offer values where prices may have moved, and then raises the matching event through a Raise
' wrapper. DepthSubscribe sets the buffer and levels, adjusts the owner's market count and sends
' the subscribe message; while the buffer is Undefined, depth, trade, volume and history messages
' are dropped. Until ProcessDetails runs, the details hold only the MarketID and every price
' format is "0". Chart data requests run on thread pool workers.
Imports System.Threading

Public Class Market

#Region "Events"

    ''' <summary>
    ''' Event raised whenever market details are received.
    ''' </summary>
    ''' <param name="poMarket">Market object.</param>
    ''' <remarks></remarks>
    Public Event MarketDetails(ByVal poMarket As Market)

    ''' <summary>
    ''' Each Raise wrapper catches any exception thrown by a handler and writes it to Trace under
    ''' the "Error" category, so a failing subscriber cannot break message processing. Handlers are
    ''' called in turn, so an exception in one of them skips the handlers after it for that raise.
    ''' </summary>
    Private Sub RaiseMarketDetails()
        Try
            RaiseEvent MarketDetails(Me)
        Catch ex As Exception
            Trace.WriteLine("Market::RaiseMarketDetails Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Event raised whenever market depth is updated.
    ''' </summary>
    ''' <param name="poMarket">Market object.</param>
    ''' <remarks></remarks>
    Public Event MarketDepthUpdate(ByVal poMarket As Market)

    ''' <summary>
    ''' Raised after depth messages, after depth trades outside TradeOnly, and when depth is reset
    ''' while subscribed. By then the cached bid, offer and trade values have been recomputed,
    ''' except on the reset path.
    ''' </summary>
    Private Sub RaiseMarketDepthUpdate()
        Try
            RaiseEvent MarketDepthUpdate(Me)
        Catch ex As Exception
            Trace.WriteLine("Market::RaiseMarketDepthUpdate Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Event raised whenever a trade update is received.
    ''' </summary>
    ''' <param name="poMarket">Market object.</param>
    ''' <param name="piLastTradeTicks">The ticks price of the trade (only if the trade was due to the current spread).</param>
    ''' <param name="piLastTradeVolume">The volume last traded.</param>
    ''' <param name="piLastTradeTotalVolume">The total volume last traded at this ticks price.</param>
    ''' <param name="piTotalTradedVolume">The total volume traded (regardless of ticks price).</param>
    ''' <param name="pbDueToSpread">True if the trade was due to the current spread.</param>
    ''' <param name="pdTime">The time of the last trade.</param>
    ''' <remarks></remarks>
    Public Event MarketDepthTrade(ByVal poMarket As Market, ByVal piLastTradeTicks As Integer, ByVal piLastTradeVolume As Integer, ByVal piLastTradeTotalVolume As Integer, ByVal piTotalTradedVolume As Integer, ByVal pbDueToSpread As Boolean, ByVal penAtBidOrOffer As BuySell, ByVal pdTime As DateTime)

    ''' <summary>
    ''' All seven values come from the caller. The running total at one price is kept by Market
    ''' itself in miLastTradeTotalVolume, not by the message.
    ''' </summary>
    Private Sub RaiseMarketDepthTrade(ByVal piLastTradeTicks As Integer, ByVal piLastTradeVolume As Integer, ByVal piLastTradeTotalVolume As Integer, ByVal piTotalTradedVolume As Integer, ByVal pbDueToSpread As Boolean, ByVal penAtBidOrOffer As BuySell, ByVal pdTime As DateTime)
        Try

            RaiseEvent MarketDepthTrade(Me, piLastTradeTicks, piLastTradeVolume, piLastTradeTotalVolume, piTotalTradedVolume, pbDueToSpread, penAtBidOrOffer, pdTime)
        Catch ex As Exception
            Trace.WriteLine("Market::RaiseMarketDepthTrade Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Event raised whenever the settlement data is updated.
    ''' </summary>
    ''' <param name="poMarket">Market object.</param>
    ''' <remarks></remarks>
    Public Event MarketSettlement(ByVal poMarket As Market)

    ''' <summary>
    ''' Raised after settlement is stored and the cached values are recomputed, because settlement
    ''' is the last fallback for the trade, bid and offer values.
    ''' </summary>
    Private Sub RaiseMarketSettlement()
        Try
            RaiseEvent MarketSettlement(Me)
        Catch ex As Exception
            Trace.WriteLine("Market::RaiseMarketSettlement Error: " & ex.ToString, "Error")
        End Try
    End Sub


    ''' <summary>
    ''' Event raised whenever the daily high/low data is updated.
    ''' </summary>
    ''' <param name="poMarket">Market object.</param>
    ''' <remarks></remarks>
    Public Event MarketHighLow(ByVal poMarket As Market)

    ''' <summary>
    ''' Raised after every high/low message, even when HighLow.ProcessHighLow kept the stored data
    ''' and ignored the new message.
    ''' </summary>
    Private Sub RaiseMarketHighLow()
        Try
            RaiseEvent MarketHighLow(Me)
        Catch ex As Exception
            Trace.WriteLine("Market::RaiseMarketHighLow Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Event raised whenever the price limit data is updated.
    ''' </summary>
    ''' <param name="poMarket">Market object.</param>
    ''' <remarks></remarks>
    Public Event MarketPriceLimits(ByVal poMarket As Market)

    ''' <summary>
    ''' Raised after every price limits message; PriceLimits replaces its stored data each time.
    ''' </summary>
    Private Sub RaiseMarketPriceLimits()
        Try
            RaiseEvent MarketPriceLimits(Me)
        Catch ex As Exception
            Trace.WriteLine("Market::RaiseMarketPriceLimits Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Event raised whenever a trade volume summary message is received.
    ''' </summary>
    ''' <param name="poMarket">Market object.</param>
    ''' <param name="poChanges">List of the changes that have occurred since the last profile update.</param>
    ''' <remarks></remarks>
    Public Event MarketTradeVolume(ByVal poMarket As Market, ByVal poChanges As Market.TradeVolume)

    ''' <summary>
    ''' The argument is a change object, not the stored profile. A partial update or a single depth
    ''' trade gives only the affected entries, while a complete message gives the whole profile.
    ''' </summary>
    Private Sub RaiseMarketTradeVolume(ByVal poChanges As Market.TradeVolume)
        Try
            RaiseEvent MarketTradeVolume(Me, poChanges)
        Catch ex As Exception
            Trace.WriteLine("Market::RaiseMarketTradeVolume Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Event raised whenever trade history is received.
    ''' </summary>
    ''' <param name="poMarket">Market object.</param>
    ''' <remarks></remarks>
    Public Event MarketTradeHistory(ByVal poMarket As Market)

    ''' <summary>
    ''' Raised only while subscribed, since ProcessTradeHistory returns early when the buffer is
    ''' Undefined.
    ''' </summary>
    Private Sub RaiseMarketTradeHistory()
        Try
            RaiseEvent MarketTradeHistory(Me)
        Catch ex As Exception
            Trace.WriteLine("Market::RaiseMarketTradeHistory Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Event raised whenever we need to check if the market depth subscription is correct.
    ''' </summary>
    ''' <param name="poMarket">Market object.</param>
    ''' <remarks></remarks>
    Public Event MarketCheckSubscription(ByVal poMarket As Market, ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)

    ''' <summary>
    ''' The arguments are passed ByRef so handlers can replace the requested buffer and levels.
    ''' DepthSubscribe then checks the returned buffer again before it stores them.
    ''' </summary>
    Private Sub RaiseMarketCheckSubscription(ByRef penDepthBuffer As DepthBuffer, ByRef penDepthLevels As DepthLevels)
        Try
            RaiseEvent MarketCheckSubscription(Me, penDepthBuffer, penDepthLevels)
        Catch ex As Exception
            Trace.WriteLine("Market::RaiseMarketCheckSubscription Error: " & ex.ToString, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Event raised whenever tick data is received for a market.
    ''' This event is no longer supported, you should now request tick data manually using the BeginRequestChartData method.
    ''' </summary>
    ''' <param name="poMarket">Market object.</param>
    ''' <param name="poTickData">TickData object containing trade info. Each new TickData is effectively an update to the previous TickData.</param>
    ''' <remarks></remarks>
    <Obsolete("This event is no longer supported.")> _
    Public Event MarketTickData(ByVal poMarket As Market, ByVal poTickData As Market.TickData)

    ''' <summary>
    ''' Event raised whenever bar history data is received for a market.
    ''' This event is no longer supported, you should now request bar data manually using the BeginRequestChartData method.
    ''' </summary>
    ''' <param name="poMarket">Market object.</param>
    ''' <param name="poBarData">BarData object containing BarData info. Each new BarData is effectively an update to the previous BarData.</param>
    ''' <remarks></remarks>
    <Obsolete("This event is no longer supported.")> _
    Public Event MarketBarData(ByVal poMarket As Market, ByVal poBarData As Market.BarData)

    <Obsolete("This event is no longer supported.")> _
     Public Event ChartDataRequestFailed(ByVal poMarket As Market, ByVal psRequestID As String)

#End Region

    ''' <summary>
    ''' The work runs on a thread pool thread, so the returned request object exists before any data
    ''' arrives. The callback is handed to the request, so the caller must not read results right
    ''' after this returns.
    ''' </summary>
    Public Function BeginRequestChartData(ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal penDataType As ChartDataType, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler) As IChartDataRequest
        Dim oRequest As New ChartDataBatchRequest(Me, penDataType, pdtStartDate, pdtEndDate, poCallback)
        ThreadPool.QueueUserWorkItem(AddressOf oRequest.ProcessRequest)
        Return oRequest
    End Function

    ''' <summary>
    ''' Same as the overload above, but also passes start and end times of day to the batch request.
    ''' </summary>
    Public Function BeginRequestChartData(ByVal pdtStartDate As Date, ByVal pdtEndDate As Date, ByVal pdtStartTime As Date, ByVal pdtEndTime As Date, ByVal penDataType As ChartDataType, ByVal poCallback As IChartDataRequest.ChartDataCompleteEventHandler) As IChartDataRequest
        Dim oRequest As New ChartDataBatchRequest(Me, penDataType, pdtStartDate, pdtEndDate, pdtStartTime, pdtEndTime, poCallback)
        ThreadPool.QueueUserWorkItem(AddressOf oRequest.ProcessRequest)
        Return oRequest
    End Function

    ''' <summary>
    ''' Only MarketID is set on the fresh details message, so every other details field stays at its
    ''' default until ProcessDetails replaces the whole message. The leg list is built here from
    ''' those default legs.
    ''' </summary>
    Friend Sub New(ByVal poData As MarketData, ByVal psMarketID As String)
        moData = poData
        moDetails.MarketID = psMarketID
        moLegs = New Market.LegList(moDetails.Legs, moData)
    End Sub

    ''' <summary>
    ''' Owner of this market: it supplies Host, the Exchanges and Markets lookups, SendMessage and
    ''' the subscribed-market count.
    ''' </summary>
    Private moData As MarketData
    ''' <summary>
    ''' Replaced as a whole by ProcessDetails; the price conversion methods read its price codes,
    ''' numerators and denominators on every call.
    ''' </summary>
    Private moDetails As New Messages.MsgMarketDetails
    ''' <summary>
    ''' Resolved in ProcessDetails from the exchange and contract IDs; it stays Nothing if never
    ''' found, and the contract-backed properties then return fallback values.
    ''' </summary>
    Private moContract As Contract
    ''' <summary>
    ''' Undefined means not subscribed. It gates depth, depth trade, volume and history processing,
    ''' and it decides whether DepthSubscribe raises or lowers the owner's market count.
    ''' </summary>
    Private menDepthBuffer As DepthBuffer = DepthBuffer.Undefined
    Private menDepthLevels As DepthLevels = DepthLevels.BestOnly
    ''' <summary>
    ''' The three format strings are set by ProcessDetails from the denominators and RealDecimals,
    ''' and are passed to the display conversions.
    ''' </summary>
    Private msPriceFormat As String = "0"
    Private msRealPriceFormat As String = "0"
    Private msRTSPriceFormat As String = "0"

    ''' <summary>
    ''' Each cached tick value goes with a flag; the number means something only while its flag is
    ''' True. They are set by UpdateTradeValue, UpdateBestBidValue and UpdateBestOfferValue.
    ''' </summary>
    Private miTradeValue As Integer = 0
    Private mbTradeValue As Boolean = False
    Private miBidValue As Integer = 0
    Private mbBidValue As Boolean = False
    Private miOfferValue As Integer = 0
    Private mbOfferValue As Boolean = False

    ''' <summary>
    ''' Holds 10 to the power of RealDecimals when RealDecimals is positive and 0 otherwise, and is
    ''' passed to the real-decimal conversions.
    ''' </summary>
    Private miRealDecimalDivider As Integer = 0

    ''' <summary>
    ''' Set True by the first trade message after subscribing and cleared by SubscribeToDepth. While
    ''' it is True, ProcessDepth2 stops deriving trades from changes in total volume.
    ''' </summary>
    Private mbGettingTradeFeed As Boolean = False
    ''' <summary>
    ''' Total traded volume sent with MarketDepthTrade for trade messages. It starts from the
    ''' depth's total when the trade feed is first accepted.
    ''' </summary>
    Private miTradeTTV As Integer = 0
    ''' <summary>
    ''' Price of the previous trade and the volume summed at that price so far; the sum restarts
    ''' whenever the price changes.
    ''' </summary>
    Private miLastTradeTicks As Integer = 0
    Private miLastTradeTotalVolume As Integer = 0

    ' VTT object to do price validation if required.
    Private moVTT As VTT = Nothing

    ''' <summary>
    ''' Rebuilt by the constructor and by ProcessDetails from the current details legs.
    ''' </summary>
    Private moLegs As Market.LegList
    Private moHighLow As New Market.HighLow
    Private moPriceLimits As New Market.PriceLimits
    ''' <summary>
    ''' Built complete, so a complete message replaces it but a partial message does not.
    ''' SubscribeToDepth swaps in a new empty one on unsubscribe.
    ''' </summary>
    Private moTradeVolume As New Market.TradeVolume(True)
    Private moTradeHistory As New Market.TradeHistory
    Private moSettlement As New Market.Settlement
    Private moDepth As New Market.Depth


    ''' <summary>
    ''' The Last properties return the live holder objects, which later messages change in place.
    ''' LastTradeVolume returns whatever object is current, so a reference kept across an
    ''' unsubscribe points to the old profile.
    ''' </summary>
    Public ReadOnly Property LastDepth() As Market.Depth
        Get
            Return moDepth
        End Get
    End Property

    Public ReadOnly Property LastSettlement() As Market.Settlement
        Get
            Return moSettlement
        End Get
    End Property

    Public ReadOnly Property LastHighLow() As Market.HighLow
        Get
            Return moHighLow
        End Get
    End Property

    Public ReadOnly Property LastPriceLimits() As Market.PriceLimits
        Get
            Return moPriceLimits
        End Get
    End Property

    Public ReadOnly Property LastTradeVolume() As Market.TradeVolume
        Get
            Return moTradeVolume
        End Get
    End Property

    Public ReadOnly Property LastTradeHistory() As Market.TradeHistory
        Get
            Return moTradeHistory
        End Get
    End Property

    ''' <summary>
    ''' Current subscription buffer; Undefined when not subscribed.
    ''' </summary>
    Public ReadOnly Property DepthBuffer() As DepthBuffer
        Get
            Return menDepthBuffer
        End Get
    End Property

    Public ReadOnly Property DepthLevels() As DepthLevels
        Get
            Return menDepthLevels
        End Get
    End Property

#Region "Market Details"

    Public ReadOnly Property MarketID() As String
        Get
            Return moDetails.MarketID
        End Get
    End Property

    Public ReadOnly Property MarketRef() As String
        Get
            Return moDetails.MarketRef
        End Get
    End Property

    Public ReadOnly Property Description() As String
        Get
            Return moDetails.Description
        End Get
    End Property

    Public ReadOnly Property ExchangeID() As String
        Get
            Return moDetails.ExchangeID
        End Get
    End Property

    Public ReadOnly Property ContractID() As String
        Get
            Return moDetails.ContractID
        End Get
    End Property

    ''' <summary>
    ''' Raw integer from the details message; GetExpiryDate reads it as year, month and day digits.
    ''' </summary>
    Public ReadOnly Property ExpiryDate() As Integer
        Get
            Return moDetails.ExpiryDate
        End Get
    End Property

    ''' <summary>
    ''' The default format prints day, month and year, but the day is always 1 because GetExpiryDate
    ''' drops the day digits.
    ''' </summary>
    Friend ReadOnly Property ExpiryDateDisplay(Optional ByVal format As String = "{0:d MMM yyyy}") As String
        Get
            Return String.Format(format, GetExpiryDate())
        End Get
    End Property

    Public ReadOnly Property LastTradingDate() As Date
        Get
            Return moDetails.LastTradingDate
        End Get
    End Property

    Public ReadOnly Property VolumeIncrement() As Integer
        Get
            Return moDetails.VolumeIncrement
        End Get
    End Property

    Public ReadOnly Property StrategyRatio() As Double
        Get
            Return moDetails.StrategyRatio
        End Get
    End Property

    Public ReadOnly Property Numerator() As Integer
        Get
            Return moDetails.Numerator
        End Get
    End Property

    Public ReadOnly Property Denominator() As Integer
        Get
            Return moDetails.Denominator
        End Get
    End Property

    Public ReadOnly Property PriceCode() As String
        Get
            Return moDetails.PriceCode
        End Get
    End Property

    Public ReadOnly Property RTSNumerator() As Integer
        Get
            Return moDetails.RTSNumerator
        End Get
    End Property

    Public ReadOnly Property RTSDenominator() As Integer
        Get
            Return moDetails.RTSDenominator
        End Get
    End Property

    Public ReadOnly Property RTSPriceCode() As String
        Get
            Return moDetails.RTSPriceCode
        End Get
    End Property


    ''' <summary>
    ''' Like the other contract-backed properties, this returns a fallback ("" here) when the
    ''' contract was not resolved.
    ''' </summary>
    Public ReadOnly Property Currency() As String
        Get
            If moContract Is Nothing = False Then Return moContract.Currency
            Return ""
        End Get
    End Property

    Public ReadOnly Property TickValue() As Double
        Get
            Return moDetails.TickValue
        End Get
    End Property

    Public ReadOnly Property RTSTickValue() As Double
        Get
            Return moDetails.RTSTickValue
        End Get
    End Property

    Public ReadOnly Property Margin() As Double
        Get
            Return 0
        End Get
    End Property

    Public ReadOnly Property OrderTypes() As Integer
        Get
            Return moDetails.OrderTypes
        End Get
    End Property

    ''' <summary>
    ''' This is a bit mask test: it is True only if every bit of penOrderType is set. For example,
    ''' OrderTypes 5 with a type value of 4 gives 5 And 4 = 4, so True, while a type value of 2
    ''' gives 0, so False. A type value of 0 always tests True.
    ''' </summary>
    Public Function IsOrderTypeSupported(ByVal penOrderType As OrderType) As Boolean
        Return (moDetails.OrderTypes And penOrderType) = penOrderType
    End Function

    Public ReadOnly Property ContractType() As ContractType
        Get
            Return moDetails.ContractType
        End Get
    End Property

    Public ReadOnly Property StrategyType() As StrategyType
        Get
            Return moDetails.StrategyType
        End Get
    End Property

    Public ReadOnly Property Legs() As Market.LegList
        Get
            Return moLegs
        End Get
    End Property

    Public ReadOnly Property PriceFormat() As String
        Get
            Return msPriceFormat
        End Get
    End Property

    Public ReadOnly Property RealPriceFormat() As String
        Get
            Return msRealPriceFormat
        End Get
    End Property

    Public ReadOnly Property RTSPriceFormat() As String
        Get
            Return msRTSPriceFormat
        End Get
    End Property

    ''' <summary>
    ''' Integer division by 10000 gives the year, and the remainder divided by 100 gives the month;
    ''' the day is fixed at 1, so the two lowest digits are ignored. A year part of 0, such as from
    ''' the default details, or a month outside 1 to 12 makes the Date constructor throw.
    ''' </summary>
    Public Function GetExpiryDate() As Date
        Return New Date(Int(moDetails.ExpiryDate / 10000), Int((moDetails.ExpiryDate - (Int(moDetails.ExpiryDate / 10000) * 10000)) / 100), 1)
    End Function

    Public ReadOnly Property Category() As CategoryType
        Get
            If moContract Is Nothing = False Then Return moContract.Category
            ' Returning Nothing from an enum property gives the enum's zero value.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property RealDecimals() As Integer
        Get
            Return moDetails.RealDecimals
        End Get
    End Property

    Public ReadOnly Property DisplayDecimals() As Integer
        Get
            Return moDetails.DisplayDecimals
        End Get
    End Property

    Public ReadOnly Property DayChangeTime() As Date
        Get
            If moContract Is Nothing = False Then Return moContract.DayChangeTime
            ' New Date(0) is the zero DateTime (tick count 0), used as the value when no contract
            ' is known.
            Return New Date(0)
        End Get
    End Property

    Public ReadOnly Property DayChangeTimeExceptions() As String
        Get
            If moContract Is Nothing = False Then Return moContract.DayChangeTimeExceptions
            Return ""
        End Get
    End Property

    Public Function GetTradeDate() As Date
        If moContract Is Nothing = False Then Return moContract.GetTradeDate()
        ' Without a contract, the trade date is the local machine's date, whatever pdTime is in
        ' the overload below.
        Return Today()
    End Function

    Public Function GetTradeDate(ByVal pdTime As Date) As Date
        If moContract Is Nothing = False Then Return moContract.GetTradeDate(pdTime)
        Return Today()
    End Function

    Public ReadOnly Property Host() As Host
        Get
            Return moData.Host
        End Get
    End Property

    Public ReadOnly Property YieldBasis() As Integer
        Get
            If moContract Is Nothing = False Then Return moContract.YieldBasis
            Return 0
        End Get
    End Property

    Public ReadOnly Property YieldParValue() As Double
        Get
            If moContract Is Nothing = False Then Return moContract.YieldParValue
            Return 0
        End Get
    End Property

    Public ReadOnly Property YieldPaymentsPerYear() As Double
        Get
            If moContract Is Nothing = False Then Return moContract.YieldPaymentsPerYear
            Return 0
        End Get
    End Property

    Public ReadOnly Property YieldRate() As Double
        Get
            If moContract Is Nothing = False Then Return moContract.YieldRate
            Return 0
        End Get
    End Property

    Public ReadOnly Property YieldRedemption() As Double
        Get
            If moContract Is Nothing = False Then Return moContract.YieldRedemption
            Return 0
        End Get
    End Property

    Public ReadOnly Property YieldValueDenominator() As Integer
        Get
            If moContract Is Nothing = False Then Return moContract.YieldValueDenominator
            Return 0
        End Get
    End Property

    Public ReadOnly Property YieldYears() As Integer
        Get
            If moContract Is Nothing = False Then Return moContract.YieldYears
            Return 0
        End Get
    End Property
    Friend ReadOnly Property TradeValue() As Integer
        Get
            Return miTradeValue
        End Get
    End Property
    Friend ReadOnly Property HasTradeValue() As Boolean
        Get
            Return mbTradeValue
        End Get
    End Property

    ''' <summary>
    ''' Passing a negative pdblWideMarket turns off the wide-market rule. Otherwise, when the offer
    ''' and the trade are valid and CalcValue of the offer minus bid exceeds the threshold, a trade
    ''' lying between bid and offer is returned instead of the bid. For example, with bid 100, offer
    ''' 110 and trade 104, if CalcValue(10) is above the threshold the result is 104. HasBidValue is
    ''' not checked here; after invalidation the bid returned is 0.
    ''' </summary>
    Friend Function GetBidValue(ByVal pdblWideMarket As Double) As Integer
        ' Set to offer value.
        If pdblWideMarket >= 0 Then

            ' Calculate market width.
            If mbOfferValue = True AndAlso CalcValue(miOfferValue - miBidValue) > pdblWideMarket AndAlso mbTradeValue = True Then
                If miTradeValue >= miBidValue AndAlso miTradeValue <= miOfferValue Then Return miTradeValue
            End If
        End If
        Return miBidValue
    End Function

    Friend ReadOnly Property HasBidValue() As Boolean
        Get
            Return mbBidValue
        End Get
    End Property
    ''' <summary>
    ''' Mirror of GetBidValue: it needs a valid bid and trade for the wide-market rule, and
    ''' otherwise returns the cached offer.
    ''' </summary>
    Friend Function GetOfferValue(ByVal pdblWideMarket As Double) As Integer
        ' Set to offer value.
        If pdblWideMarket >= 0 Then

            ' Calculate market width.
            If mbBidValue = True AndAlso CalcValue(miOfferValue - miBidValue) > pdblWideMarket AndAlso mbTradeValue = True Then
                If miTradeValue >= miBidValue AndAlso miTradeValue <= miOfferValue Then Return miTradeValue
            End If
        End If
        Return miOfferValue
    End Function

    Friend ReadOnly Property HasOfferValue() As Boolean
        Get
            Return mbOfferValue
        End Get
    End Property

#End Region

    Public ReadOnly Property Details() As String
        Get
            Return moDetails.Details
        End Get
    End Property

    Public ReadOnly Property VTT() As String
        Get
            Return moDetails.VTT
        End Get
    End Property

    ''' <summary>
    ''' The details message carries Disabled, so this inverts it; before ProcessDetails it reflects
    ''' the default message.
    ''' </summary>
    Public ReadOnly Property Enabled() As Boolean
        Get
            Return moDetails.Disabled = False
        End Get
    End Property

    ''' <summary>
    ''' Unlike the other contract-backed members, this reads moContract directly, so it throws
    ''' NullReferenceException while the contract is unresolved.
    ''' </summary>
    Public ReadOnly Property Exchange() As Exchange
        Get
            Return moContract.Exchange
        End Get
    End Property

    Public ReadOnly Property Contract() As Contract
        Get
            Return moContract
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return (Description)
    End Function

#Region "Market depth"

    ''' <summary>
    ''' Resends the current buffer and levels without changing them or the market count; it does
    ''' nothing when not subscribed.
    ''' </summary>
    Friend Sub Resubscribe()
        ' Force the market to resubscribe.
        If menDepthBuffer <> DepthBuffer.Undefined Then
            SubscribeToDepth(False)
        End If
    End Sub

    ''' <summary>
    ''' blnChangeOnly is taken before any change, so it is True only when a subscription already
    ''' existed. Unsupported buffers are mapped to Smart and logged. Nothing happens when both
    ''' values already match the current ones.
    ''' </summary>
    Public Sub DepthSubscribe(ByVal penBuffer As DepthBuffer, ByVal penLevels As DepthLevels)
        Dim blnChangeOnly As Boolean = menDepthBuffer <> DepthBuffer.Undefined

        Select Case penBuffer
            Case DepthBuffer.Undefined, DepthBuffer.SlowTrade, DepthBuffer.SmartTrade, DepthBuffer.SlowSmart, DepthBuffer.Smart, DepthBuffer.FastSmart, DepthBuffer.All, DepthBuffer.FastTrade, DepthBuffer.TradeOnly
            ' Supported
            Case Else
                Trace.WriteLine(String.Format("Market::DepthSubscribe [{0}] DepthBuffer.{1} requested but not supported. Changing to DepthBuffer.Smart.", MarketID, penBuffer.ToString), "API")
                penBuffer = DepthBuffer.Smart
        End Select

        If menDepthBuffer <> penBuffer OrElse menDepthLevels <> penLevels Then
            ' Local copies are passed ByRef to the check event, so handlers change these values
            ' and not the request as given.
            Dim enBuffer As T4.DepthBuffer = penBuffer
            Dim enLevels As T4.DepthLevels = penLevels

            RaiseMarketCheckSubscription(enBuffer, enLevels)

            ' A handler may return an unsupported buffer; it is mapped to Smart here without a
            ' trace line.
            Select Case enBuffer
                Case DepthBuffer.Undefined, DepthBuffer.SlowTrade, DepthBuffer.SmartTrade, DepthBuffer.SlowSmart, DepthBuffer.Smart, DepthBuffer.FastSmart, DepthBuffer.All, DepthBuffer.FastTrade, DepthBuffer.TradeOnly
                    ' Supported
                Case Else
                    enBuffer = DepthBuffer.Smart
            End Select

            ' This is checked again because a handler may have turned the request back into the
            ' current subscription, in which case no message is sent.
            If menDepthBuffer <> enBuffer OrElse menDepthLevels <> enLevels Then

                ' The owner's count goes up only on Undefined to subscribed and down only on
                ' subscribed to Undefined, so changes between two defined buffers leave the count
                ' alone.
                If menDepthBuffer = DepthBuffer.Undefined AndAlso enBuffer <> DepthBuffer.Undefined Then
                    moData.IncrementMarketCount()
                ElseIf menDepthBuffer <> DepthBuffer.Undefined AndAlso enBuffer = DepthBuffer.Undefined Then
                    moData.DecrementMarketCount()
                End If

                menDepthBuffer = enBuffer
                menDepthLevels = enLevels

                SubscribeToDepth(blnChangeOnly)
            End If

        End If

    End Sub

    Public Sub DepthSubscribe()
        DepthSubscribe(DepthBuffer.Smart, DepthLevels.BestOnly)
    End Sub

    ''' <summary>
    ''' Unsubscribing is a subscribe with Undefined. That lowers the market count, and
    ''' SubscribeToDepth then clears the depth, volume and history state.
    ''' </summary>
    Public Sub DepthUnsubscribe()
        DepthSubscribe(DepthBuffer.Undefined, DepthLevels.BestOnly)
    End Sub

    ''' <summary>
    ''' Clearing mbGettingTradeFeed makes ProcessDepth2 derive trades again until the next trade
    ''' message arrives. The message carries the IDs and group from the current details, so a
    ''' subscribe before ProcessDetails sends default values for everything except MarketID.
    ''' </summary>
    Private Sub SubscribeToDepth(ByVal pbChangeOnly As Boolean)
        Dim oMsg As T4.Messages.MsgMarketDepthSubscribe

        If goSwitchTrace.TraceInfo Then Trace.WriteLine("Market::SubscribeToDepth Market: " & moDetails.MarketID & ", Buffer: " & menDepthBuffer.ToString & ", Levels: " & menDepthLevels.ToString(), "API")

        mbGettingTradeFeed = False

        oMsg = New T4.Messages.MsgMarketDepthSubscribe
        oMsg.MarketID = moDetails.MarketID
        oMsg.ExchangeID = moDetails.ExchangeID
        oMsg.Group = moDetails.Group
        oMsg.ContractID = moDetails.ContractID
        oMsg.DepthBuffer = menDepthBuffer
        oMsg.DepthLevels = menDepthLevels

        moData.SendMessage(oMsg)

        ' On unsubscribe the local state is cleared after the message is sent, and no event is
        ' raised; listeners keep the last values they saw.
        If menDepthBuffer = DepthBuffer.Undefined Then
            moDepth.DeInitialiseConnectionData()
            moTradeVolume = New Market.TradeVolume(True)
            moTradeHistory.Clear()
        End If
    End Sub

    ''' <summary>
    ''' These four helpers forward to MarketUtil and use no state of this market.
    ''' </summary>
    Public Function DepthSubscribeAtLeast(ByVal penRequired As DepthBuffer, ByVal penCurrent As DepthBuffer) As DepthBuffer
        Return MarketUtil.DepthSubscribeAtLeast(penRequired, penCurrent)
    End Function

    Public Function DepthSubscribeAtLeast(ByVal penRequired As DepthLevels, ByVal penCurrent As DepthLevels) As DepthLevels
        Return MarketUtil.DepthSubscribeAtLeast(penRequired, penCurrent)
    End Function

    Public Function IsDepthBufferSet(ByVal penCheckFor As DepthBuffer, ByVal penCheckIn As DepthBuffer) As Boolean
        Return MarketUtil.IsDepthBufferSet(penCheckFor, penCheckIn)
    End Function

    Public Function IsDepthTradeFeed(ByVal penDepthBuffer As DepthBuffer) As Boolean
        Return MarketUtil.IsDepthTradeFeed(penDepthBuffer)
    End Function

    ''' <summary>
    ''' Resets the book to an empty depth message and tells listeners. The cached trade, bid and
    ''' offer values are not recomputed here, so they keep their previous numbers.
    ''' </summary>
    Friend Sub DeInitialiseConnectionData()
        If menDepthBuffer = DepthBuffer.Undefined Then Return

        moDepth.DeInitialiseConnectionData()
        RaiseMarketDepthUpdate()
    End Sub

    ''' <summary>
    ''' The mode is read before the message is applied, only to log a change of mode afterwards. A
    ''' trade is derived only while no trade message has been accepted since the last subscribe.
    ''' </summary>
    Friend Sub ProcessDepth2(ByVal poMessage As T4.Messages.MsgMarketDepth2)
        If menDepthBuffer = DepthBuffer.Undefined Then Return

        Dim enMode As MarketMode = moDepth.Mode
        Dim oMsg As T4.Messages.MsgMarketDepthTrade2

        oMsg = moDepth.ProcessDepth2(poMessage, (mbGettingTradeFeed = False))
        ' Derived trades are forwarded only in the Open, RestrictedOpen and Cross modes. In other
        ' modes the depth is still applied but no trade event or volume update is raised.
        Select Case moDepth.Mode
            Case MarketMode.Open, MarketMode.RestrictedOpen, MarketMode.Cross
                If oMsg Is Nothing = False Then
                    moTradeHistory.ProcessDepthTrade(oMsg)
                    Dim oChanges As Market.TradeVolume = moTradeVolume.ProcessDepthTrade(oMsg)
                    If oChanges Is Nothing = False Then RaiseMarketTradeVolume(oChanges)

                    ' Running total at one price: trades of 2 and 3 at 100 give 5, then a trade of
                    ' 1 at 101 restarts the total at 1.
                    If miLastTradeTicks = oMsg.LastTradeTicks Then
                        miLastTradeTotalVolume += oMsg.LastTradeVolume
                    Else
                        miLastTradeTotalVolume = oMsg.LastTradeVolume
                        miLastTradeTicks = oMsg.LastTradeTicks
                    End If
                    RaiseMarketDepthTrade(oMsg.LastTradeTicks, oMsg.LastTradeVolume, miLastTradeTotalVolume, oMsg.TotalTradedVolume, oMsg.DueToSpread, oMsg.AtBidOrOffer, oMsg.Time)
                End If
        End Select

        ' Update best bid/offer values.
        UpdateTradeValue()
        ' The cached values are recomputed before MarketDepthUpdate is raised so handlers read the
        ' new bid, offer and trade; their True or False results are not used.
        UpdateBestBidValue()
        UpdateBestOfferValue()

        RaiseMarketDepthUpdate()

        If enMode <> moDepth.Mode Then
            Trace.WriteLine(String.Format("Market::ProcessDepth2 [{0}] Mode changed from [{1}] to [{2}]", MarketID, enMode, moDepth.Mode), "API")
        End If

    End Sub

    ''' <summary>
    ''' The first trade message after a subscribe is kept only if it is new to the depth: its total
    ''' volume exceeds the depth's total, or its total is negative and its time is later than the
    ''' depth time. For example, with a depth total of 500, a message total of 500 is dropped as
    ''' already counted and 502 is kept. Keeping it resets miTradeTTV to the depth total and zeroes
    ''' the running totals.
    ''' </summary>
    Friend Sub ProcessDepthTrade(ByVal poMessage As T4.Messages.MsgMarketDepthTrade2)

        If menDepthBuffer = DepthBuffer.Undefined Then Return

        Dim blnNew As Boolean = False
        Dim oChanges As Market.TradeVolume

        If mbGettingTradeFeed = True Then
            ' We are already receiving trade feed so process the trade, else we will ignore this trade (if not already getting the feed).
            blnNew = True
        ElseIf moDepth.TotalTradedVolume < poMessage.TotalTradedVolume OrElse (poMessage.TotalTradedVolume < 0 AndAlso moDepth.Time < poMessage.Time) Then
            blnNew = True
            miTradeTTV = moDepth.TotalTradedVolume
            miLastTradeTotalVolume = 0
            miLastTradeTicks = 0
        End If

        ' NOTE We always do this to ensure we do not build up a huge trade profile for ICE spreads
        mbGettingTradeFeed = True

        If blnNew Then
            ' TradeOnly only forwards the trade. Depth, trade history and the volume
            ' profile are left untouched, and the total passed is miTradeTTV as stored.
            If menDepthBuffer = DepthBuffer.TradeOnly Then
                ' The running total passed here is not updated on this path, so it stays at
                ' whatever the first accepted message set (0).
                RaiseMarketDepthTrade(poMessage.LastTradeTicks, poMessage.LastTradeVolume, miLastTradeTotalVolume, miTradeTTV, poMessage.DueToSpread, poMessage.AtBidOrOffer, poMessage.Time)
            Else

                ' We are always passing derived depth so just process depth and return the total traded volume.
                miTradeTTV = moDepth.ProcessDepthTrade(poMessage)

                ' Depth.ProcessDepthTrade has just set LastTradeSpdTicks to this message's price,
                ' so the running total is in effect keyed on the message price.
                If miLastTradeTicks = moDepth.LastTradeSpdTicks Then
                    miLastTradeTotalVolume += poMessage.LastTradeVolume
                Else
                    miLastTradeTotalVolume = poMessage.LastTradeVolume
                    miLastTradeTicks = moDepth.LastTradeSpdTicks
                End If

                moTradeHistory.ProcessDepthTrade(poMessage)
                oChanges = moTradeVolume.ProcessDepthTrade(poMessage)
                If oChanges Is Nothing = False Then RaiseMarketTradeVolume(oChanges)

                ' Update best bid/offer values.
                UpdateTradeValue()
                UpdateBestBidValue()
                UpdateBestOfferValue()

                ' The trade event goes out before the depth update, and both come after the cached
                ' values are refreshed.
                RaiseMarketDepthTrade(poMessage.LastTradeTicks, poMessage.LastTradeVolume, miLastTradeTotalVolume, miTradeTTV, poMessage.DueToSpread, poMessage.AtBidOrOffer, poMessage.Time)
                RaiseMarketDepthUpdate()
            End If
        End If

    End Sub
#End Region

    ''' <summary>
    ''' There is no subscription gate here, so settlement is stored and its event is raised even
    ''' while not subscribed.
    ''' </summary>
    Friend Sub ProcessSettlement(ByVal poMessage As T4.Messages.MsgMarketSettlement)
        moSettlement.ProcessSettlement(poMessage)

        ' Update best bid/offer values.
        UpdateTradeValue()
        UpdateBestBidValue()
        UpdateBestOfferValue()

        RaiseMarketSettlement()
    End Sub

    ''' <summary>
    ''' Each part of a snapshot goes through the same handler as a live message, so each one raises
    ''' its own event in the snapshot's order. A depth subscribe reject is turned into a depth
    ''' message through that message's constructor. The HighLow2 and Settlement2 wrappers are
    ''' unwrapped to their inner messages. Unknown types are logged and skipped, and gated parts are
    ''' dropped while unsubscribed.
    ''' </summary>
    Friend Sub ProcessSnapshot(ByVal poMessage As T4.Messages.MsgMarketSnapshot)
        For Each oMsg As T4.Messages.Message In poMessage
            Select Case oMsg.MessageType
                Case T4.Messages.MessageType.MarketDepthSubscribeReject
                    ProcessDepth2(New T4.Messages.MsgMarketDepth2(CType(oMsg, T4.Messages.MsgMarketDepthSubscribeReject)))
                Case T4.Messages.MessageType.MarketDepth2
                    ProcessDepth2(CType(oMsg, T4.Messages.MsgMarketDepth2))
                Case T4.Messages.MessageType.MarketHighLow
                    ProcessHighLow(CType(oMsg, T4.Messages.MsgMarketHighLow))
                Case T4.Messages.MessageType.MarketHighLow2
                    ProcessHighLow(CType(oMsg, T4.Messages.MsgMarketHighLow2).HighLow)
                Case T4.Messages.MessageType.MarketPriceLimits
                    ProcessPriceLimits(CType(oMsg, T4.Messages.MsgMarketPriceLimits))
                Case T4.Messages.MessageType.MarketTradeHistory
                    ProcessTradeHistory(CType(oMsg, T4.Messages.MsgMarketTradeHistory))
                Case T4.Messages.MessageType.MarketTradeVolume
                    ProcessTradeVolume(CType(oMsg, T4.Messages.MsgMarketTradeVolume))
                Case T4.Messages.MessageType.MarketSettlement
                    ProcessSettlement(CType(oMsg, T4.Messages.MsgMarketSettlement))
                Case T4.Messages.MessageType.MarketSettlement2
                    ProcessSettlement(CType(oMsg, T4.Messages.MsgMarketSettlement2).Settlement)
                Case Else
                    Trace.WriteLine("Market::ProcessMarketSnapshot [" & MarketID & "] Unexpected message type: " & oMsg.MessageType.ToString, "Error")

            End Select
        Next

    End Sub

    Friend Sub ProcessHighLow(ByVal poMessage As T4.Messages.MsgMarketHighLow)
        moHighLow.ProcessHighLow(poMessage)
        RaiseMarketHighLow()
    End Sub

    Friend Sub ProcessPriceLimits(ByVal poMessage As T4.Messages.MsgMarketPriceLimits)
        moPriceLimits.ProcessPriceLimits(poMessage)
        RaiseMarketPriceLimits()
    End Sub

    ''' <summary>
    ''' The stored profile is replaced only by a complete message. The change object takes its
    ''' Complete flag from the message, so it accepts the message either way and listeners always
    ''' receive this message's entries.
    ''' </summary>
    Friend Sub ProcessTradeVolume(ByVal poMessage As T4.Messages.MsgMarketTradeVolume)

        If menDepthBuffer = DepthBuffer.Undefined Then Return

        ' Get changes from last update.
        moTradeVolume.ProcessTradeVolume(poMessage, moDepth.TotalTradedVolume)
        Dim oChanges As New Market.TradeVolume(poMessage.Complete)
        oChanges.ProcessTradeVolume(poMessage, moDepth.TotalTradedVolume)
        RaiseMarketTradeVolume(oChanges)

    End Sub

    ''' <summary>
    ''' HistoryItem rules decide whether the message replaces the stored history; the event is
    ''' raised either way.
    ''' </summary>
    Friend Sub ProcessTradeHistory(ByVal poMessage As T4.Messages.MsgMarketTradeHistory)

        If menDepthBuffer = DepthBuffer.Undefined Then Return

        ' Process trade history message.
        moTradeHistory.ProcessTradeHistory(poMessage)
        RaiseMarketTradeHistory()

    End Sub

#Region "Market details"

    ''' <summary>
    ''' Replaces the whole details message, then rebuilds the VTT object, contract, legs, formats
    ''' and real divider from it, and raises MarketDetails last so handlers see all of them. If the
    ''' exchange is not found, moContract keeps its previous value. The cached trade, bid and offer
    ''' values are not recomputed here.
    ''' </summary>
    Friend Sub ProcessDetails(ByVal poMessage As T4.Messages.MsgMarketDetails)
        moDetails = poMessage

        ' For VTT validation.
        If String.IsNullOrEmpty(moDetails.VTT) = True Then
            moVTT = Nothing
        Else
            moVTT = New VTT(moDetails.VTT, moDetails.PriceCode, moDetails.Denominator)
        End If

        ' Cache the contract object
        Dim oExchange As Exchange = moData.Exchanges.Item(moDetails.ExchangeID)
        If oExchange Is Nothing = False Then
            moContract = oExchange.Contracts.Item(moDetails.ContractID)
        End If

        ' Reinit the legs
        moLegs = New Market.LegList(moDetails.Legs, moData)

        ' For these price codes, the display decimals are one fewer than the digits of
        ' Denominator. For example, Denominator 100 has 3 digits, giving "00" and the format
        ' "0.00", while Denominator 1 or 4 has 1 digit, giving "" and the format "0". Any other
        ' price code uses "0".
        Select Case moDetails.PriceCode
            Case "", "0", "I0", "I1", "I2", "I3", "I4", "I5", "I6", "I7", "I8", "I9"
                ' Calculate number of decimal places required for display price format.
                msPriceFormat = New String("0"c, CStr(moDetails.Denominator).Length - 1)
                If msPriceFormat = "" Then
                    msPriceFormat = "0"
                Else
                    msPriceFormat = "0." & msPriceFormat
                End If

            Case Else
                msPriceFormat = "0"
        End Select

        ' Same digit rule as the display format, but only for an RTS price code of "" or "0".
        If moDetails.RTSPriceCode = "" OrElse moDetails.RTSPriceCode = "0" Then
            ' Calculate number of decimal places required for RTS price format.
            msRTSPriceFormat = New String("0"c, CStr(moDetails.RTSDenominator).Length - 1)
            If msRTSPriceFormat = "" Then
                msRTSPriceFormat = "0"
            Else
                msRTSPriceFormat = "0." & msRTSPriceFormat
            End If
        Else
            msRTSPriceFormat = "0"
        End If

        ' RealDecimals 3 gives the format "0.000" and the divider 1000. Zero or negative
        ' RealDecimals reuses the display format and sets the divider to 0.
        If moDetails.RealDecimals > 0 Then
            ' Real decimal price format.
            msRealPriceFormat = New String("0", moDetails.RealDecimals)
            If msRealPriceFormat = "" Then
                msRealPriceFormat = "0"
            Else
                msRealPriceFormat = "0." & msRealPriceFormat
            End If
            miRealDecimalDivider = CInt(Math.Pow(10, moDetails.RealDecimals))
        Else
            ' No real real decimals so set real price format to the display price format.
            msRealPriceFormat = msPriceFormat
            miRealDecimalDivider = 0
        End If

        If goSwitchTrace.TraceVerbose = True Then Trace.WriteLine("Market::ProcessDetails Market: " & moDetails.Description & ", " & moDetails.MarketID, "API")

        RaiseMarketDetails()
    End Sub

    ''' <summary>
    ''' Trade value is the last trade when its volume is positive, otherwise the settlement when
    ''' one has a time. Returns True only when a valid value differs from the stored one or the
    ''' stored one was not valid. When neither source exists, only the flag is cleared and
    ''' miTradeValue keeps its old number.
    ''' </summary>
    Private Function UpdateTradeValue() As Boolean
        Dim iTicksValue As Integer = 0
        Dim blnValid As Boolean = False

        ' The last trade comes from the depth's trade data, which is derived or updated by trade
        ' messages. The settlement counts only when its Time is not the zero DateTime.
        If moDepth.LastTradeVolume > 0 Then
            iTicksValue = moDepth.LastTradeTicks
            blnValid = True
        ElseIf moSettlement.Time.Ticks > 0 Then
            iTicksValue = moSettlement.Ticks
            blnValid = True
        Else
            iTicksValue = 0
        End If

        ' Has it changed?
        If blnValid Then
            If iTicksValue <> miTradeValue OrElse mbTradeValue = False Then
                miTradeValue = iTicksValue
                mbTradeValue = True
                Return True
            End If
        Else
            mbTradeValue = False
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Priority order: the first explicit bid line with volume; the best implied bid if it has
    ''' volume and the market supports Limit orders, keeping the higher of the two (bid 100 and
    ''' implied 101 give 101); then the last trade; then settlement. Unlike UpdateTradeValue, when
    ''' no source exists it clears both the flag and the value to 0. It returns True only when the
    ''' stored value or flag changed.
    ''' </summary>
    Private Function UpdateBestBidValue() As Boolean
        Dim iTicksValue As Integer
        Dim iBidValue As Integer = 0
        Dim blnValid As Boolean = False

        If moDepth.Bids.Count > 0 AndAlso moDepth.Bids.Item(0).Volume > 0 Then
            iTicksValue = moDepth.Bids.Item(0).Ticks
            blnValid = True
        End If

        If moDepth.BidImpliedVolume > 0 AndAlso IsOrderTypeSupported(OrderType.Limit) Then
            If blnValid Then
                If moDepth.BidImpliedTicks > iTicksValue Then
                    iTicksValue = moDepth.BidImpliedTicks
                End If
            Else
                iTicksValue = moDepth.BidImpliedTicks
                blnValid = True
            End If
        End If

        If blnValid Then
            iBidValue = iTicksValue
        ElseIf moDepth.LastTradeVolume > 0 Then
            iBidValue = moDepth.LastTradeTicks
            blnValid = True
        ElseIf moSettlement.Time.Ticks > 0 Then
            iBidValue = moSettlement.Ticks
            blnValid = True
        Else
            iBidValue = 0
        End If

        ' Has it changed?
        If blnValid Then
            If iBidValue <> miBidValue OrElse mbBidValue = False Then
                miBidValue = iBidValue
                mbBidValue = True
                Return True
            End If
        ElseIf mbBidValue = True Then
            mbBidValue = False
            miBidValue = 0
            Return True
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Mirror of the bid logic, except that the lower of the explicit and implied offers is kept,
    ''' so offer 110 and implied 109 give 109.
    ''' </summary>
    Private Function UpdateBestOfferValue() As Boolean
        Dim iTicksValue As Integer
        Dim iOfferValue As Integer = 0
        Dim blnValid As Boolean = False

        If moDepth.Offers.Count > 0 AndAlso moDepth.Offers.Item(0).Volume > 0 Then
            iTicksValue = moDepth.Offers.Item(0).Ticks
            blnValid = True
        End If

        If moDepth.OfferImpliedVolume > 0 AndAlso IsOrderTypeSupported(OrderType.Limit) Then
            If blnValid Then
                If moDepth.OfferImpliedTicks < iTicksValue Then
                    iTicksValue = moDepth.OfferImpliedTicks
                End If
            Else
                iTicksValue = moDepth.OfferImpliedTicks
                blnValid = True
            End If
        End If

        If blnValid Then
            iOfferValue = iTicksValue
        ElseIf moDepth.LastTradeVolume > 0 Then
            iOfferValue = moDepth.LastTradeTicks
            blnValid = True
        ElseIf moSettlement.Time.Ticks > 0 Then
            iOfferValue = moSettlement.Ticks
            blnValid = True
        Else
            iOfferValue = 0
        End If

        ' Has it changed?
        If blnValid Then
            If iOfferValue <> miOfferValue OrElse mbOfferValue = False Then
                miOfferValue = iOfferValue
                mbOfferValue = True
                Return True
            End If
        ElseIf mbOfferValue = True Then
            mbOfferValue = False
            miOfferValue = 0
            Return True
        End If

        Return Nothing
    End Function
#End Region

#Region "Price Conversion"

    ''' <summary>
    ''' Converts a ticks value to a price decimal value, e.g. 142100 will return as 14.21.
    ''' </summary>
    ''' <param name="piTicks">The ticks value to convert.</param>
    ''' <param name="pbUseRTS">Convert to a price in the market RTS format.</param>
    ''' <returns>It will return a value of double type.</returns>
    ''' <remarks></remarks>
    Public Function ConvertTicks(ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As Double
        If pbUseRTS = True Then
            Return PriceConversion.ConvertTicks(piTicks, moDetails.RTSPriceCode, moDetails.RTSDenominator)
        End If

        Return PriceConversion.ConvertTicks(piTicks, moDetails.PriceCode, moDetails.Denominator)
    End Function

    ''' <summary>
    ''' Converts a ticks value to a price decimal value, e.g. 142100 will return as 14.21.
    ''' </summary>
    ''' <param name="piTicks">The ticks value to convert.</param>
    ''' <returns>It will return a value of double type.</returns>
    ''' <remarks></remarks>
    Public Function ConvertTicks(ByVal piTicks As Integer) As Double
        Return ConvertTicks(piTicks, False)
    End Function


    ''' <summary>
    ''' Converts a price decimal value to a market dependant ticks value, e.g. 14.21 will return as 142100.
    ''' </summary>
    ''' <param name="pdblPrice">The price to convert.</param>
    ''' <param name="pbUseRTS">Convert to a price in the market RTS format.</param>
    ''' <returns>Converted value(ticks) as integer.</returns>
    ''' <remarks></remarks>
    Public Function ConvertPrice(ByVal pdblPrice As Double, ByVal pbUseRTS As Boolean) As Integer

        If pbUseRTS = True Then
            Return PriceConversion.ConvertPrice(pdblPrice, moDetails.RTSPriceCode, moDetails.RTSDenominator)
        End If

        Return PriceConversion.ConvertPrice(pdblPrice, moDetails.PriceCode, moDetails.Denominator)
    End Function

    ''' <summary>
    ''' Converts a price decimal value to a market dependant ticks value, e.g. 14.21 will return as 142100.
    ''' </summary>
    ''' <param name="pdblPrice">The price to convert.</param>
    ''' <returns>Converted value(ticks) as integer.</returns>
    ''' <remarks></remarks>
    Public Function ConvertPrice(ByVal pdblPrice As Double) As Integer
        Return ConvertPrice(pdblPrice, False)
    End Function

    ''' <summary>
    ''' Converts a ticks value to a market dependant price (decimal) string, e.g. 1421 will return as "14 1/4".
    ''' </summary>
    ''' <param name="piTicks">The price to convert.</param>
    ''' <param name="pbUseRTS">Convert to a price in the market RTS format.</param>
    ''' <returns>Price (decimal) converted to string.</returns>
    ''' <remarks></remarks>
    Public Function ConvertTicksDisplay(ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As String

        If pbUseRTS = True Then
            Return PriceConversion.ConvertTicksDisplay(piTicks, moDetails.RTSPriceCode, moDetails.RTSDenominator, msRTSPriceFormat)
        End If

        Return PriceConversion.ConvertTicksDisplay(piTicks, moDetails.PriceCode, moDetails.Denominator, msPriceFormat)
    End Function

    ''' <summary>
    ''' Converts a ticks value to a market dependant price (decimal) string, e.g. 1421 will return as "14 1/4".
    ''' </summary>
    ''' <param name="piTicks">The price to convert.</param>
    ''' <returns>Price (decimal) converted to string.</returns>
    ''' <remarks></remarks>
    Public Function ConvertTicksDisplay(ByVal piTicks As Integer) As String
        Return ConvertTicksDisplay(piTicks, False)
    End Function

    ''' <summary>
    ''' Converts a price decimal value to a market dependant ticks value, e.g. 14.21 will return as 142100.
    ''' </summary>
    ''' <param name="pdblPrice">The price to convert.</param>
    ''' <param name="pbUseRTS">Convert to a price in the market RTS format.</param>
    ''' <returns>Value(ticks) as integer after the convertion.</returns>
    ''' <remarks></remarks>
    Public Function ConvertPriceDisplay(ByVal pdblPrice As Double, ByVal pbUseRTS As Boolean) As Integer

        If pbUseRTS = True Then
            Return PriceConversion.ConvertPrice( _
                pdblPrice, _
                moDetails.RTSPriceCode, _
                moDetails.RTSDenominator _
            )
        End If

        Return PriceConversion.ConvertPrice( _
            pdblPrice, _
            moDetails.PriceCode, _
            moDetails.Denominator _
        )
    End Function

    ''' <summary>
    ''' Converts a price decimal value to a market dependant ticks value, e.g. 14.21 will return as 142100.
    ''' </summary>
    ''' <param name="pdblPrice">The price to convert.</param>
    ''' <returns>Value(ticks) as integer after the convertion.</returns>
    ''' <remarks></remarks>
    Public Function ConvertPriceDisplay(ByVal pdblPrice As Double) As Integer
        Return ConvertPriceDisplay(pdblPrice, False)
    End Function

#End Region

    ''' <summary>
    ''' Cash value uses Numerator and TickValue, not Denominator. GetBidValue and GetOfferValue use
    ''' it to measure the spread width in cash.
    ''' </summary>
    Public Function CalcValue(ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As Double
        If pbUseRTS = True Then
            Return PriceConversion.ConvertTicksToCashValue(piTicks, moDetails.RTSNumerator, moDetails.RTSTickValue)
        End If

        Return PriceConversion.ConvertTicksToCashValue(piTicks, moDetails.Numerator, moDetails.TickValue)
    End Function

    Public Function CalcValue(ByVal piTicks As Integer) As Double
        Return CalcValue(piTicks, False)
    End Function

    Public Function CalcValue(ByVal pdblTicks As Double, ByVal pbUseRTS As Boolean) As Double
        If pbUseRTS = True Then
            Return PriceConversion.ConvertTicksToCashValue(pdblTicks, moDetails.RTSNumerator, moDetails.RTSTickValue)
        End If
        Return PriceConversion.ConvertTicksToCashValue(pdblTicks, moDetails.Numerator, moDetails.TickValue)
    End Function

    Public Function CalcValue(ByVal pdblTicks As Double) As Double
        Return CalcValue(pdblTicks, False)
    End Function

    ''' <summary>
    ''' CInt rounds halves to the nearest even integer, so 2.5 ticks becomes 2 and 3.5 becomes 4,
    ''' and it throws OverflowException outside the Integer range.
    ''' </summary>
    Public Function CalcTicks(ByVal pdblValue As Double, ByVal pbUseRTS As Boolean) As Integer
        If pbUseRTS = True Then
            Return CInt(PriceConversion.ConvertCashValueToTicks(pdblValue, moDetails.RTSNumerator, moDetails.RTSTickValue))
        End If
        Return CInt(PriceConversion.ConvertCashValueToTicks(pdblValue, moDetails.Numerator, moDetails.TickValue))
    End Function

    Public Function CalcTicks(ByVal pdblValue As Double) As Integer
        Return CalcTicks(pdblValue, False)
    End Function

    ''' <summary>
    ''' Calculates the yield, based on the ticks value, for a fixed income market.
    ''' </summary>
    ''' <param name="piTicks">The ticks value.</param>
    ''' <param name="pbUseRTS">Use the RTS ticks value.</param>
    ''' <returns>Value as double.</returns>
    ''' <remarks></remarks>
    Public Function CalcYield(ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As Double

        If pbUseRTS = True Then
            Return PriceConversion.CalcYield(moContract.YieldParValue, moContract.YieldYears, moContract.YieldRate, CalcValue(piTicks, True) / moContract.YieldValueDenominator, moContract.YieldRedemption, moContract.YieldPaymentsPerYear, moContract.YieldBasis)
        End If

        Return PriceConversion.CalcYield(moContract.YieldParValue, moContract.YieldYears, moContract.YieldRate, CalcValue(piTicks) / moContract.YieldValueDenominator, moContract.YieldRedemption, moContract.YieldPaymentsPerYear, moContract.YieldBasis)
    End Function

    ''' <summary>
    ''' Calculates the yield, based on the ticks value, for a fixed income market.
    ''' </summary>
    ''' <param name="piTicks">The ticks value.</param>
    ''' <returns>Value as double.</returns>
    ''' <remarks></remarks>
    Public Function CalcYield(ByVal piTicks As Integer) As Double
        Return CalcYield(piTicks, False)
    End Function

    ''' <summary>
    ''' Converts a ticks value to a decimal value.
    ''' </summary>
    ''' <param name="piTicks">The tick value to convert.</param>
    ''' <param name="pbUseRTS">Use the RTS price code.</param>
    ''' <returns>Value as double.</returns>
    ''' <remarks></remarks>
    Public Function ConvertTicksToDecimal(ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As Double

        If pbUseRTS = True Then
            Return CDbl(piTicks) / moDetails.RTSDenominator
        End If

        Return CDbl(piTicks) / moDetails.Denominator
    End Function

    Public Function ConvertTicksToDecimal(ByVal piTicks As Integer) As Double
        Return ConvertTicksToDecimal(piTicks, False)
    End Function

    ''' <summary>
    ''' CInt rounds the product to the nearest integer, so 14.21 * 100 = 1421.0000000000002 still
    ''' gives 1421; halves go to the even neighbour.
    ''' </summary>
    Public Function ConvertDecimalToTicks(ByVal pdblDecimal As Double, ByVal pbUseRTS As Boolean) As Integer
        If pbUseRTS = True Then
            Return CInt(pdblDecimal * moDetails.RTSDenominator)
        End If

        Return CInt(pdblDecimal * moDetails.Denominator)
    End Function

    Public Function ConvertDecimalToTicks(ByVal pdblDecimal As Double) As Integer
        Return ConvertDecimalToTicks(pdblDecimal, False)
    End Function

    ''' <summary>
    ''' The divider is 0 when RealDecimals is not positive, which is the value PriceConversion then
    ''' receives.
    ''' </summary>
    Public Function ConvertTicksToRealDecimal(ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As Double

        If pbUseRTS = True Then
            Return PriceConversion.ConvertTicksToDecimal(piTicks, moDetails.RTSPriceCode, moDetails.RTSDenominator, moDetails.RTSNumerator, miRealDecimalDivider)
        End If

        Return PriceConversion.ConvertTicksToDecimal(piTicks, moDetails.PriceCode, moDetails.Denominator, moDetails.Numerator, miRealDecimalDivider)
    End Function

    Public Function ConvertTicksToRealDecimal(ByVal piTicks As Integer) As Double
        Return ConvertTicksToRealDecimal(piTicks, False)
    End Function

    Public Function ConvertRealDecimalToTicks(ByVal pdblDecimal As Double, ByVal pbUseRTS As Boolean) As Integer
        If pbUseRTS = True Then
            Return CInt(PriceConversion.ConvertDecimalToTicks(pdblDecimal, moDetails.RTSPriceCode, moDetails.RTSDenominator, moDetails.RTSNumerator, miRealDecimalDivider))
        End If

        Return CInt(PriceConversion.ConvertDecimalToTicks(pdblDecimal, moDetails.PriceCode, moDetails.Denominator, moDetails.Numerator, miRealDecimalDivider))
    End Function

    Public Function ConvertRealDecimalToTicks(ByVal pdblDecimal As Double) As Integer
        Return ConvertRealDecimalToTicks(pdblDecimal, False)
    End Function

    ''' <summary>
    ''' Reads moContract directly, so it throws when no contract was resolved.
    ''' </summary>
    Public Function HasYield() As Boolean
        Return (moContract.YieldYears > 0)
    End Function

    ''' <summary>
    ''' moVTT is Nothing when the details carry no VTT string; it is passed on as is.
    ''' </summary>
    Public Function TicksAdd(ByVal piAdd As Integer, ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As Integer
        If pbUseRTS = True Then
            Return PriceConversion.TicksAdd(piAdd, piTicks, moDetails.RTSPriceCode, moDetails.RTSDenominator, moDetails.RTSNumerator, Me.moVTT)
        End If

        Return PriceConversion.TicksAdd(piAdd, piTicks, moDetails.PriceCode, moDetails.Denominator, moDetails.Numerator, Me.moVTT)
    End Function

    Public Function TicksAdd(ByVal piAdd As Integer, ByVal piTicks As Integer) As Integer
        Return TicksAdd(piAdd, piTicks, False)
    End Function

    ''' <summary>
    ''' Converts the price to ticks, adds, then converts back, all in the same RTS or normal units.
    ''' </summary>
    Public Function TicksAdd(ByVal piAdd As Integer, ByVal pdblPrice As Double, ByVal pbUseRTS As Boolean) As Double
        If pbUseRTS = True Then
            Return ConvertTicks(TicksAdd(piAdd, ConvertPrice(pdblPrice, True), True), True)
        End If

        Return ConvertTicks(TicksAdd(piAdd, ConvertPrice(pdblPrice)))
    End Function
    Public Function TicksAdd(ByVal piAdd As Integer, ByVal pdblPrice As Double) As Double
        Return TicksAdd(piAdd, pdblPrice, False)
    End Function

    Public Function HasRTS() As Boolean
        Return (moDetails.RTSNumerator > 0)
    End Function

    Public Function ValidateTicks(ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As Boolean
        If pbUseRTS = True Then
            Return PriceConversion.ValidateTicks(piTicks, moDetails.RTSPriceCode, moDetails.RTSDenominator, moDetails.RTSNumerator, Me.moVTT)
        End If

        Return PriceConversion.ValidateTicks(piTicks, moDetails.PriceCode, moDetails.Denominator, moDetails.Numerator, Me.moVTT)
    End Function

    Public Function ValidateTicks(ByVal piTicks As Integer) As Boolean
        Return ValidateTicks(piTicks, False)
    End Function

    ''' <summary>
    ''' The price is converted to ticks first, so validation is applied to what ConvertPrice returns
    ''' for it.
    ''' </summary>
    Public Function ValidatePrice(ByVal pdblPrice As Double, ByVal pbUseRTS As Boolean) As Boolean
        Return ValidateTicks(ConvertPrice(pdblPrice, pbUseRTS), pbUseRTS)
    End Function

    Public Function ValidatePrice(ByVal pdblPrice As Double) As Boolean
        Return ValidatePrice(pdblPrice, False)
    End Function

    Public Function RoundTicks(ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As Integer
        If pbUseRTS = True Then
            Return PriceConversion.RoundTicks(piTicks, moDetails.RTSPriceCode, moDetails.RTSDenominator, moDetails.RTSNumerator, Me.moVTT)
        End If

        Return PriceConversion.RoundTicks(piTicks, moDetails.PriceCode, moDetails.Denominator, moDetails.Numerator, Me.moVTT)
    End Function

    Public Function RoundTicks(ByVal piTicks As Integer) As Integer
        Return RoundTicks(piTicks, False)
    End Function

    ''' <summary>
    ''' Converts the price to ticks, rounds there, and converts back, all in the same units.
    ''' </summary>
    Public Function RoundPrice(ByVal pdblPrice As Double, ByVal pbUseRTS As Boolean) As Double
        Return ConvertTicks(RoundTicks(ConvertPrice(pdblPrice, pbUseRTS), pbUseRTS), pbUseRTS)
    End Function

    Public Function RoundPrice(ByVal pdblPrice As Double) As Double
        Return RoundPrice(pdblPrice, False)
    End Function

    Public Function RoundTicksDown(ByVal piTicks As Integer, ByVal pbUseRTS As Boolean) As Integer
        If pbUseRTS = True Then
            Return PriceConversion.RoundTicksDown(piTicks, moDetails.RTSPriceCode, moDetails.RTSDenominator, moDetails.RTSNumerator, Me.moVTT)
        End If

        Return PriceConversion.RoundTicksDown(piTicks, moDetails.PriceCode, moDetails.Denominator, moDetails.Numerator, Me.moVTT)
    End Function

    Public Function RoundTicksDown(ByVal piTicks As Integer) As Integer
        Return RoundTicksDown(piTicks, False)
    End Function

    Public Function RoundPriceDown(ByVal pdblPrice As Double, ByVal pbUseRTS As Boolean) As Double
        Return ConvertTicks(RoundTicksDown(ConvertPrice(pdblPrice, pbUseRTS), pbUseRTS), pbUseRTS)
    End Function

    Public Function RoundPriceDown(ByVal pdblPrice As Double) As Double
        Return RoundPriceDown(pdblPrice, False)
    End Function

    ''' <summary>
    ''' These four comparisons are plain integer tests and use no market details.
    ''' </summary>
    Public Function TicksGreaterThan(ByVal piTicksGreater As Integer, ByVal piTicksLesser As Integer) As Boolean
        Return piTicksGreater > piTicksLesser
    End Function

    Public Function TicksGreaterThanOrEqual(ByVal piTicksGreater As Integer, ByVal piTicksLesser As Integer) As Boolean
        Return piTicksGreater >= piTicksLesser
    End Function

    Public Function TicksLessThan(ByVal piTicksLesser As Integer, ByVal piTicksGreater As Integer) As Boolean
        Return piTicksLesser < piTicksGreater
    End Function
    Public Function TicksLessThanOrEqual(ByVal piTicksLesser As Integer, ByVal piTicksGreater As Integer) As Boolean
        Return piTicksLesser <= piTicksGreater
    End Function

    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
    Public ReadOnly Property SyncRoot() As Object
        Get
            ' These obsolete members forward to the Host, so they share its lock and sync root.
            Return moData.Host.SyncRoot
        End Get
    End Property

    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
    Public Sub EnterLock()
        moData.Host.EnterLock()
    End Sub

    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
    Public Sub EnterLock(ByVal psTag As String)
        moData.Host.EnterLock(psTag)
    End Sub

    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
    Public Sub ExitLock()
        moData.Host.ExitLock()
    End Sub

    <Obsolete("This method is redundant and just calls the same method on the Host object. Please use the Host object equivalent instead.")> _
    Public Sub ExitLock(ByVal psTag As String)
        moData.Host.ExitLock(psTag)
    End Sub


    ''' <summary>
    ''' The leg's market is looked up once, here, in the owner's Markets collection; a market added
    ''' later is not seen by an existing item.
    ''' </summary>
    Public Class LegItem
        Friend Sub New(ByVal poLeg As T4.Messages.MsgMarketDetails.LegItem, ByVal poData As MarketData)
            moLeg = poLeg
            moLegMarket = poData.Markets.Item(moLeg.MarketID)
        End Sub

        Private moLeg As T4.Messages.MsgMarketDetails.LegItem
        Private moLegMarket As Market

        Public ReadOnly Property MarketID() As String
            Get
                Return moLeg.MarketID
            End Get
        End Property

        Public ReadOnly Property Market() As Market
            Get
                Return moLegMarket
            End Get
        End Property

        Public ReadOnly Property Volume() As Integer
            Get
                Return moLeg.Volume
            End Get
        End Property

        Public ReadOnly Property Delta() As String
            Get
                Return moLeg.Delta
            End Get
        End Property

        Public ReadOnly Property Price() As String
            Get
                Return moLeg.Price
            End Get
        End Property

    End Class

    Public Class LegList
        Friend Sub New(ByVal poLegList As T4.Messages.MsgMarketDetails.LegList, ByVal poData As MarketData)
            moData = poData
            moLegList = poLegList
        End Sub
        Private moLegList As T4.Messages.MsgMarketDetails.LegList
        Private moData As MarketData

        ''' <summary>
        ''' Each access builds a new LegItem and repeats the market lookup, so two reads of one
        ''' index give different objects.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As LegItem
            Get
                Return New LegItem(moLegList.Item(index), moData)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return moLegList.Count
            End Get
        End Property

    End Class

    Public Class HighLow
        Friend Sub New()
        End Sub

        Private moMsg As New T4.Messages.MsgMarketHighLow

        Friend Sub ProcessHighLow(ByVal poMessage As T4.Messages.MsgMarketHighLow)
            ' A message replaces the stored one when it has a later trade date, or the same date
            ' with a real range: high not equal to low and high not 0. For example, if the stored
            ' high is 105 and low 100, a same-day message with high 0 is ignored.
            If moMsg Is Nothing OrElse poMessage.TradeDate > moMsg.TradeDate OrElse (poMessage.TradeDate = moMsg.TradeDate AndAlso (poMessage.HighTicks <> poMessage.LowTicks AndAlso poMessage.HighTicks <> 0)) Then
                moMsg = poMessage
            End If
        End Sub

        Public ReadOnly Property HighTicks() As Integer
            Get
                Return moMsg.HighTicks
            End Get
        End Property

        Public ReadOnly Property LowTicks() As Integer
            Get
                Return moMsg.LowTicks
            End Get
        End Property

        Public ReadOnly Property OpenTicks() As Integer
            Get
                Return moMsg.OpenTicks
            End Get
        End Property
    End Class
    Public Class PriceLimits
        Friend Sub New()
        End Sub

        Private moMsg As New T4.Messages.MsgMarketPriceLimits

        Friend Sub ProcessPriceLimits(ByVal poMessage As T4.Messages.MsgMarketPriceLimits)
            moMsg = poMessage
        End Sub

        Public ReadOnly Property HighTicks() As Integer
            Get
                Return moMsg.HighTicks
            End Get
        End Property

        Public ReadOnly Property LowTicks() As Integer
            Get
                Return moMsg.LowTicks
            End Get
        End Property

        ''' <summary>
        ''' Both flags must be set; a one-sided limit gives False here.
        ''' </summary>
        Public ReadOnly Property HasLimits() As Boolean
            Get
                Return moMsg.HasHighLimit And moMsg.HasLowLimit
            End Get
        End Property

        Public ReadOnly Property HasHighLimit() As Boolean
            Get
                Return moMsg.HasHighLimit
            End Get
        End Property

        Public ReadOnly Property HasLowLimit() As Boolean
            Get
                Return moMsg.HasLowLimit
            End Get
        End Property

        Public ReadOnly Property Time() As Date
            Get
                Return moMsg.Time
            End Get
        End Property
    End Class

    Public Class TradeVolume
        ''' <summary>
        ''' The flag is set on the empty default message; it decides whether a partial message can
        ''' replace the stored one.
        ''' </summary>
        Friend Sub New(ByVal pbComplete As Boolean)
            moMsg.Complete = pbComplete
        End Sub

        Private moMsg As New T4.Messages.MsgMarketTradeVolume

        Friend Sub ProcessTradeVolume(ByVal poMessage As T4.Messages.MsgMarketTradeVolume, ByVal piTTV As Integer)
            ' A complete profile replaces the stored one; a partial message is taken only by
            ' a change object (not complete), so the stored profile is left as is.
            If poMessage.Complete = True OrElse moMsg.Complete = False Then
                moMsg = poMessage
            End If
        End Sub

        ''' <summary>
        ''' A positive trade volume is added to this profile at the trade's price. The result is a
        ''' partial change object holding just that price's entry with its updated volume. Zero or
        ''' negative volume returns Nothing, and callers then raise no event.
        ''' </summary>
        Friend Function ProcessDepthTrade(ByVal poMessage As T4.Messages.MsgMarketDepthTrade2) As Market.TradeVolume
            If poMessage.LastTradeVolume > 0 Then
                moMsg.QueueUpdateTrade(poMessage.LastTradeTicks, poMessage.LastTradeVolume, poMessage.Time, True)
                moMsg.FlushQueue()

                Dim oChanges As New Market.TradeVolume(False)

                Dim oItem As T4.Messages.MsgMarketTradeVolume.TradeVolume = Nothing
                If Me.moMsg.GetList.TryGetValue(poMessage.LastTradeTicks, oItem) = True Then
                    oChanges.moMsg.QueueUpdateTrade(oItem.Ticks, oItem.Volume, oItem.Time, False)
                    oChanges.moMsg.FlushQueue()
                End If

                Return oChanges
            End If
            Return Nothing
        End Function

        Public ReadOnly Property Complete() As Boolean
            Get
                Return moMsg.Complete
            End Get
        End Property

        ''' <summary>
        ''' The index is a position in the list's values, not a tick price; use the string overload
        ''' to look up by price.
        ''' </summary>
        Public ReadOnly Property Item(ByVal index As Integer) As Market.TradeVolume.VolumeItem
            Get
                Dim oItem As T4.Messages.MsgMarketTradeVolume.TradeVolume = moMsg.GetList.Values.Item(index)
                If oItem Is Nothing Then Return Nothing
                Return New Market.TradeVolume.VolumeItem(oItem)
            End Get
        End Property

        ''' <summary>
        ''' The string is parsed with CInt, so non-numeric text throws InvalidCastException.
        ''' </summary>
        Public ReadOnly Property Item(ByVal Ticks As String) As Market.TradeVolume.VolumeItem
            Get
                Dim oItem As T4.Messages.MsgMarketTradeVolume.TradeVolume = moMsg.GetList.Item(CInt(Ticks))
                If oItem Is Nothing Then Return Nothing
                Return New Market.TradeVolume.VolumeItem(oItem)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return moMsg.GetList.Count
            End Get
        End Property


        Public Class VolumeItem
            Friend Sub New(ByVal poItem As T4.Messages.MsgMarketTradeVolume.TradeVolume)
                Me.moItem = poItem
            End Sub

            Private moItem As T4.Messages.MsgMarketTradeVolume.TradeVolume

            Public ReadOnly Property Ticks() As Integer
                Get
                    Return moItem.Ticks
                End Get
            End Property

            Public ReadOnly Property Volume() As Integer
                Get
                    Return moItem.Volume
                End Get
            End Property

            Public ReadOnly Property Time() As Date
                Get
                    Return moItem.Time
                End Get
            End Property

        End Class

    End Class

    Public Class TradeHistory
        Friend Sub New()
        End Sub

        Private moMsg As New T4.Messages.MsgMarketTradeHistory

        Friend Sub ProcessTradeHistory(ByVal poMessage As T4.Messages.MsgMarketTradeHistory)
            ' A message replaces the stored history when it has a later trade date, or the same
            ' date with at least as many entries, so a shorter same-day list is ignored.
            If moMsg Is Nothing OrElse poMessage.TradeDate > moMsg.TradeDate OrElse (poMessage.TradeDate = moMsg.TradeDate AndAlso poMessage.GetList.Count >= moMsg.GetList.Count) Then
                moMsg = poMessage
            End If
        End Sub

        Friend Sub ProcessDepthTrade(ByVal poMessage As T4.Messages.MsgMarketDepthTrade2)
            ' A negative total traded volume still passes because only 0 is excluded; zero or
            ' negative trade volume adds nothing.
            If poMessage.TotalTradedVolume <> 0 AndAlso poMessage.LastTradeVolume > 0 Then

                ' NOTE: We are always using the derived last trade data.
                moMsg.QueueUpdateTrade(poMessage.LastTradeTicks, poMessage.LastTradeVolume, poMessage.Time)
                moMsg.FlushQueue()

            End If
        End Sub

        Public ReadOnly Property Item(ByVal index As Integer) As TradeHistory.HistoryItem
            Get
                Return New TradeHistory.HistoryItem(moMsg.GetList.Item(index))
            End Get
        End Property

        ''' <summary>
        ''' The default indexer returns only the price of the entry at that position.
        ''' </summary>
        Default Public ReadOnly Property ItemTicks(ByVal index As Integer) As Integer
            Get
                Return moMsg.GetList.Item(index).Ticks
            End Get
        End Property


        Public ReadOnly Property Count() As Integer
            Get
                Return moMsg.GetList.Count
            End Get
        End Property

        Friend Sub Clear()
            moMsg.QueueClear()
            moMsg.FlushQueue()
        End Sub

        Public Class HistoryItem

            Friend Sub New(ByVal poItem As T4.Messages.MsgMarketTradeHistory.TradeHistory)
                moItem = poItem
            End Sub

            Private moItem As T4.Messages.MsgMarketTradeHistory.TradeHistory

            Public ReadOnly Property Ticks() As Integer
                Get
                    Return moItem.Ticks
                End Get
            End Property

            Public ReadOnly Property Volume() As Integer
                Get
                    Return moItem.Volume
                End Get
            End Property

            Public ReadOnly Property Time() As Date
                Get
                    Return moItem.Time
                End Get
            End Property

        End Class

    End Class

    Public Class Settlement
        Friend Sub New()
        End Sub

        Private moMsg As New T4.Messages.MsgMarketSettlement

        Friend Sub ProcessSettlement(ByVal poMessage As T4.Messages.MsgMarketSettlement)
            If goSwitchTrace.TraceVerbose Then Trace.WriteLine(String.Format("Market::Settlement::ProcessSettlement: {0}", poMessage.ToXML), "API")
            moMsg = poMessage
        End Sub

        Public ReadOnly Property Ticks() As Integer
            Get
                Return moMsg.Ticks
            End Get
        End Property

        Public ReadOnly Property Time() As Date
            Get
                Return moMsg.Time
            End Get
        End Property

        Public ReadOnly Property OpenInterest() As Integer
            Get
                Return moMsg.OpenInterest
            End Get
        End Property

        Public ReadOnly Property ClearedVolume() As Integer
            Get
                Return moMsg.ClearedVolume
            End Get
        End Property

        Public ReadOnly Property VWAP() As Integer
            Get
                Return moMsg.VWAP
            End Get
        End Property

    End Class

    Public Class Depth

        Friend Sub New()
            ' Feeding an empty message sets every field and list before the first real message;
            ' with pbGenerateTrade False no trade is derived.
            ProcessDepth2(New T4.Messages.MsgMarketDepth2, False)
        End Sub

        Private moMsg As T4.Messages.MsgMarketDepth2
        Private moDepth As T4.Messages.MsgMarketDepth2.DepthData
        Private moTrade As T4.Messages.MsgMarketDepth2.TradeData
        Private moMode As T4.Messages.MsgMarketDepth2.ModeData
        Private moBids As New Market.Depth.DepthList
        Private moOffers As New Market.Depth.DepthList
        Private moImpliedBids As New Market.Depth.DepthList
        Private moImpliedOffers As New Market.Depth.DepthList

        ''' <summary>
        ''' Processes a complete new depth2 message. The pbGenerateTrade flag should be set to false if the last trade data is complete, 
        ''' false causes the trade data to be calculated from looking at changes in the TTV and volume data.
        ''' </summary>
        ''' <param name="poMessage">The depth message.</param>
        ''' <param name="pbGenerateTrade">True to generate trade info based on the message data, false to process explicit trade info.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function ProcessDepth2(ByVal poMessage As T4.Messages.MsgMarketDepth2, ByVal pbGenerateTrade As Boolean) As T4.Messages.MsgMarketDepthTrade2
            Dim oSendMsg As T4.Messages.MsgMarketDepthTrade2 = Nothing

            Dim oTrade As T4.Messages.MsgMarketDepth2.TradeData
            oTrade = poMessage.GetTrade()

            ' The mode tested is the stored one from the previous message, read before moMode is
            ' replaced. The derived volume is the larger of the reported last volume and the
            ' growth in total volume. For example, with a previous total of 500, a new total of
            ' 507 and a reported last volume of 3, the volume is 7. Spread trades take the spread
            ' price and volume instead of the outright ones.
            If pbGenerateTrade = True AndAlso Not moTrade Is Nothing Then
                ' We have new trade data, so calculate trade changes.
                If oTrade.TotalTradedVolume > moTrade.TotalTradedVolume AndAlso moMode.Mode <> MarketMode.Undefined Then
                    ' Build the trade message.
                    oSendMsg = New T4.Messages.MsgMarketDepthTrade2
                    With oSendMsg
                        .TotalTradedVolume = oTrade.TotalTradedVolume
                        .Time = poMessage.Time
                        .DueToSpread = oTrade.DueToSpread
                        .AtBidOrOffer = oTrade.AtBidOrOffer
                        If oTrade.DueToSpread = True Then
                            .LastTradeTicks = oTrade.LastTradeSpdTicks
                            .LastTradeVolume = Math.Max(oTrade.LastTradeSpdVolume, (oTrade.TotalTradedVolume - moTrade.TotalTradedVolume))
                        Else
                            .LastTradeTicks = oTrade.LastTradeTicks
                            .LastTradeVolume = Math.Max(oTrade.LastTradeVolume, (oTrade.TotalTradedVolume - moTrade.TotalTradedVolume))
                        End If

                    End With

                End If
            End If
            moDepth = poMessage.GetDepth
            moTrade = oTrade
            moMode = poMessage.GetMode

            ' Update the depth.
            moMsg = poMessage


            ' Each list keeps the message's own List object, not a copy, so the lists change
            ' whenever a new message is processed.
            Bids.ProcessDepth(moDepth.Bids)
            Offers.ProcessDepth(moDepth.Offers)
            ImpliedBids.ProcessDepth(moDepth.ImpliedBids)
            ImpliedOffers.ProcessDepth(moDepth.ImpliedOffers)

            Return oSendMsg
        End Function

        ''' <summary>
        ''' Processes the last trade data. Returns the new total traded volume.
        ''' </summary>
        ''' <param name="poMessage">Fully populated trade message.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Function ProcessDepthTrade(ByVal poMessage As T4.Messages.MsgMarketDepthTrade2) As Integer
            ' The update is built on a copy and swapped in at the end. The spread price and
            ' running total are updated for every trade, while the outright fields change only for
            ' trades not due to spread. For example, with a stored spread price of 100 and total
            ' 4, a trade of 2 at 100 gives 6. A negative total in the message keeps the stored
            ' total, which is returned.
            Dim oLast As T4.Messages.MsgMarketDepth2.TradeData = moTrade.Copy

            ' Remember last traded time.
            moMsg.Time = poMessage.Time

            If poMessage.DueToSpread = True Then
                If oLast.LastTradeSpdTicks = poMessage.LastTradeTicks Then
                    oLast.LastTradeSpdTotalVolume += poMessage.LastTradeVolume
                Else
                    oLast.LastTradeSpdTotalVolume = poMessage.LastTradeVolume
                End If

                oLast.LastTradeSpdTicks = poMessage.LastTradeTicks
                oLast.LastTradeSpdVolume = poMessage.LastTradeVolume

            Else
                If oLast.LastTradeSpdTicks = poMessage.LastTradeTicks Then
                    oLast.LastTradeSpdTotalVolume += poMessage.LastTradeVolume
                Else
                    oLast.LastTradeSpdTotalVolume = poMessage.LastTradeVolume
                End If
                If oLast.LastTradeTicks = poMessage.LastTradeTicks Then
                    oLast.LastTradeTotalVolume += poMessage.LastTradeVolume
                Else
                    oLast.LastTradeTotalVolume = poMessage.LastTradeVolume
                End If

                oLast.LastTradeSpdTicks = poMessage.LastTradeTicks
                oLast.LastTradeSpdVolume = poMessage.LastTradeVolume

                oLast.LastTradeTicks = poMessage.LastTradeTicks
                oLast.LastTradeVolume = poMessage.LastTradeVolume

            End If


            If poMessage.TotalTradedVolume >= 0 Then
                oLast.TotalTradedVolume = poMessage.TotalTradedVolume
            End If

            oLast.DueToSpread = poMessage.DueToSpread
            oLast.AtBidOrOffer = poMessage.AtBidOrOffer

            moTrade = oLast

            Return moTrade.TotalTradedVolume
        End Function


        Public ReadOnly Property Time() As Date
            Get
                Return moMsg.Time
            End Get
        End Property

        Public ReadOnly Property Mode() As MarketMode
            Get
                Return moMode.Mode
            End Get
        End Property

        Public ReadOnly Property Flags() As Integer
            Get
                Return moMode.Flags
            End Get
        End Property

        ''' <summary>
        ''' These values come from the stored trade data, which ProcessDepth2 replaces with each
        ''' message's trade block and ProcessDepthTrade updates.
        ''' </summary>
        Public ReadOnly Property TotalTradedVolume() As Integer
            Get
                ' NOTE: We are always returning the derived last trade data.
                Return moTrade.TotalTradedVolume
            End Get
        End Property
        Public ReadOnly Property LastTradeTicks() As Integer
            Get
                ' NOTE: We are always returning the derived last trade data.
                Return moTrade.LastTradeTicks
            End Get
        End Property

        Public ReadOnly Property LastTradeVolume() As Integer
            Get
                ' NOTE: We are always returning the derived last trade data.
                Return moTrade.LastTradeVolume
            End Get
        End Property

        Public ReadOnly Property LastTradeTotalVolume() As Integer
            Get
                ' NOTE: We are always returning the derived last trade data.
                Return moTrade.LastTradeTotalVolume
            End Get
        End Property

        Public ReadOnly Property LastTradeSpdTicks() As Integer
            Get
                Return moTrade.LastTradeSpdTicks
            End Get
        End Property

        Public ReadOnly Property LastTradeSpdVolume() As Integer
            Get
                Return moTrade.LastTradeSpdVolume
            End Get
        End Property

        Public ReadOnly Property LastTradeSpdTotalVolume() As Integer
            Get
                Return moTrade.LastTradeSpdTotalVolume
            End Get
        End Property

        Public ReadOnly Property LastTradeDueToSpread() As Boolean
            Get
                Return moTrade.DueToSpread
            End Get
        End Property

        ''' <summary>
        ''' The implied bests come from the depth block itself, not from the ImpliedBids and
        ''' ImpliedOffers lists.
        ''' </summary>
        Public ReadOnly Property BidImpliedTicks() As Integer
            Get
                Return moDepth.BestImpliedBid.Ticks
            End Get
        End Property
        Public ReadOnly Property BidImpliedVolume() As Integer
            Get
                Return moDepth.BestImpliedBid.Volume
            End Get
        End Property

        Public ReadOnly Property OfferImpliedVolume() As Integer
            Get
                Return moDepth.BestImpliedOffer.Volume
            End Get
        End Property


        Public ReadOnly Property OfferImpliedTicks() As Integer
            Get
                Return moDepth.BestImpliedOffer.Ticks
            End Get
        End Property

        Public ReadOnly Property Bids() As Market.Depth.DepthList
            Get
                Return moBids
            End Get
        End Property

        Public ReadOnly Property Offers() As Market.Depth.DepthList
            Get
                Return moOffers
            End Get
        End Property

        Public ReadOnly Property ImpliedBids() As Market.Depth.DepthList
            Get
                Return moImpliedBids
            End Get
        End Property

        Public ReadOnly Property ImpliedOffers() As Market.Depth.DepthList
            Get
                Return moImpliedOffers
            End Get
        End Property

        Public Function IsFlagSet(ByVal penFlag As MarketFlags) As Boolean
            ' True only when every bit of penFlag is set in the mode flags.
            Return (moMode.Flags And penFlag) = penFlag
        End Function

        Public ReadOnly Property ChangeBuffer() As T4.DepthBuffer
            Get
                Return moMsg.ChangeBuffer
            End Get
        End Property

        Public ReadOnly Property ChangeLevel() As T4.DepthLevels
            Get
                Return moMsg.ChangeLevel
            End Get
        End Property

        <Obsolete("This property is not useful and will be removed in a future version")> _
        Public ReadOnly Property Sequence() As Long
            Get
                Return -2
            End Get
        End Property

        ''' <summary>
        ''' Resets the depth to an empty message the same way the constructor does. Whether the next
        ''' message derives a trade then depends on the mode and total volume an empty message
        ''' leaves stored.
        ''' </summary>
        Friend Sub DeInitialiseConnectionData()
            ProcessDepth2(New T4.Messages.MsgMarketDepth2, False)
        End Sub


        Public Class DepthItem

            Friend Sub New(ByVal poItem As T4.Messages.MsgMarketDepth2.DepthLine)
                moItem = poItem
            End Sub

            Private moItem As T4.Messages.MsgMarketDepth2.DepthLine

            Public ReadOnly Property Ticks() As Integer
                Get
                    Return moItem.Ticks
                End Get
            End Property

            Public ReadOnly Property Volume() As Integer
                Get
                    Return moItem.Volume
                End Get
            End Property

        End Class

        Public Class DepthList
            Friend Sub New()
            End Sub

            ''' <summary>
            ''' Nothing until ProcessDepth runs; Depth calls it in its constructor, so lists reached
            ''' through Depth are set.
            ''' </summary>
            Private moList As List(Of T4.Messages.MsgMarketDepth2.DepthLine)

            Friend Sub ProcessDepth(ByVal poList As List(Of T4.Messages.MsgMarketDepth2.DepthLine))
                moList = poList
            End Sub

            ''' <summary>
            ''' List indexing throws ArgumentOutOfRangeException for an index outside 0 to Count -
            ''' 1.
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal index As Integer) As Market.Depth.DepthItem
                Get
                    Dim oLine As T4.Messages.MsgMarketDepth2.DepthLine = moList.Item(index)
                    If oLine Is Nothing Then Return Nothing
                    Return New Market.Depth.DepthItem(oLine)
                End Get
            End Property

            ''' <summary>
            ''' This is a linear search by price that parses the string on each comparison. It
            ''' returns Nothing when no line matches, and an empty list returns Nothing without
            ''' parsing.
            ''' </summary>
            Default Public ReadOnly Property Item(ByVal Ticks As String) As Market.Depth.DepthItem
                Get
                    For Each oItem As T4.Messages.MsgMarketDepth2.DepthLine In moList
                        If oItem.Ticks = CInt(Ticks) Then
                            Return New Market.Depth.DepthItem(oItem)
                        End If
                    Next
                    Return Nothing
                End Get
            End Property

            Public ReadOnly Property Count() As Integer
                Get
                    Return moList.Count
                End Get
            End Property

            ''' <summary>
            ''' Clears the message's own list, because that is the object stored here.
            ''' </summary>
            Friend Sub Clear()
                moList.Clear()
            End Sub

        End Class

    End Class

#Region "Historical data"

    <Obsolete("This class is no longer supported.")> _
    Public Class TickData
        Private ReadOnly msRequestID As String
        Private moData As MarketChartData

        Friend Sub New(ByVal poChartDataRequest As IChartDataRequest)
            msRequestID = poChartDataRequest.RequestID
            moData = poChartDataRequest.Data
        End Sub

        Public Function Read() As Boolean
            ' Read returns False when the request had no data, but the other properties read
            ' moData directly and throw in that case.
            If moData Is Nothing Then Return False
            Return moData.Read
        End Function


        Public ReadOnly Property RequestID() As String
            Get
                Return msRequestID
            End Get
        End Property

        Public ReadOnly Property MarketID() As String
            Get
                Return moData.MarketID
            End Get
        End Property

        Public ReadOnly Property TradeDate() As Date
            Get
                Return moData.TradeDate
            End Get
        End Property

        Public ReadOnly Property Eof() As Boolean
            Get
                Return moData.Eof
            End Get
        End Property

        Public ReadOnly Property Change() As ChartDataChange
            Get
                Return moData.Change
            End Get
        End Property

        Public ReadOnly Property Mode() As MarketMode
            Get
                Return moData.Mode
            End Get
        End Property

        Public ReadOnly Property DueToSpread() As Boolean
            Get
                Return moData.DueToSpread
            End Get
        End Property

        Public ReadOnly Property AtBidOrOffer() As BuySell
            Get
                Return moData.AtBidOrOffer
            End Get
        End Property

        ''' <summary>
        ''' The aggressor is the opposite side of AtBidOrOffer; any other value returns Nothing,
        ''' which is the enum's zero value.
        ''' </summary>
        Public ReadOnly Property Aggressor() As BuySell
            Get
                Select Case moData.AtBidOrOffer
                    Case BuySell.Buy
                        Return BuySell.Sell
                    Case BuySell.Sell
                        Return BuySell.Buy
                    Case Else
                        Return Nothing
                End Select
            End Get
        End Property

        Public ReadOnly Property Numerator() As Integer
            Get
                Return moData.Numerator
            End Get
        End Property

        Public ReadOnly Property Denominator() As Integer
            Get
                Return moData.Denominator
            End Get
        End Property

        Public ReadOnly Property PriceCode() As String
            Get
                Return moData.PriceCode
            End Get
        End Property

        Public ReadOnly Property TickValue() As Double
            Get
                Return moData.TickValue
            End Get
        End Property

        Public ReadOnly Property Time() As Date
            Get
                Return moData.Time
            End Get
        End Property

        Public ReadOnly Property TradeVolume() As Integer
            Get
                Return moData.TradeVolume
            End Get
        End Property

        Public ReadOnly Property TradeTicks() As Integer
            Get
                Return moData.TradeTicks
            End Get
        End Property

        Public ReadOnly Property TradePrice() As Double
            Get
                Return moData.TradePrice
            End Get
        End Property

        Public ReadOnly Property TradeValue() As Double
            Get
                Return moData.TradeValue
            End Get
        End Property

        Public ReadOnly Property SettlementTicks() As Integer
            Get
                Return moData.SettlementTicks
            End Get
        End Property

        Public ReadOnly Property SettlementPrice() As Double
            Get
                Return moData.SettlementPrice
            End Get
        End Property

        Public ReadOnly Property SettlementValue() As Double
            Get
                Return moData.SettlementValue
            End Get
        End Property
        Public ReadOnly Property SettlementHeldTicks() As Integer
            Get
                Return moData.SettlementHeldTicks
            End Get
        End Property

        Public ReadOnly Property SettlementHeldPrice() As Double
            Get
                Return moData.SettlementHeldPrice
            End Get
        End Property

        Public ReadOnly Property SettlementHeldValue() As Double
            Get
                Return moData.SettlementHeldValue
            End Get
        End Property
        Public ReadOnly Property ClearedVolume() As Integer
            Get
                Return moData.ClearedVolume
            End Get
        End Property

        Public ReadOnly Property OpenInterest() As Integer
            Get
                Return moData.OpenInterest
            End Get
        End Property

        Public ReadOnly Property VWAP() As Integer
            Get
                Return moData.VWAP
            End Get
        End Property

        Public ReadOnly Property BuySell() As BuySell
            Get
                Return moData.BuySell
            End Get
        End Property

        Public ReadOnly Property Volume() As Integer
            Get
                Return moData.Volume
            End Get
        End Property

    End Class

    <Obsolete("This class is no longer supported.")> _
    Public Class BarData
        Private ReadOnly msRequestID As String
        Private moData As MarketChartData

        Friend Sub New(ByVal poChartDataRequest As IChartDataRequest)
            msRequestID = poChartDataRequest.RequestID
            moData = poChartDataRequest.Data
        End Sub

        Public Function Read() As Boolean
            ' Unlike TickData.Read, there is no check for missing data here.
            Return moData.Read
        End Function


        Public ReadOnly Property RequestID() As String
            Get
                Return msRequestID
            End Get
        End Property

        Public ReadOnly Property MarketID() As String
            Get
                Return moData.MarketID
            End Get
        End Property

        Public ReadOnly Property DataType() As ChartDataType
            Get
                Return moData.DataType
            End Get
        End Property

        Public ReadOnly Property TradeDate() As Date
            Get
                Return moData.TradeDate
            End Get
        End Property

        Public ReadOnly Property Eof() As Boolean
            Get
                Return moData.Eof
            End Get
        End Property

        Public ReadOnly Property Change() As ChartDataChange
            Get
                Return moData.Change
            End Get
        End Property

        Public ReadOnly Property Mode() As MarketMode
            Get
                Return moData.Mode
            End Get
        End Property

        Public ReadOnly Property Numerator() As Integer
            Get
                Return moData.Numerator
            End Get
        End Property

        Public ReadOnly Property Denominator() As Integer
            Get
                Return moData.Denominator
            End Get
        End Property

        Public ReadOnly Property PriceCode() As String
            Get
                Return moData.PriceCode
            End Get
        End Property

        Public ReadOnly Property TickValue() As Double
            Get
                Return moData.TickValue
            End Get
        End Property

        Public ReadOnly Property Time() As Date
            Get
                Return moData.Time
            End Get
        End Property

        Public ReadOnly Property BarStartTime() As Date
            Get
                Return moData.BarStartTime
            End Get
        End Property
        ''' <summary>
        ''' TradeVolume maps to the bar's volume field, BarVolume.
        ''' </summary>
        Public ReadOnly Property TradeVolume() As Integer
            Get
                Return moData.BarVolume
            End Get
        End Property

        Public ReadOnly Property OpenTicks() As Integer
            Get
                Return moData.OpenTicks
            End Get
        End Property

        Public ReadOnly Property OpenPrice() As Double
            Get
                Return moData.OpenPrice
            End Get
        End Property

        Public ReadOnly Property OpenValue() As Double
            Get
                Return moData.OpenValue
            End Get
        End Property

        Public ReadOnly Property HighTicks() As Integer
            Get
                Return moData.HighTicks
            End Get
        End Property

        Public ReadOnly Property HighPrice() As Double
            Get
                Return moData.HighPrice
            End Get
        End Property


        Public ReadOnly Property HighValue() As Double
            Get
                Return moData.HighValue
            End Get
        End Property

        Public ReadOnly Property LowTicks() As Integer
            Get
                Return moData.LowTicks
            End Get
        End Property
        Public ReadOnly Property LowPrice() As Double
            Get
                Return moData.LowPrice
            End Get
        End Property

        Public ReadOnly Property LowValue() As Double
            Get
                Return moData.LowValue
            End Get
        End Property

        Public ReadOnly Property CloseTicks() As Integer
            Get
                Return moData.CloseTicks
            End Get
        End Property

        Public ReadOnly Property ClosePrice() As Double
            Get
                Return moData.ClosePrice
            End Get
        End Property

        Public ReadOnly Property CloseValue() As Double
            Get
                Return moData.CloseValue
            End Get
        End Property

        Public ReadOnly Property SettlementTicks() As Integer
            Get
                Return moData.SettlementTicks
            End Get
        End Property

        Public ReadOnly Property SettlementPrice() As Double
            Get
                Return moData.SettlementPrice
            End Get
        End Property
        Public ReadOnly Property SettlementValue() As Double
            Get
                Return moData.SettlementValue
            End Get
        End Property

        Public ReadOnly Property SettlementHeldTicks() As Integer
            Get
                Return moData.SettlementHeldTicks
            End Get
        End Property

        Public ReadOnly Property SettlementHeldPrice() As Double
            Get
                Return moData.SettlementHeldPrice
            End Get
        End Property

        Public ReadOnly Property SettlementHeldValue() As Double
            Get
                Return moData.SettlementHeldValue
            End Get
        End Property
        Public ReadOnly Property ClearedVolume() As Integer
            Get
                Return moData.ClearedVolume
            End Get
        End Property

        Public ReadOnly Property OpenInterest() As Integer
            Get
                Return moData.OpenInterest
            End Get
        End Property

        Public ReadOnly Property VWAP() As Integer
            Get
                Return moData.VWAP
            End Get
        End Property

        Public ReadOnly Property BuySell() As BuySell
            Get
                Return moData.BuySell
            End Get
        End Property

        Public ReadOnly Property Volume() As Integer
            Get
                Return moData.Volume
            End Get
        End Property

    End Class

#End Region

End Class
