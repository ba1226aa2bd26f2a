/*
 * Holds the static description of one tradable symbol: its names, session times, contract dates,
 * currency and the tick scale kept in the PriceConversions base. Four constructors cover the
 * sources: names alone, a full explicit set, a database row, and a product definition whose tick
 * numbers are derived from ticks per point and decimal places. After construction,
 * AssignSymbolProperties can overwrite one field per XML element, and Copy gives an independent
 * snapshot. IsPopulated is true only after the explicit and product constructors.
 */
using System;
using System.Data;
using System.Xml;

namespace SharedLibrary
{
        public class SymbolProperties : PriceConversions
        {
                /// <summary>
                /// False after the name-only and DataRow constructors, even when the row supplied
                /// data.
                /// </summary>
                protected bool isPopulated;
                protected string exchangeName;        // exchange
                protected string symbolName;          // unique
                protected string productName;         // product i.e. S&P
                protected string exchangeSymbol;      // external name
                protected string description;        // description of the symbol
                /// <summary>
                /// Session times are plain ints. The product constructor reads the day session
                /// close as hhmm, and there the week and regular sessions both take the product
                /// session values.
                /// </summary>
                protected int wsOpen;
                protected int wsClose;
                protected int sOpen;
                protected int sClose;                 // time it resets
                protected int dsOpen;
                protected int dsClose;                // time it resets
                protected string priceDisplayFormat;  // display format
                protected string currency;
                protected double toUSDRate;
                /// <summary>
                /// Every date defaults to the application time at construction and keeps it unless
                /// a constructor or AssignSymbolProperties overwrites it; the DataRow constructor
                /// sets none of them.
                /// </summary>
                protected DateTime startFrontMonth = SharedAcrossApp.GetApplicationTime();
                protected DateTime endFrontMonth = SharedAcrossApp.GetApplicationTime();
                protected DateTime firstTradeDate = SharedAcrossApp.GetApplicationTime();
                protected DateTime lastTradeDate = SharedAcrossApp.GetApplicationTime();
                protected DateTime firstHistoricalData = SharedAcrossApp.GetApplicationTime();
                protected DateTime lastHistoricalData = SharedAcrossApp.GetApplicationTime();
                protected int expirationMonth;
                protected int expirationYear;
                protected bool isDecimalPrice;        // is the price in decimal or ticks
                protected bool isDecimalPriceHistorical;        // is the price source in decimal or ticks
                /// <summary>
                /// Selects between the dated and the continuous name in RealAppSymbolName; every
                /// constructor leaves it false.
                /// </summary>
                protected bool isContinuous;

                /// <summary>
                /// Builds an unpopulated entry from names alone, with a zero tick scale in the
                /// base.
                /// </summary>
                public SymbolProperties(string _exchangeName, string _productName, string _symbolName) :
                        base(0,0,0,0,0.0,0.0)
                {
                        isPopulated = false;
                        exchangeName = _exchangeName;
                        productName = _productName;
                        symbolName = _symbolName;
                        exchangeSymbol = "";
                        description = "";
                        wsOpen = 0;
                        wsClose = 0;
                        sOpen = 0;
                        sClose = 0;
                        dsOpen = 0;
                        dsClose = 0;
                        priceDisplayFormat = "P.F";
                        currency = "USD";
                        toUSDRate = 1.0;
                        expirationMonth = 0;
                        expirationYear = 0;
                        isDecimalPrice = false;
                        isContinuous = false;
                        // ParseSymbol must assign both out fields, so the exchange and symbol
                        // names set above are replaced by what it extracts from _symbolName.
                        SharedAcrossApp.ParseSymbol(_symbolName, out exchangeName, out symbolName);
                }

                /// <summary>
                /// Builds a fully populated entry from explicit values; the tick scale goes to the
                /// base constructor.
                /// </summary>
                public SymbolProperties(string _exchangeName, string _productName, string _symbolName, 
                                        double _pointSize, int _ticksPerPoint, int _tickSize, int _decimalPlaces, int _tickMultiplier, 
                                        string _priceDisplayFormat,
                                        int _wsOpen, int _wsClose, int _sOpen, int _sClose, int _dsOpen, int _dsClose,
                                        string _currency, double _toUSDRate, string _description, string _exchangeSymbol, 
                                        DateTime _firstTradeDate, DateTime _lastTradeDate,
                                        DateTime _startFrontMonth, DateTime _endFrontMonth, 
                                        int _expirationMonth, int _expirationYear) :
                        base(_tickSize, _ticksPerPoint, _tickMultiplier, _decimalPlaces, _pointSize, 0.0)
                {
                        isPopulated = true;
                        // Tick size in price units, rounded to the given decimal places, or 0 when
                        // the multiplier is not positive. Example: tick size 25 over multiplier
                        // 100 with 2 places gives 0.25. Math.Round accepts only 0 to 15 places, so
                        // a _decimalPlaces outside that range throws here.
                        decimalTickSize = (tickMultiplier > 0) ? Math.Round((double) tickSize / (double) tickMultiplier, _decimalPlaces) : 0.0;
                        exchangeName = _exchangeName;
                        productName = _productName;
                        symbolName = _symbolName;
                        exchangeSymbol = _exchangeSymbol;
                        wsOpen = _wsOpen;
                        wsClose = _wsClose;
                        sOpen = _sOpen;
                        sClose = _sClose;
                        dsOpen = _dsOpen;
                        dsClose = _dsClose;
                        firstTradeDate = _firstTradeDate;
                        lastTradeDate = _lastTradeDate;
                        startFrontMonth = _startFrontMonth;
                        endFrontMonth = _endFrontMonth;
                        priceDisplayFormat = _priceDisplayFormat;
                        currency = _currency;
                        toUSDRate = _toUSDRate;
                        description = _description;
                        expirationMonth = _expirationMonth;
                        expirationYear = _expirationYear;
                        isDecimalPrice = false;
                        isContinuous = false;
                }

                /// <summary>
                /// Reads a product row. The base starts at zeros, and each numeric column
                /// overwrites its field only when its cast succeeds.
                /// </summary>
                public SymbolProperties(DataRow row)  :
                        base(0,0,0,0,0.0,0.0)
                {
                        isPopulated = false;
                        exchangeSymbol = "";
                        symbolName = "";
                        description = "";
                        currency = "USD";
                        toUSDRate = 1.0;

                        // These four columns are read without a guard, so a failing lookup
                        // propagates out of the constructor; a DBNull value becomes an empty
                        // string.
                        exchangeName = row[DatabaseDefinitions.PDEF_ExchangeName].ToString();
                        productName = row[DatabaseDefinitions.PDEF_ProductName].ToString();
                        description = row[DatabaseDefinitions.PDEF_Description].ToString();
                        priceDisplayFormat = row[DatabaseDefinitions.PDEF_PriceDisplayFormat].ToString();
                        // Unboxing casts need the exact boxed type: a DBNull, or a column stored
                        // as another numeric type such as long, throws, and the empty catch leaves
                        // the field at its zero default.
                        try { wsOpen = (int) row[DatabaseDefinitions.PDEF_WeekSessionOpen]; } catch {}
                        try { wsClose = (int) row[DatabaseDefinitions.PDEF_WeekSessionClose]; } catch {}
                        try { sOpen = (int) row[DatabaseDefinitions.PDEF_SessionOpen]; } catch {}
                        try { sClose = (int) row[DatabaseDefinitions.PDEF_SessionClose]; } catch {}
                        try { dsOpen = (int) row[DatabaseDefinitions.PDEF_DaySessionOpen]; } catch {}
                        try { dsClose = (int) row[DatabaseDefinitions.PDEF_DaySessionClose]; } catch {}
                        try { pointSize = (double) row[DatabaseDefinitions.PDEF_PointSize]; } catch {}
                        try { tickSize = (int) row[DatabaseDefinitions.PDEF_TickSize]; } catch {}
                        try { ticksPerPoint = (int) row[DatabaseDefinitions.PDEF_TicksPerPoint]; } catch {}
                        try { tickMultiplier = (int) row[DatabaseDefinitions.PDEF_TickMultiplier]; } catch {}
                        try { decimalPlaces = (int) row[DatabaseDefinitions.PDEF_DecimalPlaces]; } catch {}
                        // decimalPlaces is clamped to 0..15 here because Math.Round rejects other
                        // digit counts; a row with no usable multiplier yields 0.0.
                        decimalTickSize = (tickMultiplier > 0) ? Math.Round((double) tickSize / (double) tickMultiplier, Math.Max(0, Math.Min(15, decimalPlaces))) : 0.0;
                }

                /// <summary>
                /// Builds a populated entry whose tick scale is derived from ticks per point and
                /// decimal places after a zeroed base constructor.
                /// </summary>
                public SymbolProperties(string _exchangeName, string _productName, string _description, string _symbolName, 
                                                  int _expirationYear, int _expirationMonth,
                                                  int _tickSize, int _ticksPerPoint,
                                                  int _tickMultiplier,
                                                  int _decimalPlaces,
                                                  double _pointSize,
                                                  int _productSessionOpen,
                                                  int _productSessionClose,
                                                  int _productDaySessionOpen,
                                                  int _productDaySessionClose,
                                                  int _lowDate, int _highDate) :
                        base(0,0,0,0,0.0,0.0)
                {
                        isPopulated = true;
                        exchangeName = _exchangeName;
                        // The symbol name also serves as the exchange symbol.
                        exchangeSymbol = _symbolName;
                        symbolName = _symbolName;
                        productName = _productName;
                        description = _description;
                        wsOpen = _productSessionOpen;
                        wsClose = _productSessionClose;
                        sOpen = _productSessionOpen;
                        sClose = _productSessionClose;
                        dsOpen = _productDaySessionOpen;
                        dsClose = _productDaySessionClose;
                // _lowDate and _highDate are yyyymmdd integers: the year is the value over 10000,
                // the month is the value over 100 less the year times 100, and the day is the
                // value mod 100. The time of day comes from the day session close as hhmm, so 1615
                // gives 16:15. Values that do not form a real date and time make the DateTime
                // constructor throw.
                int year = _lowDate / 10000;
                int month = _lowDate / 100 - (year * 100);
                int day = _lowDate % 100;
                int hour = _productDaySessionClose / 100;
                int minute = _productDaySessionClose % 100;
                        firstHistoricalData = new DateTime(year, month, day, hour, minute, 0);
                        // The same split is applied to the upper bound, with the same
                        // session-close time of day.
                        year = _highDate / 10000;
                        month = _highDate / 100 - (year * 100);
                        day = _highDate % 100;
                        hour = _productDaySessionClose / 100;
                        minute = _productDaySessionClose % 100;
                        lastHistoricalData = new DateTime(year, month, day, hour, minute, 0);
                        priceDisplayFormat = "P.F";
                        currency = "USD";
                        toUSDRate = 1.0;
                        expirationMonth = _expirationMonth;
                        expirationYear = _expirationYear;
                        isDecimalPrice = false;
                        isContinuous = false;
                        pointSize = _pointSize;
                        ticksPerPoint = _ticksPerPoint;
                        decimalPlaces = _decimalPlaces;
                        // The scale is rebuilt from decimal places and ticks per point. Example: 2
                        // places and 4 ticks per point give multiplier 100, decimal tick 0.25 and
                        // tick size 25; 2 places and 32 ticks per point round 0.03125 to 0.03 and
                        // give tick size 3.
                        tickMultiplier = (int) Math.Pow(10, decimalPlaces);
                        decimalTickSize = (_ticksPerPoint > 0) ? Math.Round(1.0 / _ticksPerPoint, Math.Max(0, Math.Min(15, decimalPlaces))) : 0.0;
                        // Adding 0.5 before the int cast rounds positive products to the nearest
                        // whole tick, so a floating-point result just under 3 still becomes 3.
                        tickSize = (int) (decimalTickSize * tickMultiplier + 0.5);
                }

                public bool IsPopulated
                {
                        get { return (isPopulated); }
                }

                public string ExchangeName
                {
                        get { return (exchangeName); }
                }

                public string ProductName
                {
                        get { return (productName); }
                }

                public string Description
                {
                        get { return (description); }
                }

                public string ExchangeSymbol
                {
                        get { return (exchangeSymbol); }
                }
            
                public string SymbolName
                {
                        get { return (symbolName); }
                }

                /// <summary>
                /// Exchange name and symbol name joined by a slash; after the DataRow constructor
                /// the symbol name is empty, so the result ends in a bare slash.
                /// </summary>
                public string AppSymbolName
                {
                        get { return (exchangeName + "/" + symbolName); }
                }

                public string AppSymbolNameContinuous
                {
                        // Uses the product name with a trailing @ in place of the dated symbol.
                        get { return (exchangeName + "/" + productName + "@"); }
                }

                public string RealAppSymbolName
                {
                        // The IsContinuous setter switches which of the two names this returns.
                        get { return (!isContinuous) ? AppSymbolName : AppSymbolNameContinuous; }
                }

                public int WSOpen
                {
                        get { return (wsOpen); }
                }

                public int WSClose
                {
                        get { return (wsClose); }
                }

                public int SOpen
                {
                        get { return (sOpen); }
                }

                public int SClose
                {
                        get { return (sClose); }
                }

                public int DSOpen
                {
                        get { return (dsOpen); }
                }

                public int DSClose
                {
                        get { return (dsClose); }
                }
                public DateTime FirstTradeDate
                {
                        get { return (firstTradeDate); }
                }

                public DateTime StartFrontMonth
                {
                        get { return (startFrontMonth); }
                }

                public DateTime EndFrontMonth
                {
                        get { return (endFrontMonth); }
                }

                public DateTime LastTradeDate
                {
                        get { return (lastTradeDate); }
                }

                public DateTime  FirstHistoricalData
                {
                        get { return (firstHistoricalData); }
                        set { firstHistoricalData = value; }
                }
                public DateTime LastHistoricalData
                {
                        get { return (lastHistoricalData); }
                        set { lastHistoricalData = value; }
                }

                public double DecimalTickSize
                {
                        get { return (decimalTickSize); }
                }

                public int TickSize
                {
                        get { return (tickSize); }
                }

                public double PointSize
                {
                        get { return (pointSize); }
                }

                /// <summary>
                /// Value of one tick, computed as point size over ticks per point, so 50 over 4
                /// gives 12.5; it is 0 when ticks per point is not positive.
                /// </summary>
                public double TickValue
                {
                        get { return ((ticksPerPoint > 0) ? pointSize / ticksPerPoint : 0.0); }
                }

                public int TicksPerPoint
                {
                        get { return (ticksPerPoint); }
                }

                public int TickMultiplier
                {
                        get { return (tickMultiplier); }
                }

                public string PriceDisplayFormat
                {
                        get { return (priceDisplayFormat); }
                }

                public int DecimalPlaces
                {
                        get { return (decimalPlaces); }
                }

                public string Currency
                {
                        get { return (currency); }
                }

                public double ToUSDRate
                {
                        get { return (toUSDRate); }
                }

                public int ExpirationMonth
                {
                        get { return (expirationMonth); }
                }

                public char ExpirationMonthCode
                {
                        get { return (GetExpirationMonthCode(expirationMonth)); }
                }

                public int ExpirationYear
                {
                        get { return (expirationYear); }
                }

                public bool IsContinuous
                {
                        get { return (isContinuous); }
                        set { isContinuous = value; }
                }

                /// <summary>
                /// Shallow copy via MemberwiseClone. The fields declared in this class are value
                /// types or strings, so changing the copy through its setters does not affect the
                /// original.
                /// </summary>
                public SymbolProperties Copy()
                {
                        return (SymbolProperties) this.MemberwiseClone();
                }

                /// <summary>
                /// Maps months 1 to 12 onto one letter each, January to F and December to Z; any
                /// other number gives '?'.
                /// </summary>
                public static char GetExpirationMonthCode(int month)
                {
                        char c = '?';

                        if (month >= 1 && month <= 12)
                                c = "FGHJKMNQUVXZ"[month-1];
                        return (c);
                }

                /// <summary>
                /// Overwrites one field from an XML element. The element name picks the field, and
                /// the Value of its first child node, normally the text, supplies the value.
                /// Elements without a child and unknown names are ignored, and the exchange,
                /// product and symbol names, isPopulated and the continuous flag are never touched.
                /// </summary>
                public void AssignSymbolProperties(XmlNode sNode)
                {
                        if (sNode.Name == "ExchangeSymbol")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        exchangeSymbol = sNode.FirstChild.Value;        
                                }
                        }
                        else if (sNode.Name == "Description")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        description = sNode.FirstChild.Value;        
                                }
                        }
                        else if (sNode.Name == "WeekSessionOpen")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        // Int32.Parse and Double.Parse use the current culture and
                                        // throw on malformed text, which ends the call with
                                        // nothing assigned.
                                        wsOpen = Int32.Parse(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "WeekSessionClose")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        wsClose = Int32.Parse(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "SessionOpen")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        sOpen = Int32.Parse(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "SessionClose")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        sClose = Int32.Parse(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "DaySessionOpen")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        dsOpen = Int32.Parse(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "DaySessionClose")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        dsClose = Int32.Parse(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "ExpirationMonth")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        expirationMonth = Int32.Parse(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "ExpirationYear")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        expirationYear = Int32.Parse(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "FirstTradeDate")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        // Date text is handed to SharedAcrossApp.ParseDateTime, so
                                        // the accepted format is whatever that method accepts.
                                        firstTradeDate = SharedAcrossApp.ParseDateTime(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "LastTradeDate")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        lastTradeDate = SharedAcrossApp.ParseDateTime(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "StartFrontMonth")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        startFrontMonth = SharedAcrossApp.ParseDateTime(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "EndFrontMonth")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        endFrontMonth = SharedAcrossApp.ParseDateTime(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "FirstHistoricalData")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        firstHistoricalData = SharedAcrossApp.ParseDateTime(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "LastHistoricalData")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        lastHistoricalData = SharedAcrossApp.ParseDateTime(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "PointSize")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        pointSize = Double.Parse(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "TicksPerPoint")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        // Changing ticks per point, tick size or tick multiplier
                                        // here does not recompute decimalTickSize, which changes
                                        // only through its own DecimalTickSize element.
                                        ticksPerPoint = Int32.Parse(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "TickSize")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        tickSize = Int32.Parse(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "DecimalTickSize")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        decimalTickSize = Double.Parse(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "DecimalPlaces")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        decimalPlaces = Int32.Parse(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "TickMultiplier")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        tickMultiplier = Int32.Parse(sNode.FirstChild.Value);
                                }
                        }
                        else if (sNode.Name == "PriceDisplayFormat")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        priceDisplayFormat = sNode.FirstChild.Value;
                                }
                        }
                        else if (sNode.Name == "Currency")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        currency = sNode.FirstChild.Value;
                                }
                        }
                        else if (sNode.Name == "ToUSDRate")
                        {
                                if (sNode.FirstChild != null)
                                {
                                        // The rate is stored as given; nothing in this class
                                        // applies it to prices.
                                        toUSDRate = Double.Parse(sNode.FirstChild.Value);
                                }
                        }
                }
        }
}
