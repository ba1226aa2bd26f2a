Imports System.IO
Imports System.Globalization
Imports C1.C1Zip

Namespace T4
Partial Public MustInherit Class ChartDataReader

#Region "Constructors"
    ''' <summary>
    ''' Data dated on or before this date has no pre-open indicators: only its trades made while the
    ''' market was Open or PreClosed are copied by the converters.
    ''' </summary>
    Private Shared ReadOnly mcdPreOpenIndicatorsFrom As New Date(2009, 1, 1)

    Protected Sub New(ByVal poStream As Stream, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date)
        ' Only one reader is built for the stream: T4Bin gets a UTF-8 BinaryReader and every other
        ' format a UTF-8 StreamReader, leaving the other Nothing. A stream that cannot seek passes
        ' a length of -1, which turns off the end-of-stream position test in ReadT4Bin.
        Me.New(If(penFormatType = ChartDataFormat.T4Bin, Nothing, New StreamReader(poStream, System.Text.Encoding.UTF8)),
               If(penFormatType = ChartDataFormat.T4Bin, New BinaryReader(poStream, System.Text.Encoding.UTF8), Nothing),
               If(poStream.CanSeek, poStream.Length, -1), Nothing, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
    End Sub

    ''' <summary>
    ''' Only a TextReader is supplied here, so this overload serves the text formats; the string
    ''' length stands in as the stream length.
    ''' </summary>
    Protected Sub New(ByVal psData As String, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, _
            ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date)
        ' A byte order mark left by decoding a written UTF-8 stream is not part of the first row.
        Me.New(New StringReader(psData.TrimStart(ChrW(&HFEFF))), Nothing, psData.Length, Nothing, pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
    End Sub

    ''' <summary>
    ''' The array is wrapped in a read-only MemoryStream and handed to the stream overload, which
    ''' picks the reader by format; a MemoryStream can seek, so its length is known.
    ''' </summary>
    Protected Sub New(ByVal parrData() As Byte, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat,
            ByVal penDataType As ChartDataType, ByVal pdMostRecentAllowedTime As Date)
        Me.New(New MemoryStream(parrData, False), pdTradeDate, psMarketID, penFormatType, penDataType, pdMostRecentAllowedTime)
    End Sub

    ''' <summary>
    ''' The format comes from the entry's extension; the entry is read into memory.
    ''' </summary>
    Protected Sub New(ByVal poZipEntry As C1ZipEntry, ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penDataType As ChartDataType)
        ' No zip file is passed, so moZip stays Nothing and the reader holds only the entry's
        ' copied data.
        Me.New(CType(Nothing, C1ZipFile), poZipEntry, pdTradeDate, psMarketID, penDataType)
    End Sub

    ''' <summary>
    ''' As the entry overload; the zip file is closed with the reader.
    ''' </summary>
    Protected Sub New(ByVal poZip As C1ZipFile, ByVal poZipEntry As C1ZipEntry, ByVal pdTradeDate As Date, ByVal psMarketID As String, _
            ByVal penDataType As ChartDataType)
        ' The whole entry is copied into memory before any record is read, the format comes from
        ' its extension, and Date.MaxValue sets no practical time limit on the records.
        Me.New(ReadZipEntry(poZipEntry), pdTradeDate, psMarketID, GetZipEntryFormat(poZipEntry), penDataType, Date.MaxValue)
        ' Set after the chained call because the stream overload always passes Nothing for the zip
        ' file.
        moZip = poZip
    End Sub

    ''' <summary>
    ''' Every public overload ends here; it stores the readers, the limits and the format, then
    ''' selects the state of the starting market.
    ''' </summary>
    Private Sub New(ByVal poTextReader As TextReader, ByVal poBinReader As BinaryReader, ByVal plStreamLength As Long, ByVal poZip As C1ZipFile,
            ByVal pdTradeDate As Date, ByVal psMarketID As String, ByVal penFormatType As ChartDataFormat, ByVal penDataType As ChartDataType,
            ByVal pdMostRecentAllowedTime As Date)
        TextReader = poTextReader
        BinReader = poBinReader
        ' Only ReadT4Bin compares against this, and only when it is zero or more.
        mlStreamLength = plStreamLength
        moZip = poZip
        mdtTradeDate = pdTradeDate
        FormatType = penFormatType
        DataType = penDataType
        ' Kept as ticks so CheckAllowedTime can compare record times, which are Long ticks,
        ' without building Date values.
        mlMostRecentAllowedTime = pdMostRecentAllowedTime.Ticks
        ' Instance copy of the shared cutoff that GetConvertedReader compares TradeDate against
        ' when filtering trades.
        mcdNoPreOpenIndicators = mcdPreOpenIndicatorsFrom
        ' One ChartDataState per market ID, so files that switch between markets keep each
        ' market's running prices and times apart.
        moMarketState = New Dictionary(Of String, ChartDataState)
        ' Maps the integer keys from T4Bin record 9 to market IDs; record 8 looks a key up here,
        ' so it must follow the record 9 that defined that key.
        moMarketKey = New Dictionary(Of Integer, String)
        ' A null market ID becomes the empty string; this is the same call the readers make before
        ' filling moMktState, so a state exists before the first record.
        GetMarketState(If(psMarketID, String.Empty))
    End Sub

    ''' <summary>
    ''' The entry stream is copied to the end and closed, then the copy is rewound to position 0 so
    ''' reading starts at the first byte.
    ''' </summary>
    Private Shared Function ReadZipEntry(ByVal poZipEntry As C1ZipEntry) As Stream
        Dim loData As New MemoryStream
        Using loEntryStream As Stream = poZipEntry.OpenReader()
            loEntryStream.CopyTo(loData)
        End Using
        loData.Position = 0
        Return loData
    End Function

    ''' <summary>
    ''' Both sides are upper-cased, so the match ignores case: "day.t4bin" gives ".T4BIN" and is
    ''' read as T4Bin. Any other extension, or none at all, falls through to CSV.
    ''' </summary>
    Private Shared Function GetZipEntryFormat(ByVal poZipEntry As C1ZipEntry) As ChartDataFormat
        Select Case Path.GetExtension(poZipEntry.FileName).ToUpper
            Case "." & ChartDataFormat.T4Bin.ToString.ToUpper
                Return ChartDataFormat.T4Bin
            Case "." & ChartDataFormat.T4C.ToString.ToUpper
                Return ChartDataFormat.T4C
            Case Else
                Return ChartDataFormat.CSV
        End Select
    End Function
#End Region 'Constructors

#Region "Methods"
    ''' <summary>
    ''' As the session overload with no session, every record copied, and each market ID passed
    ''' through pMapMarkets. piTTV sums the copied trade volumes and pdtLastTradeTime is the time of
    ''' the last copied trade.
    ''' </summary>
    Public Function GetConvertedReader(ByVal penNewDataType As ChartDataType, ByVal penNewFormatType As ChartDataFormat, ByRef piTTV As Integer,
            ByRef pdtLastTradeTime As Date, ByVal pMapMarkets As Func(Of String, String)) As ChartDataReader

        ' When the current change is None, the reader reads ahead until it reaches the
        ' start-of-file record, so TradeDate is set before the writer is created. If no such
        ' record exists, it reads to the end. Any records passed over by this loop are not copied.
        If menChange = ChartDataChange.None Then
            Do
                If Not Read() Then Exit Do
            Loop While menChange <> ChartDataChange.TradeDate
        End If

        Dim arData() As Byte
        Dim oStream As New MemoryStream
        Dim oWriter As ChartDataWriter
        ' The writer's header carries the mapped form of the current MarketID. Each record below
        ' maps its own MarketID again, because multi-market files switch markets as they go.
        Dim sNewMarketID As String = pMapMarkets(MarketID)
        ' T4Bin output uses the binary writer, and every other target format uses the text writer;
        ' the consolidated flag read from the source is carried over.
        If penNewFormatType = ChartDataFormat.T4Bin Then
            oWriter = New ChartDataWriterBin(oStream, TradeDate, sNewMarketID, penNewFormatType, penNewDataType, mbConsolidated)
        Else
            oWriter = New ChartDataWriterText(oStream, TradeDate, sNewMarketID, penNewFormatType, penNewDataType, mbConsolidated)
        End If

        ' Only piTTV is reset. If no trade is copied, pdtLastTradeTime keeps whatever the caller
        ' passed in.
        piTTV = 0
        ' Each Read returns one record that carries data; Change tells which fields of the current
        ' market state it filled.
        While Read()
            Select Case Change
                Case ChartDataChange.MarketMode
                    oWriter.SaveMarketMode(pMapMarkets(MarketID), Time.Ticks, Mode)

                ' Quotes have no branch body, so they are dropped from the converted data.
                Case ChartDataChange.Quote

                Case ChartDataChange.Settlement
                    oWriter.SaveSettlement(pMapMarkets(MarketID), Time.Ticks, SettlementTicks, Numerator, Denominator, PriceCode, TickValue)

                Case ChartDataChange.HeldSettlement
                    oWriter.SaveHeldSettlement(pMapMarkets(MarketID), Time.Ticks, SettlementHeldTicks, Numerator, Denominator, PriceCode, TickValue)

                Case ChartDataChange.ClearedVolume
                    oWriter.SaveClearedVolume(pMapMarkets(MarketID), Time.Ticks, ClearedVolume)

                Case ChartDataChange.OpenInterest
                    oWriter.SaveOpenInterest(pMapMarkets(MarketID), Time.Ticks, OpenInterest)

                Case ChartDataChange.VWAP
                    oWriter.SaveVWAP(pMapMarkets(MarketID), Time.Ticks, VWAP)

                Case ChartDataChange.RFQ
                    oWriter.SaveRFQ(pMapMarkets(MarketID), Time.Ticks, BuySell, Volume)

                Case ChartDataChange.Trade
                    ' Trades dated after the cutoff are always copied. On or before it, a trade is
                    ' copied only while the latest market mode read for its market is Open or
                    ' PreClosed. For example, a trade read while the mode is PreOpen in such a
                    ' file is skipped and adds nothing to piTTV.
                    If TradeDate > mcdNoPreOpenIndicators OrElse Mode = MarketMode.Open OrElse Mode = MarketMode.PreClosed Then
                        piTTV += TradeVolume
                        pdtLastTradeTime = Time
                        oWriter.SaveTrade(pMapMarkets(MarketID), Time.Ticks, TradeVolume, TradeTicks, TotalTradedVolume, Numerator, Denominator, PriceCode, TickValue, DueToSpread, AtBidOrOffer)
                    End If

                ' TPO rows are written at the TPO set's start time, not at the reader's running
                ' Time.
                Case ChartDataChange.TPO
                    oWriter.SaveTPO(pMapMarkets(MarketID), TPOStartTime.Ticks, TPOTicks, TPOVolume, TPOVolumeAtBid, TPOVolumeAtOffer, TPOIsOpening, TPOIsClosing)

                Case ChartDataChange.TradeBar
                    oWriter.SaveTradeBar(pMapMarkets(MarketID), BarStartTime.Ticks, BarCloseTime.Ticks, BarOpenTicks, BarHighTicks, BarLowTicks, BarCloseTicks, BarVolume, BarBidVolume, BarOfferVolume, BarTradeCount, BarTradesAtBid, BarTradesAtOffer, Numerator, Denominator, PriceCode, TickValue)

                ' A change of None comes from a market definition record, which is rewritten with
                ' its price scale and tick value.
                Case ChartDataChange.None
                    oWriter.SaveMarketDef(pMapMarkets(MarketID), Numerator, Denominator, PriceCode, TickValue)

            End Select
        End While
        ' The writer is disposed before the buffer is taken, so anything it writes on dispose is
        ' included. ToArray still works on a MemoryStream that has been closed.
        oWriter.Dispose()
        arData = oStream.ToArray
        ' The converted bytes are read back through the factory in the new format, with no time
        ' limit.
        Return GetChartDataReader(New MemoryStream(arData), TradeDate, sNewMarketID, penNewFormatType, penNewDataType, Date.MaxValue)
    End Function
#End Region 'Methods

#Region "implementation"
    ''' <summary>
    ''' True while plTicks is before the most recent allowed time; otherwise marks the end of data.
    ''' </summary>
    Private Function CheckAllowedTime(ByVal plTicks As Long) As Boolean
        ' The comparison is strict: a record stamped exactly at the most recent allowed time
        ' already ends the data.
        If plTicks < mlMostRecentAllowedTime Then Return True
        Return EndOfData()
    End Function

    ''' <summary>
    ''' The readers test mbEof before they read, so once this latch is set every later call returns
    ''' False without touching the stream.
    ''' </summary>
    Private Function EndOfData() As Boolean
        mbEof = True
        Return False
    End Function

    ''' <summary>
    ''' AtBid is tested first, so flags 6 (AtBid and AtOffer) give Buy. Flags 1 (DueToSpread only)
    ''' or 0 give Undefined.
    ''' </summary>
    Private Shared Function GetSide(ByVal penFlags As ChartFormat.TradeAttributes) As BuySell
        If (penFlags And ChartFormat.TradeAttributes.AtBid) = ChartFormat.TradeAttributes.AtBid Then Return BuySell.Buy
        If (penFlags And ChartFormat.TradeAttributes.AtOffer) = ChartFormat.TradeAttributes.AtOffer Then Return BuySell.Sell
        Return BuySell.Undefined
    End Function

    ''' <summary>
    ''' Reads T4Bin records (7-bit length, then the body) until one that carries data. Prices are in
    ''' Numerator steps, times are deltas unless absolute.
    ''' </summary>
    Private Function ReadT4Bin() As Boolean
        ' State-only records (consolidated, market key, market switch, TPO set header, unknown
        ' types) do not return, so the loop continues until a record sets menChange.
        Do
            ' The position test runs only when the stream length is known; an unseekable stream
            ' relies on the EndOfStreamException below.
            If mbEof OrElse (mlStreamLength >= 0 AndAlso BinReader.BaseStream.Position >= mlStreamLength) Then Return EndOfData()

            Dim oRecord As BinaryReader
            Try
                ' Each record body is read whole into its own stream. Fields a branch does not
                ' read, or an unknown record type, are therefore skipped without misaligning the
                ' next record.
                Dim lLength As Long = EncodingUtil.Decode7BitLong(BinReader)
                oRecord = New BinaryReader(New MemoryStream(BinReader.ReadBytes(CInt(lLength))), System.Text.Encoding.UTF8)
            Catch ex As EndOfStreamException
                Return EndOfData()
            End Try

            ' The record type is the first 7-bit value of the body.
            Dim iType As Integer = EncodingUtil.Decode7BitInt(oRecord)
            ' The paired "down" record types flip this to -1, so one branch decodes both
            ' directions of a price delta.
            Dim iSign As Integer = 1
            Select Case iType
                Case 1 'Start of file.
                    miBinVersion = oRecord.ReadInt32()
                    ' The trade date is stored as raw Date ticks.
                    mdtTradeDate = New Date(oRecord.ReadInt64())
                    menChange = ChartDataChange.TradeDate
                    Return True

                Case 7 'Consolidated.
                    ' No Return: the flag is only state, and the loop goes on to the next record.
                    mbConsolidated = True

                Case 2 'Market definition.
                    GetMarketState(oRecord.ReadString())
                    moMktState.Numerator = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.Denominator = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.PriceCode = oRecord.ReadString()
                    moMktState.TickValue = oRecord.ReadDouble()
                    menChange = ChartDataChange.None
                    Return True

                Case 9 'Market key.
                    Dim iKey As Integer = EncodingUtil.Decode7BitInt(oRecord)
                    ' A later record 9 with the same key replaces the earlier market ID.
                    moMarketKey(iKey) = oRecord.ReadString()

                Case 8 'Switch market.
                    GetMarketState(moMarketKey(EncodingUtil.Decode7BitInt(oRecord)))

                Case 11, 12 'Tick up, tick down.
                    If iType = 12 Then iSign = -1
                    ' Time is a delta applied by IncrementTimeTicks; a False result ends the data.
                    If Not IncrementTimeTicks(EncodingUtil.Decode7BitLong(oRecord)) Then Return EndOfData()
                    moMktState.TradeVolume = EncodingUtil.Decode7BitInt(oRecord)
                    ' The price delta is counted in Numerator steps. With Numerator 25, a
                    ' tick-down record with delta 3 lowers LastTicks by 75.
                    moMktState.LastTicks += iSign * EncodingUtil.Decode7BitInt(oRecord) * moMktState.Numerator
                    ' The traded volume field is added to the running total, so LastTTV depends on
                    ' every earlier trade record for this market.
                    moMktState.LastTTV += EncodingUtil.Decode7BitInt(oRecord)
                    Dim enFlags As ChartFormat.TradeAttributes = CType(EncodingUtil.Decode7BitInt(oRecord), ChartFormat.TradeAttributes)
                    moMktState.DueToSpread = (enFlags And ChartFormat.TradeAttributes.DueToSpread) = ChartFormat.TradeAttributes.DueToSpread
                    moMktState.AtBidOrOffer = GetSide(enFlags)
                    menChange = ChartDataChange.Trade
                    Return True

                Case 14, 15 'Tick change up, tick change down.
                    If iType = 15 Then iSign = -1
                    ' The bar's start is a delta from the previous bar's close time
                    ' (LastBarStartTime is set to the close below), and its close is the start
                    ' plus a second delta.
                    moMktState.BarStartTime = GetIncrementedTime(moMktState.LastBarStartTime, EncodingUtil.Decode7BitLong(oRecord))
                    moMktState.BarCloseTime = moMktState.BarStartTime + EncodingUtil.Decode7BitLong(oRecord)
                    ' CheckAllowedTime has already set mbEof, so returning False is enough here.
                    If Not CheckAllowedTime(moMktState.BarStartTime) Then Return False
                    ' A tick-change bar has a single price, found as a delta from the last traded
                    ' price; the lines below copy it into open, high and low.
                    moMktState.BarCloseTicks = moMktState.LastTicks + iSign * EncodingUtil.Decode7BitInt(oRecord) * moMktState.Numerator
                    moMktState.BarOpenTicks = moMktState.BarCloseTicks
                    moMktState.BarHighTicks = moMktState.BarCloseTicks
                    moMktState.BarLowTicks = moMktState.BarCloseTicks
                    moMktState.BarVolume = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.BarBidVolume = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.BarOfferVolume = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.BarTrades = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.BarTradesAtBid = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.BarTradesAtOffer = EncodingUtil.Decode7BitInt(oRecord)
                    ' The next bar's start delta is measured from this close, and the next price
                    ' delta from this price.
                    moMktState.LastBarStartTime = moMktState.BarCloseTime
                    moMktState.LastTicks = moMktState.BarCloseTicks
                    menChange = ChartDataChange.TickChange
                    Return True

                Case 21, 22 'Bar up, bar down.
                    If iType = 22 Then iSign = -1
                    ' Only the close time is stored as a delta; the start is derived from the
                    ' close, the data type and the trade date.
                    moMktState.BarCloseTime = GetIncrementedTime(moMktState.LastBarStartTime, EncodingUtil.Decode7BitLong(oRecord))
                    moMktState.BarStartTime = ChartDataWriter.GetBarStartTime(moMktState.BarCloseTime, DataType, mdtTradeDate)
                    If Not CheckAllowedTime(moMktState.BarStartTime) Then Return False
                    Dim iOpen As Integer = EncodingUtil.Decode7BitInt(oRecord)
                    Dim iHigh As Integer = EncodingUtil.Decode7BitInt(oRecord)
                    ' The low is a delta from the previous bar's low, and open, high and close are
                    ' offsets above this bar's low. With a previous low of 1000, Numerator 25, a
                    ' bar-down record with low delta 2 and open offset 4 gives low 950 and open
                    ' 1050.
                    moMktState.BarLowTicks = moMktState.LastBarLowTicks + iSign * EncodingUtil.Decode7BitInt(oRecord) * moMktState.Numerator
                    moMktState.BarOpenTicks = moMktState.BarLowTicks + iOpen * moMktState.Numerator
                    moMktState.BarHighTicks = moMktState.BarLowTicks + iHigh * moMktState.Numerator
                    moMktState.BarCloseTicks = moMktState.BarLowTicks + EncodingUtil.Decode7BitInt(oRecord) * moMktState.Numerator
                    moMktState.BarVolume = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.BarBidVolume = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.BarOfferVolume = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.BarTrades = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.BarTradesAtBid = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.BarTradesAtOffer = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.LastBarStartTime = moMktState.BarCloseTime
                    moMktState.LastBarLowTicks = moMktState.BarLowTicks
                    menChange = ChartDataChange.TradeBar
                    Return True

                Case 30, 31 'TPO up, TPO down: the set's start time and lowest price.
                    If iType = 31 Then iSign = -1
                    ' A TPO set header fills no row and does not return; the rows of types 32 to
                    ' 35 that follow price themselves from the base set here.
                    moMktState.TPOStartTime = GetIncrementedTime(moMktState.LastTPOStartTime, EncodingUtil.Decode7BitLong(oRecord))
                    If Not CheckAllowedTime(moMktState.TPOStartTime) Then Return False
                    moMktState.TPOBaseTicks = moMktState.LastTPOBaseTicks + iSign * EncodingUtil.Decode7BitInt(oRecord) * moMktState.Numerator
                    moMktState.LastTPOStartTime = moMktState.TPOStartTime
                    moMktState.LastTPOBaseTicks = moMktState.TPOBaseTicks

                Case 32, 33, 34, 35 'TPO range, open, close, open/close.
                    ' Each row's price is an offset in Numerator steps above the set's base price.
                    moMktState.TPOPriceTicks = moMktState.TPOBaseTicks + EncodingUtil.Decode7BitInt(oRecord) * moMktState.Numerator
                    moMktState.TPOVolume = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.TPOVolumeAtBid = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.TPOVolumeAtOffer = EncodingUtil.Decode7BitInt(oRecord)
                    ' Type 35 marks the row as both opening and closing.
                    moMktState.TPOIsOpening = (iType = 33 OrElse iType = 35)
                    moMktState.TPOIsClosing = (iType = 34 OrElse iType = 35)
                    menChange = ChartDataChange.TPO
                    Return True

                Case 50, 51 'Quote, bid up or down.
                    If iType = 51 Then iSign = -1
                    If Not IncrementTimeTicks(EncodingUtil.Decode7BitLong(oRecord)) Then Return EndOfData()
                    ' The bid is a delta from the previous bid, and the offer is an offset above
                    ' this bid. With a last bid of 500, Numerator 10, bid delta 1 and offer offset
                    ' 2, the bid is 510 and the offer 530.
                    moMktState.BidTicks = moMktState.LastBidTicks + iSign * EncodingUtil.Decode7BitInt(oRecord) * moMktState.Numerator
                    moMktState.BidRealVolume = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.BidImpliedVolume = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.OfferTicks = moMktState.BidTicks + EncodingUtil.Decode7BitInt(oRecord) * moMktState.Numerator
                    moMktState.OfferRealVolume = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.OfferImpliedVolume = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.LastBidTicks = moMktState.BidTicks
                    menChange = ChartDataChange.Quote
                    Return True

                ' Only the real volumes change; prices and implied volumes keep their earlier
                ' values, and the record is reported as a Quote.
                Case 52 'Real volume change.
                    If Not IncrementTimeTicks(EncodingUtil.Decode7BitLong(oRecord)) Then Return EndOfData()
                    moMktState.BidRealVolume = EncodingUtil.Decode7BitInt(oRecord)
                    moMktState.OfferRealVolume = EncodingUtil.Decode7BitInt(oRecord)
                    menChange = ChartDataChange.Quote
                    Return True

                ' Every type in this range starts with a time delta, which is applied before the
                ' type-specific field is read.
                Case 100 To 106
                    If Not IncrementTimeTicks(EncodingUtil.Decode7BitLong(oRecord)) Then Return EndOfData()
                    Select Case iType
                        Case 100
                            moMktState.Mode = CType(EncodingUtil.Decode7BitInt(oRecord), MarketMode)
                            menChange = ChartDataChange.MarketMode
                        Case 101
                            ' Settlements are absolute values in Numerator steps, not deltas from
                            ' an earlier price.
                            moMktState.SettlementTicks = EncodingUtil.Decode7BitInt(oRecord) * moMktState.Numerator
                            menChange = ChartDataChange.Settlement
                        Case 102
                            moMktState.SettlementHeldTicks = EncodingUtil.Decode7BitInt(oRecord) * moMktState.Numerator
                            menChange = ChartDataChange.HeldSettlement
                        Case 103
                            moMktState.ClearedVolume = EncodingUtil.Decode7BitInt(oRecord)
                            menChange = ChartDataChange.ClearedVolume
                        Case 104
                            moMktState.OpenInterest = EncodingUtil.Decode7BitInt(oRecord)
                            menChange = ChartDataChange.OpenInterest
                        Case 105
                            ' The VWAP value is stored as read, without scaling by Numerator.
                            moMktState.VWAP = EncodingUtil.Decode7BitInt(oRecord)
                            menChange = ChartDataChange.VWAP
                        Case 106
                            moMktState.RFQBuySell = GetSide(CType(EncodingUtil.Decode7BitInt(oRecord), ChartFormat.TradeAttributes))
                            moMktState.RFQVolume = EncodingUtil.Decode7BitInt(oRecord)
                            menChange = ChartDataChange.RFQ
                    End Select
                    Return True

                Case Else
                    ' The unknown record's body was already consumed into oRecord, so only a
                    ' warning is left behind.
                    Trace.WriteLine(String.Format("ChartDataReader::ReadT4Bin Unknown record type {0} skipped", iType), "Warning")
            End Select
        Loop
    End Function

    ''' <summary>
    ''' Reads CSV rows until one that carries data. Header rows ("h=") and market switches ("x")
    ''' only change the reader's state.
    ''' </summary>
    Private Function ReadCSV() As Boolean
        ' Blank rows, header rows, market switches and unknown rows loop back for another line;
        ' every other known row returns.
        Do
            ' After the end of data, ReadLine is not called again.
            Dim sLine As String = If(mbEof, Nothing, TextReader.ReadLine())
            If sLine Is Nothing Then Return EndOfData()
            If sLine.Length = 0 OrElse sLine.StartsWith("h=") Then Continue Do

            ' Fields are split on every comma, with no quoting.
            Dim arFields() As String = sLine.Split(","c)
            Select Case arFields(0)
                Case "e"
                    ' The first field after "e" is the trade date in ticks; an optional "c" in the
                    ' next field marks consolidated data.
                    mdtTradeDate = New Date(CLng(arFields(1)))
                    mbConsolidated = (arFields.Length > 2 AndAlso arFields(2) = "c")
                    menChange = ChartDataChange.TradeDate
                    Return True

                Case "x"
                    GetMarketState(arFields(1))

                Case "d"
                    GetMarketState(arFields(1))
                    moMktState.Numerator = CInt(arFields(2))
                    moMktState.Denominator = CInt(arFields(3))
                    moMktState.PriceCode = arFields(4)
                    ' Parsed with the invariant culture, so a tick value such as "12.5" reads the
                    ' same on any machine locale.
                    moMktState.TickValue = Double.Parse(arFields(5), CultureInfo.InvariantCulture)
                    menChange = ChartDataChange.None
                    Return True

                Case "u"
                    ' CSV bars carry an absolute start time with a close time equal to it, and
                    ' absolute prices with no Numerator scaling.
                    moMktState.BarStartTime = CLng(arFields(1))
                    moMktState.BarCloseTime = moMktState.BarStartTime
                    If Not CheckAllowedTime(moMktState.BarStartTime) Then Return False
                    moMktState.BarOpenTicks = CInt(arFields(2))
                    moMktState.BarHighTicks = CInt(arFields(3))
                    moMktState.BarLowTicks = CInt(arFields(4))
                    moMktState.BarCloseTicks = CInt(arFields(5))
                    moMktState.BarVolume = CInt(arFields(6))
                    ' CSV bars have no bid/offer split or trade counts, so these are zeroed rather
                    ' than left over from an earlier bar.
                    moMktState.BarBidVolume = 0
                    moMktState.BarOfferVolume = 0
                    moMktState.BarTrades = 0
                    moMktState.BarTradesAtBid = 0
                    moMktState.BarTradesAtOffer = 0
                    menChange = ChartDataChange.TradeBar
                    Return True

                Case "t", "m", "q", "s", "h", "c", "i", "v", "r"
                    ' Field 1 of each of these rows is the time, applied through
                    ' IncrementTimeTicks before the row's own fields.
                    If Not IncrementTimeTicks(CLng(arFields(1))) Then Return EndOfData()
                    Select Case arFields(0)
                        Case "t"
                            moMktState.TradeVolume = CInt(arFields(2))
                            ' Unlike T4Bin, CSV trade prices and total traded volume are absolute
                            ' values.
                            moMktState.LastTicks = CInt(arFields(3))
                            moMktState.LastTTV = CInt(arFields(4))
                            moMktState.DueToSpread = (CInt(arFields(5)) = 1)
                            ' The side is stored as the file value minus 2, cast to BuySell; a
                            ' file value of 3 becomes the BuySell with value 1.
                            moMktState.AtBidOrOffer = CType(CInt(arFields(6)) - 2, BuySell)
                            menChange = ChartDataChange.Trade
                        Case "m"
                            moMktState.Mode = CType(CInt(arFields(2)), MarketMode)
                            menChange = ChartDataChange.MarketMode
                        Case "q"
                            moMktState.BidTicks = CInt(arFields(2))
                            moMktState.BidRealVolume = CInt(arFields(3))
                            moMktState.BidImpliedVolume = CInt(arFields(4))
                            moMktState.OfferTicks = CInt(arFields(5))
                            moMktState.OfferRealVolume = CInt(arFields(6))
                            moMktState.OfferImpliedVolume = CInt(arFields(7))
                            menChange = ChartDataChange.Quote
                        Case "s"
                            moMktState.SettlementTicks = CInt(arFields(2))
                            menChange = ChartDataChange.Settlement
                        Case "h"
                            moMktState.SettlementHeldTicks = CInt(arFields(2))
                            menChange = ChartDataChange.HeldSettlement
                        Case "c"
                            moMktState.ClearedVolume = CInt(arFields(2))
                            menChange = ChartDataChange.ClearedVolume
                        Case "i"
                            moMktState.OpenInterest = CInt(arFields(2))
                            menChange = ChartDataChange.OpenInterest
                        Case "v"
                            moMktState.VWAP = CInt(arFields(2))
                            menChange = ChartDataChange.VWAP
                        Case "r"
                            moMktState.RFQBuySell = CType(CInt(arFields(2)) - 2, BuySell)
                            moMktState.RFQVolume = CInt(arFields(3))
                            menChange = ChartDataChange.RFQ
                    End Select
                    Return True

                Case Else
                    ' The whole row text is logged so the unrecognised line can be found.
                    Trace.WriteLine(String.Format("ChartDataReader::ReadCSV Unknown row skipped: [{0}]", sLine), "Warning")
            End Select
        Loop
    End Function

    ''' <summary>
    ''' Reads T4C rows: tab-separated base 224 fields led by a type character (ChrW(1) to ChrW(20)),
    ''' except trade rows, which have none. Prices are in Numerator steps.
    ''' </summary>
    Private Function ReadT4C() As Boolean
        Do
            Dim sLine As String = If(mbEof, Nothing, TextReader.ReadLine())
            If sLine Is Nothing Then Return EndOfData()
            If sLine.Length = 0 Then Continue Do

            Dim arFields() As String = sLine.Split(ControlChars.Tab)
            Dim iType As Integer = 0
            ' A first field that is a single character with code 20 or less is the row type.
            ' Anything else leaves iType 0, which is a trade row whose first field is already its
            ' time.
            If arFields(0).Length = 1 AndAlso AscW(arFields(0)(0)) <= 20 Then iType = AscW(arFields(0)(0))

            Select Case iType
                Case 14 'Start of file.
                    ' Field values are decoded from base 224 with ByteUtil; the start-of-file row
                    ' holds the trade date in ticks.
                    mdtTradeDate = New Date(ByteUtil.FromBase224(arFields(1)))
                    menChange = ChartDataChange.TradeDate
                    Return True

                Case 20 'Market definition.
                    GetMarketState(arFields(1))
                    moMktState.Numerator = CInt(ByteUtil.FromBase224(arFields(2)))
                    moMktState.Denominator = CInt(ByteUtil.FromBase224(arFields(3)))
                    moMktState.PriceCode = arFields(4)
                    moMktState.TickValue = Double.Parse(arFields(5), CultureInfo.InvariantCulture)
                    menChange = ChartDataChange.None
                    Return True

                ' T4C bars store the open in Numerator steps, with high, low and close as offsets
                ' from it. With Numerator 25, an open field of 40 and a high offset of 2, the open
                ' is 1000 and the high 1050.
                Case 15 'Bar.
                    moMktState.BarStartTime = ByteUtil.FromBase224(arFields(1))
                    moMktState.BarCloseTime = moMktState.BarStartTime
                    If Not CheckAllowedTime(moMktState.BarStartTime) Then Return False
                    moMktState.BarOpenTicks = CInt(ByteUtil.FromBase224(arFields(2))) * moMktState.Numerator
                    moMktState.BarHighTicks = moMktState.BarOpenTicks + CInt(ByteUtil.FromBase224(arFields(3))) * moMktState.Numerator
                    moMktState.BarLowTicks = moMktState.BarOpenTicks + CInt(ByteUtil.FromBase224(arFields(4))) * moMktState.Numerator
                    moMktState.BarCloseTicks = moMktState.BarOpenTicks + CInt(ByteUtil.FromBase224(arFields(5))) * moMktState.Numerator
                    moMktState.BarVolume = CInt(ByteUtil.FromBase224(arFields(6)))
                    moMktState.BarBidVolume = 0
                    moMktState.BarOfferVolume = 0
                    moMktState.BarTrades = 0
                    moMktState.BarTradesAtBid = 0
                    moMktState.BarTradesAtOffer = 0
                    menChange = ChartDataChange.TradeBar
                    Return True

                Case 1, 2, 3, 4 'TPO range, open, close, open/close.
                    ' T4C TPO rows carry an absolute start time and price on every row, with no
                    ' set header as in T4Bin.
                    moMktState.TPOStartTime = ByteUtil.FromBase224(arFields(1))
                    If Not CheckAllowedTime(moMktState.TPOStartTime) Then Return False
                    moMktState.TPOPriceTicks = CInt(ByteUtil.FromBase224(arFields(2))) * moMktState.Numerator
                    moMktState.TPOVolume = CInt(ByteUtil.FromBase224(arFields(3)))
                    moMktState.TPOVolumeAtBid = CInt(ByteUtil.FromBase224(arFields(4)))
                    moMktState.TPOVolumeAtOffer = CInt(ByteUtil.FromBase224(arFields(5)))
                    moMktState.TPOIsOpening = (iType = 2 OrElse iType = 4)
                    moMktState.TPOIsClosing = (iType = 3 OrElse iType = 4)
                    menChange = ChartDataChange.TPO
                    Return True

                Case 0, 16, 17, 19 'Trade, settlement, quote, market mode.
                    ' Trade rows have no type field, so their time is field 0; every other row's
                    ' time follows the type character in field 1.
                    Dim iField As Integer = If(iType = 0, 0, 1)
                    If Not IncrementTimeTicks(ByteUtil.FromBase224(arFields(iField))) Then Return EndOfData()
                    Select Case iType
                        Case 0
                            moMktState.TradeVolume = CInt(ByteUtil.FromBase224(arFields(1)))
                            ' The trade price is a delta from LastTicks in Numerator steps, and
                            ' the total traded volume accumulates, as in T4Bin.
                            moMktState.LastTicks += CInt(ByteUtil.FromBase224(arFields(2))) * moMktState.Numerator
                            moMktState.LastTTV += CInt(ByteUtil.FromBase224(arFields(3)))
                            Dim iFlags As Integer = CInt(ByteUtil.FromBase224(arFields(4)))
                            ' The flags value packs two digits: a tens digit of 1 means the trade
                            ' was due to spread, and the units digit minus 2 is the side. For
                            ' example, 13 gives DueToSpread True and side value 1, while 3 gives
                            ' False and the same side.
                            moMktState.DueToSpread = (iFlags \ 10 = 1)
                            moMktState.AtBidOrOffer = CType(iFlags Mod 10 - 2, BuySell)
                            menChange = ChartDataChange.Trade
                        Case 16
                            moMktState.SettlementTicks = CInt(ByteUtil.FromBase224(arFields(2))) * moMktState.Numerator
                            menChange = ChartDataChange.Settlement
                        Case 17
                            ' Bid and offer are offsets from the last traded price, not from the
                            ' previous bid as in T4Bin.
                            moMktState.BidTicks = moMktState.LastTicks + CInt(ByteUtil.FromBase224(arFields(2))) * moMktState.Numerator
                            moMktState.BidRealVolume = CInt(ByteUtil.FromBase224(arFields(3)))
                            moMktState.BidImpliedVolume = CInt(ByteUtil.FromBase224(arFields(4)))
                            moMktState.OfferTicks = moMktState.LastTicks + CInt(ByteUtil.FromBase224(arFields(5))) * moMktState.Numerator
                            moMktState.OfferRealVolume = CInt(ByteUtil.FromBase224(arFields(6)))
                            moMktState.OfferImpliedVolume = CInt(ByteUtil.FromBase224(arFields(7)))
                            menChange = ChartDataChange.Quote
                        Case 19
                            moMktState.Mode = CType(ByteUtil.FromBase224(arFields(2)), MarketMode)
                            menChange = ChartDataChange.MarketMode
                    End Select
                    Return True

                Case Else
                    ' Unknown row types, including the type codes up to 20 that have no branch,
                    ' are logged and skipped.
                    Trace.WriteLine(String.Format("ChartDataReader::ReadT4C Unknown row type {0} skipped", iType), "Warning")
            End Select
        Loop
    End Function
#End Region 'implementation

End Class
End Namespace
