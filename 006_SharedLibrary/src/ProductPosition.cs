/*
 * Tracks one symbol's position as a first-in first-out list of open lots priced in ticks. It also
 * keeps the buy and sell counts, the position and cumulative closed tick profit. CalculatePosition
 * applies each fill: same-side fills append a lot, and opposite fills consume lots from the front
 * and add their tick profit to closedProfit. The first fill also sets the tick conversion fields
 * inherited from PriceConversions. NewTradeDay collapses buys and sells to the net, and
 * SynchronizePosition copies another instance's lots and counts.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;

namespace SharedLibrary
{
    public class ProductPosition : PriceConversions
    {
        private string appSymbolName = "";
        private string exchangeName = "";
        private string productName = "";
        private string expiration = "";
        private string symbolName = "";
        /// <summary>
        /// Both position and buys minus sells change on each fill, but the side of the position is
        /// decided from buys minus sells.
        /// </summary>
        private int position = 0;
        private int buys = 0;
        private int totalBuys = 0;
        private int sells = 0;
        private int totalSells = 0;
        private double commission = 0;
        private int averagePrice = 0;
        private int openProfit = 0;
        /// <summary>
        /// closedProfit only accumulates and is never reset here; callers take differences of it.
        /// </summary>
        private int closedProfit = 0;
        private int cumClosedProfit = 0;
        private LinkedList<ProductOpenFill> openFills = new LinkedList<ProductOpenFill>();
        /// <summary>
        /// Fills keyed by OrderID; an empty map marks the first fill, which sets the tick
        /// conversion values.
        /// </summary>
        private Dictionary<string,SimTrade> filledOrders = new Dictionary<string,SimTrade>();
        private int backendPosition = 0;
        private bool isMisMatch = false;

        #region Accessors
        public string AppSymbolName
        {
            get { return appSymbolName; }
            set { appSymbolName = value; }
        }

        public string ExchangeName
        {
            get { return exchangeName; }
            set { exchangeName = value; }
        }

        public string ProductName
        {
            get { return productName; }
            set { productName = value; }
        }

        public string Expiration
        {
            get { return expiration; }
            set { expiration = value; }
        }

        public string SymbolName
        {
            get { return symbolName; }
            set { symbolName = value; }
        }

        public int Position
        {
            get { return position; }
            set { position = value; }
        }

        public int Buys
        {
            get { return buys; }
            set { buys = value; }
        }

        public int Sells
        {
            get { return sells; }
            set { sells = value; }
        }

        public int TotalBuys
        {
            get { return totalBuys; }
            set { totalBuys = value; }
        }

        public int TotalSells
        {
            get { return totalSells; }
            set { totalSells = value; }
        }

        public double Commission
        {
            get { return commission; }
            set { commission = value; }
        }
        public int AveragePrice
        {
            get { return averagePrice; }
            set { averagePrice = value; }
        }
        public int OpenProfit
        {
            get { return openProfit; }
            set { openProfit = value; }
        }
        public int ClosedProfit
        {
            get { return closedProfit; }
            set { closedProfit = value; }
        }
        public int CumClosedProfit
        {
            get { return cumClosedProfit; }
            set { cumClosedProfit = value; }
        }
        public int BackendPosition
        {
            get { return backendPosition; }
            set { backendPosition = value; }
        }
        public bool IsMisMatch
        {
            get { return isMisMatch; }
            set { isMisMatch = value; }
        }
        public LinkedList<ProductOpenFill> OpenFills => openFills;

        public Dictionary<string, SimTrade> FilledOrders => filledOrders;
        #endregion

        public ProductPosition(string _appSymbolName, string _exchangeName, string _productName, string _expiration,string _symbolName)
        : base(0, 0, 0, 0, 0, 0)
        {
            appSymbolName = _appSymbolName;
            exchangeName = _exchangeName;
            productName = _productName;
            expiration = _expiration;
            symbolName = _symbolName;
            position = 0;
            buys = totalBuys = 0;
            sells = totalSells = 0;
            commission = 0;
            averagePrice = openProfit = closedProfit = cumClosedProfit = 0;
            openFills = new LinkedList<ProductOpenFill>();
            filledOrders = new Dictionary<string, SimTrade>();
            backendPosition = 0;
            isMisMatch = false;
        }

        /// <summary>
        /// Example: long lots of 2 at 100 and 1 at 103 with a target of 105 give an open profit of
        /// 2*5 + 1*2 = 12 and an average of 303/3 = 101 after truncation. A target of 0 leaves open
        /// profit at 0 but still updates the average.
        /// </summary>
        public int CalculateInfo(int targetPrice)
        {
            int totalValue = 0;
            int count = 0;

            openProfit = 0;
            foreach (ProductOpenFill fill in openFills)
            {
                if (targetPrice != 0)
                {
                    if (position > 0)
                        openProfit += fill.Quantity * (targetPrice - fill.Price);
                    else
                        openProfit += fill.Quantity * (fill.Price - targetPrice);
                }
                totalValue += fill.Price * fill.Quantity;
                count += fill.Quantity;
            }
            if (count > 0)
                averagePrice = totalValue/count;
            return openProfit;
        }

        public void CalculatePosition(SimTrade order)
        {
            TradeType sign;
            // When flat, the fill's own side decides the branch, so a fill from flat always opens
            // a lot.
            int netPos = buys - sells;
            if (netPos == 0)
                sign = order.TradeType;
            else if (netPos > 0)
                sign = TradeType.Long;
            else sign = TradeType.Short;

            if (sign == TradeType.Long)
            {
                if (order.TradeType == TradeType.Long)
                {
                    buys += order.LastFilledQuantity;
                    position += order.LastFilledQuantity;
                    AddFillToFIFO(order, openFills);
                }
                else
                {
                    sells += order.LastFilledQuantity;
                    position -= order.LastFilledQuantity;
                    // RemoveFillFromFIFO sums lot price minus fill price, which is a loss for a
                    // long position, hence the subtraction. Example: a lot at 100 sold at 104
                    // returns -4, adding 4.
                    closedProfit -= RemoveFillFromFIFO(order, openFills);
                }
            }
            else
            {
                if (order.TradeType == TradeType.Long)
                {
                    buys += order.LastFilledQuantity;
                    position += order.LastFilledQuantity;
                    // For a short position lot price minus fill price is already the gain; a lot
                    // at 104 bought back at 100 adds 4.
                    closedProfit += RemoveFillFromFIFO(order, openFills);
                }
                else
                {
                    sells += order.LastFilledQuantity;
                    position -= order.LastFilledQuantity;
                    AddFillToFIFO(order, openFills);
                }
            }

            if (filledOrders.Count == 0)
            {
                tickSize = order.TickSize;
                ticksPerPoint = order.TicksPerPoint;
                tickMultiplier = order.TickMultiplier;
                decimalPlaces = order.DecimalPlaces;
                pointSize = order.PointSize;
                decimalTickSize = ((double)order.TickSize) / ((double)order.TickMultiplier);
            }
            // Further fills of the same order are not added, so the first SimTrade stored for an
            // OrderID is kept.
            if (!filledOrders.ContainsKey(order.OrderID))
                filledOrders.Add(order.OrderID, order);
        }

        protected void AddFillToFIFO(SimTrade order, LinkedList<ProductOpenFill> openFills)
        {
            ProductOpenFill newFill = new ProductOpenFill();
            newFill.OrderID = order.OrderID;
            newFill.FillTime = order.TimeFilled;
            newFill.Price = order.FillPriceTicks;
            newFill.Quantity = order.LastFilledQuantity;
            openFills.AddLast(newFill);
        }

        /// <summary>
        /// Contracts are taken one at a time from the oldest lot. Example: lots of 2 at 100 and 1
        /// at 102 and a sell of 4 at 105 return (100-105)*2 + (102-105) = -13, and 1 contract is
        /// left over.
        /// </summary>
        protected int RemoveFillFromFIFO(SimTrade order, LinkedList<ProductOpenFill> openFills)
        {
            int profit = 0;
            int qtyToLose = order.LastFilledQuantity;

            if (openFills.Count > 0)
            {
                while (qtyToLose > 0 && openFills.Count > 0)
                {
                    openFills.First.Value.Quantity -= 1;
                    qtyToLose--;
                    profit += (openFills.First.Value.Price - order.FillPriceTicks);
                    if (openFills.First.Value.Quantity == 0)
                        openFills.RemoveFirst();
                }
                // Quantity left after every lot is used up opens a new lot at the fill price with
                // no OrderID or time, holding the remainder.
                if (qtyToLose > 0 && openFills.Count == 0)
                {
                    ProductOpenFill internalFill = new ProductOpenFill();
                    internalFill.Price = order.FillPriceTicks;
                    internalFill.Quantity = qtyToLose;
                    openFills.AddLast(internalFill);
                }
            }
            return profit;
        }

        /// <summary>
        /// Example: buys 7 and sells 4 become buys 3 and sells 0, and flat becomes both 0; the
        /// position and lots are unchanged.
        /// </summary>
        public void NewTradeDay()
        {
            int netPosition = buys - sells;
            if (netPosition > 0)
            {
                buys = netPosition;
                sells = 0;
            }
            else
            {
                buys = 0;
                sells = Math.Abs(netPosition);
            }
        }

        /// <summary>
        /// Replaces the open lots with copies of the other object's lots, so closing fills applied
        /// here leave the other object's lots unchanged. Buys and sells are then adjusted so that
        /// buys minus sells matches the other object's position.
        /// </summary>
        public void SynchronizePosition(ProductPosition externalPosition)
        {
            openFills.Clear();
            foreach (ProductOpenFill fill in externalPosition.OpenFills)
                openFills.AddLast(new ProductOpenFill { OrderID = fill.OrderID, FillTime = fill.FillTime, Price = fill.Price, Quantity = fill.Quantity });
            // The counts are copied first, then adjusted below only when the local position
            // differs from the other object's.
            if (buys != externalPosition.Buys)
                buys = externalPosition.Buys;
            if (sells != externalPosition.Sells)
                sells = externalPosition.Sells;
            if (position != externalPosition.Position)
            {
                // Example: the other object has buys 5, sells 3 and position -2, so sells becomes
                // 5 + 2 = 7 to give buys minus sells = -2.
                if (externalPosition.Position > 0)
                    buys = sells + Math.Abs(externalPosition.Position);
                else if (externalPosition.Position < 0)
                    sells = buys + Math.Abs(externalPosition.Position);
                else if (buys > sells)
                    sells = buys;
                else
                    buys = sells;
                position = externalPosition.Position;
            }
        }
    }
}
