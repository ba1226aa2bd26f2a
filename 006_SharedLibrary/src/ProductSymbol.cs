/*
 * Holds the tick and session settings that price conversion works from, in three layers. Product
 * keeps exchange and product names plus integer session times. Symbol adds a SymbolProperties
 * record, an order book and per-pricefeed mappings, and SymbolMapping carries a feed's own names
 * and tick settings. Every constructor sets the inherited PriceConversions fields (point size,
 * ticks per point, tick multiplier, decimal places, tick size and decimal tick size), either
 * through the base call or by assigning them afterwards. Symbol's getters mostly read its record
 * while Product's read fields, so the static type of a reference decides which value a caller
 * sees.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;

namespace SharedLibrary
{
    /// <summary>
    /// Names a traded product and keeps its tick settings in the inherited PriceConversions fields.
    /// The session values are plain integers from the caller, and the getters below only read them
    /// back.
    /// </summary>
    public class Product : PriceConversions
    {
        /// <summary>
        /// Only the field-by-field constructor sets these four session values; the SymbolProperties
        /// constructor leaves all of them at 0.
        /// </summary>
        protected int productSessionOpen;
        protected int productSessionClose;

        protected int productDaySessionOpen;
        protected int productDaySessionClose;

        protected string exchangeName = "";
        protected string productName = "";
        /// <summary>
        /// Kept apart from the inherited ticksPerPoint: the field-by-field constructor stores its
        /// _ticksPerPoint here and its _realTicksPerPoint in ticksPerPoint, while the
        /// SymbolProperties constructor fixes this one at 1.
        /// </summary>
        protected int legacyTicksPerPoint = 1;
        protected string description="";

        /// <summary>
        /// The base call takes the tick settings straight from the record. No session values are
        /// copied, and the legacy count is fixed at 1.
        /// </summary>
        public Product(SymbolProperties _properties)
                    : base(_properties.TickSize,
                            _properties.TicksPerPoint,
                            _properties.TickMultiplier,
                            _properties.DecimalPlaces,
                            _properties.PointSize,
                            _properties.DecimalTickSize)
        {
            exchangeName = _properties.ExchangeName;
            productName = _properties.ProductName;
            description = _properties.Description;
            legacyTicksPerPoint = 1;
        }
        /// <summary>
        /// Starts the base with zeros and then fills its fields, deriving tickMultiplier and
        /// tickSize from the decimal places and the decimal tick size. Callers therefore give the
        /// tick as a decimal, not as an integer.
        /// </summary>
        public Product(string _exchangeName,
                    string _productName,
                    double _pointSize,
                    int _ticksPerPoint,
                    int _realTicksPerPoint,
                    int _decimalPlaces,
                    double _decimalTickSize,
                    int _openSession,
                    int _closeSession,
                    int _openTradeDay,
                    int _closeTradeDay)
                    : base (0,0,0,0,0.0,0.0)
        {
            exchangeName = _exchangeName;
            productName = _productName;
            description = "";
            legacyTicksPerPoint = _ticksPerPoint;

            pointSize = _pointSize;
            // The real count goes into the inherited ticksPerPoint, which TickValue and
            // TicksPerPoint read; _ticksPerPoint only affects LegacyTicksPerPoint.
            ticksPerPoint = _realTicksPerPoint;
            decimalPlaces = _decimalPlaces;
            
            decimalTickSize = _decimalTickSize;
            // Ten to the power of the decimal places, e.g. 2 places gives 100 and 0 places gives
            // 1.
            tickMultiplier = (int)Math.Pow(10.0, decimalPlaces);
            // Adding 0.5 before truncating rounds to the nearest whole tick. Floating error such
            // as 0.9999999 for a 0.01 tick at 100 still gives 1 rather than 0, and 0.25 at 100
            // gives (int)(25 + 0.5) = 25. The decimal tick size of 0 that the Symbol constructors
            // pass gives 0.
            tickSize = (int)((decimalTickSize * tickMultiplier) + 0.5);

            productSessionOpen = _openSession;
            productSessionClose = _closeSession;

            productDaySessionOpen = _openTradeDay;
            productDaySessionClose = _closeTradeDay;
        }

        /// <summary>
        /// Exchange and product joined by a slash, e.g. exchange X and product Y give "X/Y".
        /// </summary>
        public string DictionaryName { get { return exchangeName + "/" + productName; } }
        public string ExchangeName { get { return exchangeName; } }
        public string ProductName { get { return productName; } }
        public string Description { get { return description; } }
        public int TickSize { get { return tickSize; } }
        public double DecimalTickSize { get { return decimalTickSize; } }
        public int TickMultiplier { get { return tickMultiplier; } }
        public int TicksPerPoint { get { return ticksPerPoint; } }
        public int LegacyTicksPerPoint { get { return legacyTicksPerPoint; } }
        public int DecimalPlaces { get { return decimalPlaces; } }
        public double PointSize { get { return pointSize; } }
        /// <summary>
        /// Value of one tick in points. The int is promoted to double, so a ticksPerPoint of 0
        /// yields infinity or NaN instead of throwing.
        /// </summary>
        public double TickValue { get { return (pointSize / ticksPerPoint); } }
        
        public int SessionOpen { get { return productSessionOpen; } }
        public int SessionClose { get { return productSessionClose; } }

        public int DaySessionOpen { get { return productDaySessionOpen; } }
        public int DaySessionClose { get { return productDaySessionClose; } }
    }

    /// <summary>
    /// Adds to Product a SymbolProperties record, an order book given a reference to this symbol,
    /// and pricefeed mappings keyed by provider name. Several getters below hide Product's getters
    /// of the same name and read the record instead. TickSize and the session integers are not
    /// hidden and still come from Product's fields.
    /// </summary>
    public class Symbol : Product
    {
        protected SymbolProperties properties;
        protected SymbolBook book;
        /// <summary>
        /// Keyed by the strings from PricefeedProviderToString. Every constructor starts it empty,
        /// and no method here adds to it, so entries arrive only through the dictionary the
        /// Mappings getter hands out.
        /// </summary>
        protected Dictionary<string,SymbolMapping> symbolMappings;
        
        /// <summary>
        /// All six session times start at the application time when the object is built; nothing
        /// in this library updates them.
        /// </summary>
        protected DateTime weekSessionOpen = SharedAcrossApp.GetApplicationTime();
        protected DateTime weekSessionClose = SharedAcrossApp.GetApplicationTime();
        
        protected DateTime sessionOpen = SharedAcrossApp.GetApplicationTime();
        protected DateTime sessionClose = SharedAcrossApp.GetApplicationTime();

        protected DateTime daySessionOpen = SharedAcrossApp.GetApplicationTime();
        protected DateTime daySessionClose = SharedAcrossApp.GetApplicationTime();

        /// <summary>
        /// After the base call, copies the record's tick settings into the inherited fields again,
        /// so the fields match the record without relying on what the base constructor stored. The
        /// book and the empty mapping dictionary come last.
        /// </summary>
        public Symbol(SymbolProperties _properties) : base (_properties)
        {
            properties = _properties;
            pointSize = properties.PointSize;
            ticksPerPoint = properties.TicksPerPoint;
            decimalPlaces = properties.DecimalPlaces;
            tickMultiplier = properties.TickMultiplier;
            decimalTickSize = properties.DecimalTickSize;
            tickSize = properties.TickSize;
            book = new SymbolBook(this, 10);

            symbolMappings = new Dictionary<string, SymbolMapping>();
        }

        /// <summary>
        /// The base call passes _ticksPerPoint as both the legacy and the real count, together with
        /// a decimal tick size of 0, so Product first sets tickSize to 0. The week-session,
        /// currency, rate and date arguments reach only the record built below.
        /// </summary>
        public Symbol(string _exchangeName,
                                    string _productName,
                                    string _symbolName,
                                    double _pointSize,
                                    int _ticksPerPoint,
                                    int _tickSize,
                                    int _decimalPlaces,
                                    int _tickMultiplier,
                                    string _priceDisplayFormat,
                                    int _wsOpen,
                                    int _wsClose,
                                    int _sOpen,
                                    int _sClose,
                                    int _dsOpen,
                                    int _dsClose,
                                    string _currency,
                                    double _toUSDRate,
                                    string _description,
                                    string _exchangeSymbol,
                                    DateTime _firstTradeDate,
                                    DateTime _lastTradeDate,
                                    DateTime _startFrontMonth,
                                    DateTime _endFrontMonth,
                                    int _expirationMonth,
                                    int _expirationYear) :
                    base(_exchangeName,
                          _productName,
                          _pointSize,
                          _ticksPerPoint,
                          _ticksPerPoint,
                          _decimalPlaces,
                          0,
                          _sOpen,
                          _sClose,
                          _dsOpen,
                          _dsClose)
        {
            properties = new SymbolProperties(_exchangeName,
                                                _productName,
                                                _symbolName,
                                                _pointSize,
                                                _ticksPerPoint,
                                                _tickSize,
                                                _decimalPlaces,
                                                _tickMultiplier,
                                                _priceDisplayFormat,
                                                _wsOpen,
                                                _wsClose,
                                                _sOpen,
                                                _sClose,
                                                _dsOpen,
                                                _dsClose,
                                                _currency,
                                                _toUSDRate,
                                                _description,
                                                _exchangeSymbol,
                                                _firstTradeDate,
                                                _lastTradeDate,
                                                _startFrontMonth,
                                                _endFrontMonth,
                                                _expirationMonth,
                                                _expirationYear);
            // Overwrites what the base derived from the record, e.g. tickSize goes from 0 to
            // properties.TickSize and tickMultiplier to the record's value.
            pointSize = properties.PointSize;
            ticksPerPoint = properties.TicksPerPoint;
            decimalPlaces = properties.DecimalPlaces;
            tickMultiplier = properties.TickMultiplier;
            decimalTickSize = properties.DecimalTickSize;
            tickSize = properties.TickSize;
            book = new SymbolBook(this, 10);

            symbolMappings = new Dictionary<string, SymbolMapping>();
        }

        // This is the Sim-App legacy constructor

        public Symbol(string _exchangeName,
                                    string _productName,
                                    string _description,
                                    string _symbolName,
                                    int _expirationYear,
                                    int _expirationMonth,
                                    int _tickSize, // totalTicks = tickSize * tickMultiplier
                                    int _ticksPerPoint,
                                    int _legacyTicksPerPoint,
                                    int _tickMultiplier,
                                    int _decimalPlaces,
                                    double _pointSize,
                                    int _productSessionOpen,
                                    int _productSessionClose,
                                    int _productDaySessionOpen,
                                    int _productDaySessionClose,
                                    int _lowDate,
                                    int _highDate) :
                    base(_exchangeName,
                          _productName,
                          (double)(float)_pointSize,
                          _legacyTicksPerPoint,
                          _ticksPerPoint,
                          _decimalPlaces,
                          0,
                          _productSessionOpen,
                          _productSessionClose,
                          _productDaySessionOpen,
                          _productDaySessionClose)
        {
            // The base call above routes the point size through float, so the inherited pointSize
            // holds a single-precision value that is never reassigned here. Symbol.PointSize reads
            // the record, while a Product reference reads that rounded field. Since the base also
            // gets a decimal tick size of 0, tickMultiplier stays at ten to _decimalPlaces.
            properties = new SymbolProperties(_exchangeName,
                                            _productName,
                                            _description,
                                            _symbolName,
                                            _expirationYear,
                                            _expirationMonth,
                                            _tickSize,
                                            _ticksPerPoint,
                                            _tickMultiplier,
                                            _decimalPlaces,
                                            _pointSize,
                                            _productSessionOpen,
                                            _productSessionClose,
                                            _productDaySessionOpen,
                                            _productDaySessionClose,
                                            _lowDate,
                                            _highDate);
            // Only tickSize and decimalTickSize are taken from the arguments; tickMultiplier keeps
            // the base's power of ten, not _tickMultiplier.
            tickSize = _tickSize;
            // Tick size in decimal form is the integer tick divided by the multiplier, e.g. 25 /
            // 100 = 0.25. A multiplier of 0 gives infinity or NaN rather than an exception.
            decimalTickSize = (double)_tickSize / (double)_tickMultiplier;

            book = new SymbolBook(this, 10);

            symbolMappings = new Dictionary<string, SymbolMapping>();
        }

        /// <summary>
        /// Maps the seven named providers to short names that GetMapping uses as dictionary keys.
        /// Any other value, Undefined included, falls to the default name, which
        /// StringToPricefeedProvider does not recognise and so turns back into Undefined.
        /// </summary>
        public static string PricefeedProviderToString(PricefeedProvider pricefeed)
        {
            string pricefeedName = "";
            switch (pricefeed)
            {
                case PricefeedProvider.CQGWeb: pricefeedName = "CQG"; break;
                case PricefeedProvider.eSignal: pricefeedName = "eSignal"; break;
                case PricefeedProvider.IQFeed: pricefeedName = "IQFeed"; break;
                case PricefeedProvider.OEC: pricefeedName = "OEC"; break;
                case PricefeedProvider.Rithmic: pricefeedName = "Rithmic"; break;
                case PricefeedProvider.T4: pricefeedName = "T4"; break;
                case PricefeedProvider.Transact: pricefeedName = "Transact"; break;
                default: pricefeedName = "Zenrevel"; break;
            }

            return pricefeedName;
        }
        /// <summary>
        /// Reverses PricefeedProviderToString for its seven names, with "CQG" going back to CQGWeb.
        /// String switch matching is exact and case-sensitive, so "cqg", null or any unknown text
        /// gives Undefined.
        /// </summary>
        public static PricefeedProvider StringToPricefeedProvider(string pricefeedName)
        {
            PricefeedProvider pricefeed = PricefeedProvider.Undefined;
            switch (pricefeedName)
            {
                case "CQG": pricefeed = PricefeedProvider.CQGWeb; break;
                case "eSignal": pricefeed = PricefeedProvider.eSignal; break;
                case "IQFeed": pricefeed = PricefeedProvider.IQFeed; break;
                case "OEC": pricefeed = PricefeedProvider.OEC; break;
                case "Rithmic": pricefeed = PricefeedProvider.Rithmic; break;
                case "T4": pricefeed = PricefeedProvider.T4; break;
                case "Transact": pricefeed = PricefeedProvider.Transact; break;
                default: pricefeed = PricefeedProvider.Undefined; break;
            }

            return pricefeed;
        }

        public Symbol Copy()
        {
            // MemberwiseClone makes a shallow copy. The clone shares properties, book and the
            // mapping dictionary with the original, so a change through either shows in both until
            // ResetBook gives one of them a new book.
            return (Symbol)this.MemberwiseClone();
        }

        public SymbolProperties Properties { get { return properties; } }
        public SymbolBook Book { get { return book; } }
        public Dictionary<string, SymbolMapping> Mappings {get {return symbolMappings; } }

        public DateTime WeekSessionOpenTime { get { return weekSessionOpen; } } 
        public DateTime WeekSessionCloseTime { get { return weekSessionClose; } }

        public DateTime SessionOpenTime { get { return sessionOpen; } }
        public DateTime SessionCloseTime { get { return sessionClose; } }

        // Keep for back-compatibility
        public DateTime FirstTradeDate { get { return properties.FirstTradeDate; } }
        public DateTime StartFrontMonth { get { return properties.StartFrontMonth; } }
        public DateTime EndFrontMonth { get { return properties.EndFrontMonth; } }
        public DateTime LastTradeDate { get { return properties.LastTradeDate; } }
        // --
        public DateTime FirstHistoricalData { get { return properties.FirstHistoricalData; } }
        public DateTime LastHistoricalData { get { return properties.LastHistoricalData; } }
        
        public string AppSymbolName { get { return properties.AppSymbolName; } }
        public string RealAppSymbolName { get { return properties.RealAppSymbolName; } }
        /// <summary>
        /// Hides Product.ExchangeName and reads the record; a Symbol held through a Product
        /// reference returns the exchangeName field instead.
        /// </summary>
        public string ExchangeName { get { return properties.ExchangeName; } }
        public string ProductName { get { return properties.ProductName; } }
        public string SymbolName { get { return properties.SymbolName; } } // may need to change name to avoid confusion between this and "AppSymbolName"

        /// <summary>
        /// Same formula as Product.TickValue but taken from the record. The two agree only while
        /// the record and the inherited fields hold the same point size and ticks per point.
        /// </summary>
        public double TickValue { get { return (properties.PointSize / properties.TicksPerPoint); } }
        public double DecimalTickSize { get { return properties.DecimalTickSize; } }
        public int TicksPerPoint { get { return properties.TicksPerPoint; } }
        public int LegacyTicksPerPoint { get { return legacyTicksPerPoint; } }
        public int TickMultiplier { get { return properties.TickMultiplier; } }
        public int DecimalPlaces { get { return properties.DecimalPlaces; } }
        public double PointSize { get { return properties.PointSize; } }
        /// <summary>
        /// Month code followed by the year modulo 100 with no padding, e.g. 2024 gives "24" but
        /// 2005 gives "5".
        /// </summary>
        public string Expiration { get { return properties.ExpirationMonthCode + (properties.ExpirationYear % 100).ToString(); } }
        /// <summary>
        /// Packs year and month as yyyymm, e.g. 2024 and 3 give 202403, so for months 1 to 12 a
        /// later expiration gives a larger number.
        /// </summary>
        public int ExpirationYearMonth { get { return properties.ExpirationYear * 100 + properties.ExpirationMonth; } }

        public void ResetBook()
        {
            // Replaces only this object's book reference, built the same way as in the
            // constructors; a clone made earlier by Copy keeps the old one.
            book = new SymbolBook(this, 10);
        }
        /// <summary>
        /// Returns the stored mapping for the provider's name, or else a default built from the
        /// record. The default is not put into symbolMappings, so each miss builds a fresh object
        /// and any change made to it is lost. Providers without a named case all share the default
        /// name's key.
        /// </summary>
        public SymbolMapping GetMapping(PricefeedProvider pricefeed)
        {
            string pricefeedName = PricefeedProviderToString(pricefeed);

            SymbolMapping mapping=null;

            if (!symbolMappings.TryGetValue(pricefeedName, out mapping))
            {
                mapping = new SymbolMapping(properties.TickSize,
                                            properties.TicksPerPoint,
                                            properties.TickMultiplier,
                                            properties.DecimalPlaces,
                                            properties.PointSize,
                                            properties.DecimalTickSize);
                // The default reuses the app's own exchange, product and symbol names, with "P.T"
                // formats, the record's tick values and a divisor of 1.
                mapping.PricefeedExchangeName = exchangeName;
                mapping.PricefeedProductName = productName;
                mapping.PricefeedSymbolName = SymbolName;
                mapping.PricefeedFormat = "P.T";
                mapping.PricefeedFormatHistorical = "P.T";
                mapping.PricefeedTickMultiplier = properties.TickMultiplier;
                mapping.PricefeedTickSize = properties.TickSize;
                mapping.PricefeedTicksPerPoint = properties.TicksPerPoint;
                mapping.PricefeedExtraDigitsDivisor = 1;
            }
            return mapping;
        }
        /// <summary>
        /// Chooses the inherited FormatPrice overload from the record's display format. Any format
        /// other than "P.F", "P.D" or "P", including null, returns an empty string without
        /// formatting.
        /// </summary>
        public string FormatPrice(double priceInTicks, bool roundToTick)
        {
            string formattedPx = "";
            switch (properties.PriceDisplayFormat)
            {
                case "P.F": formattedPx = FormatPrice(PriceFormatType.PointFraction, priceInTicks, roundToTick); break;
                case "P.D": formattedPx = FormatPrice(PriceFormatType.PointDecimal, priceInTicks, roundToTick); break;
                case "P": formattedPx = FormatPrice(PriceFormatType.Integer, priceInTicks, roundToTick); break;
                default:break;
            }
            return formattedPx;
        }
    }

    // SymbolMapping stores data that a Pricefeed needs to
    // find a specific symbol and to convert values from
    // Pricefeed specific format to app specific format.
    // e.g., how getting quotes/trade/bars from the pricefeed
    // and how storing the corresponding values in the app.

    public class SymbolMapping : PriceConversions
    {
        protected string pricefeedExchangeName;
        protected string pricefeedProductName;
        protected string pricefeedSymbolName;
        protected string pricefeedFormat;
        protected string pricefeedFormatHistorical;
        protected int pricefeedTickSize;
        protected int pricefeedTicksPerPoint;
        protected int pricefeedTickMultiplier;
        protected int pricefeedExtraDigitsDivisor;

        // Properties

        public string PricefeedExchangeName { get { return pricefeedExchangeName; } set { pricefeedExchangeName = value; } }
        public string PricefeedProductName { get { return pricefeedProductName; } set { pricefeedProductName = value; } }
        public string PricefeedSymbolName { get { return pricefeedSymbolName; } set { pricefeedSymbolName = value; } }
        public string PricefeedFormat { get { return pricefeedFormat; } set { pricefeedFormat = value; } }
        public string PricefeedFormatHistorical { get { return pricefeedFormatHistorical; } set { pricefeedFormatHistorical = value; } }

        /// <summary>
        /// Stores the feed's tick size and also adopts it as the app tick size, but only while the
        /// inherited tickSize is 0, so the first nonzero value wins. For example, built with 0,
        /// setting 25 and then 50 leaves PricefeedTickSize at 50 but tickSize at 25.
        /// </summary>
        public int PricefeedTickSize {
            get
            {
                return pricefeedTickSize;
            }
            set
            {
                pricefeedTickSize = value;
                if (tickSize == 0)
                    tickSize = pricefeedTickSize;
            }
        }
        /// <summary>
        /// Same rule as PricefeedTickSize: the inherited ticksPerPoint takes the feed value only
        /// while it is still 0.
        /// </summary>
        public int PricefeedTicksPerPoint
        {
            get
            {
                return pricefeedTicksPerPoint;
            }
            set 
            {
                pricefeedTicksPerPoint = value;
                if (ticksPerPoint == 0)
                    ticksPerPoint = PricefeedTicksPerPoint;
            }
        }
        /// <summary>
        /// Same rule again: tickMultiplier takes the feed value only while it is still 0, so set it
        /// before anything else fills that field.
        /// </summary>
        public int PricefeedTickMultiplier
        {
            get
            {
                return pricefeedTickMultiplier;
            }
            set
            {
                pricefeedTickMultiplier = value;
                if (tickMultiplier == 0)
                    tickMultiplier = pricefeedTickMultiplier;
            }
        }

        public int PricefeedExtraDigitsDivisor { get { return pricefeedExtraDigitsDivisor; } set { pricefeedExtraDigitsDivisor = value; } }

        /// <summary>
        /// Passes the tick settings straight to PriceConversions. Feed-side fields stay null or 0
        /// until their setters run.
        /// </summary>
        public SymbolMapping(int _tickSize,
                            int _ticksPerPoint,
                            int _tickMultiplier,
                            int _decimalPlaces,
                            double _pointSize,
                            double _decimalTickSize)
            :base(_tickSize,
                    _ticksPerPoint,
                    _tickMultiplier,
                    _decimalPlaces,
                    _pointSize,
                    _decimalTickSize)
        {}
    }

    /// <summary>
    /// Pairs one SymbolMapping with the provider and names it was recorded under. Every member is a
    /// plain settable value, and nothing here checks that the names agree with the mapping.
    /// </summary>
    public class SymbolMappings
    {
        protected string pricefeedName;
        protected string exchangeName;
        protected string productName;
        protected string productExpiration;
        protected string symbolName;

        /// <summary>
        /// Starts at local DateTime.Now when the object is created, not at the application time
        /// that Symbol uses.
        /// </summary>
        protected DateTime lastIncludeDate = DateTime.Now;

        protected SymbolMapping map;

        public string AppSymbolName
        {
            get
            {
                // Joins exchange and symbol, not product, e.g. "X/Y". A null part concatenates as
                // empty text.
                return exchangeName + "/" + symbolName;
            }
        }

        public string PricefeedName { get { return pricefeedName; } set { pricefeedName = value; } }
        public string ExchangeName { get { return exchangeName; } set { exchangeName = value; } }
        public string ProductName { get { return productName; } set { productName = value; } }
        public string ProductExpiration { get { return productExpiration; } set { productExpiration = value; } }
        public string SymbolName { get { return symbolName; } set { symbolName = value; } }

        public DateTime LastIncludeDate { get { return lastIncludeDate; } set { lastIncludeDate = value; } }

        public SymbolMapping Mapping { get { return map; } set { map = value; } }
    }

    /// <summary>
    /// One entry on one side of a book, with IsBid telling the sides apart. Price, size and order
    /// count are plain integers.
    /// </summary>
    public class BookEntry
    {
        protected bool isUpdated;
        protected bool isBid;

        protected int pos;
        protected int price;
        protected int size;
        protected int nOrders;

        // -------------------------------------------------------------
        // -------------------------------------------------------------
        #region Properties
        public bool IsUpdated { get { return isUpdated; } set { isUpdated = value; } }
        public bool IsBid { get { return isBid; } set { isBid = value; } }
        public int Position { get { return pos; } set { pos = value; } }
        public int Price { get { return price; } set { price = value; } }
        public int Size { get { return size; } set { size = value; } }
        public int NOrders { get { return nOrders; } set { nOrders = value; } }
        #endregion
        // -------------------------------------------------------------
        // -------------------------------------------------------------
        #region Constructors
        public BookEntry(bool _isBid)
        {
            // Every constructor starts an entry flagged as updated; only the IsUpdated setter
            // clears the flag.
            isUpdated = true;
            isBid = _isBid;
            pos = 0;
            price = 0;
            size = 0;
            nOrders = 0;
        }
        /// <summary>
        /// The order count stays 0 unless the five-argument constructor is used.
        /// </summary>
        public BookEntry(bool _isBid, int _pos, int _price, int _size)
        {
            isUpdated = true;
            isBid = _isBid;
            pos = _pos;
            price = _price;
            size = _size;
            nOrders = 0;
        }
        public BookEntry(bool _isBid, int _pos, int _price, int _size, int _nOrders)
        {
            isUpdated = true;
            isBid = _isBid;
            pos = _pos;
            price = _price;
            size = _size;
            nOrders = _nOrders;
        }
        #endregion
    }
}
