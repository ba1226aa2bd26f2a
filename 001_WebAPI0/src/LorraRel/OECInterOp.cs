/*
 * Connects a trading client library to a native library and relays trading data between the two in
 * both directions. Initialize creates the client, hooks its events and connects. When login
 * completes, the accounts are written to traders.txt, status codes go to the native side and
 * earlier subscriptions are restored. Subscribe starts an asynchronous symbol lookup; its reply
 * subscribes ticks and depth and adds a Book to subscribedSymbols, which the depth handler reads
 * under a lock before calling PriceUpdateCallback. Order and fill events, and
 * EnumerateAllPositionsAndOrders, go through DoOrderCallback, CreateDLLOrder and MapOrderState to
 * become OrderCallback calls. NewOrder, AmendOrder and CancelOrder work the other way, and prices
 * cross the boundary as integers through Book.ConvertToTicks and Book.ConvertToPrice.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace LorraRel
{
    public partial class OECInterOp: IOECInterOp 
    {
        /// <summary>
        /// Each extern below forwards to an exported function of BWInterOp.dll under the same entry
        /// point name. Most string arguments go with an explicit length argument, and every price
        /// goes as an int produced by Book.ConvertToTicks.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("BWInterOp.dll", EntryPoint = "StatusCallback")]
        public static extern int StatusCallback(int evCode, string message, int messageLength);
        /// <summary>
        /// ExceptionCallback takes an event code and text without a length argument, unlike the
        /// other string-carrying callbacks.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("BWInterOp.dll", EntryPoint = "ExceptionCallback")]
        public static extern int ExceptionCallback(int evCode, string text);
        /// <summary>
        /// oecClient_OnDOMChanged passes the book's four bid and ask arrays here, with zeros for
        /// last price, last time and last size.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("BWInterOp.dll", EntryPoint = "PriceUpdateCallback")]
        public static extern int PriceUpdateCallback(string symbol, int lastPrice, int lastTime, int lastSize, int[] bidPrice, int[] bidSize, int[] askPrice, int[] askSize);
        /// <summary>
        /// EnumerateAllPositionsAndOrders passes the account name and the account's summed balance
        /// cash, formatted as text.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("BWInterOp.dll", EntryPoint = "AccountCallback")]
        public static extern int AccountCallback(string account, int aLength, string accountBalance, int abLength);
        /// <summary>
        /// EnumerateAllPositionsAndOrders calls this with isStartOfDay true for an overnight
        /// position, where buys and sells are 0. It calls it with isStartOfDay false for the
        /// current net position, its average price and the day's buy and sell totals.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("BWInterOp.dll", EntryPoint = "PositionCallback")]
        public static extern int PositionCallback(
            string account, int aLength,
            string accountBalance, int abLength,
            string exchange, int eLength,
            string product, int pLength,
            string symbol, int sLength,
            bool isStartOfDay, int price, int netPos, int buys, int sells); 
        /// <summary>
        /// Every argument comes from DoOrderCallback. Prices are in ticks, timeStamp comes from
        /// Book.ConvertToPlatformET, and the final info string is always sent empty with length 0.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("BWInterOp.dll", EntryPoint = "OrderCallback")]
        public static extern int OrderCallback(
            string account, int aLength,
            string exchange, int eLength,
            string product, int pLength,
            string symbol, int sLength,
            string orderID, int oLength,
            string origOrderID, int ooLength,
            string userName, int uLength,
            DLLTradeTypes tradeType, DLLOrderTypes orderType, DLLOrderStates orderState,
            int price, int price2, int lots, int nFilled, int lastTradePrice, int fillPrice, int fillSize, int averagePrice, 
            int timeStamp, bool isFill, 
            string info, int iLength);


        /// <summary>
        /// Returns true when hooking the handlers and calling Connect raised no exception. Whether
        /// login worked is reported later through oecClient_OnLoginComplete or
        /// oecClient_OnLoginFailed, which send status codes to the native side. Each call replaces
        /// oecClient with a new client, but an open log is kept.
        /// </summary>
        public bool Initialize(string userName, string password, string primaryServer, string priceServer, string tradeServer, string _apiDirectory, string uuid)
        {
            bool retVal = true;
            // apiDirectory must be set before the log is created and before ProcessAccounts builds
            // the traders.txt path from it.
            apiDirectory = _apiDirectory;

            oecClient = new OEC.API.OECClient();
            // A log is created only when none exists. Shutdown sets log to null, so a later
            // Initialize opens a fresh one.
            if (log == null) { log = new Logging(this.apiDirectory, "OECAPIActivity.log", "Initializing OEC API " + DateTime.Now.ToShortDateString() + Environment.NewLine, "OEC"); }
            // The handlers are attached before Connect, so events raised by the connection reach
            // this class from the start.
            try
            {
                //events
                oecClient.OnLoginComplete += new OEC.API.OnLoginCompleteEvent(this.oecClient_OnLoginComplete);
                oecClient.OnLoginFailed += new OEC.API.OnLoginFailedEvent(this.oecClient_OnLoginFailed);
                oecClient.OnDisconnected += new OEC.API.OnDisconnectedEvent(this.oecClient_OnDisconnected);
                oecClient.OnCommandUpdated += new OEC.API.OnCommandUpdatedEvent(this.oecClient_OnCommandUpdated);
                oecClient.OnOrderConfirmed += new OEC.API.OnOrderConfirmedEvent(this.oecClient_OnOrderConfirmed);
                oecClient.OnOrderFilled += new OEC.API.OnOrderFilledEvent(this.oecClient_OnOrderFilled);
                oecClient.OnOrderStateChanged += new OEC.API.OnOrderStateChangedEvent(this.oecClient_OnOrderStateChanged);
                oecClient.OnDetailedPositionChanged += new OEC.API.OnPositionChangedEvent(this.oecClient_OnDetailedPositionChanged);
                oecClient.OnAccountSummaryChanged += new OEC.API.OnAccountSummaryChangedEvent(this.oecClient_OnAccountSummaryChanged);
                oecClient.OnAvgPositionChanged += new OEC.API.OnPositionChangedEvent(this.oecClient_OnAvgPositionChanged);
                oecClient.OnBalanceChanged += new OEC.API.OnBalanceChangedEvent(this.oecClient_OnBalanceChanged);
                oecClient.OnSymbolLookupReceived += new OEC.API.OnSymbolLookupEvent(this.oecClient_OnSymbolLookupReceived);
                // oecClient_OnPriceTick and oecClient_OnPriceChanged have empty bodies, so prices
                // reach the native side only through depth changes.
                oecClient.OnPriceTick += new OEC.API.OnPriceChangedEvent(this.oecClient_OnPriceTick);
                oecClient.OnPriceChanged += new OEC.API.OnPriceChangedEvent(this.oecClient_OnPriceChanged);
                oecClient.OnTicksReceived += new OEC.API.OnTicksReceivedEvent(this.oecClient_OnTicksReceived);
                oecClient.OnDOMChanged += new OEC.API.OnDOMChangedEvent(this.oecClient_OnDOMChanged);
                oecClient.OnError += new OEC.API.OnErrorEvent(this.oecClient_OnError);
                oecClient.OnLoggedUserClientsChanged += new OEC.API.OnLoggedUserClientsChangedEvent(this.oecClient_OnLoggedUserClientsChanged);
                oecClient.OnMarginCalculationCompleted += new OEC.API.OnMarginCalculationCompletedEvent(this.oecClient_OnMarginCalculationCompleted);

                //Connect and Login

                oecClient.UUID = uuid;
                // Connects to tradeServer on the fixed port 9200 with the given credentials.
                oecClient.Connect(tradeServer, 9200, userName, password, true);
                // This only means Connect returned without throwing; the login outcome comes
                // through the event handlers.
                LogMessage("Init", "OEC Server found.");
            }
            catch (Exception E)
            {
                // Any exception from attaching handlers or connecting is logged and turned into a
                // false return. oecClient stays assigned to the new client.
                LogMessage("Init", "Connect failed: "+ E.Message);
                retVal = false;
            }

            return retVal;
        }
        private void oecClient_OnLoggedUserClientsChanged(OEC.API.LoggedUserClientList loggedUserClientList)
        {
            // The list of logged-in clients is not inspected; the event is only logged.
            LogMessage("OnLoggedUserClientsChanged", "");
        }
        private void oecClient_OnError(Exception ex)
        {
            // Client errors are logged only; nothing is sent to the native side.
            LogMessage("OnError", "Error Msg=" + ex.Message);
        }

        private void oecClient_OnDisconnected(bool unexpected)
        {
            // subscribedSymbols is left as it is, so oecClient_OnLoginComplete can restore the
            // subscriptions after the next login.
            LogMessage("OnDisconnected", "Disconnected, unexpected=" + unexpected.ToString());
            StatusCallback((int)StatusCallbackCodes.Disconnected, "", 0);
        }

        private void oecClient_OnLoginFailed(OEC.Data.FailReason reason)
        {
            LogMessage("OnLoginFailed", "LoginFailure - verify that username, password is correct AND that the platform is permissioned, msg=" + reason);
            // The reason's text and its length are sent with the LoginFailure code.
            StatusCallback((int)StatusCallbackCodes.LoginFailure, reason.ToString(), reason.ToString().Length);
        }

        /// <summary>
        /// Runs in this order: Connected status, the traders.txt rewrite, then LoginSuccess status.
        /// This way the accounts file exists before the native side is told that login succeeded.
        /// Each remembered symbol is then subscribed again. Existing Book objects are kept, so
        /// depth updates continue into the same books.
        /// </summary>
        private void oecClient_OnLoginComplete()
        {
            LogMessage("OnLoginComplete", "Login Success");
            StatusCallback((int)StatusCallbackCodes.Connected, "", 0);
            ProcessAccounts();
            StatusCallback((int)StatusCallbackCodes.LoginSuccess, "", 0);

            //Subscribe on reconnect
            bool found;
            // Each key of subscribedSymbols is matched against the client's known contracts by
            // exact symbol, and the first match is used.
            foreach (KeyValuePair<String, OECInterOp.Book> bookEntry in subscribedSymbols)
            {
                found = false;
                foreach (OEC.API.Contract contract in oecClient.Contracts)
                {
                    if (contract.Symbol == bookEntry.Key)
                    {
                        LogMessage("OnLoginComplete", "Re-subscribing to '" + bookEntry.Key + "'");
                        // Ticks are subscribed from the current UTC time, so the restored
                        // subscription starts now rather than replaying earlier ticks.
                        oecClient.SubscribeTicks(contract, DateTime.UtcNow);
                        oecClient.SubscribeDOM(contract);
                        found = true;
                        break;
                    }
                }
                // if symbol not found, search for it
                if (!found)
                {
                    LogMessage("OnLoginComplete", "Non contract found, Search and Re-subscribe to '" + bookEntry.Key + "'");
                    // For a symbol not among the known contracts, a new lookup is started.
                    // Exchange and product are passed empty, since Subscribe searches by symbol
                    // alone.
                    Subscribe("", "", bookEntry.Key);
                }
            }
        }

        private void LogMessage(String message)
        {
            // Once Shutdown has set log to null, this does nothing, so handlers that fire after
            // shutdown do not touch the closed log.
            if (log != null) 
            { 
                log.LogMessage(message); 
            }
        }

        private void LogMessage(String info, String message)
        {
            // The two-argument form follows the same null rule as the single-argument one.
            if (log != null) 
            { 
                log.LogMessage(info, message); 
            }
        }

        /// <summary>
        /// Disconnects, closes the log and always returns true. oecClient is not cleared, so a
        /// later Initialize replaces it.
        /// </summary>
        public bool Shutdown()
        {
            LogMessage("Shutting down ..");
            if (oecClient != null) { oecClient.Disconnect(); }
            if (log != null) { log.Shutdown(); }
            log = null;
            return true;
        }

        /// <summary>
        /// Rewrites traders.txt under apiDirectory with one line per account, in the form [name,1].
        /// For example, accounts X1 and X2 give the two lines [X1,1] and [X2,1].
        /// </summary>
        private void ProcessAccounts()
        {
            
            System.IO.StreamWriter sw = null;
            LogMessage("AccountListEvent", "Complete");

            // Let's write accounts to traders.txt file
            String fileName = apiDirectory + "\\traders.txt";
            try
            {
                // The false argument overwrites any earlier file instead of appending to it.
                sw = new System.IO.StreamWriter(fileName, false);
                foreach (OEC.API.Account account in oecClient.Accounts)
                {
                    sw.WriteLine("["+account.Name + ",1]");
                }
                sw.Close();
            }
            catch
            {
                // A failure to write is logged and swallowed, so oecClient_OnLoginComplete still
                // goes on to report LoginSuccess.
                LogMessage("Failed to create account file '" + fileName + "'");
            }
        
        }
        // exchange, product, symbol
        public bool Subscribe(string exchange, string product, string symbol)
        {
            // Only symbol is used; exchange and product are ignored. The criteria's ID is the key
            // that oecClient_OnSymbolLookupReceived uses to recognise the reply. The method
            // returns true in every case, because the subscription itself happens only when the
            // reply arrives.
            OEC.API.SymbolLookupCriteria crit = new OEC.API.SymbolLookupCriteria();
            // An ID that is already pending is not sent again; the request is only logged as a
            // duplicate.
            if(!symbolLookupDictionary.ContainsKey(crit.ID))
            {
                // Search mode uses the raw symbol as search text. The reply handler later requires
                // an exact match against this text.
                crit.Mode = OEC.Data.SymbolLookupMode.Search;
                crit.SearchText = symbol;
                symbolLookupDictionary.Add(crit.ID, crit);    // add before use, because callback may occurr before the call returns
                try
                {
                    // generate an async response, processed by oecClient_OnSymbolLookupReceived()
                    oecClient.SymbolLookup(crit);
                }
                catch (Exception e)
                {
                    // If SymbolLookup throws, the exception is logged and the method still returns
                    // true.
                    LogMessage("Subscribe", "Exception, msg=" + e.Message);
                }
            }
            else 
            {
                LogMessage("Subscribe", "Duplicate SymbolLookup ID, request skipped" + crit.ID.ToString());
            }
            return true;
        }
        /// <summary>
        /// Every known contract whose symbol matches has its tick and depth subscriptions dropped
        /// and its Book removed, so a later login no longer restores it. Returns true when at least
        /// one contract matched.
        /// </summary>
        public bool Unsubscribe(string exchange, string product, string symbol)
        {
            bool found = false;
            foreach (OEC.API.Contract contract in oecClient.Contracts)
            {
                if (contract.Symbol == symbol)
                {
                    oecClient.Unsubscribe(contract);
                    oecClient.UnsubscribeDOM(contract);
                    subscribedSymbols.Remove(contract.Symbol);
                    found = true;
                }
            }
            return found;
        } 

        /// <summary>
        /// Replies whose ID is not pending are ignored. A reply subscribes only when it holds
        /// exactly one contract whose symbol equals the search text. Only then is the pending ID
        /// removed. In every other case the reply is logged and the ID stays in
        /// symbolLookupDictionary.
        /// </summary>
        void oecClient_OnSymbolLookupReceived(OEC.API.SymbolLookupCriteria symbolLookup, OEC.API.ContractList contracts)
        {
            // lookup is registered by the Subscribe() call, response is processed in async mode (assuming response routed to this thread is ok)
            if (symbolLookupDictionary.ContainsKey(symbolLookup.ID))    
            {
                // Any count other than one takes the else branch, including zero. For example, a
                // reply with three contracts logs matches=3 and subscribes nothing.
                if (contracts.Count == 1)
                {
                    if (contracts.First.Symbol == symbolLookup.SearchText)
                    {
                        // The lookup result is subscribed directly, with ticks starting from the
                        // current UTC time and with depth of market.
                        oecClient.SubscribeTicks(contracts.First, DateTime.UtcNow);
                        oecClient.SubscribeDOM(contracts.First);
                        // A symbol that is already a key keeps its existing book.
                        if (!subscribedSymbols.ContainsKey(contracts.First.Symbol))
                        {
                            subscribedSymbols.Add(contracts.First.Symbol, new Book(contracts.First.Symbol));
                        }
                        // The entry is removed only on success, so later replies with this ID are
                        // ignored.
                        symbolLookupDictionary.Remove(symbolLookup.ID);
                    }
                    else
                    {
                        // A single contract with a different symbol is logged and not subscribed.
                        LogMessage("OnSymbolLookupReceived", "Search String mismatch in SymbolLookup, search='" + symbolLookup.SearchText.ToString());
                    }
                }
                else
                {
                    LogMessage("OnSymbolLookupReceived", "Multiple matches in SymbolLookup, search='" + symbolLookup.SearchText.ToString() + 
                                                         "', matches=" + contracts.Count.ToString());
                }
            }
        }
        private void oecClient_OnPriceChanged(OEC.API.Contract contract, OEC.API.Price price)
        {
        }

        private void oecClient_OnPriceTick(OEC.API.Contract contract, OEC.API.Price price)
        {
        }
        /// <summary>
        /// Works only for symbols that have a Book. It resets lastPrice, writes every ask level and
        /// then every bid level, each converted to ticks, into the book through UpdateBook. It then
        /// sends the whole book through PriceUpdateCallback. The work is done under a lock on
        /// subscribedSymbols.
        /// </summary>
        private void oecClient_OnDOMChanged(OEC.API.Contract contract)
        {
            Book book;
            int j;
            uint size;
            double price;
            lock (subscribedSymbols)
            {
                // Depth for a contract that was never subscribed through a lookup, or was already
                // unsubscribed, is dropped here.
                if (subscribedSymbols.TryGetValue(contract.Symbol, out book))
                {
                    book.lastPrice = 0;
                    // MaxDepth follows the ask side only. It changes only when the ask level count
                    // fits within Book.Levels; otherwise the previous value stays. For example, 5
                    // ask levels with Book.Levels of at least 5 set MaxDepth to 5.
                    if (contract.DOM.AskLevels.Length <= Book.Levels)
                    {
                        book.MaxDepth = contract.DOM.AskLevels.Length;
                    }

                    for (j = 0; j < contract.DOM.AskLevels.Length; j++)
                    {
                        price = contract.DOM.AskLevels[j];
                        // DOM sizes come as uint and are cast to int for UpdateBook.
                        size = contract.DOM.AskSizes[j];
                        book.UpdateBook(false, OECInterOp.Book.ConvertToTicks(price, contract.TickSize), (int)size);
                    }

                    for (j = 0; j < contract.DOM.BidLevels.Length; j++)
                    {
                        price = contract.DOM.BidLevels[j];
                        size = contract.DOM.BidSizes[j];
                        book.UpdateBook(true, OECInterOp.Book.ConvertToTicks(price, contract.TickSize), (int)size);
                    }
                    // The native call runs while the lock is still held, so any other depth event
                    // waits until it returns.
                    PriceUpdateCallback(book.symbolName, 0, 0, 0, book.bidPrice, book.bidSize, book.askPrice, book.askSize);

                }
            }
        }

        private void oecClient_OnOrderStateChanged(OEC.API.Order order, OEC.Data.OrderState oldOrderState)
        {
            // An order counts as external when it has a positive ID and was Pending before this
            // change. For example, ID 42 moving out of Pending gives true. DoOrderCallback then
            // sends an empty temporary ID instead of order.Comments.
            bool isExternal = (order.ID > 0) && (oldOrderState == OEC.Data.OrderState.Pending);
            LogMessage("==> OnOrderStateChanged", "OrderID=" + order.ID.ToString() + ",TmpOrderID=" + order.Comments +
                ",Symbol=" + order.Contract.Exchange + "/" + order.Contract.Symbol + ",OrderState=" + order.CurrentState.ToString() 
                + ",OldOrderState=" + oldOrderState.ToString());
            // No command and no fill are passed, so MapOrderState decides the state from the order
            // alone.
            DoOrderCallback(order, null, null, false, isExternal, "OnOrderStateChanged");
        }

        private void oecClient_OnOrderFilled(OEC.API.Order order, OEC.API.Fill fill)
        {
            LogMessage("==> OnOrderFilled", "OrderID=" + order.ID.ToString() + ",TmpOrderID=" + order.Comments +
                ",Symbol=" + order.Contract.Exchange + "/" + order.Contract.Symbol
                + ",FillPrice=" + fill.Price.ToString() + ",FillSize=" + fill.Quantity.ToString() + ",");
            // The fill is passed with isFill true. DoOrderCallback then reports the fill's price,
            // size and time, and a Confirmed order maps to Filled.
            DoOrderCallback(order, null, fill, true, false, "OnOrderFilled");
        }

        private void oecClient_OnOrderConfirmed(OEC.API.Order order, int oldOrderID)
        {
            LogMessage("==> OnOrderConfirmed", "OrderID=" + order.ID.ToString() + ",TmpOrderID=" + order.Comments +
                ",Symbol=" + order.Contract.Exchange + "/" + order.Contract.Symbol + ",oldOrderID=" + oldOrderID.ToString());
            // oldOrderID appears only in the log; the callback carries the order's current ID.
            DoOrderCallback(order, null, null, false, false, "OnOrderConfirmed");
        }
        private void oecClient_OnCommandUpdated(OEC.API.Order order, OEC.API.Command command)
        {
            LogMessage("==> OnCommandUpdated", "OrderID=" + order.ID.ToString() + ",TmpOrderID=" + order.Comments +
                ",Symbol=" + order.Contract.Exchange + "/" + order.Contract.Symbol + ","
                + "command=" + command.TypeState + "/" + command.ToString());
            // Process this even only for cancel rejects, otherwise we get too many populate events
            if (command.Type == OEC.Data.CommandType.Cancel)
            {
                // The command is passed on so that MapOrderState can report Pending while a cancel
                // on a Confirmed order has state None.
                DoOrderCallback(order, command, null, false, false, "OnCommandUpdated");
            }
        }

        /// <summary>
        /// This handler and the four after it have empty bodies. Balances and positions reach the
        /// native side only through EnumerateAllPositionsAndOrders.
        /// </summary>
        private void oecClient_OnBalanceChanged(OEC.API.Account account, OEC.API.Currency currency)
        {
        }

        private void oecClient_OnAvgPositionChanged(OEC.API.Account account, OEC.API.Position contractPosition)
        {
        }

        private void oecClient_OnAccountSummaryChanged(OEC.API.Account account, OEC.API.Currency currency)
        {
        }

        private void oecClient_OnDetailedPositionChanged(OEC.API.Account account, OEC.API.Position contractPosition)
        {
        }

        private void oecClient_OnMarginCalculationCompleted(OEC.API.MarginCalculator.MarginCalculatorResponse response)
        {
        }

        /// <summary>
        /// Logs and returns true at once; nothing here waits for any data to load.
        /// </summary>
        public bool WaitForPositionsAndOrdersToLoad()
        {
            LogMessage("Wait for Positions and Orders to Load");
            return true;
        }

        // Give us net SOD Pos,Price and EOD Pos,Price
        private int CalcNetPosition(OEC.API.Account account, OEC.API.PositionList positionList, out int sodPos, out int sodPrice, out int buys, out int sells, out int avgPrice)
        {
            // Splits the fills of every position in positionList. A fill with a null SourceFill
            // counts toward the start-of-day size and nCash; any other fill counts toward the
            // day's buys, sells and tCash. nPos is then checked against the broker's average
            // position for the first position's contract. Finally the signed cash totals are
            // divided into per-lot averages and converted to ticks. Returns the net position; with
            // an empty list, all outputs and the result stay 0.
            int nPos, fillSize, nbSz, nsSz;
            double tCash = 0, nCash = 0;
            OEC.API.Contract contract = null;

            buys = 0;
            sells = 0;
            avgPrice = 0;
            sodPos = 0;
            sodPrice = 0;
            nbSz = 0;
            nsSz = 0;

            nPos = 0;

            foreach (OEC.API.Position position in positionList)
            {
                // Only the first position's contract is kept. It is used for the broker lookup and
                // decides whether averages are computed.
                if (contract == null)
                {
                    contract = position.Contract;
                }

                LogMessage("CalcNP", "Calculate Position and AvgPrice for " + position.PositionContract.Symbol);
                foreach (OEC.API.PositionFill fill in position.Fills)
                {
                    // A fill without a SourceFill is taken as carried over from before the
                    // session. Its size goes into the start-of-day buy and sell totals and its
                    // value into nCash, a sell's value counting against the buys'.
                    if (fill.SourceFill == null)
                    {

                        // Quantity is signed: positive for a buy, negative for a sell. The totals
                        // keep the absolute size on the matching side.
                        fillSize = Math.Abs(fill.Quantity);
                        if (fill.Quantity > 0)
                        {
                            nbSz += fillSize;
                        }
                        else if (fill.Quantity < 0)
                        {
                            nsSz += fillSize;
                        }

                        nCash += fill.Quantity * fill.Price; ;
                        LogMessage("SOD-Fill", position.PositionContract.Symbol + ", Buys/Sells= (" + nbSz.ToString() + "/" + nsSz.ToString()
                            + "), Price=" + fill.Price.ToString() + ", Quantity=" + fill.Quantity.ToString());

                        // sodPos is the running start-of-day net. For example, an SOD buy of 3 and
                        // an SOD sell of 1 give 2.
                        sodPos = nbSz - nsSz;
                        tCash = nCash;

                    }
                    else
                    {
                        fillSize = Math.Abs(fill.Quantity);
                        if (fill.Quantity > 0)
                        {
                            buys += fillSize;
                        }
                        else if (fill.Quantity < 0)
                        {
                            sells += fillSize;
                        }
                        // Day fills add to tCash on top of the start-of-day cash. For example, an
                        // SOD buy of 2 at 100 and a day buy of 1 at 103 give tCash 303, nPos 3 and
                        // an average of 101. A sell's value counts against the buys': buys 2 at 100
                        // and a sell of 1 at 99 give tCash 101, nPos 1 and an average of 101.
                        tCash += fill.Quantity * fill.Price; ;

                        LogMessage("DAY-Fill", position.Contract.Symbol + ", Buys/Sells= (" + buys.ToString() + "/" + sells.ToString()
                            +  "), Price=" + fill.Price.ToString() + ", Quantity=" + fill.Quantity.ToString());
                    }

                }
                
            }
            // Net position is the start-of-day net plus the day net. For example, SOD buys 2, day
            // buys 1 and day sells 3 give 2 - 0 + (1 - 3) = 0.
            nPos = nbSz - nsSz + (buys - sells);

            if (contract != null)
            {
                // The broker's average position for the same contract is the reference for the
                // consistency check.
                OEC.API.Position pos = account.AvgPositions[contract];
                if (nPos != pos.Net.Volume)
                {
                    LogMessage("==>", "Position inconsistency, Calculated=" +nPos.ToString() + ", OEC=" + pos.Net.Volume.ToString());

                    // On a mismatch the broker's volume wins, and the start-of-day part is taken
                    // as the remainder. For example, broker net 5 with day buys 3 and sells 1
                    // gives sodPos 5 - 2 = 3, and nPos becomes the day net of 2.
                    sodPos = pos.Net.Volume - (buys - sells);
                    nPos = buys - sells;
                    LogMessage("WORKAROUND", "Position inconsistency, FORCE RE-CALCULATED=" + sodPos.ToString() + ", NetPos=" + nPos.ToString());

                    // On this path nCash takes the broker's average price directly rather than a
                    // per-lot average of the start-of-day fills, and tCash keeps only the day fills.
                    tCash -= nCash;
                    nCash = pos.Net.Price;
                    // Signed cash totals become per-lot averages by dividing by the signed position,
                    // so a short position's average is a price too. A zero position gives 0 rather
                    // than a division by zero.
                    tCash = nPos == 0 ? 0 : tCash / nPos;
                }
                else
                {
                    // For example, SOD buys of 2 at 100 give nCash 200 and sodPos 2, so the
                    // start-of-day average is 100.
                    nCash = sodPos == 0 ? 0 : nCash / sodPos;
                    tCash = nPos == 0 ? 0 : tCash / nPos;
                }
                LogMessage("CalcNP Complete",   "Position for " + pos.PositionContract.Symbol + 
                                                ", SOD=" + sodPos.ToString() + "(" + nCash.ToString() + ")" +
                                                ", , NetPos=" + nPos.ToString() + "(" + tCash.ToString() + ")" + 
                                                ", , OECPos=" + pos.Net.Volume.ToString() + "(" + pos.Net.Price.ToString() + ")");

                // Both averages become ticks using the position contract's tick size, the same
                // unit as every other price sent to the native side.
                sodPrice = OECInterOp.Book.ConvertToTicks(nCash, pos.PositionContract.TickSize);
                avgPrice = OECInterOp.Book.ConvertToTicks(tCash, pos.PositionContract.TickSize);

            }
            else
            {
                // With no contract, sodPrice and avgPrice stay 0 and nothing is checked against
                // the broker.
                LogMessage("CalcNP Complete", "**** null Contract, i.e. empty position lost, SOD=" + sodPos.ToString() + "(" + nCash.ToString() + 
                    "), , NetPos=" + nPos.ToString() + "(" + tCash.ToString() + ")");
            }
            return nPos;
        }

        /// <summary>
        /// For each account: sends the summed cash through AccountCallback, gathers the account's
        /// orders sorted by ID, and sends a start-of-day and a net position for each detailed
        /// position list. It then sends every order, and after that the fills of orders now in the
        /// Filled state. Returns true when at least one account was processed, and false when there
        /// are none.
        /// </summary>
        public bool EnumerateAllPositionsAndOrders()
        {
            bool retVal = false;
            int sodPos, sodPrice, buys, sells, avgPrice, nPos;
            SortedList<int, OEC.API.Order> sortOrdersById = new SortedList<int, OEC.API.Order>();

            LogMessage("Enumerate All", " Positions and Orders");
            foreach (OEC.API.Account account in oecClient.Accounts)
            {
                LogMessage("Enumerate Account", account.Name);
                string cashOnHand;
                double totalCash = 0;
                // The Cash of every balance entry is added into one total and sent as text with
                // each callback for this account.
                foreach (OEC.API.Balance bal in account.Balances)
                {
                    LogMessage("Enumerate Account Balance", account.Name + ", CashOnHand=" + bal.Cash.ToString() + ", LiqValue=" + bal.NetLiq.ToString()
                                + ", ClosedPL=" + bal.RealizedPnL.ToString() + ", OpenPL=" + bal.OpenPnL.ToString() + ", NetPL=" + bal.FutPnL.ToString());

                    totalCash += bal.Cash;
                }
                cashOnHand = totalCash.ToString();
                AccountCallback(account.Name, account.Name.Length, cashOnHand, cashOnHand.Length);

                // Orders are matched to the account by name. Only the first order seen for each ID
                // is kept.
                foreach (OEC.API.Order order in oecClient.Orders)
                {
                    if (order.Account.Name == account.Name)
                    {
                        if (!sortOrdersById.ContainsKey(order.ID))
                        {
                            sortOrdersById.Add(order.ID, order);
                        }
                    }
                }

                OEC.API.Position pos;
                foreach (OEC.API.PositionList detPositions in account.DetailedPositions)
                {
                    // CalcNetPosition runs even for an empty list, but its results are used only
                    // when the list holds a position.
                    nPos = CalcNetPosition(account, detPositions, out sodPos, out sodPrice, out buys, out sells, out avgPrice);

                    pos = null;
                    // pos stays null for an empty list, so no position callback is sent for it.
                    if (detPositions.Count > 0)
                    {
                        pos = account.AvgPositions[detPositions[0].Contract];
                    }

                    if (pos != null)
                    {
                        LogMessage("Enumerate Position", pos.PositionContract.Symbol + ", SOD=" + sodPos.ToString() + ", Net=" + nPos.ToString()
                            + ", Buys=" + buys.ToString() + ", Sells=" + sells.ToString());

                        // An overnight position goes out only when it is nonzero, with buys and
                        // sells sent as 0.
                        if (sodPos != 0)
                        {
                            string fdStr, expStr, syStr;
                            LogMessage("Enumerate Overnight Trade", pos.PositionContract.Symbol + ", Price=" + sodPrice.ToString() + ", Size=" + sodPos.ToString());

                            // Exchange name, base contract name and symbol go out as three
                            // separate strings, each with its length.
                            fdStr   = pos.PositionContract.Exchange.Name;
                            expStr  = pos.PositionContract.BaseContract.Name;           // Exchange Product
                            syStr   = pos.PositionContract.Symbol;         // Market Symbol

                            PositionCallback(
                                account.Name, account.Name.Length,
                                cashOnHand, cashOnHand.Length, 
                                fdStr, fdStr.Length,
                                expStr, expStr.Length,
                                syStr, syStr.Length,
                                true, sodPrice, sodPos, 0, 0);
                        }


                        LogMessage("Enumerate Position", pos.PositionContract.Symbol + ", Net=" + nPos.ToString());
                        string fsStr, eStr, sStr;

                        fsStr   = pos.PositionContract.Exchange.Name;
                        eStr    = pos.PositionContract.BaseContract.Name;           // Exchange Product
                        sStr    = pos.PositionContract.Symbol;         // Market Symbol
                        // The net position goes out for every non-empty list, even when the net is
                        // 0, together with the day's buys and sells.
                        PositionCallback(
                            account.Name, account.Name.Length,
                            cashOnHand, cashOnHand.Length, 
                            fsStr, fsStr.Length,
                            eStr, eStr.Length,
                            sStr, sStr.Length,
                            false, avgPrice, nPos, buys, sells);
                        
                    }

                }


                // All orders are sent in ascending ID order before any fills, so the native side
                // sees each order before its fills.
                foreach (KeyValuePair<int, OEC.API.Order> ob in sortOrdersById)
                {
                    DoOrderCallback(ob.Value, null, null, false, false, "EnumerateOrder(" + ob.Key.ToString() + ") ");
                }
                foreach (KeyValuePair<int, OEC.API.Order> ob in sortOrdersById)
                {
                    // Fills are replayed only for orders now in the Filled state. Fills of other
                    // orders appear only in the nFilled count that CreateDLLOrder computes.
                    if (ob.Value.CurrentState == OEC.Data.OrderState.Filled)
                    {
                        foreach (OEC.API.Fill fill in ob.Value.Fills)
                        {

                            DoOrderCallback(ob.Value, null, fill, true, false, "EnumerateFill(" + ob.Key + ") ");
                        }
                    }
                }

                // Clearing the list stops this account's orders from being sent again with the
                // next account.
                sortOrdersById.Clear();
                retVal = true;

            }
            
            LogMessage("Enumerate All", " Positions and Orders .. Completed");
            return retVal;
        }

        /// <summary>
        /// Builds every OrderCallback argument for one order event. The order's timestamp goes to
        /// local time, then into the zone named by Book.CentralTimeZoneId, then through
        /// Book.ConvertToPlatformET. When a fill is given, its price, size and own timestamp
        /// replace the order values. Nothing is sent when MapOrderState returns Undefined.
        /// </summary>
        private void DoOrderCallback(OEC.API.Order order, OEC.API.Command command, OEC.API.Fill trade, bool isFill, bool isExternal, string info)
        {
            int tChainID;

            DLLOrderStates oState;
            DLLOrderTypes oType;
            DLLTradeTypes tType;
            int tPrice, tPrice2, tFillPrice, tFillSize, tAvgPrice, tLots, tFlots, tOpen;
            string tmpOrderID, oIDstr, tag38;
            DateTime dT;
            int tStamp;

            tChainID = order.ID;
            oIDstr = tChainID.ToString();
            // order.Comments carries the tmpOrderID that NewOrder put in the draft, which lets the
            // native side match its own ID. External orders send an empty string instead.
            tmpOrderID = (isExternal == true ? "" : order.Comments);

            // ConvertTimeBySystemTimeZoneId throws if the system has no zone with that ID.
            dT = TimeZoneInfo.ConvertTimeBySystemTimeZoneId(order.Timestamp.ToLocalTime(), Book.CentralTimeZoneId);
            tStamp = OECInterOp.Book.ConvertToPlatformET(dT);

            CreateDLLOrder(order, command, isFill, out tType, out oType, out oState, out tPrice, out tPrice2, out tLots, out tFlots);

            // These stay 0 for events without a fill; tOpen is always sent as the last trade
            // price.
            tFillPrice = 0; tFillSize = 0; tAvgPrice = 0; tOpen = 0;
            if (trade != null)
            {
                tFillPrice = OECInterOp.Book.ConvertToTicks(trade.Price, trade.Contract.TickSize);
                tFillSize = Math.Abs(trade.Quantity);
                // With a fill, the filled-lots argument becomes this fill's size, replacing the
                // total that CreateDLLOrder computed.
                tFlots = Math.Abs(trade.Quantity);
                try
                {
                    // The average price sent is the fill's own price in ticks. If the conversion
                    // throws, the error is logged and the value stays 0.
                    tAvgPrice = OECInterOp.Book.ConvertToTicks(trade.Price, trade.Contract.TickSize);
                }
                catch (Exception exc)
                {
                    LogMessage(info + ": ID=" + order.ID + ", fill resulted in exception=" + exc.Message);
                }

                dT = TimeZoneInfo.ConvertTimeBySystemTimeZoneId(trade.Timestamp.ToLocalTime(), Book.CentralTimeZoneId);
                // A fill's timestamp replaces the order's, converted in the same way.
                tStamp = OECInterOp.Book.ConvertToPlatformET(dT);
            }

            // tag38 carries the order's trader name, or an empty string when there is no trader.
            tag38 = "";
            if (order.Trader != null)
            {
                tag38 = order.Trader.Name;
            }
            // The log shows both the client's state and the mapped DLL state, so differences
            // between them can be traced.
            LogMessage(info, ": ID=" + order.ID.ToString() + ", TmpOrderID=" + tmpOrderID
                        + ", Status=" + order.CurrentState.ToString() + ", DLLStatus=" + oState.ToString() + ", LastCommand=" 
                        + order.Commands.Last.ToString() + ", Account=" + order.Account.Name + ", MarketID=" + order.Contract.Exchange.Name
                        + "/" + order.Contract.Symbol + ", TT=" + order.Side.ToString() + ", OT=" + order.Type.ToString()
                        + ", Price=" + order.Price.ToString() + ", Price2=" + order.Price2.ToString()
                        + ", IsFill=" + isFill.ToString() + ", IsExternal=" + isExternal.ToString()
                        + (trade != null ? ", FillPrice=" + tFillPrice.ToString() + "(" + trade.Price.ToString() + "), FillSize=" + trade.Quantity.ToString() : "")
                        + (trade != null ? ", Lots=" + trade.Quantity.ToString() + "(" + order.Quantity.ToString() + ")" : ", Lots=" + order.Quantity.ToString())

                );

            // Calling back strings for Exchange, Product and Symbol
            if (oState != DLLOrderStates.Undefined)
            {
                string fsStr, eStr, cStr, oidStr, torStr;
                fsStr   = order.Contract.Exchange.Name;
                cStr    = order.Contract.BaseContract.Name;            // Contract Product, HE
                eStr    = order.Contract.Symbol;           // Exchange Product, HE2609
                oidStr  = oIDstr;
                torStr  = tmpOrderID;
                string acctName;
                acctName = order.Account.Name;

                // Each string goes with its length in the order the extern declares.
                OrderCallback(
                   acctName, acctName.Length, fsStr, fsStr.Length,
                   cStr, cStr.Length, eStr, eStr.Length,
                   oidStr, oidStr.Length, torStr, torStr.Length,
                   tag38, tag38.Length,
                   tType, oType, oState,
                   tPrice, tPrice2, tLots, tFlots, tOpen, tFillPrice, tFillSize, tAvgPrice, 
                   tStamp, isFill, 
                   "", 0);
            }
        }


        /// <summary>
        /// Maps side and order type to the DLL enums and converts prices to ticks using the
        /// contract's tick size. Only StopLimit fills price2; an unknown type gives Undefined with
        /// both prices 0. lots is the order quantity, and nFilled sums the absolute fill sizes, so
        /// fills of 2 and 3 give 5.
        /// </summary>
        private void CreateDLLOrder(OEC.API.Order order, OEC.API.Command command, bool isFill, 
           out DLLTradeTypes tType, out DLLOrderTypes oType, out DLLOrderStates oState,
            out int price, out int price2, out int lots, out int nFilled)
        {
            switch (order.Side)
            {
                case OEC.Data.OrderSide.Buy: tType = DLLTradeTypes.Long; break;
                case OEC.Data.OrderSide.Sell: tType = DLLTradeTypes.Short; break;
                default: tType = DLLTradeTypes.Undefined; break;
            }
            switch (order.Type)
            {
                case OEC.Data.OrderType.Market:
                    oType = DLLOrderTypes.Market;
                    price = OECInterOp.Book.ConvertToTicks(order.Price, order.Contract.TickSize);
                    price2 = 0;
                    break;

                case OEC.Data.OrderType.Limit:
                    oType = DLLOrderTypes.Limit;
                    price = OECInterOp.Book.ConvertToTicks(order.Price, order.Contract.TickSize);
                    price2 = 0;
                    break;
                case OEC.Data.OrderType.Stop:
                    oType = DLLOrderTypes.Stop;
                    price = OECInterOp.Book.ConvertToTicks(order.Price, order.Contract.TickSize);
                    price2 = 0;
                    break;
                case OEC.Data.OrderType.StopLimit:
                    oType = DLLOrderTypes.StopLimit;
                    price = OECInterOp.Book.ConvertToTicks(order.Price, order.Contract.TickSize);
                    price2 = OECInterOp.Book.ConvertToTicks(order.Price2, order.Contract.TickSize);
                    break;
                default: oType = DLLOrderTypes.Undefined; price = price2 = 0; break;
            }

            // State mapping also looks at the command and at isFill, not only at the order.
            oState = MapOrderState(order, command, isFill);

            lots = order.Quantity;
            nFilled = 0;
            foreach (OEC.API.Fill fill in order.Fills)
            {
                nFilled = nFilled	+ Math.Abs(fill.Quantity);
            }
        }

        /// <summary>
        /// Counts fills and filled lots, then maps the client state. New and Pending map to
        /// Pending. Confirmed maps to Working, except that a cancel with state None gives Pending
        /// and isFill forces Filled. Cancelled becomes BalanceCancelled once any fill exists.
        /// Filled is judged by lots: 0 gives Cancelled, fewer than the quantity gives
        /// BalanceCancelled, otherwise Filled. For example, quantity 5 with 3 filled gives
        /// BalanceCancelled. CancelReject and any other state give Undefined, which DoOrderCallback
        /// does not send.
        /// </summary>
        private DLLOrderStates MapOrderState(OEC.API.Order order, OEC.API.Command command, bool isFill)
        {
            DLLOrderStates oState = DLLOrderStates.Undefined;
            int nFilled, nRecv;
            nFilled = nRecv = 0;
            foreach (OEC.API.Fill fill in order.Fills)
            {
                nFilled = nFilled + Math.Abs(fill.Quantity);
                nRecv++;
            }

            switch (order.CurrentState)
            {
                //*New: The order has been successfully created by the API and has not been confirmed to the server yet, so it can not be sent.
                //Pending: The order has not been confirmed to the server yet, so it can't be sent.
                //Confirmed: The order doesn't have any commands in progress and can be send.
                //*Working: The order is live and reported as working by the destination.
                //Rejected: The order has been rejected by server or destination.
                //Cancelled: The order was cancelled.
                //CancelReject: The order hasn't been cancelled because the order is already filled on the destination.
                //Filled: The order is filled

                case OEC.Data.OrderState.New     : oState = DLLOrderStates.Pending; break;
                case OEC.Data.OrderState.Pending : oState = DLLOrderStates.Pending; break;
                case OEC.Data.OrderState.Confirmed: 
                    oState = DLLOrderStates.Working;
                    if (command != null && command.Type == OEC.Data.CommandType.Cancel && command.State == OEC.Data.CommandState.None)
                    {
                        oState = DLLOrderStates.Pending;
                    }
                    // isFill is checked last, so a fill event overrides the pending-cancel result.
                    if (isFill) { oState = DLLOrderStates.Filled; }
                    break;
                case OEC.Data.OrderState.Working : oState = DLLOrderStates.Working; break;
                case OEC.Data.OrderState.Rejected: oState = DLLOrderStates.Rejected; break;
                case OEC.Data.OrderState.Cancelled: 
                    if (nRecv == 0) { oState = DLLOrderStates.Cancelled; }
                    else { oState = DLLOrderStates.BalanceCancelled; }
                    break;
                case OEC.Data.OrderState.Filled: 
                    if (nFilled == 0) { oState = DLLOrderStates.Cancelled; }
                    else if (nFilled < order.Quantity) { oState = DLLOrderStates.BalanceCancelled; }
                    else { oState = DLLOrderStates.Filled; }
                    break;
                case OEC.Data.OrderState.CancelReject: break;
                default: break;
            }
            return oState;
        }
        
        #region trading

        /// <summary>
        /// Looks up the first contract with the symbol and the first account with the name;
        /// exchange and product are only logged. Maps side, type and the GTC flag, converts prices
        /// from ticks, and sends the draft only when it has no invalid parts. true means the order
        /// was handed to SendOrder. Confirmation and fills arrive later through the handlers, and
        /// the draft's Comments brings tmpOrderID back as the temporary ID.
        /// </summary>
        public bool NewOrder(string accountStr, string exchangeStr, string productStr, string symbolStr,
                             string tmpOrderID, DLLTradeTypes tradeType, DLLOrderTypes orderType, bool isGTC, int price, int price2, int lots)
        {
            // A trade type other than Long or Short leaves side at this cast value of -1, and the
            // draft is built with it.
            const OEC.Data.OrderSide undefinedSide = (OEC.Data.OrderSide)(-1);
            OEC.Data.OrderSide side = undefinedSide;
            OEC.Data.OrderType type = OEC.Data.OrderType.Market;

            OEC.Data.OrderFlags flags = OEC.Data.OrderFlags.None;

            bool retVal = true;
            double cPrice, cPrice2;
            OEC.API.Account account = null;
            OEC.API.Contract contract = null;

            foreach (OEC.API.Contract c in oecClient.Contracts)
            {
                if (c.Symbol == symbolStr)
                {
                    contract = c;
                    break;
                }
            }
            
            if (contract != null)
            {
                switch (tradeType)
                {
                    case DLLTradeTypes.Long: side = OEC.Data.OrderSide.Buy; break;
                    case DLLTradeTypes.Short: side = OEC.Data.OrderSide.Sell; break;
                    default: side = undefinedSide; break;
                }
                switch (orderType)
                {
                    case DLLOrderTypes.Market: type = OEC.Data.OrderType.Market; break;

                    case DLLOrderTypes.Limit: type = OEC.Data.OrderType.Limit; break;
                    case DLLOrderTypes.Stop: type = OEC.Data.OrderType.Stop; break;
                    case DLLOrderTypes.StopLimit: type = OEC.Data.OrderType.StopLimit; break;

                    // An unknown order type falls back to Market.
                    default: type = OEC.Data.OrderType.Market; break;
                }
                // Without isGTC, flags stay None.
                if (isGTC == true) { flags = OEC.Data.OrderFlags.GTC; }
                else { flags = (OEC.Data.OrderFlags.None); }

                // price2 is converted even for order types that ignore it.
                cPrice  = Book.ConvertToPrice(price, contract.TickSize);
                cPrice2 = Book.ConvertToPrice(price2, contract.TickSize);

                foreach (OEC.API.Account acc in oecClient.Accounts)
                {
                    if (acc.Name == accountStr)
                    {
                        account = acc;

                        LogMessage("NewOrder: ID=" + tmpOrderID + ", Account=" + accountStr + ", Market=" + 
                                    exchangeStr + "/" +  symbolStr + ", Symbol=" + contract.Symbol + ", TT=" + tradeType.ToString() 
                                    + ", OT=" + orderType.ToString() + ", Price=" + price.ToString() + "(" + cPrice.ToString() + "), Price2="  
                                    + price2.ToString() + "(" + cPrice2.ToString() + "), Lots=" + lots.ToString());

                        OEC.API.NewOrderDraft draft;
                        try
                        {
                            draft = oecClient.CreateDraft();
                            draft.Comments  = tmpOrderID;
                            draft.Contract  = contract;
                            draft.Account   = account;
                            draft.Type      = type;
                            draft.Side      = side;
                            draft.Quantity  = lots;
                            draft.Price     = cPrice;
                            draft.Price2    = cPrice2;
                            draft.Flags     = flags;
                            // Start and End are set to the widest range that OEC.API.Version
                            // offers.
                            draft.Start     = OEC.API.Version.MinimumStart;
                            draft.End = OEC.API.Version.MaximumEnd;

                            // Invalid drafts are logged, and the method returns false.
                            if (draft.GetInvalidParts() == OEC.API.OrderParts.None)
                            {
                                oecClient.SendOrder(draft);
                            }
                            else
                            {
                                LogMessage("NewOrder", "Invalid order parts, not submitted");
                                retVal = false;
                            }
                        }
                        catch
                        {
                            // An exception while building or sending the draft is not logged; it
                            // only makes the method return false.
                            retVal = false;
                        }
                        // Only the first account with a matching name is used. With no matching
                        // account nothing is sent, and the method returns false.
                        break;
                    }
                }
                // No account with that name means nothing was sent.
                if (account == null) { retVal = false; }
            }
            else
            {
                LogMessage("NewOrder", "did not find a market for " + exchangeStr + "/" + productStr + "/" + symbolStr);
                retVal = false;
            }
            return retVal;
        }

        /// <summary>
        /// Parses the ID, finds the order among the client's orders and sends a modify draft with
        /// the converted prices and the new quantity. Returns false when the ID is not found, the
        /// draft is invalid or an exception occurs.
        /// </summary>
        public bool AmendOrder(string orderID, int price, int price2, int lots)
        {
            bool retVal = true;
            OEC.API.Order order;
            int oID = 0;
            try
            {
                // If parsing fails, oID stays 0 and that value is looked up below.
                oID = int.Parse(orderID);
            }
            catch
            {
            }
            
            if (oecClient.Orders.ContainsKey(oID))
            {
                order = oecClient.Orders[oID];
                double cPrice = Book.ConvertToPrice(price, order.Contract.TickSize);
                double cPrice2 = Book.ConvertToPrice(price2, order.Contract.TickSize);
                LogMessage("AmendOrder: ID=" + orderID + ", Account=" + order.Account.Name + ", Price=" + price.ToString() + "("
                                + cPrice.ToString() + "), Price2=" + price2.ToString() + "(" + cPrice2.ToString() + "), Lots=" + lots.ToString());

                OEC.API.ModifyOrderDraft draft;
                try
                {
                    // The draft is built from the existing order; only prices, quantity and the
                    // Start/End range are set here.
                    draft = oecClient.CreateDraft(order);
                    draft.Price = cPrice;
                    draft.Price2 = cPrice2;
                    draft.Quantity = lots;

                    draft.Start = OEC.API.Version.MinimumStart;
                    draft.End = OEC.API.Version.MaximumEnd;

                    // An invalid draft is logged, and the method returns false.
                    if (draft.GetInvalidParts() == OEC.API.OrderParts.None)
                    {
                        oecClient.ModifyOrder(draft);
                    }
                    else
                    {
                        LogMessage("AmendOrder", "Invalid order parts, not submitted");
                        retVal = false;
                    }
                }
                catch
                {
                    retVal = false;
                }
            }
            else
            {
                LogMessage("AmendOrder", "did not find orderID, ID= " + orderID);
                retVal = false;
            }
            return retVal;
        }

        /// <summary>
        /// Parses the ID the same way as AmendOrder and asks the client to cancel the matching
        /// order. Returns false only when CancelOrder throws; an unknown ID is logged and still
        /// returns true. The result of the cancel arrives later through oecClient_OnCommandUpdated
        /// and oecClient_OnOrderStateChanged.
        /// </summary>
        public bool CancelOrder(string orderID)
        {
            bool retVal = true;
            OEC.API.Order order;
            int oID = 0;
            try
            {
                oID = int.Parse(orderID);
            }
            catch
            {
            }
            if (oecClient.Orders.ContainsKey(oID))
            {
                order = oecClient.Orders[oID];
                LogMessage("CancelOrder: ID=" + orderID + ", Account=" + order.Account.Name + ", Price=" + order.Price.ToString()
                                + ", Price2=" + order.Price2.ToString() + ", Lots=" + order.Quantity.ToString());
                try
                {
                    // The cancel is asynchronous. oecClient_OnCommandUpdated forwards cancel
                    // commands, and MapOrderState reports Pending while the cancel has state None.
                    oecClient.CancelOrder(order);
                }
                catch
                {
                    retVal = false;
                }
            }
            else
            {
                LogMessage("CancelOrder", "did not find orderID, ID= " + orderID);
            }
            return retVal;
        }
        #endregion

        #region private members
        /// <summary>
        /// Replaced by each Initialize. Every handler, lookup and order method reads it, so
        /// Initialize must run before any of them.
        /// </summary>
        private OEC.API.OECClient oecClient;
        private Logging log;
        /// <summary>
        /// The base folder for the log and traders.txt, set by Initialize.
        /// </summary>
        private string apiDirectory = "";
        /// <summary>
        /// Pending symbol lookups keyed by criteria ID. An entry leaves only after a reply with one
        /// exactly matching contract.
        /// </summary>
        private Dictionary<int, OEC.API.SymbolLookupCriteria> symbolLookupDictionary = new Dictionary<int, OEC.API.SymbolLookupCriteria>();
        /// <summary>
        /// Books keyed by symbol. Entries are added by lookup replies and removed by Unsubscribe,
        /// and they are kept across disconnects so that oecClient_OnLoginComplete can subscribe
        /// again. oecClient_OnDOMChanged reads them under a lock on this dictionary.
        /// </summary>
        private Dictionary<string, OECInterOp.Book> subscribedSymbols = new Dictionary<string, OECInterOp.Book>();

        #endregion
    }
}
