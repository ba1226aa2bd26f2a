Imports System.IO
Imports System.IO.Compression

Public Class ChartDataTests

    ''' <summary>
    ''' Every writer and reader gets this fixed trading day as the file date. At builds all record
    ''' times from it.
    ''' </summary>
    Private Shared ReadOnly mdtDay As New Date(2024, 3, 15)

    ''' <summary>
    ''' Adds a time of day to mdtDay and returns ticks, the time unit the writer's Save methods
    ''' take. For example, "08:30:01" gives mdtDay plus 8 h 30 min 1 s.
    ''' </summary>
    Private Shared Function At(ByVal psTime As String) As Long
        Return mdtDay.Add(TimeSpan.Parse(psTime)).Ticks
    End Function

    ''' <summary>
    ''' Runs poSave against a writer over a memory stream and returns the bytes written. A
    ''' consolidated writer takes no market ID and gets the True flag; any other writer is tied to
    ''' "ES". The bytes are copied only after Dispose, so anything the writer emits on close is
    ''' included.
    ''' </summary>
    Private Shared Function Write(ByVal penFormat As ChartDataFormat, ByVal penType As ChartDataType, ByVal pbConsolidated As Boolean, ByVal poSave As Action(Of ChartDataWriter)) As Byte()
        Dim loStream As New MemoryStream
        Dim loWriter = If(pbConsolidated, ChartDataWriter.CreateChartDataWriter(loStream, mdtDay, penFormat, penType, True),
                                          ChartDataWriter.CreateChartDataWriter(loStream, mdtDay, "ES", penFormat, penType))
        poSave(loWriter)
        loWriter.Dispose()
        Return loStream.ToArray()
    End Function

    ''' <summary>
    ''' T4Bin is read from the raw bytes. CSV and T4C are first decoded to one string with
    ''' StreamReader, because their reader overload takes text.
    ''' </summary>
    Private Shared Function Open(ByVal pbData As Byte(), ByVal penFormat As ChartDataFormat, ByVal penType As ChartDataType, ByVal psMarketID As String) As ChartDataReader
        If penFormat = ChartDataFormat.T4Bin Then Return ChartDataReader.GetChartDataReader(pbData, mdtDay, psMarketID, penFormat, penType)
        Return ChartDataReader.GetChartDataReader(New StreamReader(New MemoryStream(pbData)).ReadToEnd(), mdtDay, psMarketID, penFormat, penType)
    End Function

    ''' <summary>
    ''' One line per record read, in the terms every format keeps.
    ''' </summary>
    Private Shared Function ReadAll(ByVal poReader As ChartDataReader) As List(Of String)
        Dim loLines As New List(Of String)
        ' Read moves to the next record, and the reader itself exposes that record's fields, so r
        ' is only a short alias.
        While poReader.Read()
            Dim r = poReader
            ' Only whole seconds are compared; any fraction of a second is dropped by the format.
            Dim lsTime = r.Time.ToString("HH:mm:ss")
            ' Change tells which fields hold data for this record, and each case prints only those
            ' fields.
            Select Case r.Change
                Case ChartDataChange.TradeDate : loLines.Add("Date " & r.TradeDate.ToString("yyyy-MM-dd"))
                ' None is the market definition: numerator/denominator, price code and tick value,
                ' as passed in through SaveTrade.
                Case ChartDataChange.None : loLines.Add(String.Format("Def {0} {1}/{2} {3} {4}", r.MarketID, r.Numerator, r.Denominator, r.PriceCode, r.TickValue))
                Case ChartDataChange.Trade : loLines.Add(String.Format("Trade {0} {1} {2}x{3} ttv{4} {5} {6}", r.MarketID, lsTime, r.TradeTicks, r.TradeVolume, r.TotalTradedVolume, r.DueToSpread, r.AtBidOrOffer))
                Case ChartDataChange.MarketMode : loLines.Add(String.Format("Mode {0} {1}", lsTime, r.Mode))
                Case ChartDataChange.Quote : loLines.Add(String.Format("Quote {0} {1}x{2}+{3} {4}x{5}+{6}", lsTime, r.BidTicks, r.BidRealVolume, r.BidImpliedVolume, r.OfferTicks, r.OfferRealVolume, r.OfferImpliedVolume))
                Case ChartDataChange.Settlement : loLines.Add(String.Format("Settle {0} {1}", lsTime, r.SettlementTicks))
                Case ChartDataChange.HeldSettlement : loLines.Add(String.Format("Held {0} {1}", lsTime, r.SettlementHeldTicks))
                Case ChartDataChange.ClearedVolume : loLines.Add(String.Format("Cleared {0} {1}", lsTime, r.ClearedVolume))
                Case ChartDataChange.OpenInterest : loLines.Add(String.Format("OI {0} {1}", lsTime, r.OpenInterest))
                Case ChartDataChange.VWAP : loLines.Add(String.Format("VWAP {0} {1}", lsTime, r.VWAP))
                Case ChartDataChange.RFQ : loLines.Add(String.Format("RFQ {0} {1} {2}", lsTime, r.BuySell, r.Volume))
                ' A bar line gives its start time, then open/high/low/close ticks and volume.
                Case ChartDataChange.TradeBar : loLines.Add(String.Format("Bar {0} {1} {2}/{3}/{4}/{5} v{6}", r.MarketID, r.BarStartTime.ToString("HH:mm:ss"), r.BarOpenTicks, r.BarHighTicks, r.BarLowTicks, r.BarCloseTicks, r.BarVolume))
                ' A run line gives start and close times, price, total volume, volume split by
                ' side, and trade count.
                Case ChartDataChange.TickChange : loLines.Add(String.Format("Run {0}-{1} {2} v{3} b{4} o{5} n{6}", r.BarStartTime.ToString("HH:mm:ss"), r.BarCloseTime.ToString("HH:mm:ss"), r.BarCloseTicks, r.BarVolume, r.BarBidVolume, r.BarOfferVolume, r.BarTradeCount))
                Case ChartDataChange.TPO : loLines.Add(String.Format("TPO {0} {1} v{2} b{3} o{4} {5} {6}", r.TPOStartTime.ToString("HH:mm"), r.TPOTicks, r.TPOVolume, r.TPOVolumeAtBid, r.TPOVolumeAtOffer, r.TPOIsOpening, r.TPOIsClosing))
            End Select
        End While
        ' Read has returned False, and the reader must also report Eof.
        Assert.True(poReader.Eof)
        Return loLines
    End Function

    ''' <summary>
    ''' Wraps ChartDataWriter.SaveTrade with fixed definition values, so every Def line reads
    ''' "25/100 0 12.5". This helper takes ticks before volume, while the writer call takes volume
    ''' before ticks.
    ''' </summary>
    Private Shared Sub SaveTrade(ByVal w As ChartDataWriter, ByVal psMarket As String, ByVal psTime As String, ByVal piTicks As Integer, ByVal piVolume As Integer, ByVal piTTV As Integer, Optional ByVal penSide As BuySell = BuySell.Buy, Optional ByVal pbSpread As Boolean = False)
        w.SaveTrade(psMarket, At(psTime), piVolume, piTicks, piTTV, 25, 100, "0", 12.5, pbSpread, penSide)
    End Sub

    <Theory>
    <InlineData(ChartDataFormat.T4Bin)>
    <InlineData(ChartDataFormat.CSV)>
    <InlineData(ChartDataFormat.T4C)>
    Public Sub TickDataReadsBackAsWritten(ByVal penFormat As ChartDataFormat)
        Dim lbData = Write(penFormat, ChartDataType.Tick, False,
            Sub(w)
                w.SaveMarketMode("ES", At("08:29:00"), MarketMode.Open)
                SaveTrade(w, "ES", "08:30:01", 1000, 5, 5)
                SaveTrade(w, "ES", "08:30:02", 975, 3, 8, BuySell.Sell, True)
                ' This trade has the same time, price, volume and total traded volume as the one
                ' above, but the other side and no spread flag. The expected list keeps only the
                ' first of the two.
                SaveTrade(w, "ES", "08:30:02", 975, 3, 8)
                w.SaveQuote("ES", At("08:30:03"), 975, 10, 2, 1000, 7, 1, 25, 100, "0", 12.5)
                w.SaveSettlement("ES", At("15:15:00"), 1025, 25, 100, "0", 12.5)
                w.SaveHeldSettlement("ES", At("15:16:00"), 1050, 25, 100, "0", 12.5)
                w.SaveClearedVolume("ES", At("15:17:00"), 40)
                w.SaveOpenInterest("ES", At("15:18:00"), 41)
                w.SaveVWAP("ES", At("15:19:00"), 990)
                w.SaveRFQ("ES", At("15:20:00"), BuySell.Sell, 4)
            End Sub)
        ' Def is listed after the Mode line, because the mode record carries no definition values
        ' and the first trade does.
        Dim loExpected As New List(Of String) From {
            "Date 2024-03-15", "Mode 08:29:00 Open", "Def ES 25/100 0 12.5",
            "Trade ES 08:30:01 1000x5 ttv5 False Buy", "Trade ES 08:30:02 975x3 ttv8 True Sell",
            "Quote 08:30:03 975x10+2 1000x7+1", "Settle 15:15:00 1025",
            "Held 15:16:00 1050", "Cleared 15:17:00 40", "OI 15:18:00 41", "VWAP 15:19:00 990", "RFQ 15:20:00 Sell 4"}
        ' T4C keeps no held settlement, cleared volume, open interest, VWAP or RFQ.
        If penFormat = ChartDataFormat.T4C Then loExpected.RemoveRange(7, 5)
        ' For T4C the expected list shrinks from 12 lines to 7: removing items 7 to 11 drops Held
        ' through RFQ.
        Assert.Equal(loExpected, ReadAll(Open(lbData, penFormat, ChartDataType.Tick, "ES")))
    End Sub

    <Theory>
    <InlineData(ChartDataFormat.T4Bin)>
    <InlineData(ChartDataFormat.CSV)>
    <InlineData(ChartDataFormat.T4C)>
    Public Sub MinuteBarsReadBackAsAggregated(ByVal penFormat As ChartDataFormat)
        Dim lbData = Write(penFormat, ChartDataType.Minute, False,
            Sub(w)
                SaveTrade(w, "ES", "10:15:20", 1000, 5, 5)
                SaveTrade(w, "ES", "10:15:50", 1050, 3, 8, BuySell.Sell)
                SaveTrade(w, "ES", "10:15:55", 975, 1, 9)
                SaveTrade(w, "ES", "10:16:05", 1025, 2, 11)
            End Sub)
        ' All three 10:15 trades go into one bar stamped at the minute start: open 1000 (first
        ' trade), high 1050, low 975, close 975 (last trade), volume 5+3+1=9. The 10:16:05 trade
        ' alone makes the next bar, 1025 with v2.
        Assert.Equal({"Date 2024-03-15", "Def ES 25/100 0 12.5", "Bar ES 10:15:00 1000/1050/975/975 v9", "Bar ES 10:16:00 1025/1025/1025/1025 v2"},
                     ReadAll(Open(lbData, penFormat, ChartDataType.Minute, "ES")))
    End Sub

    <Theory>
    <InlineData(ChartDataFormat.T4Bin)>
    <InlineData(ChartDataFormat.T4C)>
    Public Sub TPOSetsReadBackPerPrice(ByVal penFormat As ChartDataFormat)
        Dim lbData = Write(penFormat, ChartDataType.TPO, False,
            Sub(w)
                SaveTrade(w, "ES", "10:15:20", 1000, 5, 5)
                SaveTrade(w, "ES", "10:15:30", 1025, 3, 8, BuySell.Sell)
                SaveTrade(w, "ES", "10:15:40", 1000, 2, 10)
                SaveTrade(w, "ES", "10:16:10", 950, 1, 11, BuySell.Undefined)
            End Sub)
        ' In minute 10:15, price 1000 collects 5+2=7 from two Buy trades, so it shows b7 o0. Price
        ' 1025 gets the Sell trade's 3 as o3. 1000 is both the first and last trade price of that
        ' minute, so it is flagged opening and closing. The Undefined-side trade counts toward
        ' neither side, and as the only trade in 10:16 it is flagged both.
        Assert.Equal({"Date 2024-03-15", "Def ES 25/100 0 12.5",
                      "TPO 10:15 1000 v7 b7 o0 True True", "TPO 10:15 1025 v3 b0 o3 False False", "TPO 10:16 950 v1 b0 o0 True True"},
                     ReadAll(Open(lbData, penFormat, ChartDataType.TPO, "ES")))
    End Sub

    <Fact>
    Public Sub TickChangeRunsReadBackFromT4Bin()
        Dim lbData = Write(ChartDataFormat.T4Bin, ChartDataType.TickChange, False,
            Sub(w)
                SaveTrade(w, "ES", "10:15:20", 1000, 5, 5)
                SaveTrade(w, "ES", "10:15:30", 1000, 3, 8, BuySell.Sell)
                SaveTrade(w, "ES", "10:15:40", 975, 2, 10)
            End Sub)
        ' The two trades at 1000 in a row merge into one run from 10:15:20 to 10:15:30: volume
        ' 5+3=8, Buy 5 as b, Sell 3 as o, two trades. The price change to 975 starts a new run.
        Assert.Equal({"Date 2024-03-15", "Def ES 25/100 0 12.5", "Run 10:15:20-10:15:30 1000 v8 b5 o3 n2", "Run 10:15:40-10:15:40 975 v2 b2 o0 n1"},
                     ReadAll(Open(lbData, ChartDataFormat.T4Bin, ChartDataType.TickChange, "ES")))
    End Sub

    <Theory>
    <InlineData(ChartDataFormat.T4Bin)>
    <InlineData(ChartDataFormat.CSV)>
    Public Sub ConsolidatedFileSwitchesMarkets(ByVal penFormat As ChartDataFormat)
        Dim lbData = Write(penFormat, ChartDataType.Tick, True,
            Sub(w)
                SaveTrade(w, "ES", "10:00:00", 1000, 1, 1)
                SaveTrade(w, "NQ", "10:00:01", 2000, 2, 2)
                SaveTrade(w, "ES", "10:00:02", 1025, 3, 4)
            End Sub)
        If penFormat = ChartDataFormat.CSV Then Assert.Contains("e," & mdtDay.Ticks & ",c", Text.Encoding.ASCII.GetString(lbData))
        ' A consolidated file holds several markets, so it is opened with an empty market ID.
        Dim loReader = Open(lbData, penFormat, ChartDataType.Tick, "")
        ' A Def line appears only the first time a market shows up: ES, then NQ. The return to ES
        ' brings no new Def.
        Assert.Equal({"Date 2024-03-15", "Def ES 25/100 0 12.5", "Trade ES 10:00:00 1000x1 ttv1 False Buy", "Def NQ 25/100 0 12.5",
                      "Trade NQ 10:00:01 2000x2 ttv2 False Buy", "Trade ES 10:00:02 1025x3 ttv4 False Buy"}, ReadAll(loReader))
        Assert.True(loReader.IsConsolidated)
        ' Writing a consolidated T4C file must throw somewhere inside Write.
        Assert.ThrowsAny(Of Exception)(Sub() Write(ChartDataFormat.T4C, ChartDataType.Tick, True, Sub(w) w.Dispose()))
    End Sub

    <Fact>
    Public Sub ConvertedReaderFiltersSessionAndChangesFormat()
        Dim lbData = Write(ChartDataFormat.T4Bin, ChartDataType.Tick, False,
            Sub(w)
                For Each lsTime In {"08:29:59", "08:30:00", "15:14:59", "15:15:00"}
                    ' Each trade's TTV is its time in seconds, so the values are distinct and
                    ' rising; 08:30:00 gives 30600.
                    SaveTrade(w, "ES", lsTime, 1000, 1, CInt(TimeSpan.Parse(lsTime).TotalSeconds))
                Next
            End Sub)
        ' The result shows the session start is inclusive and the end is exclusive: 08:29:59 and
        ' 15:15:00 are dropped, while 08:30:00 and 15:14:59 are kept. Only the time of day of the
        ' two bounds matters.
        Dim loConverted = Open(lbData, ChartDataFormat.T4Bin, ChartDataType.Tick, "ES").GetConvertedReader(ChartDataType.Tick, ChartDataFormat.CSV, New Date(1, 1, 1, 8, 30, 0), New Date(1, 1, 1, 15, 15, 0))
        Assert.IsType(Of ChartDataReaderText)(loConverted)
        Assert.Equal({"Date 2024-03-15", "Def ES 25/100 0 12.5", "Trade ES 08:30:00 1000x1 ttv30600 False Buy", "Trade ES 15:14:59 1000x1 ttv54899 False Buy"},
                     ReadAll(loConverted))

        Dim liTTV As Integer, ldtLast As Date
        ' This overload converts to hour bars, renames the market through the function, and fills
        ' liTTV and ldtLast. No session is given, so all four trades stay: two fall in the 08:00
        ' bar and two in the 15:00 bar.
        Dim loMapped = Open(lbData, ChartDataFormat.T4Bin, ChartDataType.Tick, "ES").GetConvertedReader(ChartDataType.Hour, ChartDataFormat.T4Bin, liTTV, ldtLast, Function(s) "CME_" & s)
        Assert.Equal({"Date 2024-03-15", "Def CME_ES 25/100 0 12.5", "Bar CME_ES 08:00:00 1000/1000/1000/1000 v2", "Bar CME_ES 15:00:00 1000/1000/1000/1000 v2"}, ReadAll(loMapped))
        ' 4 is the sum of the four one-lot volumes, not the last TTV written.
        Assert.Equal(4, liTTV)
        Assert.Equal(New Date(2024, 3, 15, 15, 15, 0), ldtLast)
    End Sub

    <Fact>
    Public Sub ReadsChartDataFromZipEntries()
        ' A unique name, so parallel or repeated runs do not collide.
        Dim lsZip = Path.Combine(Path.GetTempPath(), "t4chart" & Guid.NewGuid().ToString("N") & ".zip")
        Try
            Using loArchive As New ZipArchive(File.Create(lsZip), ZipArchiveMode.Create)
                For Each lenFormat In {ChartDataFormat.T4Bin, ChartDataFormat.CSV}
                    Dim lbData = Write(lenFormat, ChartDataType.Tick, False, Sub(w) SaveTrade(w, "ES", "10:00:00", 1000, 1, 1))
                    ' Entry names are the market plus the lowercased format name, which gives
                    ' "ES.t4bin" and "ES.csv", the names looked up below.
                    Using loEntry = loArchive.CreateEntry("ES." & lenFormat.ToString().ToLower()).Open()
                        loEntry.Write(lbData, 0, lbData.Length)
                    End Using
                Next
            End Using
            For Each lsName In {"ES.t4bin", "ES.csv"}
                Dim loZip As New C1.C1Zip.C1ZipFile(lsZip)
                ' No format is passed, yet the same call must read both the binary entry and the
                ' text entry.
                Using loReader = ChartDataReader.GetChartDataReader(loZip, loZip.Entries(lsName), mdtDay, "ES", ChartDataType.Tick)
                    Assert.Equal({"Date 2024-03-15", "Def ES 25/100 0 12.5", "Trade ES 10:00:00 1000x1 ttv1 False Buy"}, ReadAll(loReader))
                End Using
            Next
        Finally
            ' The temp archive is removed even when an assert fails.
            File.Delete(lsZip)
        End Try
    End Sub

End Class
