/*
 * Loads a product's properties from inline XML into a SymbolProperties, builds a Symbol from them,
 * gives its book three levels a side and two trades, and prints the book, the best prices and each
 * trade drained from NextTrade. Five fills then become DataRows through FillRow and are wrapped in
 * SimTrade. Each one goes in turn to a ProductPosition and a ProductPerformance, both created on
 * the first fill. Last, the two book strings are written to book.txt, which is zipped, deleted,
 * unzipped from book.zip and compared with the text written.
 */
using System;
using System.Data;
using System.IO;
using System.Xml;
using SharedLibrary;

namespace SharedLibraryExample
{
  /// <summary>
  /// Builds an E-mini symbol from its XML properties, feeds depth and trades into its book, runs a
  /// day of fills through a FIFO position and the performance statistics, prints the book and the
  /// P/L, then zips a file and unzips it again.
  /// </summary>
  class Program
  {
    static void Main(string[] args)
    {
      XmlDocument doc = new XmlDocument();
      // The ampersand is written as the &amp; entity because a bare '&' in XML text makes LoadXml
      // throw; the parsed Description holds a single '&'.
      doc.LoadXml("<Product><Description>E-mini S&amp;P 500</Description><PointSize>50</PointSize><TicksPerPoint>4</TicksPerPoint>" +
                  "<TickSize>25</TickSize><DecimalTickSize>0.25</DecimalTickSize><DecimalPlaces>2</DecimalPlaces>" +
                  "<TickMultiplier>100</TickMultiplier><PriceDisplayFormat>P.D</PriceDisplayFormat>" +
                  "<ExpirationMonth>12</ExpirationMonth><ExpirationYear>2026</ExpirationYear></Product>");
      SymbolProperties props = new SymbolProperties("CME", "ES", "CME/ESZ26");
      foreach (XmlNode node in doc.DocumentElement.ChildNodes)
        props.AssignSymbolProperties(node);
      Symbol symbol = new Symbol(props);
      Console.WriteLine("symbol {0} ({1}), expiration {2}, tick value {3}", symbol.AppSymbolName, props.Description, symbol.Expiration, props.TickValue);

      // depth in points, then two trades
      SymbolBook book = symbol.Book;
      // Three levels per side, with i also passed as the second argument: bids 6000.00 x 10,
      // 5999.75 x 11, 5999.50 x 12 and asks 6000.25 x 12, 6000.50 x 13, 6000.75 x 14.
      // Quarter-point steps are exact in float, so these prices carry no rounding.
      for (int i = 0; i < 3; i++)
      {
        book.UpdateBook(true, i, 6000.00f - i * 0.25f, 10 + i);
        book.UpdateBook(false, i, 6000.25f + i * 0.25f, 12 + i);
      }
      book.UpdateBook(DateTime.Now, 6000.25f, 3);
      book.UpdateBook(DateTime.Now, 6000.00f, 2);
      Console.WriteLine("bids{0}", book.BookToString(true));
      Console.WriteLine("asks{0}", book.BookToString(false));
      Console.WriteLine("best bid {0} x {1}, best ask {2} x {3}", symbol.FormatPrice(book.BestBid, false), book.BestBidSize,
                        symbol.FormatPrice(book.BestAsk, false), book.BestAskSize);
      // NextTrade is read once before the first pass and once after each pass, and the loop stops
      // at the first null, so each value it returns is printed once.
      for (Tick t = book.NextTrade; t != null; t = book.NextTrade)
        Console.WriteLine("trade {0} x {1} {2}", symbol.FormatPrice(t.Price, false), t.Size, t.TradeType);

      // a day of fills: long 2, short 1, then long 1 left open
      DateTime day = DateTime.Today.AddDays(DayOfWeek.Wednesday - DateTime.Today.DayOfWeek);
      // Each row holds side, price in points, quantity, hour and minute. Prices are boxed doubles
      // and the rest are boxed ints, so the unboxing casts below throw InvalidCastException if a
      // price is written without a decimal point. The quantities net to +2, 0, -1, 0, +1.
      object[][] fills = {
        new object[] { "Long", 6000.00, 2, 10, 0 }, new object[] { "Short", 6002.50, 2, 10, 40 },
        new object[] { "Short", 6003.00, 1, 11, 5 }, new object[] { "Long", 6003.50, 1, 11, 30 },
        new object[] { "Long", 6001.00, 1, 13, 0 } };
      ProductPosition position = null;
      ProductPerformance performance = null;
      int n = 0;
      foreach (object[] f in fills)
      {
        // Order IDs come from pre-incrementing n, giving "1" to "5". day is the Wednesday of the
        // current Sunday-based week, because DayOfWeek counts Sunday as 0: on a Saturday it steps
        // back 3 days, on a Sunday forward 3. The second row then falls at 10:40 on that day.
        SimTrade fill = new SimTrade(FillRow("" + (++n), (string)f[0], symbol.ConvertPriceToTicks((double)f[1]), (int)f[2], day.AddHours((int)f[3]).AddMinutes((int)f[4])));
        if (position == null)
        {
          position = new ProductPosition(symbol.AppSymbolName, "CME", "ES", "Z26", symbol.SymbolName);
          performance = new ProductPerformance(fill, true, 2.50);
        }
        position.CalculatePosition(fill);
        performance.UpdatePerformance(fill);
        Console.WriteLine("fill {0} {1} @ {2}: position {3}", fill.TradeType, fill.LastFilledQuantity, symbol.FormatPrice(fill.FillPriceTicks, false), position.Position);
      }
      int open = position.CalculateInfo(book.BestBid);
      // Both P/L values go through ConvertTicksToDecimal and are then multiplied by
      // props.PointSize, for which the XML supplies 50.
      Console.WriteLine("closed P/L {0:F2} USD, open P/L {1:F2} USD at {2}, average price {3}",
                        position.ConvertTicksToDecimal(position.ClosedProfit) * props.PointSize,
                        position.ConvertTicksToDecimal(open) * props.PointSize, symbol.FormatPrice(book.BestBid, false),
                        symbol.FormatPrice(position.AveragePrice, false));
      Console.WriteLine("trades {0}: {1} won, {2} lost; P/L {3:F2} USD, net of commission {4:F2} USD, largest win {5:F2} USD",
                        performance.NumberOfTrades, performance.WinningTrades, performance.LosingTrades,
                        performance.ProfitLoss, performance.NetProfitLoss, performance.LargestWinningTrade);

      // a file zipped and unzipped beside it
      string dir = (args.Length > 0) ? args[0] : Path.Combine(Path.GetTempPath(), "SharedLibraryExample");
      Directory.CreateDirectory(dir);
      string file = Path.Combine(dir, "book.txt");
      string text = book.BookToString(true) + "\n" + book.BookToString(false) + "\n";
      File.WriteAllText(file, text);
      new Zip().Compress(file);
      // Deleting the source before unzipping means the final File.Exists check shows that
      // decompression recreated the file; otherwise the leftover original would pass the check.
      File.Delete(file);
      string zip = Path.Combine(dir, "book.zip");
      Console.WriteLine("zipped {0} bytes into {1} ({2} bytes)", text.Length, zip, new FileInfo(zip).Length);
      new Zip().DecompressFile(zip);
      Console.WriteLine("unzipped {0}: {1}", file, File.Exists(file) && File.ReadAllText(file) == text ? "same content" : "MISSING OR DIFFERENT");
    }

    static DataTable fillTable;

    /// <summary>
    /// One fill as the database would hand it over, in the columns SimTrade reads.
    /// </summary>
    static DataRow FillRow(string orderID, string side, int priceTicks, int quantity, DateTime time)
    {
      if (fillTable == null)
      {
        fillTable = new DataTable();
        // Rows.Add fills columns by position, so the sixteen values below map to these eight
        // strings, then the six ints, TimeFilled and PointSize, in exactly this order.
        foreach (string c in new[] { "UserName", "AccountName", "OrderID", "ExchangeName", "ProductName", "ProductExpiration", "TradeType", "OrderState" })
          fillTable.Columns.Add(c, typeof(string));
        foreach (string c in new[] { "FillPriceTicks", "LastFilledQuantity", "Lots", "TickSize", "TicksPerPoint", "TickMultiplier" })
          fillTable.Columns.Add(c, typeof(int));
        fillTable.Columns.Add("TimeFilled", typeof(DateTime));
        fillTable.Columns.Add("PointSize", typeof(double));
      }
      // Lots repeats the quantity, and 25, 4, 100 and 50.0 repeat TickSize, TicksPerPoint,
      // TickMultiplier and PointSize from Main's XML; each call appends to the one shared table.
      return fillTable.Rows.Add("demo", "DEMO1", orderID, "CME", "ES", "Z26", side, "Filled", priceTicks, quantity, quantity, 25, 4, 100, time, 50.0);
    }
  }
}
