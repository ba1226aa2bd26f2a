/*
 * Turns database rows into objects: WebBar reads one price bar and SimTrade one order or fill,
 * both looking up columns by the names in DatabaseDefinitions. UserPerformance groups one user's
 * SimTrade fills by account, passing each to an AccountPerformance it creates on first sight, and
 * holds rule-violation flags that callers set. WebBar records through IsValid whether any column
 * failed. SimTrade keeps its defaults for columns read inside try blocks but throws on the few it
 * reads bare.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Data;

using ICSharpCode.SharpZipLib.Zip;

namespace SharedLibrary
{
    public class WebBar
    {
        /// <summary>
        /// A bar keeps this far-future date when its start-time column fails to read, and IsValid
        /// is then false.
        /// </summary>
        DateTime barStartTime = new DateTime(2099, 1, 1);
        int barHigh;
        int barLow;
        int barOpen;
        int barClose;
        int barVolume;

        public DateTime BarStartTime { get { return barStartTime; } }
        public int BarHigh { get { return barHigh; } }
        public int BarLow { get { return barLow; } }
        public int BarOpen { get { return barOpen; } }
        public int BarClose { get { return barClose; } }
        public int BarVolume { get { return barVolume; } }

        bool isValid = true;
        public bool IsValid { get { return isValid; } }

        /// <summary>
        /// Reads each column in its own try block, so one bad column doesn't stop the rest. A
        /// failure such as DBNull, a missing column or a value of another type sets isValid false
        /// and leaves that field at its default. IsValid false therefore means at least one field
        /// holds a default rather than row data.
        /// </summary>
        public WebBar(DataRow row)
        {
            try
            {
                barStartTime = (DateTime)row[DatabaseDefinitions.B_BarStartTime];
            }
            catch
            {
                isValid = false;
            }

            try
            {
                // Unboxing with (int) needs the stored value to be exactly an int, so a long or
                // decimal column fails here just like a missing one.
                barHigh = (int)row[DatabaseDefinitions.B_BarHigh];
            }
            catch
            {
                isValid = false;
            }

            try
            {
                barLow = (int)row[DatabaseDefinitions.B_BarLow];
            }
            catch
            {
                isValid = false;
            }

            try
            {
                barOpen = (int)row[DatabaseDefinitions.B_BarOpen];
            }
            catch
            {
                isValid = false;
            }

            try
            {
                barClose = (int)row[DatabaseDefinitions.B_BarClose];
            }
            catch
            {
                isValid = false;
            }

            try
            {
                barVolume = (int)row[DatabaseDefinitions.B_BarVolume];
            }
            catch
            {
                isValid = false;
            }
        }
    }

    /// <summary>
    /// Keeps one user's results per account together with violation flags that outside code sets;
    /// UpdatePerformance is the only method that takes in fills.
    /// </summary>
    public class UserPerformance
    {
        string userName;
        /// <summary>
        /// Keyed by account name, and SortedList keeps the entries in key order.
        /// </summary>
        SortedList<string, AccountPerformance> accountPerformance;
        
        bool carriedPosition;
        bool carriedPositionViolation;
        bool lotSizeViolation;
        bool positionSizeViolation;
        bool overnightTradingViolation;
        bool dailyLossLimitViolation;
        
        bool hadOutsideDaySessionFill;
        /// <summary>
        /// Holds local time from creation until a caller sets it through OutsideDaySessionFillTime.
        /// </summary>
        DateTime outsideDaySessionFillTime = DateTime.Now;

        int maxPositionSize;
        /// <summary>
        /// Both totals change only through their setters; UpdatePerformance does not add to them.
        /// </summary>
        double totalProfit;
        double totalNetProfit; //total profit after deducting commissions

        public string UserName { get { return userName; } }
        public SortedList<string, AccountPerformance> Performance { get { return accountPerformance; } }

        public UserPerformance(string _userName)
        {
            userName = _userName;
            accountPerformance = new SortedList<string, AccountPerformance>();
            carriedPosition = false;
            hadOutsideDaySessionFill = false;
            carriedPositionViolation = false;
            overnightTradingViolation = false;
            lotSizeViolation = false; 
            positionSizeViolation = false;
            dailyLossLimitViolation = false;
            maxPositionSize = 0;
            totalProfit = 0.0;
            totalNetProfit = 0.0;
        }

        public bool IsDisqualified
        {
            get
            {
                // True if any of the five violation flags is set. CarriedOvernightPosition or
                // HadOutsideDaySessionFill on its own doesn't disqualify.
                return lotSizeViolation || positionSizeViolation || overnightTradingViolation || dailyLossLimitViolation || carriedPositionViolation;
            }
        }

        public bool LotSizeViolation { get { return lotSizeViolation; } set { lotSizeViolation = value; } }
        public bool PositionSizeViolation { get { return positionSizeViolation; } set { positionSizeViolation = value; } }
        public int MaxPositionSize { get { return maxPositionSize; } set { maxPositionSize = value; } }
        public bool DailyLossLimitViolation { get { return dailyLossLimitViolation; } set { dailyLossLimitViolation = value; } }
        public bool CarriedOvernightPosition { get { return carriedPosition; } set { carriedPosition = value; } }
        public bool CarriedPositionViolation { get { return carriedPositionViolation; } set { carriedPositionViolation = value; } }
        public bool OvernightTradingViolation { get { return overnightTradingViolation; } set { overnightTradingViolation = value; } }
        public bool HadOutsideDaySessionFill { get { return hadOutsideDaySessionFill; } set { hadOutsideDaySessionFill = value; } }
        public DateTime OutsideDaySessionFillTime { get { return outsideDaySessionFillTime; } set { outsideDaySessionFillTime = value; } }
        public double TotalProfit { get { return totalProfit; } set { totalProfit = value; } }
        public double TotalNetProfit { get { return totalNetProfit; } set { totalNetProfit = value; } }

        /// <summary>
        /// Ignores fills whose user name differs, using an exact, case-sensitive match. An account
        /// seen for the first time gets a new AccountPerformance before the fill is passed on.
        /// Because SimTrade upper-cases and trims account names, "abc " and "ABC" land in the same
        /// entry.
        /// </summary>
        public void UpdatePerformance(SimTrade fill, double commissionRate)
        {
            if (fill.UserName == userName)
            {
                AccountPerformance currentAccount;
                if (!accountPerformance.TryGetValue(fill.AccountName, out currentAccount))
                {
                    currentAccount = new AccountPerformance(fill.AccountName);
                    accountPerformance.Add(fill.AccountName, currentAccount);
                }

                currentAccount.UpdatePerformance(fill, commissionRate);
            }
        }
    }

    /// <summary>
    /// One order or fill row, with position and profit counters and a PriceConversions built from
    /// the row's tick settings for formatting prices.
    /// </summary>
    public class SimTrade
    {
        int uniqueID = 0;

        string userName = "";
        string eventName = "";
        CustomerGroups customerGroup;
        string accountName = "";
        EventTypes eventType;

        string orderID = "";
        
        string exchangeName = "";
        string productName = "";
        string productExpiration = "";

        TradeType tradeType;
        OrderType orderType;
        OrderState orderState;

        double price;
        int priceTicks;

        double stopPrice;
        int stopPriceTicks;

        double fillPrice;
        int fillPriceTicks;

        int lots;
        int nFilled;
        int lastFilledQuantity;

        double avgPrice;

        DateTime timeReceived = new DateTime();
        DateTime timeFilled = new DateTime();

        int netPos = 0;
        int buys = 0;
        int sells = 0;
        double netProfit = 0;

        int cumBuys = 0;
        int cumSells = 0;
        double cumNetProfit = 0;

        double pointSize;
        /// <summary>
        /// These defaults of 1 mean a row lacking tick columns yields 0 decimal places and a
        /// decimal tick size of 1 rather than a division by 0.
        /// </summary>
        int tickSize = 1;
        int ticksPerPoint = 1;
        int tickMultiplier = 1;
        int decimalPlaces;

        bool isReducingPosition = false;

        PriceConversions priceConv;

        // ------------------------------------------------------------------
        // ------------------------------------------------------------------
        #region Properties
        public int UniqueID { get { return uniqueID; } }

        public string UserName { get { return userName; } }
        public CustomerGroups CustomerGroup { get { return customerGroup; } }
        public string AccountName { get { return accountName; } }
        public string EventName { get { return eventName; } }
        public EventTypes EventType { get { return eventType; } }

        public string OrderID { get { return orderID; } }

        public string ExchangeName { get { return exchangeName; } }
        public string ProductName { get { return productName; } }
        public string ProductExpiration { get { return productExpiration; } }

        public TradeType TradeType { get { return tradeType; } }
        public OrderType OrderType { get { return orderType; } }
        public OrderState OrderState { get { return orderState; } }

        public double Price { get { return price; } }
        public int PriceTicks { get { return priceTicks; } }

        public double StopPrice { get { return stopPrice; } }
        public int StopPriceTicks { get { return stopPriceTicks; } }

        public double FillPrice { get { return fillPrice; } }
        public int FillPriceTicks { get { return fillPriceTicks; } }

        public int Lots { get { return lots; } }
        public int NumberOfFilled { get { return nFilled; } }
        public int LastFilledQuantity { get { return lastFilledQuantity; } }

        public double AveragePrice { get { return avgPrice; } }

        public DateTime TimeReceived { get { return timeReceived; } }
        public DateTime TimeFilled { get { return timeFilled; } }

        public int NetPosition { get { return netPos; } }
        public int Buys { get { return buys; } }
        public int Sells { get { return sells; } }
        public double NetProfit { get { return netProfit; } }
        public int CumulativeBuys { get { return cumBuys; } }
        public int CumulativeSells { get { return cumSells; } }
        public double CumulativeNetProfit { get { return cumNetProfit; } }

        public double PointSize { get { return pointSize; } }
        public int TickSize { get { return tickSize; } }
        public int TicksPerPoint { get { return ticksPerPoint; } }
        public int TickMultiplier { get { return tickMultiplier; } }
        public int DecimalPlaces { get { return decimalPlaces; } }

        public bool IsReducingPosition { get { return isReducingPosition; } set { isReducingPosition = value; } }
        #endregion
        // ------------------------------------------------------------------
        // ------------------------------------------------------------------
        #region Constructors
        public SimTrade(DataRow row)
        {
            // Most columns are read in their own try block and keep their default on any failure.
            // The user, account, order and product columns are read without one, so a row missing
            // any of them makes the constructor throw, while a DBNull there becomes an empty
            // string through ToString.
            try {uniqueID = (int)row[DatabaseDefinitions.ST_Unique];} catch {}

            userName = row[DatabaseDefinitions.ST_UserName].ToString();
            accountName = row[DatabaseDefinitions.ST_AccountName].ToString();
            // Upper-cased and trimmed so that UserPerformance groups accounts regardless of case
            // or padding.
            accountName = accountName.ToUpper().Trim();

            // If the column is missing or its text names no member, the field keeps its default:
            // an empty string, or the enum's zero value.
            try {eventName = row[DatabaseDefinitions.EV_EventName].ToString();} catch {}
            try {customerGroup = (CustomerGroups)Enum.Parse(typeof(CustomerGroups), row[DatabaseDefinitions.CN_CustomerGroup].ToString());} catch {}
            try {eventType = (EventTypes)Enum.Parse(typeof(EventTypes), row[DatabaseDefinitions.EV_EventType].ToString());} catch {}

            orderID = row[DatabaseDefinitions.ST_OrderID].ToString();

            exchangeName = row[DatabaseDefinitions.ST_ExchangeName].ToString();
            productName = row[DatabaseDefinitions.ST_ProductName].ToString();
            productExpiration = row[DatabaseDefinitions.ST_ProductExpiration].ToString();

            // Enum.Parse is case-sensitive here, so text that differs from a member name only in
            // case fails and leaves the zero value.
            try { tradeType = (TradeType)Enum.Parse(typeof(TradeType), row[DatabaseDefinitions.ST_TradeType].ToString()); } catch { }
            try { orderType = (OrderType)Enum.Parse(typeof(OrderType), row[DatabaseDefinitions.ST_OrderType].ToString()); } catch { }
            try { orderState = (OrderState)Enum.Parse(typeof(OrderState), row[DatabaseDefinitions.ST_OrderState].ToString()); } catch { }

            try {price = (int)row[DatabaseDefinitions.ST_Price];} catch {}
            try {priceTicks = (int)row[DatabaseDefinitions.ST_PriceTicks];} catch {}

            try {stopPrice = (int)row[DatabaseDefinitions.ST_StopPrice];} catch {}
            try {stopPriceTicks = (int)row[DatabaseDefinitions.ST_StopPriceTicks];} catch {}

            try {fillPrice = (double)row[DatabaseDefinitions.ST_FillPrice]; } catch { }
            try {fillPriceTicks = (int)row[DatabaseDefinitions.ST_FillPriceTicks]; } catch { }

            try {lots = (int)row[DatabaseDefinitions.ST_Lots];} catch {}
            try {nFilled = (int)row[DatabaseDefinitions.ST_NFilled];} catch {}
            try {lastFilledQuantity = (int)row[DatabaseDefinitions.ST_LastFilledQuantity];} catch {}

            try {avgPrice = (double)row[DatabaseDefinitions.ST_AveragePrice];} catch {}

            try {timeReceived = (DateTime)row[DatabaseDefinitions.ST_TimeReceived];} catch {}
            try {timeFilled = (DateTime)row[DatabaseDefinitions.ST_TimeFilled];} catch {}

            try {netPos = (int)row[DatabaseDefinitions.ST_NetPos];} catch {}
            try {buys = (int)row[DatabaseDefinitions.ST_Buys];} catch {}
            try {sells = (int)row[DatabaseDefinitions.ST_Sells];} catch {}
            try {netProfit = (double)row[DatabaseDefinitions.ST_NetProfit];} catch {}

            try {cumBuys = (int)row[DatabaseDefinitions.ST_CumBuys];} catch {}
            try {cumSells = (int)row[DatabaseDefinitions.ST_CumSells];} catch {}
            try {cumNetProfit = (double)row[DatabaseDefinitions.ST_CumNetProfit];} catch {}

            try {pointSize = (double)row[DatabaseDefinitions.ST_PointSize];} catch { }
            try {tickSize = (int)row[DatabaseDefinitions.ST_TickSize];} catch { }
            try {ticksPerPoint = (int)row[DatabaseDefinitions.ST_TicksPerPoint];} catch { }
            try {tickMultiplier = (int)row[DatabaseDefinitions.ST_TickMultiplier];} catch { }

            // Decimal places come from the truncated base-10 logarithm of the multiplier: 100
            // gives 2, 1 gives 0, and a value that is not a power of ten, such as 32, gives 1.
            decimalPlaces = (int)Math.Log10(tickMultiplier);

            // Decimal tick size is tickSize over tickMultiplier as doubles, e.g. 25 / 100 = 0.25.
            // FormatPrice formats through this converter.
            priceConv = new PriceConversions(tickSize, ticksPerPoint, tickMultiplier, decimalPlaces, pointSize, (double)tickSize/(double)tickMultiplier);
        }
        #endregion
        // ------------------------------------------------------------------
        // ------------------------------------------------------------------
        #region Public Methods

        public void CalculatedInfo(int _buys, int _sells, int _cumBuys, int _cumSells, int _netPos, double _netProfit)
        {
            // Replaces the row's counters with values worked out by the caller. cumNetProfit keeps
            // the row value because no argument sets it.
            buys = _buys;
            sells = _sells;
            netPos = _netPos;
            netProfit = _netProfit;

            cumBuys = _cumBuys;
            cumSells = _cumSells;
        }

        public string FormatPrice(int price)
        {
            // Always uses point-fraction format, unlike Symbol.FormatPrice, which chooses by the
            // display format.
            return priceConv.FormatPrice(PriceFormatType.PointFraction, price);
        }

        public string Symbol
        {
            get
            {
                // Exchange, product and expiration joined by slashes, one part more than
                // Product.DictionaryName.
                return exchangeName + "/" + productName + "/" + productExpiration;
            }
        }
        #endregion
        // ------------------------------------------------------------------
        // ------------------------------------------------------------------
    }
}
