/*
 * Turns a stream of fills into trade statistics for one product. UpdatePerformance filters each
 * fill by product and applies it to a ProductPosition, which holds lots and cumulative closed tick
 * profit. It then compares the new position with the previous one to decide whether the fill
 * opened, grew, shrank or closed a trade. Closed trades update the counters and are stored in
 * Trades. Session windows come from the static symbolProperties table, loaded once per instance,
 * and a change of session records the overnight position. CalculateTimebasedMetrics later walks
 * the stored trades over price bars to set drifts, and CalculatePerformance averages them.
 */
using System;
using System.Collections.Generic;
using System.Collections.Concurrent;

namespace SharedLibrary
{
    /// <summary>
    /// Builds trade statistics for one product, or for the whole product when isContinuous is set,
    /// from a stream of fills. A trade runs from a flat position back to flat, or until a fill
    /// reverses the position, which also opens the next trade. Money values are the
    /// tick profit converted to decimal price and multiplied by PointSize.
    /// </summary>
    public class ProductPerformance
    {
        private double grossProfit = 0;
        private double grossLoss = 0;
        private double profitLoss = 0;
        private int nTrades = 0;
        private int nWinningTrades = 0;
        private int nLosingTrades = 0;
        private int nScratchedTrades = 0;
        private int nLongTrades = 0;
        private int nShortTrades = 0;
        private int nDays = 0;
        /// <summary>
        /// firstTrade starts far in the future and lastTrade far in the past, so the first filled
        /// order replaces both.
        /// </summary>
        private DateTime firstTrade = new DateTime(2099,1,1);
        private DateTime lastTrade = new DateTime(2000,1,1);
        private TimeSpan timeInMarket = new TimeSpan();
        private TimeSpan longestTimeInTrade = new TimeSpan();
        /// <summary>
        /// Zero here means no trade has closed yet; the close logic treats a zero value as unset.
        /// </summary>
        private TimeSpan shortestTimeInTrade = new TimeSpan();
        private TimeSpan timeInWinningTrade = new TimeSpan();
        private TimeSpan timeInLosingTrade = new TimeSpan();
        private TimeSpan timeInScratchedTrade = new TimeSpan();
        private TimeSpan timeInLongTrade = new TimeSpan();
        private TimeSpan timeInShortTrade = new TimeSpan();
        private double largestWinningTrade = 0;
        private double largestLosingTrade = 0;
        private int nConsecutiveWinningTrades = 0;
        private int nConsecutiveLosingTrades = 0;
        private int nContractsTraded = 0;
        private int nWinningContractsTraded = 0;
        private int nLosingContractsTraded = 0;
        private int nScratchedContractsTraded = 0;
        private int nLongContractsTraded = 0;
        private int nShortContractsTraded = 0;
        private int largestLotSize = 0;
        /// <summary>
        /// Starts above any expected lot size so the first fill's quantity replaces it.
        /// </summary>
        private int smallestLotSize = 1000000;
        /// <summary>
        /// Net position after the previous fill; comparing it with the position after the current
        /// fill classifies that fill.
        /// </summary>
        private int netPos = 0;
        /// <summary>
        /// Money closed profit at the moment the current trade began; a trade's profit is the
        /// cumulative closed profit at its close minus this value.
        /// </summary>
        private double tradeStartProfit = 0;
        private DateTime tradeStartTime = new DateTime();

        /// <summary>
        /// These times are placeholders dated in the year 2000 until CalculateStartEndTimes fills
        /// them; the session-change test relies on that year to skip the first fill.
        /// </summary>
        private DateTime weekSessionOpen = new DateTime(2000, 1, 1, 18, 0, 0);
        private DateTime weekSessionClose = new DateTime(2000, 1, 1, 18, 0, 0);
        private DateTime sessionOpen = new DateTime(2000, 1, 1, 18, 0, 0);
        private DateTime sessionClose = new DateTime(2000, 1, 1, 18, 0, 0);
        private DateTime daySessionOpen = new DateTime(2000, 1, 1, 18, 0, 0);
        private DateTime daySessionClose = new DateTime(2000, 1, 1, 18, 0, 0);
        private DateTime lastSessionOpen = new DateTime(2000, 1, 1, 18, 0, 0);
        private DateTime lastOutsideDaySessionFillTime = new DateTime(2000, 1, 1, 18, 0, 0);

        /// <summary>
        /// Day of year of the last fill; nDays counts changes of it rather than distinct dates, so
        /// fills on days A, B and then A again give 3.
        /// </summary>
        private int yearDay = 0;
        /// <summary>
        /// Lengths of the current winning and losing streaks; each resets the other when a trade
        /// closes.
        /// </summary>
        private int cWins = 0;
        private int cLosses = 0;
        /// <summary>
        /// Session settings read from symbolProperties on the first fill; wsOpen equal to 0 means
        /// they have not been loaded yet.
        /// </summary>
        private int wsOpen = 0;
        private int wsClose = 0;
        private int sOpen = 0;
        private int sClose = 0;
        private int dsOpen = 0;
        private int dsClose = 0;
        private int maxOvernightPosition = 0;
        private bool hadOutsideDaySessionFill = false;
        /// <summary>
        /// Contracts added to the open trade, used at the close to size the long, short, win, loss
        /// or scratch contract counts.
        /// </summary>
        private int nContractsInTrade = 0;
        private string exchangeName = "";
        private string productName = "";
        private string productExpiration = "";
        private string symbol = "";
        private bool isContinuous = true;
        /// <summary>
        /// Value of one tick in price terms; dividing a money figure by it gives ticks.
        /// </summary>
        private double decimalTickValue = 1.0;
        private double commissionRate = 5.00; // $5
        /// <summary>
        /// The trade being built; it is set to null when a trade closes unless the same fill
        /// reverses the position.
        /// </summary>
        private ProductTrade trade;
        /// <summary>
        /// Closed trades keyed by the trade count just before each close, so the keys run 0, 1, 2
        /// and so on.
        /// </summary>
        private SortedList<int,ProductTrade> trades = new SortedList<int,ProductTrade>();
        private ProductPosition productPosition;

        /// <summary>
        /// Copies identity and tick settings from the fill without applying it; the caller passes
        /// the same fill to UpdatePerformance afterwards.
        /// </summary>
        public ProductPerformance(SimTrade fill, bool _isContinuous, double _commissionRate)
        {
            exchangeName = fill.ExchangeName;
            productName = fill.ProductName;
            productExpiration = fill.ProductExpiration;
            symbol = fill.Symbol;
            isContinuous = _isContinuous;
            commissionRate = _commissionRate;
            // This guards against a zero divisor; for example PointSize 100 and TicksPerPoint 4
            // give a tick value of 25.
            if (fill.TicksPerPoint > 0)
                decimalTickValue = fill.PointSize/fill.TicksPerPoint;
            else decimalTickValue = 1;
            productPosition = new ProductPosition(
                SharedAcrossApp.MakeAppSymbolName(exchangeName,productName,productExpiration),
                exchangeName,productName,productExpiration,symbol);

        }
        public string Symbol => symbol;
        public SortedList<int, ProductTrade> Trades
        {
            get { return trades; }
        }

        public string ExchangeName
        {
            get { return exchangeName; }
        }

        public string ProductName
        {
            get { return productName; }
        }
        public double GrossProfit
        {
            get { return grossProfit; }
        }

        public double GrossLoss
        {
            get { return grossLoss; }
        }

        public double ProfitLoss
        {
            get { return profitLoss; }
        }

        public int NumberOfTrades
        {
            get { return nTrades; }
        }

        public int WinningTrades
        {
            get { return nWinningTrades; }
        }

        public int LosingTrades
        {
            get { return nLosingTrades; }
        }

        public int ScratchedTrades
        {
            get { return nScratchedTrades; }
        }

        public int LongTrades
        {
            get { return nLongTrades; }
        }

        public int ShortTrades
        {
            get { return nShortTrades; }
        }

        public int NumberOfDays
        {
            get { return nDays; }
        }

        public TimeSpan TimeInMarket
        {
            get { return timeInMarket; }
        }
        public TimeSpan LongestTimeInTrade
        {
            get { return longestTimeInTrade; }
        }

        /// <summary>
        /// Total time in closed trades spread over counted days, or an empty span before any fill.
        /// </summary>
        public TimeSpan TimeInMarketPerDay
        {
            get 
            { 
                if(nDays > 0)
                    return new TimeSpan(timeInMarket.Ticks/nDays);
                return new TimeSpan();
            }
        }
        public TimeSpan ShortestTimeInTrade
        {
            get { return shortestTimeInTrade; }
        }
        public TimeSpan TimeInWinningTrade
        {
            get { return timeInWinningTrade; }
        }
        public TimeSpan TimeInLosingTrade
        {
            get { return timeInLosingTrade; }
        }
       public TimeSpan TimeInScratchedTrade
        {
            get { return timeInScratchedTrade; }
        }
        public double LargestWinningTrade
        {
            get { return largestWinningTrade; }
        }
        public double LargestLosingTrade
        {
            get { return largestLosingTrade; }
        }
        public int ConsecutiveWinningTrades
        {
            get { return nConsecutiveWinningTrades; }
        }
        public int ConsecutiveLosingTrades
        {
            get { return nConsecutiveLosingTrades; }
        }

        public int NumberOfContractsTraded
        {
            get { return nContractsTraded; }
        }
        public int NumberOfWinningContractsTraded
        {
            get { return nWinningContractsTraded; }
        }
        public int NumberOfLosingContractsTraded
        {
            get { return nLosingContractsTraded; }
        }
        public int NumberOfScratchedContractsTraded
        {
            get { return nScratchedContractsTraded; }
        }
        public int NumberOfLongContractsTraded
        {
            get { return nLongContractsTraded; }
        }
        public int NumberOfShortContractsTraded
        {
            get { return nShortContractsTraded; }
        }
        public int LargestLotSize
        {
            get { return largestLotSize; }
        }
        public int SmallestLotSize
        {
            get { return smallestLotSize; }
        }
        /// <summary>
        /// Converts money profit back to ticks; for example a profit of 150 with a tick value of
        /// 12.5 gives 12 ticks.
        /// </summary>
        public double TicksUpDown
        {
            get
            {
                if (decimalTickValue > 0)
                    return profitLoss / decimalTickValue;
                return 0;
            }
        }
        /// <summary>
        /// Commission is charged per contract counted in nContractsTraded; a profit of 100 over 3
        /// contracts at 5.00 nets 85.
        /// </summary>
        public double NetProfitLoss
        {
            get
            {
                return profitLoss - (nContractsTraded * commissionRate);
            }
        }
        public double CommissionRate 
        {
            get { return commissionRate; }
        }
        public double ProfitPerContract
        {
            get 
            { 
                if(nContractsTraded > 0)
                    return profitLoss/nContractsTraded;
                return 0;
            }
        }
        public double TicksPerContract
        {
            get { 
                if(nContractsTraded > 0 && decimalTickValue > 0)
                    return profitLoss/nContractsTraded/decimalTickValue;
                return 0;
            }
        }
        public double ProfitPerTrade
        {
            get 
            { 
                if(nTrades > 0)
                    return profitLoss/((double)nTrades);
                return 0;
            }
        }
        public double TicksPerTrade
        {
            get 
            { 
                if(nTrades > 0 && decimalTickValue > 0)
                    return profitLoss/((double)nTrades)/decimalTickValue;
                return 0;
            }
        }
        public double ProfitPerDay
        {
            get 
            { 
                if(nDays > 0)
                    return profitLoss/((double)nDays);
                return 0;
            }
        }
        public double TicksPerDay
        {
            get 
            { 
                if(nDays > 0 && decimalTickValue > 0)
                    return profitLoss/((double)nDays)/decimalTickValue;
                return 0;
            }
        }
        public double PercentWinningTrades
        {
            get 
            { 
                if(nTrades > 0)
                    return 100.0*(((double)nWinningTrades)/((double)nTrades));
                return 0;
            }
        }
        public double PercentLosingTrades
        {
            get 
            { 
                if(nTrades > 0)
                    return 100.0*(((double)nLosingTrades)/((double)nTrades));
                return 0;
            }
        }
        public double TradesPerDay
        {
            get 
            { 
                if(nDays > 0)
                    return ((double)nTrades)/((double)nDays);
                return 0;
            }
        }
        public TimeSpan AverageTimeInTrade
        {
            get 
            { 
                if(nTrades > 0)
                    return new TimeSpan(timeInMarket.Ticks/((long)nTrades));
                return new TimeSpan(0);
            }
        }
        public TimeSpan AverageTimeInWinningTrade
        {
            get 
            { 
                if(nWinningTrades > 0)
                    return new TimeSpan(timeInWinningTrade.Ticks/((long)nWinningTrades));
                return new TimeSpan(0);
            }
        }
        public TimeSpan AverageTimeInLosingTrade
        {
            get 
            { 
                if(nLosingTrades > 0)
                    return new TimeSpan(timeInLosingTrade.Ticks/((long)nLosingTrades));
                return new TimeSpan(0);
            }
        }
        public TimeSpan AverageTimeInscratchedTrade
        {
            get 
            { 
                if(nScratchedTrades > 0)
                    return new TimeSpan(timeInScratchedTrade.Ticks/((long)nScratchedTrades));
                return new TimeSpan(0);
            }
        }
        public TimeSpan AverageTimeInLongTrade
        {
            get 
            { 
                if(nLongTrades > 0)
                    return new TimeSpan(timeInLongTrade.Ticks/((long)nLongTrades));
                return new TimeSpan(0);
            }
        }
        public TimeSpan AverageTimeInShortTrade
        {
            get 
            { 
                if(nShortTrades > 0)
                    return new TimeSpan(timeInShortTrade.Ticks/((long)nShortTrades));
                return new TimeSpan(0);
            }
        }

        /// <summary>
        /// These averages use integer division and truncate; 7 contracts over 2 trades gives 3.
        /// </summary>
        public int AverageContractsTraded
        {
            get 
            { 
                if(nTrades > 0)
                    return nContractsTraded/nTrades;
                return 0;
            }
        }
        public int AverageWinningContractsTraded
        {
            get 
            { 
                if(nWinningTrades > 0)
                    return nWinningContractsTraded/nWinningTrades;
                return 0;
            }
        }
        public int AverageLosingContractsTraded
        {
            get 
            { 
                if(nLosingTrades > 0)
                    return nLosingContractsTraded/nLosingTrades;
                return 0;
            }
        }
        public int AverageScratchedContractsTraded
        {
            get 
            { 
                if(nScratchedTrades > 0)
                    return nScratchedContractsTraded/nScratchedTrades;
                return 0;
            }
        }
        public int AverageLongContractsTraded
        {
            get 
            { 
                if(nLongTrades > 0)
                    return nLongContractsTraded/nLongTrades;
                return 0;
            }
        }
        public int AverageShortContractsTraded
        {
            get 
            { 
                if(nShortTrades > 0)
                    return nShortContractsTraded/nShortTrades;
                return 0;
            }
        }
        public int MaxOvernightPosition
        {
            get { return maxOvernightPosition; }
        }
        public bool HadOutsideDaySessionFill
        {
            get { return hadOutsideDaySessionFill; }
        }
        public DateTime LastOutsideDaySessionFillTime
        {
            get { return lastOutsideDaySessionFillTime; }
        }
        public DateTime FirstTrade
        {
            get { return firstTrade; }
        }
        public DateTime LastTrade
        {
            get { return lastTrade; }
        }

        /// <summary>
        /// The fill must be applied in time order. Each call mutates the position, the open trade
        /// and every counter, and a trade's result depends on the closed profit and time recorded
        /// when it began.
        /// </summary>
        public void UpdatePerformance(SimTrade fill)
        {
            // Continuous mode matches on product name only, so fills from any exchange or
            // expiration of that product combine; otherwise exchange, product and expiration must
            // all match. Orders that are not filled are ignored below.
            if ((isContinuous && productName == fill.ProductName) ||
                (!isContinuous && exchangeName == fill.ExchangeName && productName == fill.ProductName &&
                 productExpiration == fill.ProductExpiration))
            {
                if (fill.OrderState == OrderState.Filled)
                {
                    if (firstTrade > fill.TimeFilled)
                        firstTrade = fill.TimeFilled;
                    if (lastTrade < fill.TimeFilled)
                        lastTrade = fill.TimeFilled;
                    if (fill.Lots > largestLotSize)
                        largestLotSize = fill.Lots;
                    if (fill.Lots < smallestLotSize)
                        smallestLotSize = fill.Lots;
                    if (yearDay != fill.TimeFilled.DayOfYear)
                    {
                        nDays++;
                        yearDay = fill.TimeFilled.DayOfYear;
                    }


                    // symbolProperties is static and shared by every instance, so the lookup is
                    // done under a lock on it. A stored WSOpen of zero leaves wsOpen at zero,
                    // which makes the lookup repeat on the next fill.
                    lock (symbolProperties)
                    {
                        if (wsOpen == 0)
                        {
                            // Entries are keyed by exchange and product joined by a slash and
                            // ended by an at sign, without expiration.
                            string key = fill.ExchangeName + "/" + fill.ProductName + "@";
                            SymbolProperties sProp;
                            if (symbolProperties.TryGetValue(key, out sProp))
                            {
                                wsOpen = sProp.WSOpen;
                                wsClose = sProp.WSClose;
                                sOpen = sProp.SOpen;
                                sClose = sProp.SClose;
                                dsOpen = sProp.DSOpen;
                                dsClose = sProp.DSClose;
                            }
                            else
                            {
                                // These defaults are used when the table has no entry for the
                                // product.
                                wsOpen = 1800;
                                wsClose = 1715;
                                sOpen = 1800;
                                sClose = 1715;
                                dsOpen = 930;
                                dsClose = 1715;
                            }
                        }
                    }
                    // Recomputes the week, session and day-session windows that contain this
                    // fill's time into the ref fields.
                    SharedAcrossApp.CalculateStartEndTimes(fill.TimeFilled, wsOpen, wsClose, sOpen, sClose, dsOpen,
                                     dsClose, ref weekSessionOpen, ref weekSessionClose,
                                     ref sessionOpen, ref sessionClose, ref daySessionOpen,
                                     ref daySessionClose);

                    // A session open that differs from the previous fill's marks a new session.
                    // The position carried across is kept if its size exceeds the stored one, with
                    // its sign; for example netPos -3 against a stored 2 stores -3. The position's
                    // buys and sells are then collapsed to the net.
                    if (lastSessionOpen.Year != 2000 &&
                        lastSessionOpen != sessionOpen)
                    {
                        if (netPos != 0 &&
                            Math.Abs(netPos) > Math.Abs(maxOvernightPosition))
                            maxOvernightPosition = netPos;
                        productPosition.NewTradeDay();
                    }


                    // Only the latest such time is kept, together with a flag that stays set once
                    // raised.
                    if (fill.TimeFilled < daySessionOpen || fill.TimeFilled > daySessionClose)
                    {
                        hadOutsideDaySessionFill = true;
                        lastOutsideDaySessionFillTime = fill.TimeFilled;
                    }


                    // The position must be updated before ClosedProfit is read. ClosedProfit is
                    // cumulative and never reset there, so the per-trade profit below subtracts
                    // tradeStartProfit.
                    productPosition.CalculatePosition(fill);
                    int newPos = 0;
                    int lotsToProcess = 0;
                    double closedProfitLoss = productPosition.ConvertTicksToDecimal(productPosition.ClosedProfit);
                    closedProfitLoss *= fill.PointSize;
                    newPos = productPosition.Position;
                    // Only the quantity of this latest fill is processed, not the order's whole
                    // quantity.
                    lotsToProcess = fill.LastFilledQuantity;
                    // Hands the position snapshot and the cumulative money profit back to the
                    // fill.
                    fill.CalculatedInfo(productPosition.Buys,
                                        productPosition.Sells,
                                        productPosition.TotalBuys,
                                        productPosition.TotalSells,
                                        productPosition.Position,closedProfitLoss);

                    // The position went from open to flat or to the other side, so the trade
                    // closes. Its profit is credited, and nContractsInTrade sizes the win, loss or
                    // scratch contract counts.
                    if (netPos != 0 && Math.Sign(newPos) != Math.Sign(netPos))
                    {
                        // The fill is flagged as reducing because it brought the previous position
                        // to flat or past it.
                        fill.IsReducingPosition = true;
                        // Example: the trade began with 250 of closed profit and 400 is closed
                        // now, so the trade made 150.
                        double fillProfit = closedProfitLoss - tradeStartProfit;
                        TimeSpan span = fill.TimeFilled - tradeStartTime;
                        if (trade != null)
                        {
                            // The closing fill is recorded with the whole previous position size,
                            // not the fill quantity.
                            trade.AddFill(fill, Math.Abs(netPos), true);
                            trades.Add(nTrades, trade);
                            trade = null;
                        }
                        nTrades++;
                        timeInMarket += span;
                        if (netPos > 0)
                        {
                            nLongContractsTraded += nContractsInTrade;
                            timeInLongTrade += span;
                        }
                        else
                        {
                            nShortContractsTraded += nContractsInTrade;
                            timeInShortTrade += span;
                        }
                        // Contracts taken off earlier by partial reductions were counted when they
                        // happened, so only what is left is added here. For example buy 3, sell 1
                        // and then sell 2 adds 1 and then 2, giving 3.
                        nContractsTraded += Math.Abs(netPos);
                        profitLoss += fillProfit;
                        if (fillProfit == 0)
                        {
                            nScratchedTrades++;
                            nScratchedContractsTraded += nContractsInTrade;
                            timeInScratchedTrade += span;
                        }
                        else if (fillProfit > 0)
                        {
                            nWinningTrades++;
                            nWinningContractsTraded += nContractsInTrade;
                            cWins++;
                            grossProfit += fillProfit;
                            timeInWinningTrade += span;
                            if (fillProfit > largestWinningTrade)
                                largestWinningTrade = fillProfit;
                            if (cWins > nConsecutiveWinningTrades)
                                nConsecutiveWinningTrades = cWins;
                            cLosses = 0;
                        }
                        else
                        {
                            nLosingTrades++;
                            nLosingContractsTraded += nContractsInTrade;
                            cLosses++;
                            grossLoss += fillProfit;
                            timeInLosingTrade += span;
                            if (fillProfit < largestLosingTrade)
                                largestLosingTrade = fillProfit;
                            if (cLosses > nConsecutiveLosingTrades)
                                nConsecutiveLosingTrades = cLosses;
                            cWins = 0;
                        }
                        if (span > longestTimeInTrade)
                            longestTimeInTrade = span;
                        // A zero stored value is treated as unset, so the first closed trade
                        // always sets it.
                        if (shortestTimeInTrade == TimeSpan.Zero || span < shortestTimeInTrade)
                            shortestTimeInTrade = span;
                        netPos = 0;
                        nContractsInTrade = 0;
                        // A fill that reverses the position opens the next trade with the
                        // contracts beyond flat.
                        if (newPos != 0)
                        {
                            // Example: long 2 and then sell 5 gives newPos -3, so a short trade
                            // opens with 3 contracts. Because netPos is already 0, the trade start
                            // below is taken from this fill.
                            if (newPos > 0)
                                nLongTrades++;
                            else
                                nShortTrades++;
                            trade = new ProductTrade(fill);
                            trade.AddFill(fill, Math.Abs(newPos), false);
                            nContractsInTrade = Math.Abs(newPos);
                        }
                    }
                    else if (netPos <= 0 && newPos < 0)
                    {
                        // The short side counts a new trade only when starting from flat. If the
                        // position moved toward zero or stayed the same, for example from -5 to
                        // -3, the lots count as traded and the fill as reducing; if it grew, for
                        // example from -3 to -5, they add to the open trade's size.
                        if (netPos == 0)
                            nShortTrades++;
                        if (trade == null)
                            trade = new ProductTrade(fill);
                        trade.AddFill(fill, lotsToProcess, false);
                        if (netPos <= newPos)
                        {
                            nContractsTraded += lotsToProcess;
                            fill.IsReducingPosition = true;
                        }
                        else
                            nContractsInTrade += lotsToProcess;
                    }
                    else if (netPos >= 0 && newPos > 0)
                    {
                        // This mirrors the short side: going from 3 to 1 counts 2 contracts as
                        // traded, and going from 1 to 3 adds 2 to the open trade.
                        if (netPos == 0)
                            nLongTrades++;
                        if (trade == null)
                            trade = new ProductTrade(fill);
                        trade.AddFill(fill, lotsToProcess, false);
                        if (netPos >= newPos)
                        {
                            nContractsTraded += lotsToProcess;
                            fill.IsReducingPosition = true;
                        }
                        else
                            nContractsInTrade += lotsToProcess;
                    }
                    else
                    {
                        // This branch is reached when the position is flat after being flat; a fill
                        // that flips the sign is handled by the closing branch above.
                        nContractsInTrade += lotsToProcess;
                        // A trade is created here on its first fill without adding that fill;
                        // later fills in this branch are added.
                        if (trade == null)
                            trade = new ProductTrade(fill);
                        else
                            trade.AddFill(fill, lotsToProcess, false);
                    }
                    // netPos is 0 both when starting from flat and right after a close, so a
                    // reversing fill also sets the new trade's starting profit and time.
                    if (netPos == 0)
                    {
                        tradeStartProfit = closedProfitLoss;
                        tradeStartTime = fill.TimeFilled;
                    }
                    // These become the previous values that the next fill is compared against.
                    netPos = newPos;
                    lastSessionOpen = sessionOpen;
                }
            }
        }
        /// <summary>
        /// Only trades already stored by UpdatePerformance are measured, so this must run after the
        /// fills have been applied. Each trade receives the bars inside its time span, then Check
        /// is called on it.
        /// </summary>
        public void CalculateTimebasedMetrics(WebBarCollection webBars)
        {
            foreach(ProductTrade trade in trades.Values)
            {
                webBars.EnumrateBars(trade, TradesPerformance);
                trade.Check();
            }
        }
        /// <summary>
        /// Drift is measured from the entry price in bar price units. Example: with entry 100, a
        /// bar with high 104 and low 97 gives +4 and -3, which are kept if they go beyond the
        /// trade's current extremes.
        /// </summary>
        public void TradesPerformance(ProductTrade trade, WebBar bar)
        {
            int driftHigh = bar.BarHigh - trade.EntryPrice;
            int driftLow = bar.BarLow - trade.EntryPrice;
            if (driftHigh > trade.PositiveDrift)
            {
                trade.PositiveDrift = driftHigh;
                trade.PositiveDriftTime = bar.BarStartTime;
            }
            if (driftLow < trade.NegativeDrift)
            {
                trade.NegativeDrift = driftLow;
                trade.NegativeDriftTime = bar.BarStartTime;
            }
        }
        /// <summary>
        /// A trade whose type is not Long or Short is selected only when typeOfPL is Undefined. The
        /// profit test is then ORed in, so type Long with Losing takes every long trade plus any
        /// losing short trade. Selected trades must also be valid. Price and drift sums are
        /// measured from entry and then averaged over the count that is returned.
        /// </summary>
        public int CalculatePerformance(TradeType type,PLTypes typeOfPL,out double entryPrice,out TimeSpan entryTime,
                                            out double positiveDrift, out TimeSpan positiveDriftTime,
                                            out double negativeDrift, out TimeSpan negativeDriftTime,
                                            out double exitPrice, out TimeSpan exitTime)
        {
            entryPrice = 0;
            entryTime = new TimeSpan(0);
            positiveDrift = 0;
            positiveDriftTime = new TimeSpan(0);
            negativeDrift = 0;
            negativeDriftTime = new TimeSpan(0);
            exitPrice = 0;
            exitTime = new TimeSpan(0);
            int nTrades = 0;
            bool take = false;
            foreach(ProductTrade trade in trades.Values)
            {
                take = true;
                switch(type)
                {
                    case TradeType.Long:
                        take = (trade.TradeType == TradeType.Long);
                        break;
                    case TradeType.Short:
                        take = (trade.TradeType == TradeType.Short);
                        break;
                    default:
                        take = (typeOfPL == PLTypes.Undefined);
                        break;
                }
                switch(typeOfPL)
                {
                    case PLTypes.Winning:
                        take = (take || (trade.Profit > 0));
                        break;
                    case PLTypes.Losing:
                        take = (take || (trade.Profit < 0));
                        break;
                    case PLTypes.Scratched:
                        take = (take || (trade.Profit == 0));
                        break;
                    default:
                        break;
                }
                if ((take) && (trade.IsValid))
                {
                    nTrades++;
                    exitPrice += (trade.ExitPrice - trade.EntryPrice);
                    exitTime += (trade.ExitTime - trade.EntryTime);
                    positiveDrift += trade.PositiveDrift;
                    positiveDriftTime += (trade.PositiveDriftTime - trade.EntryTime);
                    negativeDrift += trade.NegativeDrift;
                    negativeDriftTime += (trade.NegativeDriftTime - trade.EntryTime);
                }
            }
            if (nTrades > 0)
            {
                exitPrice /= nTrades;
                exitTime = new TimeSpan(exitTime.Ticks / nTrades);
                positiveDrift /= nTrades;
                positiveDriftTime = new TimeSpan(positiveDriftTime.Ticks / nTrades);
                negativeDrift /= nTrades;
                negativeDriftTime = new TimeSpan(negativeDriftTime.Ticks / nTrades);
            }
            else positiveDrift = 1;
            return nTrades;
        }
        /// <summary>
        /// Static table shared by all instances; the exchange and product key used in
        /// UpdatePerformance must match the keys stored here.
        /// </summary>
        public static Dictionary<string, SymbolProperties> symbolProperties = new Dictionary<string, SymbolProperties>();
    }
}
