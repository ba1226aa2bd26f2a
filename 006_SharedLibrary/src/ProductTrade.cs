using System;

namespace SharedLibrary
{
    /// <summary>
    /// One round-trip trade built from its fills, from the opening fill until the position is flat
    /// again or reversed. Prices and profit are in ticks; the side is the opening fill's side.
    /// Drift is filled in from bars, and Check marks the trade valid once it is closed.
    /// </summary>
    public class ProductTrade
    {
        private TradeType tradeType;
        private DateTime entryTime;
        private DateTime exitTime;
        private long entryValue = 0;
        private int entryQuantity = 0;
        private long exitValue = 0;
        private int exitQuantity = 0;
        private int profit = 0;
        private bool isClosed = false;
        private bool isValid = false;
        private int positiveDrift = 0;
        private int negativeDrift = 0;
        private DateTime positiveDriftTime;
        private DateTime negativeDriftTime;

        public ProductTrade(SimTrade firstFill)
        {
            tradeType = firstFill.TradeType;
            entryTime = firstFill.TimeFilled;
            exitTime = firstFill.TimeFilled;
            positiveDriftTime = firstFill.TimeFilled;
            negativeDriftTime = firstFill.TimeFilled;
        }

        public TradeType TradeType { get { return tradeType; } }
        public DateTime EntryTime { get { return entryTime; } }
        public DateTime ExitTime { get { return exitTime; } }
        /// <summary>
        /// Quantity-weighted average of the fills on the trade's side.
        /// </summary>
        public int EntryPrice { get { return (entryQuantity > 0) ? (int)(entryValue / entryQuantity) : 0; } }
        /// <summary>
        /// Quantity-weighted average of the fills against the trade's side.
        /// </summary>
        public double ExitPrice { get { return (exitQuantity > 0) ? ((double)exitValue) / exitQuantity : 0; } }
        /// <summary>
        /// Sold value minus bought value, in ticks; final once the trade is closed.
        /// </summary>
        public int Profit { get { return profit; } }
        public bool IsValid { get { return isValid; } }
        public int PositiveDrift { get { return positiveDrift; } set { positiveDrift = value; } }
        public int NegativeDrift { get { return negativeDrift; } set { negativeDrift = value; } }
        public DateTime PositiveDriftTime { get { return positiveDriftTime; } set { positiveDriftTime = value; } }
        public DateTime NegativeDriftTime { get { return negativeDriftTime; } set { negativeDriftTime = value; } }

        /// <summary>
        /// Adds quantity contracts of the fill at its price; a fill that reverses the position is
        /// split between the trade it closes and the trade it opens.
        /// </summary>
        public void AddFill(SimTrade fill, int quantity, bool closing)
        {
            int value = fill.FillPriceTicks * quantity;
            if (fill.TradeType == tradeType)
            {
                entryValue += value;
                entryQuantity += quantity;
            }
            else
            {
                exitValue += value;
                exitQuantity += quantity;
                exitTime = fill.TimeFilled;
            }
            profit += (fill.TradeType == TradeType.Short) ? value : -value;
            if (closing)
                isClosed = true;
        }

        /// <summary>
        /// A trade counts only once closed, with an exit no earlier than its entry.
        /// </summary>
        public void Check()
        {
            isValid = isClosed && exitTime >= entryTime && entryQuantity > 0;
        }
    }
}
