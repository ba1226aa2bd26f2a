/*
 * Connects the T4 API to a native library. It logs in through one static host and subscribes to
 * market depth. Price, account, position and order events go out through functions imported from
 * BWInterOp.dll, and order entry, amendment and cancellation requests come back into T4.
 * Initialize must run first because it creates the host and the log; a successful login writes
 * traders.txt, subscribes accounts and then reports login through StatusCallback. Prices cross the
 * boundary as integers: T4 ticks are divided by the market's Numerator going out and multiplied
 * back before ConvertTicks coming in. Each order event is mapped by MapOrderState, and only states
 * other than Undefined reach OrderCallback.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.IO;
using T4;
using T4.API;

namespace LorraRel
{
    /// <summary>
    /// T4InterOp
    /// </summary>
    public class T4InterOp : IT4InterOp
    { 
        /// <summary>
        /// Static, so every instance of this class shares one host. Initialize only creates it
        /// while it is null, and Shutdown disposes it and sets it back to null. Every method that
        /// reads t4Host.MarketData or t4Host.Accounts needs it to be set first.
        /// </summary>
        static private T4.API.Host t4Host = null;
        /// <summary>
        /// Created by the first Initialize and set to null by Shutdown. The login handlers and
        /// Account_PositionUpdate check it for null; the other methods assume it exists.
        /// </summary>
        Logging log = null;
        /// <summary>
        /// Set on every Initialize call. It is the folder for the activity log and for traders.txt,
        /// which is built by plain string concatenation with a backslash.
        /// </summary>
        string apiDirectory;

        //
        // T4 market data, status and order callbacks into the native BWInterOp.dll
        // 
        [DllImport("BWInterOp.dll", EntryPoint="StatusCallback")]
        public static extern int StatusCallback(int evCode, string message, int messageLength);        

        /// <summary>
        /// Initialize passes the code 4 with the exception message when creating the host fails.
        /// </summary>
        [DllImport("BWInterOp.dll", EntryPoint="ExceptionCallback")]
        public static extern int ExceptionCallback(int evCode, string text);

        /// <summary>
        /// Each of the four arrays has Book.Levels entries. Prices are integer ticks divided by the
        /// market Numerator, and levels with no data stay 0.
        /// </summary>
        [DllImport("BWInterOp.dll", EntryPoint="PriceUpdateCallback")]
        public static extern int PriceUpdateCallback(string symbol, int lastPrice, int lastTime, int lastSize,
                                                     int[] bidPrice, int[] bidSize, int[] askPrice, int[] askSize);
        
        /// <summary>
        /// Each string is followed by its length, which the caller takes from the string's Length
        /// property.
        /// </summary>
        [DllImport("BWInterOp.dll", EntryPoint="AccountCallback")]
        public static extern int AccountCallback(string account, int aLength,
                                                 string accountBalance, int abLength);

        /// <summary>
        /// Called with isStartOfDay true for each overnight trade (netPos then carries a signed
        /// trade size) and false for the aggregate position with its buys and sells.
        /// </summary>
        [DllImport("BWInterOp.dll", EntryPoint="PositionCallback")]
        public static extern int PositionCallback(string account, int aLength,
                                                  string accountBalance, int abLength,
                                                  string exchange, int eLength,
                                                  string product, int pLength,
                                                  string symbol, int sLength, 
                                                  bool isStartOfDay, int price, 
  					          int netPos, int buys, int sells);

        /// <summary>
        /// orderID receives the order's UniqueID and origOrderID receives its Tag. price and price2
        /// are stop/limit values already divided by Numerator, as CreateDLLOrder sets them.
        /// </summary>
        [DllImport("BWInterOp.dll", EntryPoint="OrderCallback")]
        public static extern int OrderCallback(string account, int aLength,
                                               string exchange, int eLength,
                                               string product, int pLength,
                                               string symbol, int sLength,
                                               string orderID, int oLength,
                                               string origOrderID, int ooLength,
                                               string userName, int uLength,
                                               DLLTradeTypes tradeType, DLLOrderTypes orderType, 
                                               DLLOrderStates orderState, 
                                               int price, int price2, int lots, 
                                               int nFilled, int lastTradePrice, 
                                               int fillPrice, int fillSize, 
                                               int averagePrice, int timeStamp, bool isFill,
                                               string info, int iLength);
        /// <summary>
        /// Initialize
        /// </summary>
        /// <param name="firm"></param>
        /// <param name="isLive"></param>
        /// <param name="userName"></param>
        /// <param name="password"></param>
        /// <returns></returns>
        public bool Initialize(string firm, bool isLive, string userName, string password, string _apiDirectory)
        {
            // rc stays true when a host already exists. A later call with a different isLive keeps
            // the existing host and still returns true.
            bool rc = true;
            // Overwritten on every call, even when the log and host already exist, so traders.txt
            // goes to the folder given by the latest call.
            apiDirectory = _apiDirectory;
            // The log is created only once; after Shutdown sets it to null, the next Initialize
            // creates a new one.
            if (log == null)
                log = new Logging(apiDirectory, "t4APIActivity.log", "Initializing T4 API " + DateTime.Now.ToShortDateString() + System.Environment.NewLine, "T4");
	    // Only the first call after start-up or after Shutdown builds a host. Otherwise the firm,
	    // user and password arguments are ignored.
	    if (t4Host == null)
	    {
                // isLive chooses the server type and the licence string passed to the host; the
                // rest of the construction is the same.
                if (isLive)
                {
                    log.LogMessage("Creating live T4 connection, firm=" + firm + ", username=" + userName);
                    try
                    {
                        // Login runs asynchronously from here on: the outcome arrives later
                        // through T4Host_LoginSuccess or T4Host_LoginFailure, not through rc.
                        t4Host = new T4.API.Host(T4.APIServerType.Live, "YOUR_T4_APP_NAME", "YOUR_T4_LIVE_APP_LICENSE", firm, userName, password);
                        log.LogMessage("Successfully created live T4 connection");
                    }
                    catch (Exception e)
                    {
                        log.LogMessage("Failed to create live T4 connection, msg=" + e.Message);
                        // The failure is reported to the native side as well as logged, and t4Host
                        // stays null, so the handler attach below is skipped.
                        ExceptionCallback(4, e.Message);
                        rc = false;
                    }
                }
                else
                {
                    log.LogMessage("Creating sim T4 connection, firm=" + firm + ", username=" + userName);
                    try
                    {
                        t4Host = new T4.API.Host(T4.APIServerType.Simulator, "YOUR_T4_APP_NAME", "YOUR_T4_SIM_APP_LICENSE", firm, userName, password);
                        log.LogMessage("Successfully created sim T4 connection");
                    }
                    catch (Exception e)
                    {
                        log.LogMessage("Failed to create sim T4 connection, msg=" + e.Message);
                        ExceptionCallback(4, e.Message);
                        rc = false;
                    }
                }

                // If construction threw, t4Host is still null and no login handlers are attached,
                // so a later Initialize retries from the start.
                if (t4Host != null)
                {
                    // Attached right after construction. This runs only when a new host is built,
                    // so each host gets each handler once.
                    t4Host.LoginSuccess += new T4.API.Host.LoginSuccessEventHandler(T4Host_LoginSuccess);
                    t4Host.LoginFailure += new T4.API.Host.LoginFailureEventHandler(T4Host_LoginFailure);
                }
	    }

	    return rc;
        }

        /// <summary>
        /// Always returns true. Any call that uses log or t4Host without a null check fails after
        /// this until Initialize runs again.
        /// </summary>
        public bool Shutdown()
        {
            if (log != null)
            {
                log.LogMessage("Shutting down ..");

                if (log != null)
                    log.Shutdown();
            }
            log = null;

            // Disposing the host drops the T4 connection. Because t4Host is static, this affects
            // every instance of this class.
            if (t4Host != null)
            {
                t4Host.Dispose();
            }
            t4Host = null;

            return true;
        }

        /// <summary>
        /// Always returns true, even when the market is not found or its lookup was deferred until
        /// a list download completes. Callers cannot tell from the result whether the subscription
        /// was made.
        /// </summary>
        public bool Subscribe(string exchange, string product, string symbol)
        {
            log.LogMessage("Try to Subscribe to " + exchange + "/" + symbol);
            
            // Passing true lets FindMarketID register completion handlers that call Subscribe
            // again once the contract or market list finishes downloading.
            Market market = FindMarketID(exchange, product, symbol, true);
            if (market != null)
            { 
                // Handlers are added on every successful Subscribe, so subscribing to the same
                // market twice delivers each depth event twice.
                market.MarketDepthUpdate      += new T4.API.Market.MarketDepthUpdateEventHandler (Market_MarketDepthUpdate);
                market.MarketDepthTrade       += new T4.API.Market.MarketDepthTradeEventHandler(Market_MarketDepthTrade);
                market.MarketCheckSubscription += new T4.API.Market.MarketCheckSubscriptionEventHandler(Market_MarketCheckSubscription);

                // Requests depth with all buffers and all levels. Market_MarketCheckSubscription
                // keeps at least this much when other subscribers ask.
                market.DepthSubscribe(DepthBuffer.All, DepthLevels.All);
            }
            return true;
        }
        
        /// <summary>
        /// Always returns true. Passing false to FindMarketID means no deferred retry is registered
        /// while lists are still downloading.
        /// </summary>
        public bool Unsubscribe(string exchange, string product, string symbol)
        {
            log.LogMessage("Try to Unsubscribe to " + exchange + "/" + symbol);
            
            Market market = FindMarketID(exchange, product, symbol, false);
            if (market != null)
            {
                // Removing a new delegate for the same instance and method removes one matching
                // subscription. After two Subscribe calls, one Unsubscribe leaves one handler
                // attached.
                market.MarketDepthUpdate -=  new T4.API.Market.MarketDepthUpdateEventHandler(Market_MarketDepthUpdate);
                market.MarketDepthTrade  -=  new T4.API.Market.MarketDepthTradeEventHandler(Market_MarketDepthTrade);
                market.MarketCheckSubscription -=  new T4.API.Market.MarketCheckSubscriptionEventHandler(Market_MarketCheckSubscription);

                market.DepthUnsubscribe();
            }
            return true;
        }

        /// <summary>
        /// Walks exchange, then contract, then market. An empty exchange or product matches every
        /// exchange or contract, while the symbol must match MarketID exactly. If several match,
        /// later ones in the walk replace the stored result.
        /// </summary>
        private T4.API.Market FindMarketID(string exchange, string product, string symbol, bool subscribeWhenLoaded)
        {
            // Stays null when the exchange list is incomplete, no entry matches, or the lookup is
            // deferred.
            T4.API.Market market = null;

            // Returns null while the exchange list is incomplete, so callers must treat null as
            // "not found yet" as well as "no such market". Only with subscribeWhenLoaded does a
            // list still downloading run Subscribe again once it completes.
            if (t4Host.MarketData.Exchanges.Complete)
            {
                foreach (Exchange e in t4Host.MarketData.Exchanges)
                {
                    // With exchange "", each exchange is searched in turn, and a contract list
                    // still downloading ends the exchange loop at the break below.
                    if (e.ExchangeID == exchange || exchange == "")
                    {
                        if (e.Contracts.Complete)
                        {
                            foreach (Contract c in e.Contracts)
                            {
                                if (c.ContractID == product || product == "")
                                {
                                    if (c.Markets.Complete)
                                    {
                                        foreach (Market m in c.Markets)
                                        {
                                            if (m.MarketID == symbol)
                                            {
                                                market = m;
                                                break;
                                            }
                                        }
                                    }
                                    else
                                    {
                                        log.LogMessage("Wait for markets to download for '" + c.Description + "'");
                                        // Without subscribeWhenLoaded, the break leaves the
                                        // contract loop and the lookup just returns null, as
                                        // NewOrder and Unsubscribe expect.
                                        if (!subscribeWhenLoaded) break;
                                        // Each deferred lookup's handler keeps its own request, so
                                        // several deferred lookups are all run again. Every deferral
                                        // adds another handler to the list. If Subscribe is retried
                                        // several times, the completion event can fire Subscribe
                                        // more than once.
                                        c.Markets.MarketListComplete += list => Markets_MarketListComplete(list, exchange, product, symbol);
                                        break;
                                    }
                                }
                            }
                        }
                        else
                        {
                            log.LogMessage("Wait for contracts download '" + e.Description + "'");
                            if (!subscribeWhenLoaded) break;
                            // When the contract list completes, Contracts_ContractListComplete
                            // calls Subscribe again with this request. Until then this lookup
                            // returns null.
                            e.Contracts.ContractListComplete += list => Contracts_ContractListComplete(list, exchange, product, symbol);
                            break;
                        }
                    }
                }
            }

            return market;
        }
            
        /// <summary>
        /// Sends a depth-only snapshot with zeros for last price, time and size; trades arrive
        /// through Market_MarketDepthTrade instead.
        /// </summary>
        private void Market_MarketDepthUpdate(T4.API.Market market)
        {
            // Fresh zeroed arrays on each event. Levels the book lacks stay 0: with Book.Levels of
            // 5 and three bids, bidPrice[3] and bidPrice[4] go out as 0.
            int[] bidPrice = new int[Book.Levels];
            int[] bidSize = new int[Book.Levels];
            int[] askPrice = new int[Book.Levels];
            int[] askSize = new int[Book.Levels];
            
            for(int i = 0; i < Book.Levels; ++i)
            {
                if (i < market.LastDepth.Bids.Count)
                {
                    // Integer division truncates. With Numerator 4, a bid of 10 ticks goes out as
                    // 2, so tick values not divisible by Numerator lose their remainder.
                    bidPrice[i] = market.LastDepth.Bids[i].Ticks / market.Numerator;
                    bidSize[i]  = market.LastDepth.Bids[i].Volume;
                }
                if (i < market.LastDepth.Offers.Count)
                {
                    askPrice[i] = market.LastDepth.Offers[i].Ticks / market.Numerator;
                    askSize[i]  = market.LastDepth.Offers[i].Volume;
                }
            }
            PriceUpdateCallback(market.MarketID, 0, 0, 0, bidPrice, bidSize, askPrice, askSize);
        }
        
        private void Market_MarketDepthTrade(
            T4.API.Market market,
            int lastTradeTicks,
            int lastTradeVolume,
            int lastTradeTotalVolume,
            int totalTradedVolume,
            bool dueToSpread,
            T4.BuySell penAtBidOrOffer,
            DateTime lastTradeTime
        )
        {
            // Trades flagged dueToSpread produce no callback at all, not even a depth update.
            if (dueToSpread == false)
            {
                int[] bidPrice = new int[Book.Levels];
                int[] bidSize = new int[Book.Levels];
                int[] askPrice = new int[Book.Levels];
                int[] askSize = new int[Book.Levels];
                                
                // Turns the trade time into the integer time format that the native side receives
                // as lastTime.
                int et  = Book.ConvertToPlatformET(lastTradeTime);
                // The last trade price uses the same truncating Ticks / Numerator scaling as the
                // book levels below.
                int p   = lastTradeTicks/market.Numerator;
                
                // Copies the same depth snapshot as Market_MarketDepthUpdate, so each trade
                // callback carries the current book along with the trade.
                for(int i = 0; i < Book.Levels; ++i)
                {
                    if (i < market.LastDepth.Bids.Count)
                    {
                        bidPrice[i] = market.LastDepth.Bids[i].Ticks / market.Numerator;
                        bidSize[i]  = market.LastDepth.Bids[i].Volume;
                    }
                    if (i < market.LastDepth.Offers.Count)
                    {
                        askPrice[i] = market.LastDepth.Offers[i].Ticks / market.Numerator;
                        askSize[i]  = market.LastDepth.Offers[i].Volume;
                    }
                }
                PriceUpdateCallback(market.MarketID, p, et, lastTradeVolume, bidPrice, bidSize, askPrice, askSize);
            }
        }
        
        /// <summary>
        /// Raised when the subscription level is rechecked. It widens whatever level is requested
        /// (penDepthBuffer and penDepthLevels, passed by reference) so this client's All/All
        /// request is kept.
        /// </summary>
        private void Market_MarketCheckSubscription(T4.API.Market market, ref T4.DepthBuffer penDepthBuffer, ref T4.DepthLevels penDepthLevels)
        {
            // DepthSubscribeAtLeast keeps the larger of the two requests, so this client's buffer
            // and level needs never drop below All/All.
            penDepthBuffer = market.DepthSubscribeAtLeast(T4.DepthBuffer.All, penDepthBuffer);
            penDepthLevels = market.DepthSubscribeAtLeast(T4.DepthLevels.All, penDepthLevels);
        }

        /// <summary>
        /// Only logs; the code here never attaches it to any event.
        /// </summary>
        private void Exchanges_ExchangeListComplete(ExchangeList exchangeList)
        {
            log.LogMessage("", "ExchangeList Complete");
        }

        // the pending subscription request is passed to these handlers
        // with the completed list
        void Contracts_ContractListComplete(ContractList contractList, string exchange, string product, string symbol)
        {
            log.LogMessage("", "ContractList Complete");
            Subscribe(exchange, product, symbol);
        }

        /// <summary>
        /// The last deferral step: by now the market list is complete, so Subscribe can find the
        /// market and attach depth handlers.
        /// </summary>
        void Markets_MarketListComplete(MarketList marketList, string exchange, string product, string symbol)
        {
            log.LogMessage("", "MarketList Complete");
            Subscribe(exchange, product, symbol);
        }


        /// <summary>
        /// Runs the account handler directly with the host's account list. If that list is not yet
        /// complete, it only logs and nothing else is done here.
        /// </summary>
        public void T4Host_LoginSuccess()
        {
            if (log != null)
                log.LogMessage("LoginSuccess");
            
            Accounts_AccountListComplete(t4Host.Accounts);
        }

        /// <summary>
        /// Only logs; no callback goes to the native side on login failure, so it receives no
        /// StatusCallback.
        /// </summary>
        public void T4Host_LoginFailure(LoginResult result)
        {
            if (log != null)
                log.LogMessage("LoginFailure - verify that username, password and firm is correct AND that the platform is permissioned");
        }
        
        /// <summary>
        /// Writes traders.txt, subscribes each account once and then reports login to the native
        /// side. The status callback is the last step and runs only when the whole file was
        /// written.
        /// </summary>
        public void Accounts_AccountListComplete(AccountList accountList)
        {
            StreamWriter traderFile = null;
            // An incomplete list only logs "Not Complete"; nothing here retries later.
            if (accountList.Complete == true)
            {
                log.LogMessage("AccountListEvent - Complete");

                // Paths are joined by hand with a backslash, so apiDirectory should not end in
                // one.
                string name = apiDirectory + "\\traders.txt";

                try
                {
                    // append is false, so each login replaces the file with the current account
                    // list.
                    traderFile = new StreamWriter(name, false);
                    
                    // enumerate accounts and write them to the traders.txt file
                    foreach (T4.API.Account account in accountList)
                    {
                        // One line per account in the form [accountNumber,11], written for
                        // subscribed and unsubscribed accounts alike.
                        traderFile.WriteLine("[" + account.AccountNumber + ",11]");

                        // Accounts already subscribed keep their existing handlers, so a second
                        // pass through this method does not add duplicate order or position
                        // handlers.
                        if (account.Subscribed == false)
                        {
                            account.Subscribe();

                            account.OrderAdded    += new Account.OrderAddedEventHandler(Account_OrderAdded);
                            account.OrderFill     += new Account.OrderFillEventHandler(Account_OrderFill);
                            account.OrderRemoved  += new Account.OrderRemovedEventHandler(Account_OrderRemoved);
                            account.OrderUpdate   += new Account.OrderUpdateEventHandler(Account_OrderUpdate);
                            account.PositionUpdate += new Account.PositionUpdateEventHandler(Account_PositionUpdate);
                        }
                    }
                    // Closed before the status callback, so traders.txt is complete once the
                    // native side learns of the login.
                    traderFile.Close();
                    // The message is empty with length 0; the status code alone signals the login.
                    StatusCallback((int)StatusCallbackCodes.LoginSuccess, "", 0);
                }
                catch
                {
                    log.LogMessage("Failed to create account file '" + name + "'");
                }
            }
            else
            {
                log.LogMessage("AccountListEvent - Not Complete");
            }
        }

        /// <summary>
        /// Only logs each position's net. The shown code never attaches this handler; the
        /// per-account Account_PositionUpdate sends the native callback.
        /// </summary>
        public void Accounts_PositionUpdate(AccountList.PositionUpdateList updateList)
        {
            foreach (Position position in updateList)
            {
                log.LogMessage("PositionUpdate: " + position.Market.MarketID + " Pos= " + position.Net.ToString());
            }
        }

        /// <summary>
        /// Each order in the batch is reported as a non-fill with an info tag naming the event.
        /// MapOrderState decides whether it reaches the native side.
        /// </summary>
        public void Account_OrderAdded(Account account, Position position, T4.API.OrderList.UpdateList updateList)
        {
            foreach (Order order in updateList)
            {
                DoOrderCallback(order, null, false, "OrderAdded");
            }
        }

        /// <summary>
        /// Same path as Account_OrderAdded. The order's current Change value, not the event name,
        /// sets the state sent.
        /// </summary>
        public void Account_OrderUpdate(Account account, Position position, T4.API.OrderList.UpdateList updateList)
        {
            foreach (Order order in updateList)
            {
                DoOrderCallback(order, null, false, "OrderUpdate");
            }
        }
        
        /// <summary>
        /// Removal itself adds no state. Orders whose Change maps to Undefined are logged but not
        /// sent.
        /// </summary>
        public void Account_OrderRemoved(Account account, Position position, T4.API.OrderList.UpdateList updateList)
        {
            foreach (Order order in updateList)
            {
                DoOrderCallback(order, null, false, "OrderRemoved");
            }
        }

        /// <summary>
        /// The only live handler that passes a trade. This fills in the fill price, size, average
        /// price and time from the trade.
        /// </summary>
        public void Account_OrderFill(Account account, Position position, Order order, Order.Trade trade)
        {
            DoOrderCallback(order, trade, true, "OrderFill");
        }

        /// <summary>
        /// Sends live position changes with isStartOfDay false and the same price scaling as
        /// EnumerateAllPositionsAndOrders.
        /// </summary>
        public void Account_PositionUpdate(Account account, Position position)
        {
            if (log != null)
                log.LogMessage("PositionUpdate: Account=" + account.AccountNumber + ", Market=" + position.MarketID + ", Net=" + position.Net.ToString());            
            
            // Because the callback is inside this log check, no position update goes to the native
            // side after Shutdown or before the first Initialize.
            if (log != null)
            {
                // The balance travels as text built with ToString, so its format follows the
                // current culture.
                string accountBalance = account.Balance.ToString();

                PositionCallback(
                    account.AccountNumber, account.AccountNumber.Length, accountBalance, accountBalance.Length, 
                    position.Market.ExchangeID, position.Market.ExchangeID.Length, 
                    position.Market.ContractID, position.Market.ContractID.Length, position.MarketID, position.MarketID.Length,
                    false, (int)position.AverageOpenTicks/position.Market.Numerator, position.Net, position.Buys, position.Sells
                );
            }
        }

        /// <summary>
        /// Does not block: it checks once and returns true only if every account reports Complete.
        /// With no accounts it returns true.
        /// </summary>
        public bool WaitForPositionsAndOrdersToLoad()
        {
            bool allComplete = true;

            log.LogMessage("Wait for Positions and Orders to Load");

            foreach(T4.API.Account account in t4Host.Accounts)
            {
                if (account.Complete == false)
                {
                    allComplete = false;
                    break;
                }
            }

            return allComplete;
        }

        /// <summary>
        /// Replays the full account state to the native side. For each account it sends an
        /// AccountCallback; for each position it sends overnight trades as start-of-day entries,
        /// then the aggregate position, then the day's orders and fills in time order. It returns
        /// true if any position was found.
        /// </summary>
        public bool EnumerateAllPositionsAndOrders()
        {
            int price, size, netPos;

            bool hasState = false;
            string accountBalance;

            // Reused for each position and cleared at the end of each one, so sorting never mixes
            // orders from different positions.
            SortedList<DateTime, Order> Orders = new SortedList<DateTime, Order>();

            log.LogMessage("Enumerate All Positions and Orders");

            foreach (T4.API.Account account in t4Host.Accounts)
            {
                    log.LogMessage("Enumerate Account: " + account.AccountNumber);

                    accountBalance = account.Balance.ToString();
                    AccountCallback(account.AccountNumber, account.AccountNumber.Length, accountBalance, accountBalance.Length);
                    foreach(T4.API.Position position in account.Positions)
                    {
                        //
                        // loop thru all orders in a position and sort by order.Time
                        // then for each order, build 'overnight trades' from any
                        // stops, then build any real trades entered during the day.
                        // necessary to maintain a cumulative position and calc price
                        //
                        // two orders from the same session might have the same
                        // order.Time, so the key is moved on until it is unique
                        //
                        foreach (Order order in position.Orders)
                        {
                            // Sorting by time with collisions moved on: two orders both at time T
                            // get keys T and T plus 1 ms, a third T plus 2 ms, so none is dropped.
                            DateTime key = order.Time;
                            while (Orders.ContainsKey(key))
                                key = key.AddMilliseconds(1);
                            Orders.Add(key, order);
                        }

                        log.LogMessage("Enumerate Position: " + position.MarketID 
                                       + ", Net=" + position.Net.ToString() 
                                       + ", Buys=" + position.Buys.ToString() 
                                       + ", Sells=" + position.Sells.ToString());
                        foreach (Order order in Orders.Values)
                        {
                            // These values are overwritten below before they are sent, so only the
                            // trade-based values reach the overnight callback.
                            price = (int)position.AverageOpenTicks/order.Market.Numerator;
                            netPos = position.Net;
                            // Only overnight orders build start-of-day entries here; all other
                            // orders are sent after the aggregate position.
                            if (order.PriceType == T4.PriceType.OverNight)
                            {
                                //
                                // loop thru all the overnight trades for this order
                                //
                                foreach (Order.Trade trade in order.Trades.Trades)
                                {
                                    log.LogMessage("Enumerate Overnight Trade: " + order.MarketID 
                                                   + ", Price=" + trade.Ticks 
                                                   + ", Size=" + trade.Volume.ToString());
                                    // Each overnight trade is sent at its own price. A buy of 3
                                    // goes out as size 3, a sell of 3 as -3; any other side sends
                                    // 0.
                                    price = trade.Ticks/order.Market.Numerator;
                                    size = 0;
                                    if (order.BuySell == T4.BuySell.Buy)
                                    {
                                        size = trade.Volume;
                                    }
                                    else if (order.BuySell == T4.BuySell.Sell)
                                    {
                                        size = -1 * trade.Volume;
                                    }
                                
                                    // isStartOfDay is true and buys and sells are 0 here; the
                                    // signed trade size travels in the netPos parameter.
                                    PositionCallback(
                                        account.AccountNumber,
                                        account.AccountNumber.Length, accountBalance, accountBalance.Length,
                                        position.Market.ExchangeID, position.Market.ExchangeID.Length, 
                                        position.Market.ContractID, position.Market.ContractID.Length, position.MarketID, position.MarketID.Length,
                                        true, price, size, 0, 0
                                    );
                                }
                            }
                        }

                        log.LogMessage("Enumerate Position: " + position.MarketID + ", Net=" + position.Net.ToString());                        
                        // The aggregate position is sent after its overnight trades, at the
                        // average open price scaled like the other prices, with the real buys and
                        // sells.
                        price = (int)position.AverageOpenTicks/position.Market.Numerator;
                        netPos = position.Net;

                        PositionCallback(
                            account.AccountNumber,
                            account.AccountNumber.Length, accountBalance, accountBalance.Length,
                            position.Market.ExchangeID, position.Market.ExchangeID.Length, 
                            position.Market.ContractID, position.Market.ContractID.Length, position.MarketID, position.MarketID.Length,
                            false, price, netPos, position.Buys, position.Sells
                        );
                        
                        // Set once at least one position has been enumerated; accounts without
                        // positions leave it false.
                        hasState = true;
                        foreach (Order order in Orders.Values)
                        {
                            if (order.PriceType != T4.PriceType.OverNight)
                            {
                                // The order itself is sent first as a non-fill, then each of its
                                // trades as a fill, so the native side sees the order before its
                                // fills.
                                DoOrderCallback(order, null, false, "EnumerateOrder");
                                
                                foreach (Order.Trade trade in order.Trades.Trades)
                                {
                                    DoOrderCallback(order, trade, true, "EnumerateFill");
                                }
                            }
                        }
                        Orders.Clear();
                    }
            }
            return hasState;
        }
        
        /// <summary>
        /// Builds all values for OrderCallback from the order and, when given, one trade. The event
        /// time is the order time unless a trade supplies its own. It always logs, but calls the
        /// native side only for mapped states.
        /// </summary>
        private void DoOrderCallback(Order order, Order.Trade trade, 
            bool isFill, string info)
        {
            string marketID;
            string uniqueID;
            int price, price2, lots, nFilled;
            int lastTradePrice, fillPrice, fillSize;
            int fill_ET, avgPrice;
            DLLTradeTypes tType;
            DLLOrderTypes oType;
            DLLOrderStates oState;

            marketID = order.MarketID;
            uniqueID = order.UniqueID;

            // Default event time. When a trade is passed, this is replaced by the trade's time
            // further down.
            fill_ET =Book.ConvertToPlatformET(order.Time);

            // Fills side, order type, state, scaled stop/limit prices, lots and filled volume in
            // one call, so the state here comes from MapOrderState.
            CreateDLLOrder(order, out tType, out oType, out oState,
                           out price, out price2, out lots, out nFilled);

            // A non-fill call sends zero fill price, fill size and average price.
            fillPrice = 0;
            fillSize = 0;
            avgPrice  =0;
            // The last traded price is divided by Numerator like the other prices.
            lastTradePrice = order.Market.LastDepth.LastTradeTicks / order.Market.Numerator;

            if(trade != null)
            {
                fillPrice = trade.Ticks / order.Market.Numerator;
                fillSize = trade.Volume;
                try
                {
                    // The average fill is also divided by Numerator. If
                    // AverageFillTicks throws, the exception is logged and the average stays 0.
                    avgPrice = (int)order.Trades.AverageFillTicks() / order.Market.Numerator;
                }
                catch(Exception e)
                {
                    log.LogMessage(info + ": ID=" + order.Tag + ", fill resulted in exception=" + e.Message);
                }
                // Fill events are stamped with the trade's time, not the order's.
                fill_ET =Book.ConvertToPlatformET(trade.Time);
            }
            
            log.LogMessage(info 
                + ": ID=" + order.Tag 
                + ", Status=" + order.Status 
                + ", Change=" + order.Change 
                + ", RespPend=" + order.ResponsePending 
                + ", DLLStatus=" + oState 
                + ", Account=" + order.AccountID
                + ", MarketID=" + order.ExchangeID + "/" + order.MarketID 
                + ", TT=" + order.BuySell 
                + ", OT=" + order.PriceType 
                + ", Price=" + order.CurrentLimitTicks.ToString()
                + ", Stop=" + order.CurrentStopTicks.ToString()
                + ", IsFill=" + isFill.ToString() 
                + ((trade!=null) ? ", FillPrice=" + fillPrice.ToString() + "(" + trade.Ticks + ")" + ", FillSize=" + trade.Volume.ToString() :"") 
                + ", Lots=" + order.CurrentVolume.ToString() + "(" + order.TotalFillVolume.ToString() + ")"
                + ", Detail=" + order.StatusDetail
                + ", UniqueID=" + order.UniqueID);
            
            // Undefined covers every order change that MapOrderState does not map, so those events
            // are only logged and never sent.
            if (oState != DLLOrderStates.Undefined)
            {
                OrderCallback(
                    order.Account.AccountNumber,
                    order.Account.AccountNumber.Length,
                    order.Market.ExchangeID, order.Market.ExchangeID.Length,
                    order.Market.ContractID, order.Market.ContractID.Length,
                    marketID, marketID.Length,
                    uniqueID, uniqueID.Length,
                    order.Tag, order.Tag.Length,
                    order.Username, order.Username.Length,
                    tType, oType, oState, price, price2, lots, 
                    nFilled, lastTradePrice, fillPrice, fillSize, 
                    avgPrice, fill_ET, isFill,
                    order.StatusDetail, order.StatusDetail.Length
                );
            }
        }
        
        /// <summary>
        /// Translates T4 side and price type to the enums of the native side. Prices are divided by
        /// Numerator: Stop sends the stop price, StopLimit sends stop then limit, and Market and
        /// Limit send the limit price.
        /// </summary>
        private void CreateDLLOrder(Order order, 
                                 out DLLTradeTypes tType, 
                                 out DLLOrderTypes oType,
                                 out DLLOrderStates oState,
                                 out int price, out int price2, 
                                 out int lots, out int nFilled)
        {
            switch (order.BuySell)
            {
                case T4.BuySell.Buy:
                {
                    tType = DLLTradeTypes.Long;
                    break;
                }
                case T4.BuySell.Sell:
                {
                    tType = DLLTradeTypes.Short;
                    break;
                }
                // Any side other than Buy or Sell, such as StoreOnly, maps to Undefined.
                default:
                {
                    tType = DLLTradeTypes.Undefined;
                    break;
                }
            }
        
            switch (order.PriceType)
            {
                case T4.PriceType.Market:
                {
                    oType = DLLOrderTypes.Market;
                    // Market orders also report CurrentLimitTicks as price, scaled like a limit
                    // order.
                    price = order.CurrentLimitTicks / order.Market.Numerator;
                    price2 = 0;
                    break;
                }
                case T4.PriceType.Limit:
                {
                    oType = DLLOrderTypes.Limit;
                    price = order.CurrentLimitTicks / order.Market.Numerator;
                    price2 = 0;
                    break;
                }
                case T4.PriceType.Stop:
                {
                    oType = DLLOrderTypes.Stop;
                    price = order.CurrentStopTicks / order.Market.Numerator;
                    price2 = 0;
                    break;
                }
                case T4.PriceType.StopLimit:
                {
                    oType = DLLOrderTypes.StopLimit;
                    // For StopLimit, price is the stop and price2 the limit. NewOrder and
                    // AmendOrder read the two arguments in the same order.
                    price = order.CurrentStopTicks / order.Market.Numerator;
                    price2 = order.CurrentLimitTicks / order.Market.Numerator;
                    break;
                }
                // Unrecognised price types send both prices as 0.
                default:
                { 
                    oType = DLLOrderTypes.Undefined;
                    price2 = price = 0;
                    break;
                }
            }
            // lots is the current order volume and nFilled the total filled so far;
            // GetCompleteState compares the same two values.
            oState = MapOrderState(order);
            lots = order.CurrentVolume;
            nFilled = order.TotalFillVolume;
        }
        
        /// <summary>
        /// Maps each T4 order change, sometimes with status or pending response, to one native
        /// state. A change not listed, or one of the link, modify, revision-rejected and rejecting
        /// cases, returns Undefined, and DoOrderCallback does not send it.
        /// </summary>
        private DLLOrderStates MapOrderState(Order order)
        {
            DLLOrderStates oState = DLLOrderStates.Undefined;
            switch (order.Change)
            {
                case T4.OrderChange.SubmissionSuccess:
                {                
                    oState = DLLOrderStates.Working;
                    break;
                }
                // A revision that succeeded can still carry a Rejected status; that status decides
                // between Rejected and Working.
                case T4.OrderChange.RevisionSuccess:
                {                
                    if (order.Status == T4.OrderStatus.Rejected)
                        oState = DLLOrderStates.Rejected;
                    else
                        oState = DLLOrderStates.Working;
                    break;
                }
                case T4.OrderChange.PullRejected:
                {                
                    oState = DLLOrderStates.Rejected;
                    break;
                }
                case T4.OrderChange.PullSent:
                {                
                    oState = DLLOrderStates.Pending;
                    break;
                }
                case T4.OrderChange.PullSuccess:
                {                
                    // A pull on an order with no fills is Cancelled. A pull after a partial fill,
                    // such as 3 of 10, is BalanceCancelled.
                    if (order.TotalFillVolume == 0)
                        oState = DLLOrderStates.Cancelled;
                    else
                        oState = DLLOrderStates.BalanceCancelled;

                    break;
                }
                case T4.OrderChange.CurlOpenAdded:
                {
                    oState = DLLOrderStates.Working;
                    break;
                }
                case T4.OrderChange.CurlOpenRejected:
                {                
                    if (order.Status == T4.OrderStatus.Rejected)
                        oState = DLLOrderStates.Rejected;
                    else
                        oState = DLLOrderStates.Working;
                    break;
                }
                case T4.OrderChange.Trade:
                {
                    // A Trade change is final only when the status is Finished. Until then a
                    // partial fill keeps the order Working.
                    if (order.Status == T4.OrderStatus.Finished)
                        oState = GetCompleteState(order);
                    else
                        oState = DLLOrderStates.Working;
                    break;
                }
                case T4.OrderChange.FillReceived:
                {
                    oState = DLLOrderStates.Pending;
                    break;
                }
                // Only an open response with Acknowledge pending becomes Working; any other
                // pending value leaves Undefined, so nothing is sent.
                case T4.OrderChange.OpenReceived:
                {                
                    if(order.ResponsePending == T4.ResponsePending.Acknowledge)
                    {
                        oState = DLLOrderStates.Working;
                    }
                    break;
                }
                case T4.OrderChange.SubmissionRejected:
                {                
                    oState = DLLOrderStates.Rejected;
                    break;
                }
                case T4.OrderChange.RejectAccepted:
                {
                    oState = DLLOrderStates.Rejected;
                    break;
                }
                case T4.OrderChange.RejectCleared:
                {            	
                    oState = DLLOrderStates.Rejected;
                    break;
                }
                // Mapped only when not connected to the live server, and only for Stop or
                // StopLimit orders. On live this change stays Undefined.
                case T4.OrderChange.StopPlaced:
                {
                    if (t4Host.Server != T4.APIServerType.Live)
                    {
                        if (order.PriceType == T4.PriceType.Stop ||
                            order.PriceType == T4.PriceType.StopLimit)
                        {
                            if (order.ResponsePending == T4.ResponsePending.Reject)
                                oState = DLLOrderStates.Pending;
                            else
                                oState = DLLOrderStates.Working;
                        }
                    }
                    break;
                }
                case T4.OrderChange.SubmissionSent:
                {
                    // A submission with an empty Tag stays Undefined and is not sent, so only
                    // tagged orders report Pending.
                    if (order.Tag != "")
                        oState = DLLOrderStates.Pending;
                    break;
                }
                case T4.OrderChange.RevisionSent:
                {
                    // As with OpenReceived, only an Acknowledge pending response gives Working;
                    // otherwise the event is dropped.
                    if (order.ResponsePending == T4.ResponsePending.Acknowledge)
                        oState = DLLOrderStates.Working;
                    break;
                }
                case T4.OrderChange.TradeCompleted:
                {
                    oState = GetCompleteState(order);
                    break;
                }
                case T4.OrderChange.RevisionReport:
                {
                    oState = GetCompleteState(order);
                    break;
                }
                // Overnight fills always count as fully Filled, whatever the volumes.
                case T4.OrderChange.OvernightFill:
                {
                    oState = DLLOrderStates.Filled;
                    break;
                }
                case T4.OrderChange.CancelReport:
                {
                    oState = GetCompleteState(order);
                    break;
                }
                case T4.OrderChange.LinkModify:
                {
                    break;
                }
                case T4.OrderChange.LinkTrigger:
                {
                    break;
                }
                case T4.OrderChange.Modified:
                {
                    break;
                }
                case T4.OrderChange.RevisionRejected:
                {
                    break;
                }
                case T4.OrderChange.Rejecting:
                {
                    break;
                }
            }
            return oState;
        }
        
        /// <summary>
        /// Final state from fill volume against current volume. With 10 lots: 10 filled gives
        /// Filled, 4 filled gives BalanceCancelled, 0 filled gives Cancelled. Undefined is never
        /// returned.
        /// </summary>
        private DLLOrderStates GetCompleteState(Order order)
        {
            DLLOrderStates oState = DLLOrderStates.Undefined;
            if (order.TotalFillVolume == order.CurrentVolume)
            {
                oState = DLLOrderStates.Filled;
            }
            else
            {
                if (order.TotalFillVolume > 0)
                    oState = DLLOrderStates.BalanceCancelled;
                else
                    oState = DLLOrderStates.Cancelled;
            }
            return oState;
        }

        /// <summary>
        /// Searches every account and position, matching the identifier against either Tag or
        /// UniqueID, so the native side may use either. Returns null when nothing matches.
        /// </summary>
        private T4.API.Order FindOrder(string orderID)
        {
            T4.API.Order result = null;
            foreach (T4.API.Account a in t4Host.Accounts)
            {
                foreach (T4.API.Position p in a.Positions)
                {
                    foreach (T4.API.Order order in p.Orders)
                    {
                        if((order.Tag == orderID) || (order.UniqueID == orderID))
                        {
                            result = order;
                            break;
                        }
                    }
                }
            }
            return result;
        }
        
        /// <summary>
        /// Converts native order arguments to T4 types, finds the market without deferring, and
        /// submits for the first account whose number matches. Returns true only after submission.
        /// </summary>
        public bool NewOrder(string accountStr, 
                             string exchangeStr, string productStr, string symbolStr,
                             string tmpOrderID,
                             DLLTradeTypes tradeType, DLLOrderTypes orderType, 
                             bool isGTC, int price, int price2, int lots)
        {
            T4.API.Market market = null;
            // Trade types other than Long and Short are sent as StoreOnly, and order types other
            // than the four known ones as Undefined.
            T4.BuySell tType = T4.BuySell.StoreOnly;
            T4.PriceType oType = T4.PriceType.Undefined;
            T4.TimeType tif;
            double limit, stop, norm1, norm2;
            bool submitted = false;
            
            switch (tradeType)
            {
                case DLLTradeTypes.Long:
                    tType = T4.BuySell.Buy;
                break;
                case DLLTradeTypes.Short:
                    tType = T4.BuySell.Sell;
                break;
                default:
                    tType = T4.BuySell.StoreOnly;
                break;
            }
            switch (orderType)
            {
                case DLLOrderTypes.Market:
                    oType = T4.PriceType.Market;
                break;
                case DLLOrderTypes.Limit:
                    oType = T4.PriceType.Limit;
                break;
                case DLLOrderTypes.Stop:
                    oType = T4.PriceType.Stop;
                break;
                case DLLOrderTypes.StopLimit:
                    oType = T4.PriceType.StopLimit;
                break;
                default:
                    oType = T4.PriceType.Undefined;
                break;
            }
            // isGTC false maps to the Normal time type; no other time types are produced here.
            if (isGTC)
                tif = T4.TimeType.GoodTillCancelled;
            else
                tif = T4.TimeType.Normal;

            //
            // At this point we have the marketID (a T4 thing) and either market
            // or stop prices (not marketID), so find market based on exchange and symbol,
            // then establish the orders that way
            //
            market = FindMarketID(exchangeStr, productStr, symbolStr, false);
            // Because FindMarketID was called with false, an order for a market whose lists are
            // still downloading is refused, not queued.
            if (market != null)
            {
                // Only logged. Prices come in scaled down by Numerator, so they are multiplied
                // back to ticks first: with Numerator 4, price 250 becomes 1000 ticks before
                // ConvertTicks.
                norm1 = market.ConvertTicks(price*market.Numerator);
                norm2 = market.ConvertTicks(price2*market.Numerator);

                // If no account number matches, nothing is submitted and nothing is logged. The
                // method then returns false.
                foreach (T4.API.Account a in t4Host.Accounts)
                {
                    if (a.AccountNumber == accountStr)
                    {
                        log.LogMessage("NewOrder: ID=" + tmpOrderID + ", Account=" + accountStr + ", Market=" + exchangeStr+ "/" + symbolStr
                            + ", MarketID=" + market.MarketID + ", TT=" + tradeType.ToString()
                            + ", OT=" + orderType.ToString() + ", Price=" + price.ToString() + "(" + norm1.ToString()
                            + "), Price2=" + price2.ToString() + "(" + norm2.ToString()
                            + "), Lots=" + lots.ToString()); 
                        // Stop orders use price as the stop and no limit; StopLimit uses price as
                        // stop and price2 as limit; other types use price as the limit.
                        if (orderType == DLLOrderTypes.Stop)
                        {
                            limit = 0;
                            stop = market.ConvertTicks(price*market.Numerator);
                        }
                        else if (orderType == DLLOrderTypes.StopLimit)
                        {
                            limit = market.ConvertTicks(price2*market.Numerator);
                            stop = market.ConvertTicks(price*market.Numerator);
                        }
                        else
                        {
                            limit = market.ConvertTicks(price*market.Numerator);
                            stop = 0;
                        }

                        // tmpOrderID is passed to the submission, which lets DoOrderCallback
                        // report it later in the origOrderID slot if T4 keeps it as the order's
                        // Tag.
                        a.SubmitNewOrder(market, 
                            tType, oType, tif, lots, 
                            limit, stop, 
                            T4.OpenClose.Undefined, 
                            tmpOrderID, 0, T4.ActivationType.Immediate, "");
                        submitted = true;

                        // Only the first account with a matching number gets the order.
                        break;
                    }
                }
            }
            else
            {
                log.LogMessage("NewOrder", "did not find a market for "
                    + exchangeStr + "/" + productStr + "/" + symbolStr);
            }
            // False when the market or account is not found, so nothing was submitted.
            return submitted;
        }
        
        /// <summary>
        /// Revises the order's lots and prices. The current PriceType of the order, not any
        /// argument, decides how price and price2 become limit and stop.
        /// </summary>
        public bool AmendOrder(string orderID, int price, int price2, int lots)
        {
            double limit, stop;
            
            // Either the Tag or the UniqueID reported through OrderCallback can be used here.
            Order order = FindOrder(orderID);
            
            if (order != null)
            {
                log.LogMessage("AmendOrder: ID=" + orderID + ", Account=" + order.AccountNumber + ", Price=" + price.ToString() + ", Price2=" + price2.ToString() + ", Lots=" + lots.ToString());
                // The split mirrors NewOrder: price is the stop for Stop and StopLimit, price2 the
                // limit for StopLimit, and price the limit otherwise.
                if (order.PriceType == T4.PriceType.Stop)
                {
                    limit = 0;
                    stop = order.Market.ConvertTicks(price*order.Market.Numerator);
                }
                else if (order.PriceType == T4.PriceType.StopLimit)
                {
                    limit = order.Market.ConvertTicks(price2*order.Market.Numerator);
                    stop = order.Market.ConvertTicks(price*order.Market.Numerator);
                }
                else
                {
                    limit = order.Market.ConvertTicks(price*order.Market.Numerator);
                    stop = 0;
                }

                // The new lots are passed along with both prices, so every amend also sets the
                // quantity.
                order.RevisePrice(lots, limit, stop, 0, "");
            }
            else
            {
                log.LogMessage("AmendOrder", "did not find orderID, ID= " + orderID); 
            }
        
            // False when the order is not found, so nothing was sent.
            return order != null;
        }

        /// <summary>
        /// Always returns true, so callers cannot tell from the result whether the order was found.
        /// Only the log shows that.
        /// </summary>
        public bool CancelOrder(string orderID)
        {
            Order order = FindOrder(orderID);
            if (order != null)
            {
                log.LogMessage("CancelOrder: ID=" + orderID + ", Account=" + order.AccountNumber + ", Limit=" + order.CurrentLimitTicks.ToString() + ", Stop=" + order.CurrentStopTicks.ToString() + ", Lots=" + order.CurrentVolume.ToString());
                // Pull requests cancellation; the outcome reaches the native side later through
                // order events mapped by MapOrderState, such as PullSuccess or PullRejected.
                order.Pull();
            }
            else
            {
                log.LogMessage("CancelOrder", "did not find orderID, ID= " + orderID);
            }
            return true;
        }
   }
}
