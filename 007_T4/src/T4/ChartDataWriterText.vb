' Writes one trading date's market events to a stream as line-based records, either CSV text or
' the tab-separated T4C form whose numbers go through ByteUtil.ToBase224. The constructor opens
' the StreamWriter and, for CSV, writes the leading trade-date row. Each Save method reads the
' per-market ChartDataState from the base class, skips some events that repeat stored values, and
' calls CheckForDataChange before writing any price. It then emits one record, updates the state,
' and flushes. T4C records store time and price as differences from the state's last values, so
' records for a market must be written in event order and the state must only change through these
' methods.
Imports System.IO
Imports System.Text
Imports System.Collections.Generic

Imports StrUtils = System.String

Namespace T4


    Public Class ChartDataWriterText
        Inherits ChartDataWriter

        ''' <summary>
        ''' Assigned only in the constructors, on the CSV and T4C branches; any other format throws
        ''' before a writer exists.
        ''' </summary>
        Private ReadOnly Writer As TextWriter

        ''' <summary>
        ''' One flag per CSV record letter (d, m, t, u, q, s, r, h, c, i, v, x). Each flag makes
        ''' that letter's "h=&lt;letter&gt;,..." column header appear once per writer, just before
        ''' the first row of that kind, whatever the market. mbHeader_e is not needed because the
        ''' constructor always writes the e header.
        ''' </summary>
        Private mbHeader_d As Boolean = False
        Private mbHeader_m As Boolean = False
        Private mbHeader_t As Boolean = False
        Private mbHeader_u As Boolean = False
        Private mbHeader_q As Boolean = False
        Private mbHeader_s As Boolean = False
        Private mbHeader_r As Boolean = False
        Private mbHeader_h As Boolean = False
        Private mbHeader_c As Boolean = False
        Private mbHeader_i As Boolean = False
        Private mbHeader_v As Boolean = False
        Private mbHeader_x As Boolean = False

        ''' <summary>
        ''' Picks the writer from the format. CSV starts with an e row holding the raw trade-date
        ''' ticks, with a trailing ",c" when consolidated. T4C writes nothing yet, since its opening
        ''' record is written lazily by the first Save call.
        ''' </summary>
        Friend Sub New(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pbConsolidated As Boolean)
            MyBase.New(pdTradeDate, psMarketID, penFormatType, penDataType, pbConsolidated)
            Select Case FormatType
                Case ChartDataFormat.CSV
                    ' ASCII encoding means any non-ASCII character in a market ID or price code is
                    ' written as '?'.
                    Writer = New StreamWriter(poStream, Encoding.ASCII)
                    Writer.WriteLine("h=e,TradeDate")
                    If (pbConsolidated) Then
                        Writer.WriteLine(StrUtils.Format("e,{0},c", pdTradeDate.Ticks))
                    Else
                        Writer.WriteLine(StrUtils.Format("e,{0}", pdTradeDate.Ticks))
                    End If
                ' T4C and consolidated cannot be combined, so the constructor throws instead of
                ' creating a writer.
                Case ChartDataFormat.T4C
                    If (pbConsolidated) Then
                        Throw New Exception(StrUtils.Format("ChartDataWriter::New {0} format does not support consolidated files.", FormatType))
                    Else
                        Writer = New StreamWriter(poStream, Encoding.UTF8)
                    End If
                Case Else
                    Throw New Exception(StrUtils.Format("ChartDataWriter::New FormatType [{0}] not supported", FormatType))
            End Select
        End Sub

        ''' <summary>
        ''' Same as the other constructor, except no market ID is handed to the base class; the
        ''' output it writes is identical.
        ''' </summary>
        Friend Sub New(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType, ByVal pbConsolidated As Boolean)
            MyBase.New(pdTradeDate, penFormatType, penDataType, pbConsolidated)
            Select Case FormatType
                Case ChartDataFormat.CSV
                    Writer = New StreamWriter(poStream, Encoding.ASCII)
                    Writer.WriteLine("h=e,TradeDate")
                    If (pbConsolidated) Then
                        Writer.WriteLine(StrUtils.Format("e,{0},c", pdTradeDate.Ticks))
                    Else
                        Writer.WriteLine(StrUtils.Format("e,{0}", pdTradeDate.Ticks))
                    End If
                Case ChartDataFormat.T4C
                    If (pbConsolidated) Then
                        Throw New Exception(StrUtils.Format("ChartDataWriter::New {0} format does not support consolidated files.", FormatType))
                    Else
                        Writer = New StreamWriter(poStream, Encoding.UTF8)
                    End If
                Case Else
                    Throw New Exception(StrUtils.Format("ChartDataWriter::New FormatType [{0}] not supported", FormatType))
            End Select
        End Sub

        ''' <summary>
        ''' Base cleanup runs first, so any records it writes reach the writer before the final
        ''' flush. Errors from flushing or closing are swallowed, so Dispose never throws from that
        ''' part.
        ''' </summary>
        Public Overrides Sub Dispose()
            MyBase.Dispose()
            Try
                Writer.Flush()
                Writer.Close()
            Catch
            End Try

        End Sub

        ''' <summary>
        ''' Records a trade only when it adds volume. With Tick data it writes one record per trade;
        ''' TPO and other bar types are handed to the base aggregators; TickChange writes nothing
        ''' here.
        ''' </summary>
        Public Overrides Sub SaveTrade(ByVal psMarketID As String, ByVal plTimeTicks As Long, ByVal piLastTradeVolume As Integer, ByVal piLastTradeTicks As Integer, ByVal piTotalTradedVolume As Integer, ByVal piNumerator As Integer, ByVal piDenominator As Integer, ByVal psPriceCode As String, ByVal pdblTickValue As Double, ByVal pbDueToSpread As Boolean, ByVal penAtBidOrOffer As BuySell)
            Dim loMktState As ChartDataState = GetMarketState(psMarketID)
            ' All three conditions must hold. A repeat of the last total traded volume (LastTTV),
            ' a zero last volume, or a non-positive total drops the event. For example, two
            ' reports with total 500 write only the first.
            If (piLastTradeVolume > 0 AndAlso loMktState.LastTTV <> piTotalTradedVolume AndAlso piTotalTradedVolume > 0) Then

                ' Called before any price is encoded, so the Numerator used in the division below
                ' is the one for this trade.
                CheckForDataChange(loMktState, piNumerator, piDenominator, psPriceCode, pdblTickValue)

                If (DataType = ChartDataType.Tick) Then
                    Dim lsFlags As String
                    Select Case FormatType
                        Case ChartDataFormat.CSV
                            ' The header is written lazily, so a CSV file with no trades has no t
                            ' header.
                            If (Not mbHeader_t) Then
                                Writer.WriteLine("h=t,TimeTicks,LastTradeVolume,LastTradeTicks,TotalTradedVolume,DueToSpread,AtBidOrOffer")
                                mbHeader_t = True
                            End If
                            ' Converting a VB Boolean to Integer gives -1 for True and 0 for
                            ' False, so the DueToSpread column is 1 for True and 2 for False. The
                            ' BuySell value gets the same +2 shift.
                            Writer.WriteLine(StrUtils.Format("t,{0},{1},{2},{3},{4},{5}", plTimeTicks, piLastTradeVolume, piLastTradeTicks, piTotalTradedVolume, CType(pbDueToSpread, Integer) + 2, CType(penAtBidOrOffer, Integer) + 2))
                        Case ChartDataFormat.T4C
                            ' mbSOF, set here and in every T4C branch, makes the ChrW(14) line
                            ' with the encoded trade date the first T4C line, written once per
                            ' writer.
                            If (Not mbSOF) Then
                                Writer.WriteLine(StrUtils.Format("{1}{0}{2}", vbTab, ChrW(14), ByteUtil.ToBase224(Me.TradeDate.Ticks)))
                                mbSOF = True
                            End If
                            ' The two shifted digits are joined as text and parsed back as one
                            ' number. For example, False (2) followed by a side that gives 3
                            ' becomes "23" and then 23.
                            lsFlags = StrUtils.Format("{0}{1}", CType(pbDueToSpread, Integer) + 2, CType(penAtBidOrOffer, Integer) + 2)
                            ' A trade line has no leading record character; the first field is the
                            ' time delta itself. The price is (trade ticks - LastTicks) /
                            ' Numerator, rounded by CType. For example, 1050 after 1000 with
                            ' Numerator 5 gives 10. Volume goes out as is, and total volume as the
                            ' increase over LastTTV.
                            Writer.WriteLine(StrUtils.Format("{1}{0}{2}{0}{3}{0}{4}{0}{5}", vbTab,
                                                             ByteUtil.ToBase224(plTimeTicks - loMktState.LastTimeTicks), ByteUtil.ToBase224(piLastTradeVolume),
                                                             ByteUtil.ToBase224(CType((piLastTradeTicks - loMktState.LastTicks) / loMktState.Numerator, Integer)),
                                                             ByteUtil.ToBase224(piTotalTradedVolume - loMktState.LastTTV),
                                                             ByteUtil.ToBase224(CType(lsFlags, Integer))))
                            ' These become the bases for the next time and price deltas of this
                            ' market, so a skipped or reordered record would shift every later
                            ' decoded value.
                            loMktState.LastTimeTicks = plTimeTicks
                            loMktState.LastTicks = piLastTradeTicks
                    End Select
                    ' The CSV and T4C branches share this single flush.
                    Writer.Flush()
                ElseIf (DataType <> ChartDataType.TickChange) Then
                    If (DataType = ChartDataType.TPO) Then
                        ' TPO collection keeps the trade's price, volume, spread flag and side.
                        ' The set is written later by SaveCurrentTPOSet.
                        AggregateTPO(psMarketID, plTimeTicks, piLastTradeTicks, piLastTradeVolume, pbDueToSpread, penAtBidOrOffer)
                    Else
                        ' Passes the single trade as both start and end time and in all four price
                        ' slots. Its volume goes to one of the two side slots when the side is Buy
                        ' or Sell. The count is 1, with the matching side count.
                        AggregateTrade(psMarketID, plTimeTicks, plTimeTicks,
                            piLastTradeTicks, piLastTradeTicks, piLastTradeTicks, piLastTradeTicks,
                            piLastTradeVolume,
                            If(penAtBidOrOffer = BuySell.Buy, piLastTradeVolume, 0),
                            If(penAtBidOrOffer = BuySell.Sell, piLastTradeVolume, 0),
                            1,
                            If(penAtBidOrOffer = BuySell.Buy, 1, 0),
                            If(penAtBidOrOffer = BuySell.Sell, 1, 0),
                            pbDueToSpread
                        )
                    End If
                End If
                ' Updated for every data type, including TickChange, so the duplicate filter above
                ' works whether or not anything was written.
                loMktState.LastTTV = piTotalTradedVolume
            End If
        End Sub

        ''' <summary>
        ''' Writes only when the mode differs from the stored one, so repeated mode reports produce
        ''' one record.
        ''' </summary>
        Public Overrides Sub SaveMarketMode(ByVal psMarketID As String, ByVal plTimeTicks As Long, ByVal penMode As MarketMode)
            Dim loMktState As ChartDataState = GetMarketState(psMarketID)
            If (loMktState.Mode <> penMode) Then

                Select Case FormatType
                    Case ChartDataFormat.CSV
                        If (Not mbHeader_m) Then
                            Writer.WriteLine("h=m,TimeTicks,MarketMode")
                            mbHeader_m = True
                        End If
                        Writer.WriteLine(StrUtils.Format("m,{0},{1}", plTimeTicks, CType(penMode, Integer)))
                    Case ChartDataFormat.T4C
                        If (Not mbSOF) Then
                            Writer.WriteLine(StrUtils.Format("{1}{0}{2}", vbTab, ChrW(14), ByteUtil.ToBase224(Me.TradeDate.Ticks)))
                            mbSOF = True
                        End If
                        ' ChrW(19) marks a mode line. Time is a delta from LastTimeTicks, which
                        ' this record then advances.
                        Writer.WriteLine(StrUtils.Format("{1}{0}{2}{0}{3}", vbTab, ChrW(19),
                                                         ByteUtil.ToBase224(plTimeTicks - loMktState.LastTimeTicks),
                                                         ByteUtil.ToBase224(CType(penMode, Integer))))
                        loMktState.LastTimeTicks = plTimeTicks
                End Select

                ' Stored after writing, so the comparison above uses the previous mode.
                loMktState.Mode = penMode
                Writer.Flush()
            End If
        End Sub

        ''' <summary>
        ''' Quotes are only recorded for Tick data and only when at least one of the six bid and
        ''' offer fields differs from the last written quote.
        ''' </summary>
        Public Overrides Sub SaveQuote(ByVal psMarketID As String, ByVal plTimeTicks As Long, ByVal piBidTicks As Integer, ByVal piBidRealVolume As Integer, ByVal piBidImpliedVolume As Integer, ByVal piOfferTicks As Integer, ByVal piOfferRealVolume As Integer, ByVal piOfferImpliedVolume As Integer, ByVal piNumerator As Integer, ByVal piDenominator As Integer, ByVal psPriceCode As String, ByVal pdblTickValue As Double)
            If (DataType = ChartDataType.Tick) Then
                Dim loMktState As ChartDataState = GetMarketState(psMarketID)
                If (loMktState.BidTicks <> piBidTicks OrElse
                   loMktState.BidRealVolume <> piBidRealVolume OrElse
                   loMktState.BidImpliedVolume <> piBidImpliedVolume OrElse
                   loMktState.OfferTicks <> piOfferTicks OrElse
                   loMktState.OfferRealVolume <> piOfferRealVolume OrElse
                   loMktState.OfferImpliedVolume <> piOfferImpliedVolume) Then


                    ' Price scale changes go out before the quote, so the bid and offer divisions
                    ' use the current Numerator.
                    CheckForDataChange(loMktState, piNumerator, piDenominator, psPriceCode, pdblTickValue)

                    Select Case FormatType
                        Case ChartDataFormat.CSV
                            If (Not mbHeader_q) Then
                                Writer.WriteLine("h=q,TimeTicks,BidTicks,BidRealVolume,BidImpliedVolume,OfferTicks,OfferRealVolume,OfferImpliedVolume")
                                mbHeader_q = True
                            End If
                            Writer.WriteLine(StrUtils.Format("q,{0},{1},{2},{3},{4},{5},{6}", plTimeTicks, piBidTicks, piBidRealVolume, piBidImpliedVolume, piOfferTicks, piOfferRealVolume, piOfferImpliedVolume))
                        Case ChartDataFormat.T4C
                            If (Not mbSOF) Then
                                Writer.WriteLine(StrUtils.Format("{1}{0}{2}", vbTab, ChrW(14), ByteUtil.ToBase224(Me.TradeDate.Ticks)))
                                mbSOF = True
                            End If
                            ' ChrW(17) marks a quote line. Bid and offer prices are encoded
                            ' relative to LastTicks, the last trade price, not the last quote. For
                            ' example, bid 995 and offer 1005 after a trade at 1000 with Numerator
                            ' 5 give -1 and 1. Volumes are written unchanged.
                            Writer.WriteLine(StrUtils.Format("{1}{0}{2}{0}{3}{0}{4}{0}{5}{0}{6}{0}{7}{0}{8}", vbTab, ChrW(17),
                                                             ByteUtil.ToBase224(plTimeTicks - loMktState.LastTimeTicks),
                                                             ByteUtil.ToBase224(CType((piBidTicks - loMktState.LastTicks) / loMktState.Numerator, Integer)),
                                                             ByteUtil.ToBase224(piBidRealVolume),
                                                             ByteUtil.ToBase224(piBidImpliedVolume),
                                                             ByteUtil.ToBase224(CType((piOfferTicks - loMktState.LastTicks) / loMktState.Numerator, Integer)),
                                                             ByteUtil.ToBase224(piOfferRealVolume),
                                                             ByteUtil.ToBase224(piOfferImpliedVolume)))
                            ' Only the time base moves; LastTicks stays at the last trade, so
                            ' quotes never change the price base of later trades.
                            loMktState.LastTimeTicks = plTimeTicks
                    End Select

                    ' These six values are the change test for the next quote.
                    loMktState.BidTicks = piBidTicks
                    loMktState.BidRealVolume = piBidRealVolume
                    loMktState.BidImpliedVolume = piBidImpliedVolume
                    loMktState.OfferTicks = piOfferTicks
                    loMktState.OfferRealVolume = piOfferRealVolume
                    loMktState.OfferImpliedVolume = piOfferImpliedVolume

                    Writer.Flush()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Settlement has no change check, so every call writes a record, even if the value
        ''' repeats.
        ''' </summary>
        Public Overrides Sub SaveSettlement(ByVal psMarketID As String, ByVal plTimeTicks As Long, ByVal piSettlementTicks As Integer, ByVal piNumerator As Integer, ByVal piDenominator As Integer, ByVal psPriceCode As String, ByVal pdblTickValue As Double)
            Dim loMktState As ChartDataState = GetMarketState(psMarketID)

            CheckForDataChange(loMktState, piNumerator, piDenominator, psPriceCode, pdblTickValue)

            Select Case FormatType
                Case ChartDataFormat.CSV
                    If (Not mbHeader_s) Then
                        Writer.WriteLine("h=s,TimeTicks,SettlementTicks")
                        mbHeader_s = True
                    End If
                    Writer.WriteLine(StrUtils.Format("s,{0},{1}", plTimeTicks, piSettlementTicks))
                Case ChartDataFormat.T4C
                    If (Not mbSOF) Then
                        Writer.WriteLine(StrUtils.Format("{1}{0}{2}", vbTab, ChrW(14), ByteUtil.ToBase224(Me.TradeDate.Ticks)))
                        mbSOF = True
                    End If
                    ' ChrW(16) marks a settlement line. The price is the absolute settlement
                    ' divided by Numerator, not a delta. For example, 1000 with Numerator 5 gives
                    ' 200.
                    Writer.WriteLine(StrUtils.Format("{1}{0}{2}{0}{3}", vbTab, ChrW(16), ByteUtil.ToBase224(plTimeTicks - loMktState.LastTimeTicks), ByteUtil.ToBase224(CType(piSettlementTicks / loMktState.Numerator, Integer))))
                    loMktState.LastTimeTicks = plTimeTicks
            End Select

            loMktState.SettlementTicks = piSettlementTicks
            Writer.Flush()
        End Sub

        ''' <summary>
        ''' Writes only when the held settlement price changes.
        ''' </summary>
        Public Overrides Sub SaveHeldSettlement(ByVal psMarketID As String, ByVal plTimeTicks As Long, ByVal piSettlementHeldTicks As Integer, ByVal piNumerator As Integer, ByVal piDenominator As Integer, ByVal psPriceCode As String, ByVal pdblTickValue As Double)
            Dim loMktState As ChartDataState = GetMarketState(psMarketID)
            If (loMktState.SettlementHeldTicks <> piSettlementHeldTicks) Then

                CheckForDataChange(loMktState, piNumerator, piDenominator, psPriceCode, pdblTickValue)

                Select Case FormatType
                    Case ChartDataFormat.CSV
                        If (Not mbHeader_h) Then
                            Writer.WriteLine("h=h,TimeTicks,SettlementHeldTicks")
                            mbHeader_h = True
                        End If
                        Writer.WriteLine(StrUtils.Format("h,{0},{1}", plTimeTicks, piSettlementHeldTicks))
                    ' In T4C format no record is written, but the state below is still updated, so
                    ' a later identical value is still skipped.
                    Case ChartDataFormat.T4C
                End Select

                loMktState.SettlementHeldTicks = piSettlementHeldTicks
                Writer.Flush()
            End If
        End Sub

        ''' <summary>
        ''' Written every call in CSV format; T4C writes nothing, but the stored cleared volume is
        ''' still replaced.
        ''' </summary>
        Public Overrides Sub SaveClearedVolume(ByVal psMarketID As String, ByVal plTimeTicks As Long, ByVal piClearedVolume As Integer)
            Dim loMktState As ChartDataState = GetMarketState(psMarketID)

            Select Case FormatType
                Case ChartDataFormat.CSV
                    If (Not mbHeader_c) Then
                        Writer.WriteLine("h=c,TimeTicks,ClearedVolume")
                        mbHeader_c = True
                    End If
                    Writer.WriteLine(StrUtils.Format("c,{0},{1}", plTimeTicks, piClearedVolume))
                Case ChartDataFormat.T4C
            End Select

            loMktState.ClearedVolume = piClearedVolume
            Writer.Flush()
        End Sub

        ''' <summary>
        ''' Same pattern as cleared volume: an i row for CSV, no T4C record, and the state is
        ''' updated either way.
        ''' </summary>
        Public Overrides Sub SaveOpenInterest(ByVal psMarketID As String, ByVal plTimeTicks As Long, ByVal piOpenInterest As Integer)
            Dim loMktState As ChartDataState = GetMarketState(psMarketID)

            Select Case FormatType
                Case ChartDataFormat.CSV
                    If (Not mbHeader_i) Then
                        Writer.WriteLine("h=i,TimeTicks,OpenInterest")
                        mbHeader_i = True
                    End If
                    Writer.WriteLine(StrUtils.Format("i,{0},{1}", plTimeTicks, piOpenInterest))
                Case ChartDataFormat.T4C
            End Select

            loMktState.OpenInterest = piOpenInterest
            Writer.Flush()
        End Sub

        ''' <summary>
        ''' Same pattern: a v row for CSV only, and the stored VWAP is updated in both formats.
        ''' </summary>
        Public Overrides Sub SaveVWAP(ByVal psMarketID As String, ByVal plTimeTicks As Long, ByVal piVWAP As Integer)
            Dim loMktState As ChartDataState = GetMarketState(psMarketID)

            Select Case FormatType
                Case ChartDataFormat.CSV
                    If (Not mbHeader_v) Then
                        Writer.WriteLine("h=v,TimeTicks,VWAP")
                        mbHeader_v = True
                    End If
                    Writer.WriteLine(StrUtils.Format("v,{0},{1}", plTimeTicks, piVWAP))
                Case ChartDataFormat.T4C
            End Select

            loMktState.VWAP = piVWAP
            Writer.Flush()
        End Sub

        ''' <summary>
        ''' RFQs are written only in CSV format and leave no market state. The side uses the same +2
        ''' shift as trades.
        ''' </summary>
        Public Overrides Sub SaveRFQ(ByVal psMarketID As String, ByVal plTimeTicks As Long, ByVal penBuySell As BuySell, ByVal piVolume As Integer)
            Dim loMktState As ChartDataState = GetMarketState(psMarketID)

            Select Case FormatType
                Case ChartDataFormat.CSV
                    If (Not mbHeader_r) Then
                        Writer.WriteLine("h=r,TimeTicks,BuySell,Volume")
                        mbHeader_r = True
                    End If
                    Writer.WriteLine(StrUtils.Format("r,{0},{1},{2}", plTimeTicks, CType(penBuySell, Integer) + 2, piVolume))
                Case ChartDataFormat.T4C
            End Select
            Writer.Flush()
        End Sub

        ''' <summary>
        ''' Writes the finished bar held in the market state. A bar with no start time or no volume
        ''' is skipped.
        ''' </summary>
        Protected Friend Overrides Sub SaveCurrentBar(ByVal poMktState As ChartDataState)
            If (poMktState.BarStartTime > 0 AndAlso poMktState.BarVolume > 0) Then
                Select Case FormatType
                    Case ChartDataFormat.CSV
                        If (Not mbHeader_u) Then
                            Writer.WriteLine("h=u,TimeTicks,OpenTicks,HighTicks,LowTicks,CloseTicks,Volume")
                            mbHeader_u = True
                        End If
                        Writer.WriteLine(StrUtils.Format("u,{0},{1},{2},{3},{4},{5}", poMktState.BarStartTime, poMktState.BarOpenTicks, poMktState.BarHighTicks, poMktState.BarLowTicks, poMktState.BarCloseTicks, poMktState.BarVolume))
                    Case ChartDataFormat.T4C
                        If (Not mbSOF) Then
                            Writer.WriteLine(StrUtils.Format("{1}{0}{2}", vbTab, ChrW(14), ByteUtil.ToBase224(Me.TradeDate.Ticks)))
                            mbSOF = True
                        End If
                        ' ChrW(15) marks a bar line. The start time is absolute, and open is
                        ' open/Numerator. High, low and close are offsets from the open, each
                        ' divided by Numerator. For example, O=1000 H=1010 L=995 C=1005 with
                        ' Numerator 5 gives 200, 2, -1, 1.
                        Writer.WriteLine(StrUtils.Format("{1}{0}{2}{0}{3}{0}{4}{0}{5}{0}{6}{0}{7}", vbTab, ChrW(15), ByteUtil.ToBase224(poMktState.BarStartTime), ByteUtil.ToBase224(CType(poMktState.BarOpenTicks / poMktState.Numerator, Integer)), ByteUtil.ToBase224(CType((poMktState.BarHighTicks - poMktState.BarOpenTicks) / poMktState.Numerator, Integer)), ByteUtil.ToBase224(CType((poMktState.BarLowTicks - poMktState.BarOpenTicks) / poMktState.Numerator, Integer)), ByteUtil.ToBase224(CType((poMktState.BarCloseTicks - poMktState.BarOpenTicks) / poMktState.Numerator, Integer)), ByteUtil.ToBase224(poMktState.BarVolume)))
                End Select
                Writer.Flush()
            End If
        End Sub

        ''' <summary>
        ''' TickChange data produces no output in this writer.
        ''' </summary>
        Protected Friend Overrides Sub SaveCurrentTickChange(ByVal poMktState As ChartDataState)
            'Do nothing
        End Sub

        ''' <summary>
        ''' Writes one line per price level in the pending TPO set, then always clears the set so
        ''' the next period starts empty.
        ''' </summary>
        Protected Friend Overrides Sub SaveCurrentTPOSet(ByVal poMktState As ChartDataState)
            ' A missing or empty set, or a zero start time, skips writing but still reaches the
            ' reset below.
            If (poMktState.TPOStartTime > 0 AndAlso
                poMktState.PendingTPOs IsNot Nothing AndAlso
                poMktState.PendingTPOs.Count > 0) Then

                Select Case FormatType
                    ' CSV has no TPO record, so pending TPOs are dropped without output.
                    Case ChartDataFormat.CSV
                    Case ChartDataFormat.T4C
                        If (Not mbSOF) Then
                            Writer.WriteLine(StrUtils.Format("{1}{0}{2}", vbTab, ChrW(14), ByteUtil.ToBase224(Me.TradeDate.Ticks)))
                            mbSOF = True
                        End If

                        Dim loTPO As ChartFormat.TPOValue
                        For Each loTPO In poMktState.PendingTPOs.Values

                            ' The leading character depends on the level's price. ChrW(4) marks a
                            ' level that is both the period's open and its close, ChrW(2) only the
                            ' open, ChrW(3) only the close, and ChrW(1) any other level. All four
                            ' carry the same fields: start time, price/Numerator, volume, bid
                            ' volume and offer volume.
                            If (loTPO.Ticks = poMktState.TPOOpenTicks AndAlso loTPO.Ticks = poMktState.TPOCloseTicks) Then
                                Writer.WriteLine(StrUtils.Format("{1}{0}{2}{0}{3}{0}{4}{0}{5}{0}{6}", vbTab,
                                    ChrW(4),
                                    ByteUtil.ToBase224(poMktState.TPOStartTime),
                                    ByteUtil.ToBase224(CType(loTPO.Ticks / poMktState.Numerator, Integer)), ByteUtil.ToBase224(loTPO.Volume), ByteUtil.ToBase224(loTPO.BidVolume), ByteUtil.ToBase224(loTPO.OfferVolume)))
                            ElseIf (loTPO.Ticks = poMktState.TPOOpenTicks) Then
                                Writer.WriteLine(StrUtils.Format("{1}{0}{2}{0}{3}{0}{4}{0}{5}{0}{6}", vbTab,
                                    ChrW(2),
                                    ByteUtil.ToBase224(poMktState.TPOStartTime),
                                    ByteUtil.ToBase224(CType(loTPO.Ticks / poMktState.Numerator, Integer)), ByteUtil.ToBase224(loTPO.Volume), ByteUtil.ToBase224(loTPO.BidVolume), ByteUtil.ToBase224(loTPO.OfferVolume)))
                            ElseIf (loTPO.Ticks = poMktState.TPOCloseTicks) Then
                                Writer.WriteLine(StrUtils.Format("{1}{0}{2}{0}{3}{0}{4}{0}{5}{0}{6}", vbTab,
                                    ChrW(3),
                                    ByteUtil.ToBase224(poMktState.TPOStartTime),
                                    ByteUtil.ToBase224(CType(loTPO.Ticks / poMktState.Numerator, Integer)), ByteUtil.ToBase224(loTPO.Volume), ByteUtil.ToBase224(loTPO.BidVolume), ByteUtil.ToBase224(loTPO.OfferVolume)))
                            Else
                                Writer.WriteLine(StrUtils.Format("{1}{0}{2}{0}{3}{0}{4}{0}{5}{0}{6}", vbTab,
                                    ChrW(1),
                                    ByteUtil.ToBase224(poMktState.TPOStartTime),
                                    ByteUtil.ToBase224(CType(loTPO.Ticks / poMktState.Numerator, Integer)), ByteUtil.ToBase224(loTPO.Volume), ByteUtil.ToBase224(loTPO.BidVolume), ByteUtil.ToBase224(loTPO.OfferVolume)))
                            End If
                        Next
                End Select
                Writer.Flush()
            End If
            ' A new dictionary and a zero start time mark the set as empty, so the start-time
            ' check above fails until the base class starts a new period.
            poMktState.PendingTPOs = New Dictionary(Of Integer, ChartFormat.TPOValue)()
            poMktState.TPOStartTime = 0
        End Sub

        ''' <summary>
        ''' Writes a definition record when the price scale of a market changes, then stores it.
        ''' Every later price division for that market uses the stored Numerator.
        ''' </summary>
        Protected Overrides Sub CheckForDataChange(ByVal poMktState As ChartDataState,
                                                   ByVal piNumerator As Integer,
                                                   ByVal piDenominator As Integer,
                                                   ByVal psPriceCode As String,
                                                   ByVal pdblTickValue As Double)
            ' Any one of the four differing triggers a record. TickValue is compared exactly as a
            ' Double.
            If (poMktState.Numerator <> piNumerator OrElse poMktState.Denominator <> piDenominator OrElse poMktState.PriceCode <> psPriceCode OrElse poMktState.TickValue <> pdblTickValue) Then
                Select Case FormatType
                    Case ChartDataFormat.CSV
                        If (Not mbHeader_d) Then
                            Writer.WriteLine("h=d,MarketID,Numerator,Denominator,PriceCode,TickValue")
                            mbHeader_d = True
                        End If
                        ' InvariantCulture keeps a '.' decimal point in TickValue, so the
                        ' comma-separated columns do not break under cultures that use ','.
                        Writer.WriteLine(StrUtils.Format("d,{0},{1},{2},{3},{4}", poMktState.MarketID, piNumerator, piDenominator, psPriceCode, pdblTickValue.ToString(System.Globalization.CultureInfo.InvariantCulture)))
                    Case ChartDataFormat.T4C
                        If (Not mbSOF) Then
                            Writer.WriteLine(StrUtils.Format("{1}{0}{2}", vbTab, ChrW(14), ByteUtil.ToBase224(Me.TradeDate.Ticks)))
                            mbSOF = True
                        End If

                        ' ChrW(20) marks the definition line. MarketID, PriceCode and TickValue
                        ' are written as plain text, and only the numerator and denominator go
                        ' through ToBase224.
                        Writer.WriteLine(StrUtils.Format("{1}{0}{2}{0}{3}{0}{4}{0}{5}{0}{6}", vbTab,
                                                            ChrW(20), poMktState.MarketID,
                                                            ByteUtil.ToBase224(piNumerator),
                                                            ByteUtil.ToBase224(piDenominator),
                                                            psPriceCode,
                                                            pdblTickValue.ToString(System.Globalization.CultureInfo.InvariantCulture)))
                End Select

                ' Stored only after the record is written, so the comparison above always tests
                ' against the last written definition.
                poMktState.Numerator = piNumerator
                poMktState.Denominator = piDenominator
                poMktState.PriceCode = psPriceCode
                poMktState.TickValue = pdblTickValue
            End If
        End Sub

        ''' <summary>
        ''' Writes an x row naming the market that the following CSV rows belong to; T4C output gets
        ''' no such record.
        ''' </summary>
        Protected Overrides Sub SwitchMarket(ByVal psMarketID As String)
            Select Case FormatType
                Case ChartDataFormat.CSV
                    If (Not mbHeader_x) Then
                        Writer.WriteLine("h=x,MarketID")
                        mbHeader_x = True
                    End If
                    Writer.WriteLine(StrUtils.Format("x,{0}", psMarketID))
                Case ChartDataFormat.T4C
            End Select
        End Sub

    End Class
End Namespace
