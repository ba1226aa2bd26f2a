Imports C1.C1Zip
Imports System.IO
Imports System.Text

Namespace T4

    ''' <summary>Writes market data in the T4 formatted binary file, which can be played back using the T4 chart object.</summary>
    Public Class ChartDataWriterBin
        Inherits ChartDataWriter

        Private ReadOnly moWriter As BinaryWriter

        ''' <summary>
        ''' Maps each market ID to the key that record 9 gave it in this file. It is used only by
        ''' SwitchMarket.
        ''' </summary>
        Private moMarketKey As New Dictionary(Of String, Integer)

        ''' <summary>Save T4 formatted binary file for a specific trade date, market, and format to the supplied stream.</summary>
        ''' <param name="poStream">Output stream where file data will be saved to.</param>
        ''' <param name="pdTradeDate">Trade date for the data.</param>
        ''' <param name="psMarketID">Market for the data.</param>
        ''' <param name="penFormatType">Data format.</param>
        ''' <param name="penDataType">The type of data to store.</param>
        ''' <param name="pbConsolidated">Whether only system is permitted to write to this file.</param>
        Friend Sub New(ByVal poStream As System.IO.Stream,
                       ByVal pdTradeDate As Date,
                       ByVal psMarketID As String,
                       ByVal penFormatType As ChartDataFormat,
                       ByVal penDataType As ChartDataType,
                       ByVal pbConsolidated As Boolean)

            MyBase.New(pdTradeDate, psMarketID, penFormatType, penDataType, pbConsolidated)

            ' The writer uses UTF-8, so every string in the file is stored as UTF-8 with a 7-bit
            ' length prefix.
            moWriter = New BinaryWriter(poStream, System.Text.Encoding.UTF8)

        End Sub

        ''' <summary>Save T4 formatted binary file for a specific trade date and format to the supplied stream.</summary>
        ''' <param name="poStream">Output stream where file data will be saved to.</param>
        ''' <param name="pdTradeDate">Trade date for the data.</param>
        ''' <param name="penFormatType">Data format.</param>
        ''' <param name="penDataType">The type of data to store.</param>
        ''' <param name="pbConsolidated">Whether only system is permitted to write to this file.</param>
        Friend Sub New(ByVal poStream As System.IO.Stream,
                       ByVal pdTradeDate As Date,
                       ByVal penFormatType As ChartDataFormat,
                       ByVal penDataType As ChartDataType,
                       ByVal pbConsolidated As Boolean)

            MyBase.New(pdTradeDate, penFormatType, penDataType, pbConsolidated)

            moWriter = New BinaryWriter(poStream, System.Text.Encoding.UTF8)

        End Sub

        ''' <summary>Close the T4 binary data stream.</summary>
        Public Overrides Sub Dispose()

            ' The base class is disposed first, and only then is the stream flushed and closed.
            MyBase.Dispose()

            ' Any error from the flush or close is ignored, so this part of Dispose never throws.
            ' Disposing the BinaryWriter also closes the caller's stream.
            Try
                moWriter.Flush()
                moWriter.Dispose()

            Catch
            End Try

        End Sub

        ''' <summary>Save a trade to the T4 binary data stream.</summary>
        ''' <param name="psMarketID">Market that the trade is for.</param>
        ''' <param name="pTimeTicks">Trade time.</param>
        ''' <param name="pLastTradeVolume">Last trade volume.</param>
        ''' <param name="pLastTradeTicks">Last trade ticks (the last trade price).</param>
        ''' <param name="pTotalTradedVolume">Total traded volume of market.</param>
        ''' <param name="pNumerator">Market numerator.</param>
        ''' <param name="pDenominator">Market denominator.</param>
        ''' <param name="pPriceCode">Price code of market.</param>
        ''' <param name="pTickValue">Tick value of market.</param>
        ''' <param name="pDueToSpread">Whether the trade was part of a spread trade.</param>
        Public Overrides Sub SaveTrade( _
            ByVal psMarketID As String, _
            ByVal pTimeTicks As Long, _
            ByVal pLastTradeVolume As Integer, _
            ByVal pLastTradeTicks As Integer, _
            ByVal pTotalTradedVolume As Integer, _
            ByVal pNumerator As Integer, _
            ByVal pDenominator As Integer, _
            ByVal pPriceCode As String, _
            ByVal pTickValue As Double, _
            ByVal pDueToSpread As Boolean, _
            ByVal pAtBidOrOffer As BuySell _
        )

            Dim moMkt As ChartDataState = Me.GetMarketState(psMarketID)

            ' A trade is recorded only when it has volume and moves total traded volume to a new
            ' positive value. A repeated report with the same total is dropped.
            If pLastTradeVolume > 0 AndAlso moMkt.LastTTV <> pTotalTradedVolume AndAlso pTotalTradedVolume > 0 Then
                ' This must run before the delta is worked out, because it stores the new
                ' Numerator in the state that the division below uses. It also writes the market's
                ' price format record ahead of the trade whenever the format has changed.
                Me.CheckForDataChange(moMkt, pNumerator, pDenominator, pPriceCode, pTickValue)

                Select Case DataType
                    Case ChartDataType.Tick
                        ' The price move is counted in Numerator steps from the last written
                        ' trade. For example, LastTicks 1000, trade at 1050 and Numerator 25 give
                        ' 2. A trade at 975 gives -1, which is written as a down record with 1.
                        ' The \ operator truncates toward zero and throws DivideByZeroException if
                        ' Numerator is 0.
                        Dim piTickDelta As Integer = (pLastTradeTicks - moMkt.LastTicks) \ moMkt.Numerator
                        Dim penFlags As ChartFormat.TradeAttributes = ChartFormat.TradeAttributes.None
                        ' Sets the lowest flag bit when the trade came from a spread. The bid and
                        ' offer bits are then added on top.
                        penFlags = penFlags Or If(pDueToSpread, 1, 0)
                        Select Case pAtBidOrOffer
                            Case BuySell.Buy
                                penFlags = penFlags Or ChartFormat.TradeAttributes.AtBid
                            Case BuySell.Sell
                                penFlags = penFlags Or ChartFormat.TradeAttributes.AtOffer
                        End Select

                        Dim oSetData As New System.IO.MemoryStream(256)
                        Dim oWriter As New BinaryWriter(oSetData, System.Text.Encoding.UTF8)

                        ' The direction of the price move is carried by the record type (11 up, 12
                        ' down), so the delta written is never negative. A zero delta goes to the
                        ' down record with a value of 0.
                        If piTickDelta > 0 Then
                            EncodingUtil.Encode7BitInt(11, oWriter) 'Tick up.
                            EncodingUtil.Encode7BitLong(pTimeTicks - moMkt.LastTimeTicks, oWriter)
                            EncodingUtil.Encode7BitInt(pLastTradeVolume, oWriter)
                            EncodingUtil.Encode7BitInt(piTickDelta, oWriter)
                            ' Only the change in total traded volume since the last recorded trade
                            ' is stored. For example, 5300 after 5250 is written as 50.
                            EncodingUtil.Encode7BitInt(pTotalTradedVolume - moMkt.LastTTV, oWriter)
                            EncodingUtil.Encode7BitInt(penFlags, oWriter)
                        Else
                            EncodingUtil.Encode7BitInt(12, oWriter) 'Tick down.
                            EncodingUtil.Encode7BitLong(pTimeTicks - moMkt.LastTimeTicks, oWriter)
                            EncodingUtil.Encode7BitInt(pLastTradeVolume, oWriter)
                            EncodingUtil.Encode7BitInt(-1 * piTickDelta, oWriter)
                            EncodingUtil.Encode7BitInt(pTotalTradedVolume - moMkt.LastTTV, oWriter)
                            EncodingUtil.Encode7BitInt(penFlags, oWriter)
                        End If

                        ' Every record is framed the same way: it is built in its own memory
                        ' stream, then its byte length is written as a 7-bit long, then the bytes.
                        ' A reader can therefore skip a record whose type it doesn't handle. The
                        ' whole body must be written to oWriter before this line, or the length
                        ' will be short.
                        EncodingUtil.Encode7BitLong(oSetData.Length, Me.moWriter)
                        Me.moWriter.Write(oSetData.ToArray)

                        oWriter.Close()

                        ' These fields are the base for the next tick record's time and price
                        ' deltas. They must be updated only after a record has been written.
                        moMkt.LastTimeTicks = pTimeTicks
                        moMkt.LastTicks = pLastTradeTicks

                        moWriter.Flush()

                    Case ChartDataType.TickChange
                        ' A single trade counts as one trade. Its volume and count go to the bid
                        ' side for Buy, to the offer side for Sell, and to neither for any other
                        ' value.
                        Me.AggregateTickChange( _
                            psMarketID, _
                            pTimeTicks, _
                            pLastTradeTicks, _
                            pLastTradeVolume, _
                            If(pAtBidOrOffer = BuySell.Buy, pLastTradeVolume, 0), _
                            If(pAtBidOrOffer = BuySell.Sell, pLastTradeVolume, 0), _
                            1, _
                            If(pAtBidOrOffer = BuySell.Buy, 1, 0), _
                            If(pAtBidOrOffer = BuySell.Sell, 1, 0), _
                            pDueToSpread _
                        )
                    Case ChartDataType.TPO
                        Me.AggregateTPO(psMarketID, pTimeTicks, pLastTradeTicks, pLastTradeVolume, pDueToSpread, pAtBidOrOffer)

                    Case Else
                        ' For bar data, one trade supplies the same time to both time slots and
                        ' the same price to all four price slots.
                        Me.AggregateTrade( _
                            psMarketID, _
                            pTimeTicks, _
                            pTimeTicks, _
                            pLastTradeTicks, _
                            pLastTradeTicks, _
                            pLastTradeTicks, _
                            pLastTradeTicks, _
                            pLastTradeVolume, _
                            If(pAtBidOrOffer = BuySell.Buy, pLastTradeVolume, 0), _
                            If(pAtBidOrOffer = BuySell.Sell, pLastTradeVolume, 0), _
                            1, _
                            If(pAtBidOrOffer = BuySell.Buy, 1, 0), _
                            If(pAtBidOrOffer = BuySell.Sell, 1, 0), _
                            pDueToSpread _
                        )

                End Select
                ' This is updated for every recorded trade whatever the data type, so the
                ' duplicate check above works in bar, tick change and TPO modes too.
                moMkt.LastTTV = pTotalTradedVolume
            End If

        End Sub

        ''' <summary>Save a market mode/status to the T4 binary data stream.</summary>
        ''' <param name="psMarketID">Market that the change is for.</param>
        ''' <param name="pTimeTicks">Time of market mode update.</param>
        ''' <param name="pMode">New market mode/status.</param>
        Public Overrides Sub SaveMarketMode( _
            ByVal psMarketID As String, _
            ByVal pTimeTicks As Long, _
            ByVal pMode As MarketMode _
        )

            Dim moMkt As ChartDataState = Me.GetMarketState(psMarketID)

            ' A mode record is written only when the mode actually changes, so repeated reports of
            ' the same mode add nothing to the file.
            If moMkt.Mode <> pMode Then
                WriteSOF()

                Dim oSetData As New System.IO.MemoryStream(256)
                Dim oWriter As New BinaryWriter(oSetData, System.Text.Encoding.UTF8)

                EncodingUtil.Encode7BitInt(100, oWriter) 'Market mode.
                EncodingUtil.Encode7BitLong(pTimeTicks - moMkt.LastTimeTicks, oWriter)
                EncodingUtil.Encode7BitInt(pMode, oWriter)

                EncodingUtil.Encode7BitLong(oSetData.Length, Me.moWriter)
                Me.moWriter.Write(oSetData.ToArray)

                oWriter.Close()

                moMkt.LastTimeTicks = pTimeTicks
                moMkt.Mode = pMode

                moWriter.Flush()
            End If

        End Sub

        ''' <summary>Save a quote to the T4 binary data stream.</summary>
        ''' <param name="psMarketID">Market that the quote is for.</param>
        ''' <param name="pTimeTicks">The time of the quote.</param>
        ''' <param name="pBidTicks">The bid price.</param>
        ''' <param name="pBidRealVolume">The real (tradeable) bid volume.</param>
        ''' <param name="pBidImpliedVolume">The implied (quoted) bid volume.</param>
        ''' <param name="pOfferTicks">The offer price.</param>
        ''' <param name="pOfferRealVolume">The real (tradeable) offer volume.</param>
        ''' <param name="pOfferImpliedVolume">The implied (quoted) offer volume.</param>
        ''' <param name="pNumerator">Market numerator.</param>
        ''' <param name="pDenominator">Market denominator.</param>
        ''' <param name="pPriceCode">Market price code.</param>
        ''' <param name="pTickValue">Market tick value.</param>
        Public Overrides Sub SaveQuote( _
            ByVal psMarketID As String, _
            ByVal pTimeTicks As Long, _
            ByVal pBidTicks As Integer, _
            ByVal pBidRealVolume As Integer, _
            ByVal pBidImpliedVolume As Integer, _
            ByVal pOfferTicks As Integer, _
            ByVal pOfferRealVolume As Integer, _
            ByVal pOfferImpliedVolume As Integer, _
            ByVal pNumerator As Integer, _
            ByVal pDenominator As Integer, _
            ByVal pPriceCode As String, _
            ByVal pTickValue As Double _
        )

            Dim moMkt As ChartDataState = Me.GetMarketState(psMarketID)

            ' Quotes are written only for tick data. In every other data type this method does
            ' nothing.
            If Me.DataType = ChartDataType.Tick Then
                'TICK data.
                Dim oSetData As System.IO.MemoryStream
                Dim oWriter As BinaryWriter
                ' A full quote record (50 up, 51 down) is written when either price or either
                ' implied volume changes. When only real volumes change, the shorter record below
                ' is used instead.
                If moMkt.BidTicks <> pBidTicks OrElse moMkt.OfferTicks <> pOfferTicks OrElse moMkt.BidImpliedVolume <> pBidImpliedVolume OrElse moMkt.OfferImpliedVolume <> pOfferImpliedVolume Then
                    Me.CheckForDataChange(moMkt, pNumerator, pDenominator, pPriceCode, pTickValue)

                    ' The bid is stored as a move in Numerator steps from the last written bid,
                    ' with its sign carried by the record type, as for trades.
                    Dim piTickDelta As Integer = (pBidTicks - moMkt.LastBidTicks) \ moMkt.Numerator

                    oSetData = New System.IO.MemoryStream(64)
                    oWriter = New BinaryWriter(oSetData, System.Text.Encoding.UTF8)

                    If piTickDelta > 0 Then
                        EncodingUtil.Encode7BitInt(50, oWriter) 'Tick up.
                        EncodingUtil.Encode7BitLong(pTimeTicks - moMkt.LastTimeTicks, oWriter)
                        EncodingUtil.Encode7BitInt(piTickDelta, oWriter)
                        EncodingUtil.Encode7BitInt(pBidRealVolume, oWriter)
                        EncodingUtil.Encode7BitInt(pBidImpliedVolume, oWriter)
                        ' The offer is stored as its distance above the bid in Numerator steps.
                        ' For example, bid 1000, offer 1050 and Numerator 25 give 2.
                        EncodingUtil.Encode7BitInt((pOfferTicks - pBidTicks) \ moMkt.Numerator, oWriter)
                        EncodingUtil.Encode7BitInt(pOfferRealVolume, oWriter)
                        EncodingUtil.Encode7BitInt(pOfferImpliedVolume, oWriter)
                    Else
                        EncodingUtil.Encode7BitInt(51, oWriter) 'Tick down.
                        EncodingUtil.Encode7BitLong(pTimeTicks - moMkt.LastTimeTicks, oWriter)
                        EncodingUtil.Encode7BitInt(-1 * piTickDelta, oWriter)
                        EncodingUtil.Encode7BitInt(pBidRealVolume, oWriter)
                        EncodingUtil.Encode7BitInt(pBidImpliedVolume, oWriter)
                        EncodingUtil.Encode7BitInt((pOfferTicks - pBidTicks) \ moMkt.Numerator, oWriter)
                        EncodingUtil.Encode7BitInt(pOfferRealVolume, oWriter)
                        EncodingUtil.Encode7BitInt(pOfferImpliedVolume, oWriter)
                    End If

                    EncodingUtil.Encode7BitLong(oSetData.Length, Me.moWriter)
                    Me.moWriter.Write(oSetData.ToArray)

                    oWriter.Close()

                    ' Both BidTicks and LastBidTicks are set. The first is used for change
                    ' detection and the second is the base for the next bid delta.
                    moMkt.BidTicks = pBidTicks
                    moMkt.BidRealVolume = pBidRealVolume
                    moMkt.BidImpliedVolume = pBidImpliedVolume
                    moMkt.OfferTicks = pOfferTicks
                    moMkt.OfferRealVolume = pOfferRealVolume
                    moMkt.OfferImpliedVolume = pOfferImpliedVolume
                    moMkt.LastTimeTicks = pTimeTicks
                    moMkt.LastBidTicks = pBidTicks
                    moWriter.Flush()

                ElseIf moMkt.BidTicks <> pBidTicks OrElse moMkt.BidRealVolume <> pBidRealVolume OrElse moMkt.OfferTicks <> pOfferTicks OrElse moMkt.OfferRealVolume <> pOfferRealVolume Then
                    ' Record 52 carries only the two real volumes. Prices and implied volumes stay
                    ' as they were in the last full quote record.
                    Me.CheckForDataChange(moMkt, pNumerator, pDenominator, pPriceCode, pTickValue)

                    oSetData = New System.IO.MemoryStream(64)
                    oWriter = New BinaryWriter(oSetData, System.Text.Encoding.UTF8)

                    EncodingUtil.Encode7BitInt(52, oWriter) 'Real volume change.
                    EncodingUtil.Encode7BitLong(pTimeTicks - moMkt.LastTimeTicks, oWriter)
                    EncodingUtil.Encode7BitInt(pBidRealVolume, oWriter)
                    EncodingUtil.Encode7BitInt(pOfferRealVolume, oWriter)

                    EncodingUtil.Encode7BitLong(oSetData.Length, Me.moWriter)
                    Me.moWriter.Write(oSetData.ToArray)

                    oWriter.Close()

                    moMkt.BidRealVolume = pBidRealVolume
                    moMkt.OfferRealVolume = pOfferRealVolume
                    moMkt.LastTimeTicks = pTimeTicks
                    moWriter.Flush()
                End If
            End If
        End Sub

        ''' <summary>Save a settlement to the T4 binary data stream.</summary>
        ''' <param name="psMarketID">Market that the settlement is for.</param>
        ''' <param name="pTimeTicks">Time of settlement.</param>
        ''' <param name="pSettlementTicks">Settlement price.</param>
        ''' <param name="pNumerator">Market numerator.</param>
        ''' <param name="pDenominator">Market denominator.</param>
        ''' <param name="pPriceCode">Market price code.</param>
        ''' <param name="pTickValue">Market tick value.</param>
        Public Overrides Sub SaveSettlement( _
            ByVal psMarketID As String, _
            ByVal pTimeTicks As Long, _
            ByVal pSettlementTicks As Integer, _
            ByVal pNumerator As Integer, _
            ByVal pDenominator As Integer, _
            ByVal pPriceCode As String, _
            ByVal pTickValue As Double _
            )

            Dim moMkt As ChartDataState = Me.GetMarketState(psMarketID)

            Me.CheckForDataChange(moMkt, pNumerator, pDenominator, pPriceCode, pTickValue)

            Dim oSetData As New System.IO.MemoryStream(256)
            Dim oWriter As New BinaryWriter(oSetData, System.Text.Encoding.UTF8)

            EncodingUtil.Encode7BitInt(101, oWriter)
            EncodingUtil.Encode7BitLong(pTimeTicks - moMkt.LastTimeTicks, oWriter)
            ' Unlike trades, the settlement is stored as an absolute price in Numerator steps
            ' rather than as a delta. For example, 1050 with Numerator 25 gives 42.
            EncodingUtil.Encode7BitInt(pSettlementTicks \ moMkt.Numerator, oWriter)

            EncodingUtil.Encode7BitLong(oSetData.Length, Me.moWriter)
            Me.moWriter.Write(oSetData.ToArray)

            oWriter.Close()

            moMkt.LastTimeTicks = pTimeTicks
            moMkt.SettlementTicks = pSettlementTicks

            moWriter.Flush()

        End Sub

        ''' <summary>Save a held settlement (held from previous day) to the T4 binary data stream.</summary>
        ''' <param name="psMarketID">Market that change is for.</param>
        ''' <param name="pTimeTicks">Time of held settlement price update.</param>
        ''' <param name="piSettlementHeldTicks">Held settlement price.</param>
        ''' <param name="pNumerator">Market numerator.</param>
        ''' <param name="pDenominator">Market denominator.</param>
        ''' <param name="pPriceCode">Market price code.</param>
        ''' <param name="pTickValue">Market tick value.</param>
        Public Overrides Sub SaveHeldSettlement( _
            ByVal psMarketID As String, _
            ByVal pTimeTicks As Long, _
            ByVal piSettlementHeldTicks As Integer, _
            ByVal pNumerator As Integer, _
            ByVal pDenominator As Integer, _
            ByVal pPriceCode As String, _
            ByVal pTickValue As Double _
            )

            Dim moMkt As ChartDataState = Me.GetMarketState(psMarketID)

            Me.CheckForDataChange(moMkt, pNumerator, pDenominator, pPriceCode, pTickValue)

            Dim oSetData As New System.IO.MemoryStream(256)
            Dim oWriter As New BinaryWriter(oSetData, System.Text.Encoding.UTF8)

            EncodingUtil.Encode7BitInt(102, oWriter)
            EncodingUtil.Encode7BitLong(pTimeTicks - moMkt.LastTimeTicks, oWriter)
            ' The held settlement is also stored as an absolute price in Numerator steps.
            EncodingUtil.Encode7BitInt(piSettlementHeldTicks \ moMkt.Numerator, oWriter)

            EncodingUtil.Encode7BitLong(oSetData.Length, Me.moWriter)
            Me.moWriter.Write(oSetData.ToArray)

            oWriter.Close()

            moMkt.LastTimeTicks = pTimeTicks
            moMkt.SettlementHeldTicks = piSettlementHeldTicks

            moWriter.Flush()

        End Sub

        ''' <summary>Save a cleared volume amount to the T4 binary data stream.</summary>
        ''' <param name="psMarketID">Market the cleared volume is for.</param>
        ''' <param name="pTimeTicks">Time of cleared volume amount.</param>
        ''' <param name="piClearedVolume">Cleared volume amount.</param>
        ''' <remarks>Cleared volume is the amount of volume that has cleared through the exchange clearing house. This amount matches volumes displayed in the official exchange end of day cleared volume reports.</remarks>
        Public Overrides Sub SaveClearedVolume( _
            ByVal psMarketID As String, _
            ByVal pTimeTicks As Long, _
            ByVal piClearedVolume As Integer _
        )

            ' The file header has to come before the first record. These methods never call
            ' CheckForDataChange, so they make sure of the header themselves.
            Me.WriteSOF()

            Dim moMkt As ChartDataState = Me.GetMarketState(psMarketID)

            Dim oSetData As New System.IO.MemoryStream(256)
            Dim oWriter As New BinaryWriter(oSetData, System.Text.Encoding.UTF8)

            EncodingUtil.Encode7BitInt(103, oWriter)
            EncodingUtil.Encode7BitLong(pTimeTicks - moMkt.LastTimeTicks, oWriter)
            EncodingUtil.Encode7BitInt(piClearedVolume, oWriter)

            EncodingUtil.Encode7BitLong(oSetData.Length, Me.moWriter)
            Me.moWriter.Write(oSetData.ToArray)

            oWriter.Close()

            moMkt.LastTimeTicks = pTimeTicks
            moMkt.ClearedVolume = piClearedVolume

            moWriter.Flush()

        End Sub

        ''' <summary>Save an open interest amount to the T4 binary data stream.</summary>
        ''' <param name="psMarketID">Market the open interest is for.</param>
        ''' <param name="pTimeTicks">Time of open interest amount.</param>
        ''' <param name="piOpenInterest">Open interest amount.</param>
        ''' <remarks>Open interest is the amount of open (not offset) contracts for a specific market. Open interest is a key indication of speculator participation for a market. Speculators trade a market for a period of time and then offset their position prior to expiry of the market. Open interest for a market will typically rise during the early trading period until it reaches a peak and then fall away as the market nears expiry.</remarks>
        Public Overrides Sub SaveOpenInterest( _
            ByVal psMarketID As String, _
            ByVal pTimeTicks As Long, _
            ByVal piOpenInterest As Integer _
        )

            Me.WriteSOF()

            Dim moMkt As ChartDataState = Me.GetMarketState(psMarketID)

            Dim oSetData As New System.IO.MemoryStream(256)
            Dim oWriter As New BinaryWriter(oSetData, System.Text.Encoding.UTF8)

            EncodingUtil.Encode7BitInt(104, oWriter)
            EncodingUtil.Encode7BitLong(pTimeTicks - moMkt.LastTimeTicks, oWriter)
            EncodingUtil.Encode7BitInt(piOpenInterest, oWriter)

            EncodingUtil.Encode7BitLong(oSetData.Length, Me.moWriter)
            Me.moWriter.Write(oSetData.ToArray)

            oWriter.Close()

            moMkt.LastTimeTicks = pTimeTicks
            moMkt.OpenInterest = piOpenInterest

            moWriter.Flush()

        End Sub

        ''' <summary>Save a VWAP (Volume Weighted Average Price) value to the T4 binary data stream.</summary>
        ''' <param name="psMarketID">Market the value a calculated for.</param>
        ''' <param name="pTimeTicks">Time of VWAP calculation.</param>
        ''' <param name="piVWAP">Volume Weighted Average Price value.</param>
        ''' <remarks>VWAP is a moving average price value calculated from each time of the day. VWAP is typically reset at the start of each trading day.</remarks>
        Public Overrides Sub SaveVWAP( _
            ByVal psMarketID As String, _
            ByVal pTimeTicks As Long, _
            ByVal piVWAP As Integer _
        )

            Me.WriteSOF()

            Dim moMkt As ChartDataState = Me.GetMarketState(psMarketID)

            Dim oSetData As New System.IO.MemoryStream(256)
            Dim oWriter As New BinaryWriter(oSetData, System.Text.Encoding.UTF8)

            EncodingUtil.Encode7BitInt(105, oWriter)
            EncodingUtil.Encode7BitLong(pTimeTicks - moMkt.LastTimeTicks, oWriter)
            EncodingUtil.Encode7BitInt(piVWAP, oWriter)

            EncodingUtil.Encode7BitLong(oSetData.Length, Me.moWriter)
            Me.moWriter.Write(oSetData.ToArray)

            oWriter.Close()

            moMkt.LastTimeTicks = pTimeTicks
            moMkt.VWAP = piVWAP

            moWriter.Flush()

        End Sub

        ''' <summary>Save a RFQ (Request For Quotes) action to the T4 binary data stream.</summary>
        ''' <param name="psMarketID">Market of RFQ action.</param>
        ''' <param name="pTimeTicks">Time of RFQ action.</param>
        ''' <param name="pBuySell">Side of RFQ.</param>
        ''' <param name="pVolume">Volume of RFQ.</param>
        Public Overrides Sub SaveRFQ( _
            ByVal psMarketID As String, _
            ByVal pTimeTicks As Long, _
            ByVal pBuySell As BuySell, _
            ByVal pVolume As Integer _
        )

            Me.WriteSOF()

            Dim moMkt As ChartDataState = Me.GetMarketState(psMarketID)

            ' For a request for quote, Buy uses the AtBid bit and Sell uses the AtOffer bit. Any
            ' other side leaves the flags empty.
            Dim penFlags As ChartFormat.TradeAttributes = ChartFormat.TradeAttributes.None
            Select Case pBuySell
                Case BuySell.Buy
                    penFlags = penFlags Or ChartFormat.TradeAttributes.AtBid
                Case BuySell.Sell
                    penFlags = penFlags Or ChartFormat.TradeAttributes.AtOffer
            End Select

            Dim oSetData As New System.IO.MemoryStream(256)
            Dim oWriter As New BinaryWriter(oSetData, System.Text.Encoding.UTF8)

            EncodingUtil.Encode7BitInt(106, oWriter)
            EncodingUtil.Encode7BitLong(pTimeTicks - moMkt.LastTimeTicks, oWriter)
            EncodingUtil.Encode7BitInt(penFlags, oWriter)
            EncodingUtil.Encode7BitInt(pVolume, oWriter)

            EncodingUtil.Encode7BitLong(oSetData.Length, Me.moWriter)
            Me.moWriter.Write(oSetData.ToArray)

            oWriter.Close()

            moMkt.LastTimeTicks = pTimeTicks

            moWriter.Flush()

        End Sub

        'Save the final bar data for a bar trade.
        Protected Friend Overrides Sub SaveCurrentBar( _
            ByVal poMktState As ChartDataState _
            )

            ' A bar with no close time or no volume is never written, so empty intervals leave no
            ' record.
            If poMktState.BarCloseTime > 0 AndAlso poMktState.BarVolume > 0 Then
                Me.WriteSOF()

                ' The bar's low is stored as a move from the previous written bar's low, with its
                ' sign carried by the record type (21 up, 22 down). For example, previous low 950,
                ' low 1000 and Numerator 25 give 2 in a bar up record.
                Dim piTickDelta As Integer = (poMktState.BarLowTicks - poMktState.LastBarLowTicks) \ poMktState.Numerator

                Dim oSetData As New System.IO.MemoryStream(512)
                Dim oWriter As New BinaryWriter(oSetData, System.Text.Encoding.UTF8)

                If piTickDelta > 0 Then
                    EncodingUtil.Encode7BitInt(21, oWriter) 'Bar up.
                    ' The time is measured from the previous bar's close time, which is stored in
                    ' LastBarStartTime below.
                    EncodingUtil.Encode7BitLong(poMktState.BarCloseTime - poMktState.LastBarStartTime, oWriter)
                    ' Open, high and close are stored as distances above the bar's low, so they
                    ' are never negative when the low really is the lowest price. For example, low
                    ' 1000, open 1050 and Numerator 25 give 2.
                    EncodingUtil.Encode7BitInt((poMktState.BarOpenTicks - poMktState.BarLowTicks) \ poMktState.Numerator, oWriter)
                    EncodingUtil.Encode7BitInt((poMktState.BarHighTicks - poMktState.BarLowTicks) \ poMktState.Numerator, oWriter)
                    EncodingUtil.Encode7BitInt(piTickDelta, oWriter)
                    EncodingUtil.Encode7BitInt((poMktState.BarCloseTicks - poMktState.BarLowTicks) \ poMktState.Numerator, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarVolume, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarBidVolume, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarOfferVolume, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarTrades, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarTradesAtBid, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarTradesAtOffer, oWriter)
                Else
                    EncodingUtil.Encode7BitInt(22, oWriter) 'Bar down.
                    EncodingUtil.Encode7BitLong(poMktState.BarCloseTime - poMktState.LastBarStartTime, oWriter)
                    EncodingUtil.Encode7BitInt((poMktState.BarOpenTicks - poMktState.BarLowTicks) \ poMktState.Numerator, oWriter)
                    EncodingUtil.Encode7BitInt((poMktState.BarHighTicks - poMktState.BarLowTicks) \ poMktState.Numerator, oWriter)
                    EncodingUtil.Encode7BitInt(-1 * piTickDelta, oWriter)
                    EncodingUtil.Encode7BitInt((poMktState.BarCloseTicks - poMktState.BarLowTicks) \ poMktState.Numerator, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarVolume, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarBidVolume, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarOfferVolume, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarTrades, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarTradesAtBid, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarTradesAtOffer, oWriter)
                End If

                EncodingUtil.Encode7BitLong(oSetData.Length, Me.moWriter)
                Me.moWriter.Write(oSetData.ToArray)

                oWriter.Close()

                ' These become the base for the next bar's time and low deltas. The base moves
                ' only when a bar is written.
                poMktState.LastBarStartTime = poMktState.BarCloseTime
                poMktState.LastBarLowTicks = poMktState.BarLowTicks

                moWriter.Flush()
            End If
        End Sub

        'Save a completed tick change.
        Protected Friend Overrides Sub SaveCurrentTickChange( _
            ByVal poMktState As ChartDataState _
        )
            If poMktState.BarCloseTime > 0 AndAlso poMktState.BarVolume > 0 Then
                Me.WriteSOF()
                ' The tick change price is stored as a move from the last written close, in
                ' Numerator steps, with its sign carried by the record type (14 up, 15 down).
                Dim piTickDelta As Integer = (poMktState.BarCloseTicks - poMktState.LastTicks) \ poMktState.Numerator

                Dim oSetData As New System.IO.MemoryStream(512)
                Dim oWriter As New BinaryWriter(oSetData, System.Text.Encoding.UTF8)

                If piTickDelta > 0 Then
                    EncodingUtil.Encode7BitInt(14, oWriter) 'Tick change up.
                    ' Two times are written: the start relative to the previous group's close,
                    ' then the group's own length. For example, previous close 500, start 520 and
                    ' close 560 give 20 and then 40.
                    EncodingUtil.Encode7BitLong(poMktState.BarStartTime - poMktState.LastBarStartTime, oWriter)
                    EncodingUtil.Encode7BitLong(poMktState.BarCloseTime - poMktState.BarStartTime, oWriter)
                    EncodingUtil.Encode7BitInt(piTickDelta, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarVolume, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarBidVolume, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarOfferVolume, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarTrades, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarTradesAtBid, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarTradesAtOffer, oWriter)
                Else
                    EncodingUtil.Encode7BitInt(15, oWriter) 'Tick change down.
                    EncodingUtil.Encode7BitLong(poMktState.BarStartTime - poMktState.LastBarStartTime, oWriter)
                    EncodingUtil.Encode7BitLong(poMktState.BarCloseTime - poMktState.BarStartTime, oWriter)
                    EncodingUtil.Encode7BitInt(-1 * piTickDelta, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarVolume, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarBidVolume, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarOfferVolume, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarTrades, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarTradesAtBid, oWriter)
                    EncodingUtil.Encode7BitInt(poMktState.BarTradesAtOffer, oWriter)
                End If

                EncodingUtil.Encode7BitLong(oSetData.Length, Me.moWriter)
                Me.moWriter.Write(oSetData.ToArray)

                oWriter.Close()

                poMktState.LastBarStartTime = poMktState.BarCloseTime
                poMktState.LastTicks = poMktState.BarCloseTicks

                moWriter.Flush()
            End If
        End Sub

        'Save a set of TPO's.
        Protected Friend Overrides Sub SaveCurrentTPOSet( _
            ByVal poMktState As ChartDataState _
            )

            ' A set is written only when it has a start time and at least one price level.
            If poMktState.TPOStartTime > 0 AndAlso poMktState.PendingTPOs IsNot Nothing AndAlso poMktState.PendingTPOs.Count > 0 Then

                Me.WriteSOF()

                Dim oSetData As System.IO.MemoryStream
                Dim oWriter As BinaryWriter
                Dim moTPO As ChartFormat.TPOValue

                oSetData = New System.IO.MemoryStream(64)
                oWriter = New BinaryWriter(oSetData, System.Text.Encoding.UTF8)
                ' The header record gives the set's base price as a move from the previous set's
                ' base, with its sign carried by the record type (30 up, 31 down). An unchanged
                ' base is written as a down record with 0.
                If poMktState.TPOBaseTicks > poMktState.LastTPOBaseTicks Then
                    EncodingUtil.Encode7BitInt(30, oWriter) 'TPO up.
                    EncodingUtil.Encode7BitLong(poMktState.TPOStartTime - poMktState.LastTPOStartTime, oWriter)
                    EncodingUtil.Encode7BitInt((poMktState.TPOBaseTicks - poMktState.LastTPOBaseTicks) \ poMktState.Numerator, oWriter)
                Else
                    EncodingUtil.Encode7BitInt(31, oWriter) 'TPO down.
                    EncodingUtil.Encode7BitLong(poMktState.TPOStartTime - poMktState.LastTPOStartTime, oWriter)
                    EncodingUtil.Encode7BitInt((-1 * (poMktState.TPOBaseTicks - poMktState.LastTPOBaseTicks)) \ poMktState.Numerator, oWriter)
                End If
                EncodingUtil.Encode7BitLong(oSetData.Length, Me.moWriter)
                Me.moWriter.Write(oSetData.ToArray)
                oWriter.Close()

                ' One record follows the header for each price level. Its type marks whether the
                ' level holds the open (33), the close (34), both (35) or neither (32).
                For Each moTPO In poMktState.PendingTPOs.Values
                    oSetData = New System.IO.MemoryStream(256)
                    oWriter = New BinaryWriter(oSetData, System.Text.Encoding.UTF8)
                    If moTPO.Ticks = poMktState.TPOOpenTicks AndAlso moTPO.Ticks = poMktState.TPOCloseTicks Then
                        EncodingUtil.Encode7BitInt(35, oWriter) 'TPO open/close.
                    ElseIf moTPO.Ticks = poMktState.TPOOpenTicks Then
                        EncodingUtil.Encode7BitInt(33, oWriter) 'TPO open.
                    ElseIf moTPO.Ticks = poMktState.TPOCloseTicks Then
                        EncodingUtil.Encode7BitInt(34, oWriter) 'TPO close.
                    Else
                        EncodingUtil.Encode7BitInt(32, oWriter) 'TPO range.
                    End If
                    ' Each level is stored as its distance from this set's base price in Numerator
                    ' steps. For example, base 1000, level 1075 and Numerator 25 give 3.
                    EncodingUtil.Encode7BitInt((moTPO.Ticks - poMktState.TPOBaseTicks) \ poMktState.Numerator, oWriter)
                    EncodingUtil.Encode7BitInt(moTPO.Volume, oWriter)
                    EncodingUtil.Encode7BitInt(moTPO.BidVolume, oWriter)
                    EncodingUtil.Encode7BitInt(moTPO.OfferVolume, oWriter)
                    EncodingUtil.Encode7BitLong(oSetData.Length, Me.moWriter)
                    Me.moWriter.Write(oSetData.ToArray)
                    oWriter.Close()
                Next

                poMktState.LastTPOStartTime = poMktState.TPOStartTime
                poMktState.LastTPOBaseTicks = poMktState.TPOBaseTicks

                moWriter.Flush()

            End If

            ' The pending levels are cleared whether or not anything was written. A set that fails
            ' the check above is therefore dropped, not carried into the next one.
            poMktState.PendingTPOs = New Dictionary(Of Integer, ChartFormat.TPOValue)

        End Sub

        'Check if data value change (numerator, denominator, price code or tick value.
        Protected Overrides Sub CheckForDataChange( _
            ByVal poMktState As ChartDataState, _
            ByVal pNumerator As Integer, _
            ByVal pDenominator As Integer, _
            ByVal pPriceCode As String, _
            ByVal pTickValue As Double _
            )
            ' A price format record (type 2) is written only when one of the four values differs
            ' from what the state holds. The state is then updated in every case.
            If poMktState.Numerator <> pNumerator OrElse _
                poMktState.Denominator <> pDenominator OrElse _
                poMktState.PriceCode <> pPriceCode OrElse _
                poMktState.TickValue <> pTickValue Then

                Me.WriteSOF()

                Dim oSetData As New System.IO.MemoryStream(2048)
                Dim oWriter As New BinaryWriter(oSetData, System.Text.Encoding.UTF8)

                EncodingUtil.Encode7BitInt(2, oWriter)
                ' BinaryWriter.Write(String) stores the UTF-8 bytes behind a 7-bit length prefix.
                ' It throws if the string is Nothing, so the market ID and price code must be set.
                oWriter.Write(poMktState.MarketID)
                EncodingUtil.Encode7BitInt(pNumerator, oWriter)
                EncodingUtil.Encode7BitInt(pDenominator, oWriter)
                oWriter.Write(pPriceCode)
                ' The tick value is written as an 8-byte double, not 7-bit encoded.
                oWriter.Write(pTickValue)
                EncodingUtil.Encode7BitLong(oSetData.Length, Me.moWriter)
                Me.moWriter.Write(oSetData.ToArray)
                oWriter.Close()

                moWriter.Flush()
            End If

            poMktState.Numerator = pNumerator
            poMktState.Denominator = pDenominator
            poMktState.PriceCode = pPriceCode
            poMktState.TickValue = pTickValue

        End Sub

        Protected Overrides Sub SwitchMarket( _
            ByVal psMarketID As String _
            )

            Me.WriteSOF()

            ' The first switch to a market writes record 9, which pairs a new key with the market
            ' ID. Later switches then need only the key. Keys are handed out as 0, 1, 2 in order
            ' of first use, since entries are never removed here.
            Dim piMarketKey As Integer
            If Not moMarketKey.TryGetValue(psMarketID, piMarketKey) Then
                piMarketKey = moMarketKey.Count
                moMarketKey.Add(psMarketID, piMarketKey)

                Dim oSetData As New System.IO.MemoryStream(2048)
                Dim oWriter As New BinaryWriter(oSetData, System.Text.Encoding.UTF8)

                EncodingUtil.Encode7BitInt(9, oWriter)
                EncodingUtil.Encode7BitInt(piMarketKey, oWriter)
                oWriter.Write(psMarketID)

                EncodingUtil.Encode7BitLong(oSetData.Length, Me.moWriter)
                Me.moWriter.Write(oSetData.ToArray)

                oWriter.Close()

            End If


            Dim oSwitchData As New System.IO.MemoryStream(128)
            Dim oSwitchWriter As New BinaryWriter(oSwitchData, System.Text.Encoding.UTF8)

            ' Record 8 makes this market current for the records that follow. It is written on
            ' every switch, including the first.
            EncodingUtil.Encode7BitInt(8, oSwitchWriter)
            EncodingUtil.Encode7BitInt(piMarketKey, oSwitchWriter)

            EncodingUtil.Encode7BitLong(oSwitchData.Length, Me.moWriter)
            Me.moWriter.Write(oSwitchData.ToArray)

            oSwitchWriter.Close()

            moWriter.Flush()
        End Sub

        'Save start of file data.
        Private Sub WriteSOF()
            ' The header is written once per writer. Every record type that reaches the file comes
            ' after it.
            If Not mbSOF Then
                ' Consolidated files get record 7 ahead of the header.
                If Me.Consolidated Then
                    Dim oSetData As New System.IO.MemoryStream(128)
                    Dim oWriter As New BinaryWriter(oSetData, System.Text.Encoding.UTF8)
                    EncodingUtil.Encode7BitInt(7, oWriter)
                    EncodingUtil.Encode7BitLong(oSetData.Length, Me.moWriter)
                    Me.moWriter.Write(oSetData.ToArray)
                    oWriter.Close()
                End If

                Dim oSOF As New System.IO.MemoryStream(128)
                Dim oSOFWriter As New BinaryWriter(oSOF, System.Text.Encoding.UTF8)
                EncodingUtil.Encode7BitInt(1, oSOFWriter)
                ' The constant 1 is written as a fixed 4-byte integer, not 7-bit encoded.
                oSOFWriter.Write(1)
                ' The trade date goes in as its 8-byte tick count.
                oSOFWriter.Write(Me.TradeDate.Ticks)
                mbSOF = True
                EncodingUtil.Encode7BitLong(oSOF.Length, Me.moWriter)
                Me.moWriter.Write(oSOF.ToArray)
                oSOFWriter.Close()

                ' After each record the stream is flushed, so everything already saved reaches the
                ' stream even if the writer is never disposed.
                moWriter.Flush()
            End If
        End Sub

    End Class

End Namespace
