/*
 * xUnit tests for the shared trading library: symbol properties and price formatting, order book
 * rules, FIFO positions, per-user trade statistics with bar drift, bar tables, event record
 * checks, and zip and gzip round trips. Inputs are built from single DataRows through Row, and
 * Fill makes ES fills with tick size 25, 4 ticks per point and tick multiplier 100, so 140100
 * ticks is 1401.00 points.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Xml;
using SharedLibrary;
using Xunit;

public class SharedLibraryTests
{
    /// <summary>
    /// Arguments alternate between column name and value, and each column takes the type of its
    /// value. For example, Row("A", 1) gives one Int32 column holding 1.
    /// </summary>
    static DataRow Row(params object[] kv)
    {
        var t = new DataTable();
        for (int i = 0; i < kv.Length; i += 2) t.Columns.Add((string)kv[i], kv[i + 1].GetType());
        var r = t.NewRow();
        for (int i = 0; i < kv.Length; i += 2) r[(string)kv[i]] = kv[i + 1];
        t.Rows.Add(r);
        return r;
    }

    /// <summary>
    /// The OrderID comes from the fill time, so fills made at the same instant share an ID. The
    /// padded account name shows up later as the key ACCT1, trimmed and upper-cased.
    /// </summary>
    static SimTrade Fill(string side, int px, int qty, DateTime t) =>
        new SimTrade(Row("UserName", "ann", "AccountName", " acct1 ", "OrderID", t.Ticks.ToString(), "ExchangeName", "CME",
            "ProductName", "ES", "ProductExpiration", "Z12", "TradeType", side, "OrderState", "Filled", "FillPriceTicks", px,
            "LastFilledQuantity", qty, "Lots", qty, "TimeFilled", t, "PointSize", 50.0, "TickSize", 25, "TicksPerPoint", 4,
            "TickMultiplier", 100));

    static Symbol ES() => new Symbol("CME", "ES", "E-mini", "ESZ12", 2012, 12, 25, 4, 4, 100, 2, 50.0, 1700, 1615, 830, 1515, 20120102, 20121221);

    [Fact]
    public void SymbolPropertiesFromXmlRowAndProductData()
    {
        var doc = new XmlDocument();
        doc.LoadXml("<P><Description>E-mini</Description><PointSize>50</PointSize><TicksPerPoint>4</TicksPerPoint><TickSize>25</TickSize>" +
            "<DecimalTickSize>0.25</DecimalTickSize><DecimalPlaces>2</DecimalPlaces><TickMultiplier>100</TickMultiplier>" +
            "<PriceDisplayFormat>P.D</PriceDisplayFormat><ExpirationMonth>12</ExpirationMonth><ExpirationYear>2012</ExpirationYear>" +
            "<LastTradeDate>20121221</LastTradeDate><Other>x</Other></P>");
        var sp = new SymbolProperties("X", "ES", "CME/ESZ12");
        // The unknown Other element is passed in as well and must not throw.
        foreach (XmlNode n in doc.DocumentElement.ChildNodes) sp.AssignSymbolProperties(n);
        Assert.Equal("CME/ESZ12", sp.AppSymbolName);
        // TickValue is PointSize 50 divided by TicksPerPoint 4, which is 12.5.
        Assert.Equal(12.5, sp.TickValue);
        Assert.Equal(new DateTime(2012, 12, 21), sp.LastTradeDate);
        var sym = new Symbol(sp);
        Assert.Equal("Z12", sym.Expiration);
        // With rounding to the tick size, 123424 / 25 = 4936.96 rounds to 4937, and 4937 × 25 =
        // 123425, shown with two decimals as 1234.25.
        Assert.Equal("1234.25", sym.FormatPrice(123424.0, true));
        Assert.Equal(123425, sym.ConvertPriceToTicks(1234.25));

        // DaySessionOpen is given as a long. It does not reach DSOpen, which stays 0 below.
        var row = new SymbolProperties(Row("ExchangeName", "CME", "ProductName", "ZB", "Description", "Bond", "PriceDisplayFormat", "P.F",
            "SessionOpen", 1700, "PointSize", 1000.0, "TickSize", 3125, "TicksPerPoint", 32, "TickMultiplier", 100000, "DecimalPlaces", 5,
            "DaySessionOpen", 720L));
        // DecimalTickSize is 3125 / 100000 = 0.03125.
        Assert.Equal(0.03125, row.DecimalTickSize);
        Assert.Equal(1700, row.SOpen);
        Assert.Equal(0, row.DSOpen);
        // 11050000 / 100000 gives 110 points with 50000 left over. 50000 / 3125 = 16 ticks, padded
        // to two digits because 32 - 1 = 31 has two digits.
        Assert.Equal("110.16", new Symbol(row).FormatPrice(11050000, false));

        var es = ES();
        Assert.Equal(new DateTime(2012, 1, 2, 15, 15, 0), es.FirstHistoricalData);
        Assert.Equal(25, es.TickSize);
        // The result has the PointFraction form: 1234 points, then 25 / 25 = 1 tick, written as
        // one digit because 4 - 1 = 3 has one digit.
        Assert.Equal("1234.1", es.FormatPrice(123425, false));
    }

    [Fact]
    public void BookLevelRules()
    {
        var book = ES().Book;
        book.MaxDepth = 3;
        // A size of zero deletes a level, and a later size at an existing price replaces the old
        // one: 101 ends at 9 and 102 is removed.
        foreach (var (p, s) in new[] { (100, 5), (102, 3), (101, 4), (101, 9), (99, 1), (103, 1), (102, 0), (98, 0) })
            book.UpdateBook(new BookEntry(true, 0, p, s));
        Assert.Equal(", 0:103,1, 1:101,9", book.BookToString(true));
        book.UpdateBook(new BookEntry(false, 0, 105, 2));
        book.UpdateBook(new BookEntry(false, 0, 104, 1));
        // The bid at 104 meets the ask at 104, and both levels are removed, leaving 103 and 105.
        book.UpdateBook(new BookEntry(true, 0, 104, 1));   // crossed: both tops go
        Assert.Equal((103, 105), (book.BestBid, book.BestAsk));
        // With multiplier 100, the point price 1.06 lands on level 106.
        book.UpdateBook(false, 0, 1.06f, 7);               // a price in points
        Assert.Equal(7, book.GetSize(BookValue.Asks, 106));
        Assert.True(book.UpdateBook(new Tick(DateTime.Now, 104, 2)));
        book.UpdateBook(DateTime.Now, 1.02f, 1);
        // Trades are taken from NextTrade in the order they were added, and it returns null once
        // none are left.
        Assert.Equal(TradeType.Long, book.NextTrade.TradeType);
        Assert.Equal(TradeType.Short, book.NextTrade.TradeType);
        Assert.Null(book.NextTrade);
        Assert.Equal(102, book.LastPrice);

        var moved = new Tick(DateTime.Now, 100, 1);   // a top below every bid and above every ask
        moved.TopOfBook.Bid = new BookEntry(true, 0, 100, 5);
        moved.TopOfBook.Ask = new BookEntry(false, 0, 107, 5);
        book.UpdateBook(moved);
        Assert.Equal((100, 107), (book.BestBid, book.BestAsk));
    }

    [Fact]
    public void FifoPositionProfitAndFlip()
    {
        var pos = new ProductPosition("CME/ESZ12", "CME", "ES", "Z12", "ESZ12");
        var t = new DateTime(2012, 12, 3, 10, 0, 0);
        // Buying 2 at 100 and 1 at 102, then selling 3 at 105, closes FIFO for (105-100)×2 +
        // (105-102)×1 = 13 ticks and leaves the position flat.
        foreach (var f in new[] { Fill("Long", 100, 2, t), Fill("Long", 102, 1, t), Fill("Short", 105, 3, t) }) pos.CalculatePosition(f);
        Assert.Equal((13, 0, 0), (pos.ClosedProfit, pos.Position, pos.OpenFills.Count));
        pos.CalculatePosition(Fill("Long", 100, 1, t));
        // The short fill of 3 first closes the 1 long at 101 for +1 tick, making 14. The other 2
        // contracts open a short lot at 101.
        pos.CalculatePosition(Fill("Short", 101, 3, t.AddMinutes(1)));   // flips to short 2
        Assert.Equal((14, -2), (pos.ClosedProfit, pos.Position));
        Assert.Equal((101, 2), (pos.OpenFills.Single().Price, pos.OpenFills.Single().Quantity));
        // The open short of 2 at 101, valued at 99, is worth (101-99)×2 = 4 ticks.
        Assert.Equal(4, pos.CalculateInfo(99));
        // 14 ticks divided by the multiplier 100 is 0.14.
        Assert.Equal(0.14, pos.ConvertTicksToDecimal(pos.ClosedProfit));
        var synced = new ProductPosition("CME/ESZ12", "CME", "ES", "Z12", "ESZ12");
        // After syncing, a fill on the copy must not change the original's lots. The original
        // still holds 2 while the copy holds 1.
        synced.SynchronizePosition(pos);
        synced.CalculatePosition(Fill("Long", 99, 1, t.AddMinutes(2)));
        Assert.Equal((1, 2), (synced.OpenFills.Single().Quantity, pos.OpenFills.Single().Quantity));
    }

    [Fact]
    public void PerformanceStatisticsAndDrift()
    {
        var d = new DateTime(2012, 12, 3);   // a Monday
        var user = new UserPerformance("ann");
        foreach (var (h, m, side, px, q) in new[] {
            (10, 0, "Long", 140000, 1), (10, 5, "Long", 140000, 1), (10, 30, "Short", 140100, 2),   // +200 ticks = $100
            (11, 0, "Short", 140100, 1), (11, 20, "Long", 140150, 1),   // -$25
            (12, 0, "Long", 140000, 1), (12, 10, "Short", 140000, 1),   // scratch
            (16, 0, "Long", 140000, 1), (33, 45, "Short", 140200, 1) }) // held into the next session, +$100
            user.UpdatePerformance(Fill(side, px, q, d.AddHours(h).AddMinutes(m)), 2.0);
        var perf = user.Performance["ACCT1"].Performance["CME/ES/Z12"];
        Assert.Equal((4, 2, 1, 1), (perf.NumberOfTrades, perf.WinningTrades, perf.LosingTrades, perf.ScratchedTrades));
        Assert.Equal((175.0, 200.0, -25.0), (perf.ProfitLoss, perf.GrossProfit, perf.GrossLoss));
        // Five contracts are closed in all (2+1+1+1), each charged the 2.0 passed to
        // UpdatePerformance.
        Assert.Equal(175.0 - 5 * 2.0, perf.NetProfitLoss);
        Assert.Equal((1, 2), (perf.MaxOvernightPosition, perf.NumberOfDays));
        Assert.True(user.Performance["ACCT1"].CarriedOvernightPosition);
        // Three trades open long (the first, the scratch and the overnight one), holding 2+1+1
        // contracts. The winning contracts are the 2 of the first trade plus the 1 overnight.
        Assert.Equal((3, 1, 4, 1, 3), (perf.LongTrades, perf.ShortTrades, perf.NumberOfLongContractsTraded,
            perf.NumberOfShortContractsTraded, perf.NumberOfWinningContractsTraded));
        Assert.Equal(TimeSpan.FromMinutes(20), perf.AverageTimeInShortTrade);

        var bars = new WebBarCollection(BarTable((d.AddHours(10), 140050, 139980), (d.AddHours(10).AddMinutes(10), 140120, 140000)), 20);
        perf.CalculateTimebasedMetrics(bars);
        var first = perf.Trades[0];
        // The first trade entered at 140000. The 10:10 bar high of 140120 gives +120, and the
        // 10:00 low of 139980 gives -20.
        Assert.Equal((120, -20, d.AddHours(10).AddMinutes(10)), (first.PositiveDrift, first.NegativeDrift, first.PositiveDriftTime));
        // The count is 1 because there is one short trade: entered at 140100, exited at 140150 20
        // minutes later, so the exit is 50 ticks away.
        Assert.Equal(1, perf.CalculatePerformance(TradeType.Short, PLTypes.Undefined, out _, out _, out _, out _, out _, out _, out double exit, out TimeSpan exitTime));
        Assert.Equal((50.0, TimeSpan.FromMinutes(20)), (exit, exitTime));
    }

    [Fact]
    public void PerformanceReversingFillClosesTrade()
    {
        var t = new DateTime(2012, 12, 4, 10, 0, 0);
        var fills = new[] { Fill("Long", 140000, 2, t), Fill("Short", 140100, 3, t.AddMinutes(5)), Fill("Long", 140150, 1, t.AddMinutes(9)) };
        // The constructor takes the first fill, which is then also passed to UpdatePerformance
        // with the others.
        var perf = new ProductPerformance(fills[0], true, 2.0);
        foreach (var f in fills) perf.UpdatePerformance(f);
        Assert.Equal((2, 1, 1, 1, 1), (perf.NumberOfTrades, perf.WinningTrades, perf.LosingTrades, perf.LongTrades, perf.ShortTrades));
        // Selling 3 against the long 2 closes it for 100×2 = 200 ticks ($100) and opens a short of
        // 1 at 140100. That short closes at 140150 for -50 ticks (-$25). Three closed contracts at
        // 2.0 each bring 75 down to 69.
        Assert.Equal((75.0, 69.0, 200, -50), (perf.ProfitLoss, perf.NetProfitLoss, perf.Trades[0].Profit, perf.Trades[1].Profit));
    }

    static DataTable BarTable(params (DateTime t, int hi, int lo)[] bars)
    {
        // A dummy row fixes the column types, and Clear then removes it. Each bar gets open = low,
        // close = high and volume 10.
        var tb = Row("BarStartTime", DateTime.Now, "BarHigh", 0, "BarLow", 0, "BarOpen", 0, "BarClose", 0, "BarVolume", 0).Table;
        tb.Rows.Clear();
        foreach (var b in bars) tb.Rows.Add(b.t, b.hi, b.lo, b.lo, b.hi, 10);
        return tb;
    }

    [Fact]
    public void WebBarsFromTable()
    {
        var t = new DateTime(2012, 12, 3, 10, 0, 0);
        var tb = BarTable((t, 5, 1), (t.AddSeconds(20), 6, 2), (t.AddSeconds(40), 7, 3));
        // With its high missing, the third bar is skipped, so only two bars load.
        tb.Rows[2]["BarHigh"] = DBNull.Value;
        var bars = new WebBarCollection(tb, 20);
        Assert.Equal(2, bars.WebBars.Count);
        // With 20-second bars, t+33s falls in the bar that starts at t+20s. t+45s would fall in
        // the skipped bar, so no bar is found.
        Assert.Equal(6, bars.GetBar(t.AddSeconds(33)).BarHigh);
        Assert.Null(bars.GetBar(t.AddSeconds(45)));
    }

    [Fact]
    public void EventRecordValidation()
    {
        var ok = new EventRecord(CustomerGroups.ALL, EventTypes.Competition, "Spring/Cup's", "a/b&c", "2012-03-01", "", "50000", "5",
            "2", "4", "0", "2000", "500", "45000", "99");
        Assert.False(ok.IsBadRecord);
        // The slash and apostrophe are dropped from the event name. In the account, the slash
        // becomes a hyphen, the ampersand is dropped and the text is upper-cased. The empty end
        // date produces 16 March at 17:15.
        Assert.Equal(("SpringCups", "A-BC", new DateTime(2012, 3, 16, 17, 15, 0)), (ok.EventName, ok.AccountName, ok.EndDate));
        var bad = new EventRecord(CustomerGroups.ALL, EventTypes.Competition, new string('n', 130), "a", "2012-03-01", "2012-03-02",
            "1", "1", "x", "1", "1", "1", "1", "1", "1");
        Assert.True(bad.IsBadRecord);
        Assert.Equal(128, bad.EventName.Length);
        var row = new EventRecord(Row("CustomerGroup", "Zenrevel", "EventName", "E", "AccountName", " x ", "EventType", "Competition",
            "StartDate", new DateTime(2012, 3, 1), "EndDate", new DateTime(2012, 4, 1), "StartingBalance", 1.0, "CommissionRate", 1.0,
            "MaxLotSize", 1, "MaxPositionSize", 1, "MaxOvernightPositionSize", 1, "MaxDrawDown", 1.0, "MaxDailyLossLimit", 1.0,
            "AccountBalanceLimit", 1.0, "EventFee", 1m));
        Assert.Equal((CustomerGroups.Zenrevel, "X"), (row.CustomerGroup, row.AccountName));
        Assert.True(row.IsBadRecord);   // a decimal money column
    }

    [Fact]
    public void ZipAndGZipRoundTrips()
    {
        // The text mixes non-ASCII characters with a long run of digits, so the round trip checks
        // both the encoding and a larger payload.
        string text = "prix 12€, ünï\n" + string.Concat(Enumerable.Range(0, 40000).Select(i => (i * 7919 % 10007).ToString()));
        Assert.Equal(text, new GZip().Decompress(new GZip().CompressString(text)));

        string dir = Path.Combine(Path.GetTempPath(), "sl" + Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(dir);
        string zipped = Path.Combine(dir, "one.zip"), read = null, name = null;
        File.WriteAllBytes(zipped, new Zip().CompressString("a.txt", text));
        // The callback receives each entry's name and a stream of its contents.
        Assert.True(new Zip().ProcessZipFile(zipped, (n, s) => { name = n; read = new StreamReader(s).ReadToEnd(); }));
        Assert.Equal(("a.txt", text), (name, read));

        string csv = Path.Combine(dir, "data.csv");
        File.WriteAllText(csv, text);
        // Compress writes data.zip beside the csv, and DecompressFile restores data.csv from it.
        Assert.True(new Zip().Compress(csv));
        File.Delete(csv);
        Assert.True(new Zip().DecompressFile(Path.Combine(dir, "data.zip")));
        Assert.Equal(text, File.ReadAllText(csv));
        // A missing input file makes both calls return false instead of throwing.
        Assert.False(new Zip().Compress(Path.Combine(dir, "none.csv")));
        Assert.False(new Zip().DecompressFile(Path.Combine(dir, "missing.zip")));
        Directory.Delete(dir, true);
    }
}
