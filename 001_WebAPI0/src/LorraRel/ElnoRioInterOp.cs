/*
 * Bridges a trading platform's .NET client library to the native BWInterOp.dll. Connection,
 * market-data, order, position and balance events from the library become stdcall callbacks
 * carrying integer tick prices and UTF-16 strings, and the native side's order requests become
 * platform orders. Initialize only starts the connection. The first connected status then stores
 * the session, writes traders.txt, opens one trading context per account and starts a market-data
 * subscription, and that subscription's own connection reports login success. Order callbacks are
 * held back until WaitForPositionsAndOrdersToLoad sees every replay ended plus five quiet seconds,
 * or until EnumerateAllPositionsAndOrders forces the flag and reports balances, positions, orders
 * and fills. The shared dictionaries are guarded by locking the dictionaries themselves, because
 * both library event handlers and public methods touch them.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Collections.Generic;
using System.Threading;

using ElnoRio;
using ElnoRio.Trading;
using ElnoRio.MarketData;
using Trading = ElnoRio.Trading;
using MarketData = ElnoRio.MarketData;


namespace LorraRel
{
    /// <summary>
    /// Holds all state for one connection and writes traders.txt and its activity log under
    /// apiDirectory. Public methods report the failures they handle as a false result rather than
    /// throwing. Outcomes of asynchronous work, such as login or order acknowledgement, reach the
    /// native side only through the callbacks declared below.
    /// </summary>
    public class ElnoRioInterOp : IElnoRioInterOp
    {
        #region dll declarations

        // status codes
        //
        [DllImport("BWInterOp.dll", CallingConvention = CallingConvention.StdCall)]
        public static extern int StatusCallback(
                                    [In, MarshalAs(UnmanagedType.I4)] int evCode,
                                    [In, MarshalAs(UnmanagedType.LPWStr)] string message,
                                    [In, MarshalAs(UnmanagedType.I4)] int messageLength);


        [DllImport("BWInterOp.dll", CallingConvention = CallingConvention.StdCall)]
        public static extern int ExceptionCallback(
                                    [In, MarshalAs(UnmanagedType.I4)] int evCode,
                                    [In, MarshalAs(UnmanagedType.LPWStr)] string text);


        /// <summary>
        /// Sends one symbol's last trade together with its depth. All prices are integer ticks from
        /// Book.ConvertToTicks, and the four arrays are declared as five ints each. The quote
        /// handlers pass 0 for lastPrice, lastTime and lastSize, so only OnMarketTrade fills those
        /// three fields.
        /// </summary>
        [DllImport("BWInterOp.dll", CallingConvention = CallingConvention.StdCall)]
        public static extern int PriceUpdateCallback(
                                    [In, MarshalAs(UnmanagedType.LPWStr)] string symbol,
                                    [In, MarshalAs(UnmanagedType.I4)] int lastPrice,
                                    [In, MarshalAs(UnmanagedType.I4)] int lastTime,
                                    [In, MarshalAs(UnmanagedType.I4)] int lastSize,
                                    [In, MarshalAs(UnmanagedType.LPArray, ArraySubType = UnmanagedType.I4, SizeConst = 5)] int[] bidPrice,
                                    [In, MarshalAs(UnmanagedType.LPArray, ArraySubType = UnmanagedType.I4, SizeConst = 5)] int[] bidSize,
                                    [In, MarshalAs(UnmanagedType.LPArray, ArraySubType = UnmanagedType.I4, SizeConst = 5)] int[] askPrice,
                                    [In, MarshalAs(UnmanagedType.LPArray, ArraySubType = UnmanagedType.I4, SizeConst = 5)] int[] askSize);


        /// <summary>
        /// Reports an account's name and its balance as text. EnumerateAllPositionsAndOrders passes
        /// the summed cash on hand formatted with double.ToString, which follows the current
        /// culture's number format.
        /// </summary>
        [DllImport("BWInterOp.dll", CallingConvention = CallingConvention.StdCall)]
        public static extern int AccountCallback(
                                    [In, MarshalAs(UnmanagedType.LPWStr)] string account,
                                    [In, MarshalAs(UnmanagedType.I4)] int aLength,
                                    [In, MarshalAs(UnmanagedType.LPWStr)] string accountBalance,
                                    [In, MarshalAs(UnmanagedType.I4)] int abLength);


        /// <summary>
        /// EnumerateAllPositionsAndOrders calls this up to twice per position. The first call, with
        /// isStartOfDay true, is made only for a nonzero overnight quantity and carries its average
        /// price with buys and sells of 0. The second call, with isStartOfDay false, is always made
        /// and carries the day's net, average price, buys and sells. accountBalance repeats the
        /// text already sent to AccountCallback.
        /// </summary>
        [DllImport("BWInterOp.dll", CallingConvention = CallingConvention.StdCall)]
        public static extern int PositionCallback(
                                    [In, MarshalAs(UnmanagedType.LPWStr)] string account,
                                    [In, MarshalAs(UnmanagedType.I4)] int aLength,
                                    [In, MarshalAs(UnmanagedType.LPWStr)] string accountBalance,
                                    [In, MarshalAs(UnmanagedType.I4)] int abLength,
                                    [In, MarshalAs(UnmanagedType.LPWStr)] string exchange,
                                    [In, MarshalAs(UnmanagedType.I4)] int eLength,
                                    [In, MarshalAs(UnmanagedType.LPWStr)] string product,
                                    [In, MarshalAs(UnmanagedType.I4)] int pLength,
                                    [In, MarshalAs(UnmanagedType.LPWStr)] string symbol,
                                    [In, MarshalAs(UnmanagedType.I4)] int sLength,
                                    [In, MarshalAs(UnmanagedType.Bool)] bool isStartOfDay,
                                    [In, MarshalAs(UnmanagedType.I4)] int price,
                                    [In, MarshalAs(UnmanagedType.I4)] int netPos,
                                    [In, MarshalAs(UnmanagedType.I4)] int buys,
                                    [In, MarshalAs(UnmanagedType.I4)] int sells);


        /// <summary>
        /// Carries one order snapshot built by DoOrderCallback. orderID is the platform's id, and
        /// origOrderID is the caller's temporary id read from the order's State. price and price2
        /// follow CreateDLLOrder's mapping, and the fill price, size and average are set only when
        /// an execution is supplied with isFill true.
        /// </summary>
        [DllImport("BWInterOp.dll", CallingConvention = CallingConvention.StdCall)]
        public static extern int OrderCallback(
                                    [In, MarshalAs(UnmanagedType.LPWStr)] string account,
                                    [In, MarshalAs(UnmanagedType.I4)] int aLength,
                                    [In, MarshalAs(UnmanagedType.LPWStr)] string exchange,
                                    [In, MarshalAs(UnmanagedType.I4)] int eLength,
                                    [In, MarshalAs(UnmanagedType.LPWStr)] string product,
                                    [In, MarshalAs(UnmanagedType.I4)] int pLength,
                                    [In, MarshalAs(UnmanagedType.LPWStr)] string symbol,
                                    [In, MarshalAs(UnmanagedType.I4)] int sLength,
                                    [In, MarshalAs(UnmanagedType.LPWStr)] string orderID,
                                    [In, MarshalAs(UnmanagedType.I4)] int oLength,
                                    [In, MarshalAs(UnmanagedType.LPWStr)] string origOrderID,
                                    [In, MarshalAs(UnmanagedType.I4)] int ooLength,

                                    [In, MarshalAs(UnmanagedType.LPWStr)] string userName,
                                    [In, MarshalAs(UnmanagedType.I4)] int uLength,

                                    [In, MarshalAs(UnmanagedType.I4)] DLLTradeTypes tradeType,
                                    [In, MarshalAs(UnmanagedType.I4)] DLLOrderTypes orderType,
                                    [In, MarshalAs(UnmanagedType.I4)] DLLOrderStates orderState,

                                    [In, MarshalAs(UnmanagedType.I4)] int price,
                                    [In, MarshalAs(UnmanagedType.I4)] int price2,

                                    [In, MarshalAs(UnmanagedType.I4)] int lots,
                                    [In, MarshalAs(UnmanagedType.I4)] int nFilled,

                                    [In, MarshalAs(UnmanagedType.I4)] int lastTradePrice,
                                    [In, MarshalAs(UnmanagedType.I4)] int fillPrice,
                                    [In, MarshalAs(UnmanagedType.I4)] int fillSize,
                                    [In, MarshalAs(UnmanagedType.I4)] int averagePrice,
                                    [In, MarshalAs(UnmanagedType.I4)] int timeStamp,
                                    [In, MarshalAs(UnmanagedType.Bool)] bool isFill,
                                    [In, MarshalAs(UnmanagedType.LPWStr)] string info,
                                    [In, MarshalAs(UnmanagedType.I4)] int iLength);

        #endregion

        #region private data

        /// <summary>
        /// Order books keyed by instrument symbol. Market-data handlers drop events for any symbol
        /// not present, so a symbol gets book updates only after InstrumentSubscribeCallback adds
        /// it and until InstrumentUnsubscribeCallback removes it. Every access locks this
        /// dictionary.
        /// </summary>
        Dictionary<string, Book> subscribedSymbols = new Dictionary<string, Book>();
        /// <summary>
        /// Names of accounts whose trading context has been opened but whose replay has not ended.
        /// ProcessAccounts adds a name and OnEndOfReplay removes it.
        /// WaitForPositionsAndOrdersToLoad needs this list to be empty as one of its two readiness
        /// conditions.
        /// </summary>
        List<string> downloadInProgress = new List<string>();

        // trader username
        //
        string zfUserName = "";

        /// <summary>
        /// Trade date last seen, starting at the local date. A market-state event with a later
        /// TradeDate moves it forward and resets every trading context, once per roll.
        /// </summary>
        DateTime currentTradeDate = DateTime.Today;
        /// <summary>
        /// Time of the most recent order event held back during replay, starting at construction
        /// time. DoOrderCallback refreshes it while isDownloadComplete is false.
        /// WaitForPositionsAndOrdersToLoad needs more than five seconds since this time before it
        /// reports ready.
        /// </summary>
        DateTime lastReplayTime = DateTime.Now;

        // Instance specific path to where all files are dumped
        //
        string apiDirectory = "";

        /// <summary>
        /// Created by the first Initialize and set to null by Shutdown; the LogMessage helpers skip
        /// logging whenever it is null.
        /// </summary>
        private Logging log;
        #endregion

        #region public data
        // trading platform
        //
        ElnoRio.Client elnorioClient;
        /// <summary>
        /// Null until OnConnectionStatus stores the first connected session. Subscribe and
        /// Unsubscribe do nothing until it is set. NewOrder, AmendOrder and
        /// EnumerateAllPositionsAndOrders expect it to be set, so they need a completed login.
        /// </summary>
        ElnoRio.Session session;
        /// <summary>
        /// The single subscription for trades, best prices and book levels. The subscribe and
        /// unsubscribe callbacks add instruments to it and remove them from it.
        /// </summary>
        ElnoRio.MarketData.Subscription marketSubscriptions;

        /// <summary>
        /// One trading context per account name, filled by ProcessAccounts; Dictionary.Add throws
        /// if a name repeats.
        /// </summary>
        Dictionary<string, Trading.Context> tradingContexts = new Dictionary<string, Trading.Context>();

        /// <summary>
        /// Every order seen in an order or execution event, keyed by the platform order id as text.
        /// The first reference stored for an id is kept, and later events do not replace it.
        /// ResetTradingContexts clears the collection.
        /// </summary>
        Dictionary<string, IOrder> orderCollection = new Dictionary<string,IOrder>();
        /// <summary>
        /// Executions already reported, keyed by exchange execution id, so a repeated execution
        /// event produces no second fill callback. It is cleared on a trade-date roll, so
        /// executions replayed after that are reported again.
        /// </summary>
        Dictionary<string, Trading.OrderExecution> fillCollection = new Dictionary<string,Trading.OrderExecution>();
        /// <summary>
        /// Positions per account name, then per instrument symbol. Only the first IPosition seen
        /// for a symbol is stored, and CalcNetPosition later reads its Executions and LastEvent.
        /// </summary>
        Dictionary<string, Dictionary<string, IPosition>> positionCollection = new Dictionary<string,Dictionary<string, IPosition>>();

        /// <summary>
        /// Set by the first connected market-data status, so LoginSuccess is sent at most once.
        /// </summary>
        bool isPriceLoggedIn = false;
        /// <summary>
        /// Set by the first connected session status. It gates the one-time account and market-data
        /// setup, and it decides whether a disconnect is reported as LoginFailure.
        /// OnTradingConnectionStatus can also set it.
        /// </summary>
        bool isTradeLoggedIn = false;
        /// <summary>
        /// Latches true once WaitForPositionsAndOrdersToLoad reports ready or
        /// EnumerateAllPositionsAndOrders forces it. Until then, DoOrderCallback sends no
        /// OrderCallback.
        /// </summary>
        bool isDownloadComplete = false;

        #endregion

        #region class methods

        /// <summary>
        /// Stores the directory and user name and configures the library with the credentials and
        /// three endpoints. It creates the activity log if none exists, then starts an asynchronous
        /// connect. It returns true as soon as Connect is issued; the outcome arrives later through
        /// OnConnectionStatus and the native StatusCallback.
        /// </summary>
        public bool Initialize(string userName, string password, string primaryServer, string priceServer, string tradeServer, string _apiDirectory)
        {
            bool status = true;
            apiDirectory = _apiDirectory;

            zfUserName = userName;

            EndPoint primaryEndpoint = new EndPoint(primaryServer);
            EndPoint priceEndpoint   = new EndPoint(priceServer);
            EndPoint tradeEndpoint   = new EndPoint(tradeServer);

            // the library's own log goes to a file in the host's folder
            Configuration.Initialize(userName, password, primaryEndpoint, tradeEndpoint, priceEndpoint, apiDirectory + "\\elnorioLibrary.log", ElnoRio.LogLevel.ALL);

            // A log still open from an earlier call is reused; after Shutdown has cleared it, a
            // new one is created.
            if (log == null)
            {
                log = new Logging(apiDirectory, "elnorioAPIActivity.log", "Initializing ElnoRio API " + DateTime.Now.ToShortDateString() + Environment.NewLine, "ZF");
            }

            elnorioClient = new ElnoRio.Client();

            // OnConnectionStatus runs later, when the library reports a status; nothing here waits
            // for the login to finish.
            elnorioClient.Connect(new ElnoRio.OnConnectionStatus(OnConnectionStatus));

            return status;
        }

        /// <summary>
        /// Both overloads forward to the activity log and drop the message when no log exists, so
        /// handlers can log before Initialize or after Shutdown without checking for null.
        /// </summary>
        private void LogMessage(string message)
        {
            if (log != null)
            {
                log.LogMessage(message);
            }
        }

        private void LogMessage(string info, string message)
        {
            if (log != null)
            {
                log.LogMessage(info, message);
            }
        }

        /// <summary>
        /// Closes the activity log first, so the rest of shutdown writes nothing to it. It then
        /// stops market data, disconnects the session and the client, disposes the client and
        /// closes Logger.
        /// </summary>
        public bool Shutdown()
        {
            LogMessage("Shutting down ..");

            if (log != null)
            {
                log.Shutdown();
            }
            log = null;

            if (marketSubscriptions != null)
            {
                marketSubscriptions.Stop();
            }

            if (session != null)
            {
                session.Disconnect();
            }

            if (elnorioClient != null)
            {
                elnorioClient.Disconnect();
                elnorioClient.Dispose();
            }

            elnorioClient = null;
            Logger.Close();

            return true;
        }

        #region Client methods

        /// <summary>
        /// The first connected status stores the session, builds trading contexts through
        /// ProcessAccounts, and creates and starts the market-data subscription with its handlers;
        /// later connected statuses only log. A status that is not connected is logged. It becomes
        /// a LoginFailure status callback only if no connection has yet succeeded.
        /// </summary>
        private void OnConnectionStatus(ElnoRio.Session _session, ElnoRio.ConnectionStatus status)
        {
            if (status.IsConnected)
            {
                if (!isTradeLoggedIn)
                {
                    isTradeLoggedIn = true;

                    LogMessage("OnConnectionStatus", "Session Login Success");
                    session = _session;

                    // Accounts are processed synchronously before market data starts, so every
                    // account is already listed in downloadInProgress before the price login can
                    // report success.
                    ProcessAccounts(session);

                    // The filter asks for trade, best-price and book events. The subscription's
                    // connection reports through OnPriceConnectionStatusCallback, which is what
                    // sends LoginSuccess.
                    marketSubscriptions = session.MakeMarketDataSubscription(new MarketData.OnConnectionStatus(OnPriceConnectionStatusCallback), MarketData.EventFilters.Trade | MarketData.EventFilters.Best | MarketData.EventFilters.Book);

                    //Setup events
                    marketSubscriptions.OnMarketBid      = new MarketData.OnMarketBid(OnMarketBid);
                    // Best bid and ask and the depth-level events all call Book.UpdateBook with a
                    // size; the delete events below use its overload without a size.
                    marketSubscriptions.OnMarketAsk      = new MarketData.OnMarketAsk(OnMarketAsk);

                    marketSubscriptions.OnMarketBidLevel = new MarketData.OnMarketBidLevel(OnMarketBidLevel);
                    marketSubscriptions.OnMarketAskLevel = new MarketData.OnMarketAskLevel(OnMarketAskLevel);

                    marketSubscriptions.OnMarketBidDelete = new MarketData.OnMarketBidDelete(OnMarketBidDelete);
                    marketSubscriptions.OnMarketAskDelete = new MarketData.OnMarketAskDelete(OnMarketAskDelete);

                    marketSubscriptions.OnMarketTrade = new MarketData.OnMarketTrade(OnMarketTrade);

                    // daily stats
                    marketSubscriptions.OnMarketOpen    = new MarketData.OnMarketOpen(OnMarketOpen);
                    // Open, high, low and close are only logged in ticks. Volume and settlement
                    // share OnMarketEvent and are logged as text.
                    marketSubscriptions.OnMarketHigh    = new MarketData.OnMarketHigh(OnMarketHigh);
                    marketSubscriptions.OnMarketLow     = new MarketData.OnMarketLow(OnMarketLow);
                    marketSubscriptions.OnMarketClose   = new MarketData.OnMarketClose(OnMarketClose);
                    marketSubscriptions.OnMarketVolume  = new MarketData.OnMarketVolume(OnMarketEvent);
                    marketSubscriptions.OnMarketSettlement = new MarketData.OnMarketSettlement(OnMarketEvent);


                    // State events drive the trade-date roll check; book resets clear a subscribed
                    // symbol's Book.
                    marketSubscriptions.OnMarketState   = new MarketData.OnMarketState(OnMarketState);
                    marketSubscriptions.OnBookReset     = new MarketData.OnBookReset(OnBookReset);

                    marketSubscriptions.Start();
                }
                else
                {
                    LogMessage("OnConnectionStatus", "Already logged in");
                }
            }
            else
            {
                LogMessage("OnConnectionStatus", status.StatusType.ToString());

                if (!isTradeLoggedIn)
                {
                    LogMessage("OnConnectionStatus", "LoginFailure - verify that username, password is correct AND that the platform is permissioned, msg=" + status.Message);
                    // LoginFailure carries no text; the library's status message goes only to the
                    // activity log.
                    StatusCallback((int)StatusCallbackCodes.LoginFailure, "", 0);
                }
            }
        }

        /// <summary>
        /// Writes one line per account to traders.txt in the API directory, replacing any earlier
        /// file; for example, accounts A and B give the lines [A,1] and [B,1]. It then creates,
        /// wires and opens a trading context for each account. The file is closed before any
        /// context is made. Any exception in the try, including one from context creation or a
        /// repeated account name, reaches the single catch. The catch logs it as a file failure,
        /// and the remaining accounts are skipped.
        /// </summary>
        void ProcessAccounts(ElnoRio.Session session)
        {
            StreamWriter writer = null;

            LogMessage("AccountListEvent", "Complete");

            // produce a file containing the account that this platform can access
            //
            string accountsFileName = apiDirectory + "\\traders.txt";
            try
            {
                writer = new StreamWriter(accountsFileName, false);

                foreach (Account account in session.Accounts)
                {
                    writer.WriteLine("[" + account.Name + ",1]");
                }
                writer.Close();

                foreach (Account account in session.Accounts)
                {
                    // Create a trading context
                    Trading.Context tradingContext = session.MakeTradingContext(account, new Trading.OnConnectionStatus(OnTradingConnectionStatus));

                    // Every order lifecycle event shares OnOrderEvent; only executions go to
                    // OnOrderExecution, which is the path that reports fills.
                    tradingContext.OnOrderRequest = new Trading.OnOrderRequest(OnOrderEvent);
                    tradingContext.OnOrderRejected = new Trading.OnOrderRejected(OnOrderEvent);

                    tradingContext.OnOrderAcknowledged = new Trading.OnOrderAcknowledged(OnOrderEvent);
                    tradingContext.OnCancelRequest = new Trading.OnCancelRequest(OnOrderEvent);
                    tradingContext.OnCancelRejected = new Trading.OnCancelRejected(OnOrderEvent);
                    tradingContext.OnOrderCanceled = new Trading.OnOrderCanceled(OnOrderEvent);
                    tradingContext.OnReplaceRequest = new Trading.OnReplaceRequest(OnOrderEvent);
                    tradingContext.OnReplaceRejected = new Trading.OnReplaceRejected(OnOrderEvent);
                    tradingContext.OnOrderReplaced = new Trading.OnOrderReplaced(OnOrderEvent);
                    tradingContext.OnOrderRestated = new Trading.OnOrderRestated(OnOrderEvent);
                    tradingContext.OnOrderExecution = new Trading.OnOrderExecution(OnOrderExecution);

                    // Positions are stored by OnPositionEvent. Balances are read later from the
                    // context's Balances during enumeration rather than through OnBalanceEvent.
                    tradingContext.OnPositionEvent = new Trading.OnPositionEvent(OnPositionEvent);
                    tradingContext.OnBalanceEvent = new Trading.OnBalanceEvent(OnBalanceEvent);

                    // The end of replay removes the account from downloadInProgress, one of
                    // WaitForPositionsAndOrdersToLoad's two conditions.
                    tradingContext.OnEndOfReplay = new ElnoRio.Trading.OnEndOfReplay(OnEndOfReplay);

                    tradingContexts.Add(account.Name, tradingContext);

                    // The name is listed before Open, so the account counts as pending from the
                    // moment its replay can begin.
                    downloadInProgress.Add(account.Name);

                    // Now Start the Trading context and wait for events!
                    tradingContext.Open();
                }
            }

            catch
            {
                LogMessage("Failed to create account file '" + accountsFileName + "'");
            }
        }

        /// <summary>
        /// Closes every trading context, clears the order and fill collections, waits two seconds,
        /// then reopens the same contexts. Clearing the fill ids lets executions replayed after
        /// reopening be reported again instead of being dropped as duplicates. Stored positions are
        /// kept.
        /// </summary>
        void ResetTradingContexts(ElnoRio.Session session)
        {

            foreach (Trading.Context c in tradingContexts.Values)
            {
                c.Close();
            }

            // reset all internal data
            //
            orderCollection.Clear();
            fillCollection.Clear();

            // Blocks the calling thread, here the market-state handler, for two seconds between
            // the closes and the reopens.
            System.Threading.Thread.Sleep(2000);

            // now reopen each trading context
            //
            foreach (Trading.Context c in tradingContexts.Values)
            {
                c.Open();
            }
        }

        // --------------------------------
        // price connection callbacks
        //
        public bool Subscribe(string exchange, string product, string symbol)
        {
            // Starts an asynchronous instrument lookup by symbol alone; exchange and product are
            // only logged. It returns true whether or not a session exists and whether or not the
            // lookup later succeeds. A failed lookup is only logged, by OnSubscribeErrorCallback.
            if (session != null)
            {
                LogMessage("Try to Subscribe to " + exchange + "/" + symbol);
                session.GetInstrument(new OnInstrument(InstrumentSubscribeCallback), new OnInstrumentError(OnSubscribeErrorCallback), symbol);
            }

            return true;
        }
        /// <summary>
        /// Runs when the lookup succeeds. It adds the instrument to the market-data subscription
        /// and creates an empty Book for the symbol unless one exists, so a repeated subscribe
        /// keeps the existing book.
        /// </summary>
        private void InstrumentSubscribeCallback(ElnoRio.Session session, IInstrument instrument)
        {
            LogMessage("Subscribing to '" + instrument.ToString() + "'");

            marketSubscriptions.Add(instrument);

            // add to internal book data tables
            //
            lock (subscribedSymbols)
            {
                if (!subscribedSymbols.ContainsKey(instrument.Symbol))
                {
                    subscribedSymbols.Add(instrument.Symbol, new Book(instrument.Symbol));
                }
            }
        }


        /// <summary>
        /// Mirrors Subscribe: the instrument found by symbol is removed from the subscription and
        /// its Book is discarded.
        /// </summary>
        public bool Unsubscribe(string exchange, string product, string symbol)
        {
            if (session != null)
            {
                LogMessage("Try to UnSubscribe to " + exchange + "/" + symbol);
                session.GetInstrument(new OnInstrument(InstrumentUnsubscribeCallback), new OnInstrumentError(OnSubscribeErrorCallback), symbol);
            }

            return true;
        }
        private void InstrumentUnsubscribeCallback(ElnoRio.Session session, IInstrument instrument)
        {
            LogMessage("UnSubscribing to '" + instrument.ToString() + "'");

            marketSubscriptions.Remove(instrument);

            // remove from internal book data tables
            //
            lock (subscribedSymbols)
            {
                // A symbol that was never subscribed has no entry, and the removal is skipped.
                if (subscribedSymbols.ContainsKey(instrument.Symbol))
                {
                    subscribedSymbols.Remove(instrument.Symbol);
                }
            }
        }


        /// <summary>
        /// Sends LoginSuccess the first time the market-data connection is up. This is the only
        /// place success is sent, so a session login without a market-data connection reports no
        /// success.
        /// </summary>
        void OnPriceConnectionStatusCallback(ElnoRio.MarketData.Subscription subscription, ElnoRio.ConnectionStatus status)
        {
            LogMessage("OnPriceConnectionStatus", status.StatusType.ToString());

            if (status.IsConnected)
            {
                if (!isPriceLoggedIn)
                {
                    isPriceLoggedIn = true;

                    LogMessage("OnPriceConnectionStatus", "Price Login Success");

                    StatusCallback((int)StatusCallbackCodes.LoginSuccess, "", 0);
                }
            }

        }


        /// <summary>
        /// Shared error handler for the subscribe and unsubscribe lookups; the error is only
        /// logged.
        /// </summary>
        void OnSubscribeErrorCallback(ElnoRio.Session session, InstrumentError error)
        {
            LogMessage("SubscribeError", error.ToString());
        }

        /// <summary>
        /// Updates the symbol's last trade and sends it with the current depth. The timestamp is
        /// converted to local time, then to the zone named by Book.CentralTimeZoneId, then to an
        /// int through Book.ConvertToPlatformET. The price becomes ticks using the instrument's
        /// tick size, and the size is cast to int. The update and the callback both run inside the
        /// subscribedSymbols lock, so no other handler changes the book arrays while they are sent.
        /// </summary>
        private void OnMarketTrade(ElnoRio.MarketData.Subscription subscription, ElnoRio.MarketData.MarketTrade trade)
        {
            Book bookData;
            DateTime dt;

            lock (subscribedSymbols)
            {
                if (subscribedSymbols.TryGetValue(trade.Instrument.Symbol, out bookData))
                {
                    dt = TimeZoneInfo.ConvertTimeBySystemTimeZoneId(trade.Timestamp.ToLocalTime(), Book.CentralTimeZoneId);

                    bookData.lastTime = Book.ConvertToPlatformET(dt);
                    bookData.lastPrice = Book.ConvertToTicks(trade.Price.ToDouble(), trade.Instrument.TickSize.ToDouble());
                    bookData.lastSize = (int)trade.Size;

                    PriceUpdateCallback(bookData.symbolName, bookData.lastPrice, bookData.lastTime, bookData.lastSize, 
                                                            bookData.bidPrice, bookData.bidSize, bookData.askPrice, bookData.askSize);
                }
            }
        }

        /// <summary>
        /// Daily statistics are converted to ticks for the log only; they are neither stored in the
        /// Book nor sent to the native side.
        /// </summary>
        private void OnMarketOpen(ElnoRio.MarketData.Subscription subscription, ElnoRio.MarketData.MarketOpen open)
        {
            LogMessage("OnMarketOpen", "Open=" + Book.ConvertToTicks(open.Price.ToDouble(), open.Instrument.TickSize.ToDouble()));
        }

        private void OnMarketHigh(ElnoRio.MarketData.Subscription subscription, ElnoRio.MarketData.MarketHigh high)
        {
            LogMessage("OnMarketHigh", "High=" + Book.ConvertToTicks(high.Price.ToDouble(), high.Instrument.TickSize.ToDouble()));
        }

        private void OnMarketLow(ElnoRio.MarketData.Subscription subscription, ElnoRio.MarketData.MarketLow low)
        {
            LogMessage("OnMarketLow", "Low=" + Book.ConvertToTicks(low.Price.ToDouble(), low.Instrument.TickSize.ToDouble()));
        }

        private void OnMarketClose(ElnoRio.MarketData.Subscription subscription, ElnoRio.MarketData.MarketClose close)
        {
            LogMessage("OnMarketClose", "Close=" + Book.ConvertToTicks(close.Price.ToDouble(), close.Instrument.TickSize.ToDouble()));
        }

        private void OnMarketEvent(ElnoRio.MarketData.Subscription subscription, ElnoRio.MarketData.MarketEvent marketEvent)
        {
            LogMessage("OnMarketEvent", marketEvent.ToString());
        }

        /// <summary>
        /// Casts every state event to MarketState, so the registration above must deliver only that
        /// type here. A TradeDate later than currentTradeDate moves the date forward and resets all
        /// trading contexts on this thread. An equal or earlier date is only logged.
        /// </summary>
        private void OnMarketState(ElnoRio.MarketData.Subscription subscription, ElnoRio.MarketData.MarketEvent marketEvent)
        {
            MarketState state = (MarketState)marketEvent;
            LogMessage("OnMarketState", marketEvent.ToString()); 

            // did the trading date roll?
            //
            if (state.TradeDate > currentTradeDate)
            {
                currentTradeDate = state.TradeDate;

                LogMessage("OnMarketState", "New Trade Date - recreating trading contexts!");

                ResetTradingContexts(session);
            }
        }

        /// <summary>
        /// Clears the stored book of a subscribed symbol. No price callback follows the reset, so
        /// the native side sees the cleared book only with the symbol's next update.
        /// </summary>
        private void OnBookReset(MarketData.Subscription subscription, MarketData.MarketEvent marketEvent)
        {
            Book bookData;

            lock (subscribedSymbols)
            {
                if (subscribedSymbols.TryGetValue(marketEvent.Instrument.Symbol, out bookData))
                {
                    bookData.Reset();
                }
            }
        }

        /// <summary>
        /// Applies the best ask to the ask side in ticks and resends all depth. The callback passes
        /// 0 for the last-trade fields, so it carries depth only.
        /// </summary>
        private void OnMarketAsk(ElnoRio.MarketData.Subscription subscription, ElnoRio.MarketData.MarketAsk ask)
        {
            Book bookData;

            lock (subscribedSymbols)
            {
                if (subscribedSymbols.TryGetValue(ask.Instrument.Symbol, out bookData))
                {
                    bookData.UpdateBook(false, Book.ConvertToTicks(ask.Price.ToDouble(), ask.Instrument.TickSize.ToDouble()), (int)ask.Size);

                    bookData.lastPrice = 0;
                    PriceUpdateCallback(bookData.symbolName, 0, 0, 0,
                                                             bookData.bidPrice, bookData.bidSize, bookData.askPrice, bookData.askSize);
                }
            }
        }

        /// <summary>
        /// Same pattern as OnMarketAsk, with the bid flag true passed to UpdateBook.
        /// </summary>
        private void OnMarketBid(ElnoRio.MarketData.Subscription subscription, ElnoRio.MarketData.MarketBid bid)
        {
            Book bookData;

            lock (subscribedSymbols)
            {
                if (subscribedSymbols.TryGetValue(bid.Instrument.Symbol, out bookData))
                {
                    bookData.UpdateBook(true, Book.ConvertToTicks(bid.Price.ToDouble(), bid.Instrument.TickSize.ToDouble()), (int)bid.Size);

                    PriceUpdateCallback(bookData.symbolName, 0, 0, 0, 
                                                             bookData.bidPrice, bookData.bidSize, bookData.askPrice, bookData.askSize);
                }
            }
        }

        /// <summary>
        /// No level index is passed: UpdateBook receives only the side, the tick price and the
        /// size.
        /// </summary>
        private void OnMarketAskLevel(ElnoRio.MarketData.Subscription subscription, ElnoRio.MarketData.MarketAskLevel askLevel)
        {
            Book bookData;

            lock (subscribedSymbols)
            {
                if (subscribedSymbols.TryGetValue(askLevel.Instrument.Symbol, out bookData))
                {
                    bookData.UpdateBook(false, Book.ConvertToTicks(askLevel.Price.ToDouble(), askLevel.Instrument.TickSize.ToDouble()), (int)askLevel.Size);

                    bookData.lastPrice = 0;
                    PriceUpdateCallback(bookData.symbolName, 0, 0, 0,
                                                             bookData.bidPrice, bookData.bidSize, bookData.askPrice, bookData.askSize);
                }
            }
        }

        private void OnMarketBidLevel(ElnoRio.MarketData.Subscription subscription, ElnoRio.MarketData.MarketBidLevel bidLevel)
        {
            Book bookData;

            lock (subscribedSymbols)
            {
                if (subscribedSymbols.TryGetValue(bidLevel.Instrument.Symbol, out bookData))
                {
                    bookData.UpdateBook(true, Book.ConvertToTicks(bidLevel.Price.ToDouble(), bidLevel.Instrument.TickSize.ToDouble()), (int)bidLevel.Size);

                    PriceUpdateCallback(bookData.symbolName, 0, 0, 0,
                                                             bookData.bidPrice, bookData.bidSize, bookData.askPrice, bookData.askSize);
                }
            }
        }

        /// <summary>
        /// Deletes pass the side and tick price without a size to UpdateBook, then resend the
        /// depth.
        /// </summary>
        private void OnMarketAskDelete(ElnoRio.MarketData.Subscription subscription, ElnoRio.MarketData.MarketAskDelete askDelete)
        {
            Book bookData;

            lock (subscribedSymbols)
            {
                if (subscribedSymbols.TryGetValue(askDelete.Instrument.Symbol, out bookData))
                {
                    bookData.UpdateBook(false, Book.ConvertToTicks(askDelete.Price.ToDouble(), askDelete.Instrument.TickSize.ToDouble()));

                    PriceUpdateCallback(bookData.symbolName, 0, 0, 0,
                                                             bookData.bidPrice, bookData.bidSize, bookData.askPrice, bookData.askSize);
                }
            }
        }

        private void OnMarketBidDelete(ElnoRio.MarketData.Subscription subscription, ElnoRio.MarketData.MarketBidDelete bidDelete)
        {
            Book bookData;

            lock (subscribedSymbols)
            {
                if (subscribedSymbols.TryGetValue(bidDelete.Instrument.Symbol, out bookData))
                {
                    bookData.UpdateBook(true, Book.ConvertToTicks(bidDelete.Price.ToDouble(), bidDelete.Instrument.TickSize.ToDouble()));

                    PriceUpdateCallback(bookData.symbolName, 0, 0, 0,
                                                             bookData.bidPrice, bookData.bidSize, bookData.askPrice, bookData.askSize);
                }
            }
        }

        #endregion

        #region TRADING methods

        // trading connection callbacks
        //
        void OnTradingConnectionStatus(Trading.Context context, ElnoRio.ConnectionStatus status)
        {
            // Only marks the trading login; a trading context's disconnect is not reported to the
            // native side.
            if (status.IsConnected)
            {
                if (!isTradeLoggedIn)
                {
                    isTradeLoggedIn = true;
                }
            }

        }

        /// <summary>
        /// Records an order the first time any lifecycle event mentions it, then reports the
        /// order's current state without an execution. NewOrder stores nothing itself, so
        /// AmendOrder and CancelOrder can find an order only after its first event arrives here. An
        /// exception while storing is logged, and the callback still goes out.
        /// </summary>
        void OnOrderEvent(IOrder elnoRioOrder, Trading.OrderEvent orderEvent)
        {
            IOrder memOrder = null;
            string orderID;

            orderID = elnoRioOrder.Id.ToString();

            try
            {
                lock (orderCollection)
                {
                    if (!orderCollection.TryGetValue(orderID, out memOrder))
                    {
                        orderCollection.Add(orderID, elnoRioOrder);
                    }
                }
            }

            catch
            {
                LogMessage("EXCEPTION", 
                           "OnOrderEvent, OrderCollection, order=" + elnoRioOrder.ToString());
            }

            // The info tag, such as OrderEvent followed by the event type, appears only in the
            // activity log; the native side receives the order's last event text instead.
            DoOrderCallback(elnoRioOrder, null, false, "OrderEvent:" + orderEvent.EventType.ToString());
        }

        /// <summary>
        /// Stores the order as OnOrderEvent does. For a Trade event it reports only the newest
        /// execution on the order, as a fill. Any other event type reaching this handler is logged
        /// as unexpected and produces no callback.
        /// </summary>
        void OnOrderExecution(IOrder elnoRioOrder, Trading.OrderEvent orderEvent)
        {
            IOrder memOrder = null;
            string orderID;
            Trading.OrderExecution lastFill;

            orderID = elnoRioOrder.Id.ToString();
            lastFill = null;

            try
            {
                lock (orderCollection)
                {
                    if (!orderCollection.TryGetValue(orderID, out memOrder))
                    {
                        orderCollection.Add(orderID, elnoRioOrder);
                    }
                }
            }

            catch
            {
                LogMessage("EXCEPTION", 
                           "OnOrderExecution, OrderCollection, order=" + elnoRioOrder.ToString());
            }

            // to make life easier - we will issue callbacks on the lastest fill
            //
            if (orderEvent.EventType == Trading.OrderEventType.Trade)
            {
                // Scans all executions for the latest Timestamp. Because the test is <=, a later
                // execution in the list wins a tie: executions at 10:00:01, 10:00:03 and 10:00:03
                // select the third.
                foreach (Trading.OrderExecution execution in elnoRioOrder.Executions)
                {
                    if (lastFill == null)
                    {
                        lastFill = execution;
                    }
                    else
                    {
                        if (lastFill.Timestamp <= execution.Timestamp)
                        {
                            lastFill = execution;
                        }
                    }
                }

                // The execution id is checked and recorded under one lock, so two events for the
                // same execution cannot both pass. The repeat is logged and returns without a
                // callback.
                bool isDuplicate = false;
                lock (fillCollection)
                {
                    if (!fillCollection.ContainsKey(lastFill.ExchangeExecutionId))
                    {
                        fillCollection.Add(lastFill.ExchangeExecutionId, lastFill);
                    }
                    else
                    {
                        isDuplicate = true;
                    }
                }

                if (isDuplicate)
                {
                    LogMessage("DUPLICATE Execution - ignored", 
                               "id=" + elnoRioOrder.Id.ToString() + 
                                ", nFilled=" + lastFill.QuantityFilled + "(" + lastFill.Quantity + "), " + lastFill.ToString());
                    return;
                }
                else
                {
                    LogMessage("Execution", 
                               "id=" + elnoRioOrder.Id.ToString() + 
                                ", nFilled=" + lastFill.QuantityFilled + "(" + lastFill.Quantity + "), " + lastFill.ToString());
                    // Passing the chosen execution with isFill true makes DoOrderCallback fill in
                    // the price, size, cumulative quantity and average price from it.
                    DoOrderCallback(elnoRioOrder, lastFill, true, "OrderExecution:" + orderEvent.EventType.ToString());
                }
            }

            else
            {
                LogMessage("==> ",
                            "Unexpected OrderExecution, id=" + elnoRioOrder.Id.ToString() + ", event=" + orderEvent.EventType.ToString());
            }

        }

        void OnOCAOrderEvent(OCAOrder elnoRioOCAOrder, IOrder elnoRioLeg)
        {

        }

        /// <summary>
        /// Creates the account's symbol map on first use and stores the position for a symbol only
        /// once; later events for that symbol are only logged. Nothing is sent to the native side
        /// here, since positions go out from EnumerateAllPositionsAndOrders.
        /// </summary>
        void OnPositionEvent(IPosition elnoRioPosition, Trading.PositionEvent positionEvent)
        {
            Dictionary<string, IPosition> accountPositions;

            lock (positionCollection)
            {
                if (!positionCollection.TryGetValue(positionEvent.Account.Name, out accountPositions))
                {
                    accountPositions = new Dictionary<string, IPosition>();
                    positionCollection.Add(positionEvent.Account.Name, accountPositions);
                }

                if (!accountPositions.ContainsKey(elnoRioPosition.Instrument.Symbol))
                {
                    accountPositions.Add(elnoRioPosition.Instrument.Symbol, elnoRioPosition);
                }
            }


            LogMessage("PositionEvent", 
                        "Account=" + positionEvent.Account.Name + 
                        ", Market=" + elnoRioPosition.Instrument.Symbol + 
                        ", Net=" + elnoRioPosition.ToString());

        }

        void OnBalanceEvent(IBalance elnoRioBalance, Trading.BalanceEvent balanceEvent)
        {

        }

        /// <summary>
        /// Removes one occurrence of the account's name from downloadInProgress. A name that is not
        /// listed, such as one already removed, is ignored.
        /// </summary>
        void OnEndOfReplay(Trading.Context context)
        {
            int i;
            LogMessage("OnEndOfReplay", "Account=" + context.Account.Name);

            lock (downloadInProgress)
            {
                if ((i = downloadInProgress.IndexOf(context.Account.Name)) >= 0)
                {
                    LogMessage("EndOfReplay", "Removing Account=" + context.Account.Name);
                    downloadInProgress.RemoveAt(i);
                } 
            }

        }

        /// <summary>
        /// A non-blocking check that returns true only when no account is still replaying and more
        /// than five seconds have passed since the last held-back order event. If no such event
        /// came, the five seconds count from construction. Example: a held-back order at second 0
        /// and the last end of replay at second 2 give false at second 4 and true at second 6.
        /// </summary>
        public bool WaitForPositionsAndOrdersToLoad()
        {
            bool isReady = false;

            LogMessage("Wait for Positions and Orders to Load");

            lock (downloadInProgress)
            {
                TimeSpan howLong = (DateTime.Now - lastReplayTime);

                // if all download context are complete, then wait at least 5 seconds
                //
                if ((downloadInProgress.Count == 0) && (howLong.TotalSeconds > 5))
                {
                    isReady = true;
                }
            }
            
            // The OR keeps the flag set once any check, or EnumerateAllPositionsAndOrders, has set
            // it; a later false result does not undo it.
            isDownloadComplete = (isDownloadComplete || isReady);
            return isReady;
        }


        /// <summary>
        /// Rebuilds a position from two sources. The position's own executions count as start of
        /// day. Executions of this account's Filled orders on the same instrument in
        /// orderCollection count as the day's buys and sells. Quantities come out in lots and
        /// prices in ticks, and the return value is the net reported as the day figure. Orders that
        /// are only partly filled, cancelled or working add nothing, even if they have executions.
        /// </summary>
        int CalcNetPosition(string accountName, Position position, out int sodPos, out int sodPrice, out int buys, out int sells, out int avgPrice)
        {
            int netPos, sod_buys, sod_sells;
            double dAvgTradePrice = 0.0;
            double dAvgPosPrice = 0.0;

            buys = sells = avgPrice = 0; // zero all out
            sodPos = 0;      // this will be backed out

            sod_buys = sod_sells = 0;
            netPos = 0;

            LogMessage("CalcNP", "Calculate Position and AvgPrice for " + position.Instrument.Symbol.ToString());

            // first pass through the position executions gets us buys/sells and totals for the SOD position
            //
            int fillSize;
            // Quantities are taken as absolute values and the side supplies the sign. An execution
            // whose side is neither Buy nor Sell adds to neither count but enters the price sum as
            // positive.
            foreach (Trading.PositionExecution pe in position.Executions)
            {
                fillSize = (int)Math.Abs(pe.FillQuantity);

                if (pe.Side == Side.Buy)
                    sod_buys += fillSize;
                else if (pe.Side == Side.Sell)
                    sod_sells += fillSize;

                // a sell's value counts against the buys', so the sum over the signed net is the average
                dAvgPosPrice += ((pe.Side == Side.Sell ? -fillSize : fillSize) * pe.FillPrice.ToDouble());

                LogMessage("SOD-Fill", position.Instrument.Symbol.ToString() +
                                        ", Buys/Sells= (" + sod_buys.ToString() + "/" + sod_sells.ToString() +
                                        "), Price=" + pe.FillPrice.ToString() +
                                        ", Quantity=" + pe.FillQuantity.ToString());

            }

            // Example: start-of-day executions buying 3 and selling 1 give sodPos 2. The day's
            // price sum starts from the start-of-day sum, so the day average covers both unless
            // the mismatch branch below removes the start-of-day part.
            sodPos = (sod_buys - sod_sells);
            dAvgTradePrice = dAvgPosPrice;


            // check orders to determine if we need to adjust the position some more
            //
            lock (orderCollection)
            {
                // find all syn orders on orderCollection that belong to this account and instrument
                //
                foreach (KeyValuePair<string, IOrder> curItem in this.orderCollection)
                {
                    // Orders match by account name and instrument id. The scan runs under the
                    // orderCollection lock, which EnumerateAllPositionsAndOrders has already
                    // released before calling here.
                    if ((curItem.Value.Account.Name == accountName) && (curItem.Value.Instrument.Id == position.Instrument.Id))
                    {
                        //
                        // pull day fills from the order executions
                        // 
                        if (curItem.Value.Status == OrderStatus.Filled)
                        {
                            foreach (Trading.OrderExecution execution in curItem.Value.Executions)
                            {
                                fillSize = (int)Math.Abs(execution.FillQuantity);

                                if (execution.Side == Side.Buy)
                                    buys = buys + fillSize;
                                else if (execution.Side == Side.Sell)
                                    sells = sells + fillSize;

                                dAvgTradePrice += ((execution.Side == Side.Sell ? -fillSize : fillSize) * execution.FillPrice.ToDouble());

                                LogMessage("DAY-Fill", " (" + curItem.Key + ")" + position.Instrument.Symbol.ToString() +
                                            ", Buys/Sells= (" + buys.ToString() + "/" + sells.ToString() +
                                            "), Price=" + execution.FillPrice.ToString() +
                                            ", Quantity=" + execution.FillQuantity.ToString());
                            }
                        }
                    }
                }

            }

            // recalc net position
            //
            netPos = sod_buys - sod_sells + (buys - sells);

            // When the rebuilt net differs from the platform's last reported quantity, the
            // platform figure wins. The start-of-day part is derived so that it plus today's buys
            // minus sells equals that quantity, and the returned net becomes today's part alone.
            // Example: a platform quantity of 5 with day buys 3 and sells 1 gives sodPos 3 and
            // netPos 2.
            if (netPos != (int)position.LastEvent.Quantity)
            {
                LogMessage("==>", "Position inconsistency, Calculated=" + netPos.ToString() + ", ZF=" + ((int)position.LastEvent.Quantity).ToString());

                // force the calculation to be ZF_POS - NetCalculated to support overnight positions
                //
                sodPos = ((int)position.LastEvent.Quantity - (buys - sells));
                netPos = buys - sells;

                LogMessage("WORKAROUND", "Position inconsistency, FORCE RE-CALCULATED=" + sodPos.ToString() + ", NetPos=" + netPos.ToString());

                // take the SOD price from the ZF position
                // 
                dAvgTradePrice -= dAvgPosPrice;
                // The start-of-day average becomes the platform's average fill price, which is
                // already a price and is not divided. The subtraction just before removes the
                // start-of-day sum, so the day average covers today's executions only.
                dAvgPosPrice = position.LastEvent.AverageFillPrice.ToDouble();
                // The signed sum over the signed net: buys 2@100 and a sell 1@99 give 101, and a
                // short position's average is a price too. A net of zero gives an average price
                // of 0.
                dAvgTradePrice = netPos == 0 ? 0 : (dAvgTradePrice / netPos);
            }
            else
            {
                // Example: start-of-day fills of 2@100 and 1@103 sum to 303 over sodPos 3,
                // giving 101. A zero position gives 0 rather than dividing by zero.
                dAvgPosPrice = sodPos == 0 ? 0 : (dAvgPosPrice / sodPos);
                // Without a mismatch the day average is taken over the whole net. Example: start
                // of day 2@100 plus a day buy 1@106 sum to 306 over netPos 3, giving 102.
                dAvgTradePrice = netPos == 0 ? 0 : (dAvgTradePrice / netPos);
            }



            LogMessage("CalcNP Complete", "Position for " + position.Instrument.Symbol.ToString() +
                                          ", SOD=" + sodPos.ToString() + "(" + dAvgPosPrice.ToString() + ")" +
                                          ", , NetPos=" + netPos.ToString() + "(" + dAvgTradePrice.ToString() + ")" +
                                          ", , ZFPos=" + position.LastEvent.Quantity.ToString() + "(" + position.LastEvent.AverageFillPrice.ToString() + ")"
                      );
            
            // Both averages go to integer ticks through Book.ConvertToTicks with the instrument's
            // tick size, like every price sent to the native side.
            sodPrice = Book.ConvertToTicks(dAvgPosPrice, position.Instrument.TickSize.ToDouble());

            // the api beakdows trade prices to int
            //
            avgPrice = Book.ConvertToTicks(dAvgTradePrice, position.Instrument.TickSize.ToDouble());

            return netPos; 
        }

        /// <summary>
        /// Reports a full snapshot for each account. First an AccountCallback with the summed cash
        /// on hand, then for each stored position its overnight and day PositionCallback. After
        /// those come a state callback for each of its matching orders and a fill callback for
        /// every execution of its Filled orders. Returns true if any position was enumerated. Reads
        /// session.Accounts, so it needs a completed login.
        /// </summary>
        public bool EnumerateAllPositionsAndOrders()
        {
            bool hadPositions = false;
            int netPos;
            int buys, sells, avgPrice;
            int sodPos, sodPrice;
            string exchange;

            // A SortedList keyed by order id text, so callbacks go out in string order rather than
            // arrival order; for example, ids 10 and 9 are sent with 10 first.
            SortedList<string, IOrder> orderList = new SortedList<string, IOrder>();

            LogMessage("Enumerate All", " Positions and Orders");

            // have to enumerate to check orders for the day ...  ZF does not provide cumulative day fills on the day position
            //
            if (!isDownloadComplete)
            {
                // Forcing the flag makes DoOrderCallback send OrderCallback from now on, for the
                // enumeration below and for live events, even if replay never finished.
                LogMessage("Download failed .. forcing the complete flag so we can receive OrderCallbacks");
                isDownloadComplete = true;
            }

            foreach (Account account in session.Accounts)
            {
                Dictionary<string, IPosition> accountPositions;
                double dBalance = 0.0;

                LogMessage("Enumerate Account", account.Name);

                // find cash on hand
                Trading.Context tradingContext;
                // Cash on hand is summed over all of the context's balances. Each item is cast to
                // Balance and its MarkToMarket to BalanceEvent, so any other type throws an
                // InvalidCastException here. An account without a context reports 0.
                if (tradingContexts.TryGetValue(account.Name, out tradingContext))
                {

                    foreach (IBalance item in tradingContext.Balances)
                    {
                        Balance balance = (Balance)item;
                        LogMessage("Enumerate Account Balance", account.Name + ", CashOnHand=" + ((BalanceEvent)balance.MarkToMarket).CashOnHand + ", LiqValue=" + balance.MarkToMarket.LiquidationValue + ", ClosedPL=" + ((BalanceEvent)balance.MarkToMarket).ClosedPL + ", OpenPL=" + balance.MarkToMarket.OpenPL + ", NetPL=" + balance.MarkToMarket.NetPL +", TotalPL=" + balance.MarkToMarket.TotalPL);

                        dBalance += ((BalanceEvent)balance.MarkToMarket).CashOnHand.ToDouble();
                    }
                }

                string balanceString = dBalance.ToString();
                // The balance text is sent once per account and repeated on every PositionCallback
                // for that account.
                AccountCallback(account.Name, account.Name.Length, balanceString, balanceString.Length);

                bool lockTaken = false;
                // The position map stays locked for the whole account, so OnPositionEvent waits
                // until all its callbacks have gone out. The orderCollection lock is taken inside
                // this one, always in that order.
                lock (positionCollection)
                {
                    // for each position for the given account
                    //
                    if (positionCollection.TryGetValue(account.Name, out accountPositions))
                    {
                        foreach (IPosition position in accountPositions.Values)
                        {

                            // create a local sorted list of orders to this position so we issue order
                            // update callbacks prior to the positioupdate
                            //
                            lockTaken = false;
                            // Monitor.Enter with lockTaken lets the finally release the order lock
                            // only if it was actually taken. The matching orders are copied so the
                            // callbacks below run without holding that lock.
                            try
                            {
                                Monitor.Enter(orderCollection, ref lockTaken);
                                foreach (KeyValuePair<string, IOrder> curItem in this.orderCollection)
                                {
                                    // Only orders whose instrument has a stored position for this
                                    // account are collected, so an order on any other instrument
                                    // is not sent by the enumeration.
                                    if ((curItem.Value.Account.Name == account.Name) && (curItem.Value.Instrument.Id == position.Instrument.Id))
                                    {
                                        // skip dups
                                        if (!orderList.ContainsKey(curItem.Key))
                                        {
                                            orderList.Add(curItem.Key, curItem.Value);
                                        }
                                    }
                                }
                            }
                            finally
                            {
                                if (lockTaken)
                                {
                                    Monitor.Exit(orderCollection);
                                }
                            }

                            // CalcNetPosition takes the order lock again on its own; the copied
                            // list serves only the callbacks below.
                            netPos = CalcNetPosition(account.Name, (Position)position, out sodPos, out sodPrice, out buys, out sells, out avgPrice);

                            LogMessage("Enumerate Position", position.Instrument.Symbol +
                                                              ", SOD=" + sodPos.ToString() +
                                                              ", Net=" + netPos.ToString() +
                                                              ", Buys=" + buys.ToString() +
                                                              ", Sells=" + sells.ToString()
                                       );

                            // overnight positions are reported as a start of day position first
                            //
                            if (sodPos != 0)
                            {
                                // Example: sodPos 3 at sodPrice 1250 ticks sends isStartOfDay
                                // true, price 1250, quantity 3, and buys and sells of 0. A
                                // start-of-day quantity of zero sends no overnight callback.
                                LogMessage("Enumerate Overnight Trade", position.Instrument.Symbol + ", Price=" + sodPrice.ToString() + ", Size=" + sodPos.ToString());

                                // over night
                                exchange = position.Instrument.Exchange.Code.ToString();
                                PositionCallback(account.Name, account.Name.Length,
                                                             balanceString, balanceString.Length,
                                                             exchange, exchange.Length, position.Instrument.ProductCode, position.Instrument.ProductCode.Length, position.Instrument.Symbol, position.Instrument.Symbol.Length, true, sodPrice, sodPos, 0, 0);
                            }

                            LogMessage("Enumerate Position", position.Instrument.Symbol + ", Net=" + netPos.ToString());

                            exchange = position.Instrument.Exchange.Code.ToString();
                            // The day callback is always sent, even for a net of zero, with the
                            // average, buys and sells from CalcNetPosition.
                            PositionCallback(account.Name, account.Name.Length,
                                                       balanceString, balanceString.Length,
                                                       exchange, exchange.Length, position.Instrument.ProductCode, position.Instrument.ProductCode.Length, position.Instrument.Symbol, position.Instrument.Symbol.Length, false, avgPrice, netPos, buys, sells);
                            // Set for any position that is enumerated, overnight or not.
                            hadPositions = true;

                            // its assumed that orders added to download collection prior to
                            // PositionEvents for the day --- if that's the case, then simply process the download table prior to
                            // issuing order calls from the orderCollection
                            //
                            foreach (KeyValuePair<string, IOrder> curItem in orderList)
                            {
                                // Every matching order first gets a state callback without an
                                // execution, and only then are fills sent, so the native side sees
                                // an order's state before its fills.
                                DoOrderCallback(curItem.Value, null, false, "EnumerateOrder(" + curItem.Key + ") ");
                            }

                            // issue callbacks for fills
                            //
                            foreach (KeyValuePair<string, IOrder> curItem in orderList)
                            {
                                // Only orders whose status is Filled have their executions resent,
                                // one fill callback per execution in the order's list.
                                if (curItem.Value.Status == OrderStatus.Filled)
                                {
                                    foreach (Trading.OrderExecution execution in curItem.Value.Executions)
                                    {
                                        DoOrderCallback(curItem.Value, execution, true, "EnumerateFill(" + curItem.Key + ") ");
                                    }
                                }
                            }


                            // All orders and fills issued
                            //
                            orderList.Clear();                                
                     
                        }
                    }
                }
            }

            LogMessage("Enumerate All", " Positions and Orders .. Completed");

            return hadPositions;
        }

        /// <summary>
        /// Builds the flat order snapshot for OrderCallback. It carries the platform id, the
        /// caller's id from State and the time of the order's last event. Types, prices, lots and
        /// filled quantity come from CreateDLLOrder, and for a fill the execution's price, size,
        /// cumulative quantity and average are added. The snapshot is always logged. It is sent
        /// only if the state maps to something other than Undefined and the download is complete.
        /// While the download is incomplete, nothing is sent and lastReplayTime is refreshed.
        /// </summary>
        void DoOrderCallback(IOrder order, Trading.OrderExecution trade, bool isFill, string info)
        {
            int lastTradePrice, timeStamp, price, price2, lots, nFilled;
            int fillPrice, fillSize, averagePrice;
            DLLOrderTypes oType;
            DLLTradeTypes tType;
            DLLOrderStates oStateConverted;
            string orderID, origOrderID;

            string lastMessage = order.LastEvent.ToString();
            DateTime dt;

            orderID = order.Id.ToString();
            // NewOrder stores the caller's temporary id in State, so it comes back here as
            // origOrderID; an order with no State sends an empty string.
            origOrderID = (order.State == null) ? "" : order.State.ToString();

            // Order times use the same conversion as trades: local time, then the zone named by
            // Book.CentralTimeZoneId, then Book.ConvertToPlatformET.
            dt = TimeZoneInfo.ConvertTimeBySystemTimeZoneId(order.LastEvent.Timestamp.ToLocalTime(), Book.CentralTimeZoneId);

            timeStamp = Book.ConvertToPlatformET(dt);

            CreateDLLOrder(order, out tType, out oType, out oStateConverted, out price, out price2, out lots, out nFilled);

            fillSize = 0;
            fillPrice = 0;
            averagePrice = 0;
            lastTradePrice = 0;


            // trade not null on fills
            //
            if (trade != null)
            {
                // For a fill, nFilled is replaced by the execution's own cumulative QuantityFilled
                // instead of CreateDLLOrder's sum over all executions. Quantities are taken as
                // absolute values.
                fillPrice = Book.ConvertToTicks(trade.FillPrice.ToDouble(), trade.Instrument.TickSize.ToDouble());
                fillSize = (int)Math.Abs(trade.FillQuantity);
                nFilled = (int)Math.Abs(trade.QuantityFilled);

                // A failure reading or converting the average fill price is logged and leaves
                // averagePrice at 0; the fill is still sent.
                try
                {
                    averagePrice = Book.ConvertToTicks(trade.AverageFillPrice.ToDouble(), trade.Instrument.TickSize.ToDouble());

                }
                catch (Exception e)
                {
                    LogMessage(info + ": ID=" + order.Id.ToString() + ", fill resulted in exception=" + e.Message);
                }

                dt = TimeZoneInfo.ConvertTimeBySystemTimeZoneId(order.LastEvent.Timestamp.ToLocalTime(), Book.CentralTimeZoneId);

                timeStamp = Book.ConvertToPlatformET(dt);
            }


            LogMessage(info, ": ID=" + order.Id.ToString() +
                                  ", TmpOrderID=" + origOrderID +
                          ", Status=" + order.Status.ToString() +
                          ", Change=" + order.LastEvent.ToString() +
                         ", DLLStatus=" + oStateConverted.ToString() +
                         ", Account=" + order.Account.Name +
                          ", MarketID=" + order.Instrument.Exchange.Code + "/" + order.Instrument.Symbol +
                          ", TT=" + order.Side.ToString() + ", OT=" + order.OrderType.ToString() +
                          ", Price=" + order.LimitPrice.ToString() +
                          ", Stop=" + order.TriggerPrice.ToString() + 
                          ", IsFill=" + isFill.ToString() +
                          (trade == null ? "" : (", FillPrice=" + fillPrice.ToString() + "(" + trade.FillPrice.ToString() + "), FillSize=" + trade.FillQuantity.ToString())) +
                          (trade == null ? ", Lots=" + order.Quantity.ToString() : (", Lots=" + trade.QuantityFilled.ToString() + "(" + order.Quantity + ")"))
                          );

            // An order whose state maps to Undefined is never sent, even after the download
            // completes.
            if ((oStateConverted != DLLOrderStates.Undefined) && (isDownloadComplete))
            {
                string exchange = order.Instrument.Exchange.Code.ToString();
                OrderCallback(order.Account.Name, order.Account.Name.Length, exchange, exchange.Length,
                              order.Instrument.ProductCode, order.Instrument.ProductCode.Length,
                              order.Instrument.Symbol, order.Instrument.Symbol.Length,
                              orderID, orderID.Length,
                              origOrderID, origOrderID.Length,
                              zfUserName, zfUserName.Length,
                              tType, oType, oStateConverted, price, price2, lots, nFilled, lastTradePrice, fillPrice, fillSize, averagePrice, timeStamp, isFill, lastMessage, lastMessage.Length);
            }
             
    
            else if (!isDownloadComplete)
            {
                lastReplayTime = DateTime.Now;
            }
        }



        /// <summary>
        /// Maps side, order type and status to the native enums and converts prices to ticks.
        /// Market and limit orders send their limit price as price, a stop sends its trigger, and a
        /// stop-limit sends its trigger as price and its limit as price2. lots is the order
        /// quantity, and nFilled is the sum of absolute fill quantities over all executions.
        /// </summary>
        void CreateDLLOrder(IOrder order, out DLLTradeTypes tType, out DLLOrderTypes oType, out DLLOrderStates oState, out int price, out int price2, out int lots, out int nFilled)
        {
            switch (order.Side)
            {
                case Side.Buy:
                    tType = DLLTradeTypes.Long;
                    break;

                case Side.Sell:
                    tType = DLLTradeTypes.Short;
                    break;

                // Any side other than Buy or Sell becomes Undefined instead of failing.
                default:
                    tType = DLLTradeTypes.Undefined;
                    break;
            }

            switch (order.OrderType)
            {
                case OrderType.Market:
                    oType = DLLOrderTypes.Market;
                    price = Book.ConvertToTicks(order.LimitPrice.ToDouble(), order.Instrument.TickSize.ToDouble());
                    price2 = 0;
                    break;

                case OrderType.Limit:
                    oType = DLLOrderTypes.Limit;
                    price = Book.ConvertToTicks(order.LimitPrice.ToDouble(), order.Instrument.TickSize.ToDouble());
                    price2 = 0;
                    break;

                case OrderType.StopMarket:
                    oType = DLLOrderTypes.Stop;
                    price = Book.ConvertToTicks(order.TriggerPrice.ToDouble(), order.Instrument.TickSize.ToDouble());
                    price2 = 0;
                    break;

                case OrderType.StopLimit:
                    oType = DLLOrderTypes.StopLimit;
                    price = Book.ConvertToTicks(order.TriggerPrice.ToDouble(), order.Instrument.TickSize.ToDouble());
                    price2 = Book.ConvertToTicks(order.LimitPrice.ToDouble(), order.Instrument.TickSize.ToDouble());
                    break;

                // An unknown order type is reported as Undefined with both prices 0.
                default:
                    oType = DLLOrderTypes.Undefined;
                    price = price2 = 0;
                    break;
            }


            oState = MapOrderState(order);

            lots = (int)order.Quantity;
            nFilled = 0;
            
            foreach(Trading.OrderExecution e in order.Executions)
            {
                nFilled += (int)Math.Abs(e.FillQuantity);
            }


        }


        /// <summary>
        /// Collapses platform statuses into the native states. DoneForDay splits on whether any
        /// execution exists: none gives Cancelled, and one or more gives BalanceCancelled. Any
        /// status not listed stays Undefined, which stops DoOrderCallback from sending the order.
        /// </summary>
        private DLLOrderStates MapOrderState(IOrder order)
        {
            DLLOrderStates state = DLLOrderStates.Undefined;

            switch (order.Status)
            {
                case OrderStatus.DoneForDay:

                    // Executions are counted by enumeration; only whether the count is zero
                    // matters.
                    int nExecutions = 0;

                    foreach(Trading.OrderExecution e in order.Executions)
                    {
                        nExecutions++;
                    }

                    if (nExecutions == 0)
                    {
                        state = DLLOrderStates.Cancelled;
                    }
                    else
                    {
                        state = DLLOrderStates.BalanceCancelled; 
                    }
                break;

                case OrderStatus.Canceled:
                    state = DLLOrderStates.Cancelled;
                break;

                case OrderStatus.Expired:
                    state = DLLOrderStates.Cancelled;
                break;

                case OrderStatus.Filled:
                    state = DLLOrderStates.Filled;
                break;

                // A partly filled order still reports as Working to the native side; its progress
                // shows in nFilled.
                case OrderStatus.PartiallyFilled:
                    state = DLLOrderStates.Working;
                break;

                case OrderStatus.PendingCancel:
                    state = DLLOrderStates.Pending;
                break;

                case OrderStatus.PendingReplace:
                    state = DLLOrderStates.Pending;
                break;
                
                case OrderStatus.PendingNew:
                    state = DLLOrderStates.Pending;
                break;
                
                case OrderStatus.Rejected:
                    state = DLLOrderStates.Rejected;
                break;
                
                case OrderStatus.Replaced:
                case OrderStatus.New:
                    state = DLLOrderStates.Working;
                break;
            }

            return state;
        }


        /// <summary>
        /// Looks up by platform order id, the orderID sent in OrderCallback, not the caller's
        /// temporary id. It returns null for an unknown id, including any order cleared by a
        /// trade-date reset.
        /// </summary>
        IOrder FindOrder(string orderID)
        {
            IOrder myOrder = null;

            lock (orderCollection)
            {
                orderCollection.TryGetValue(orderID, out myOrder);
            }

            return myOrder;
        }

        /// <summary>
        /// Resolves the instrument by symbol and maps the native side, order type and time in
        /// force. It converts tick prices back to prices, finds the account's trading context and
        /// sends a new order that carries the caller's id in State. It returns true once the order
        /// is sent; acknowledgement and later states arrive through OnOrderEvent. Exchange and
        /// product are only logged.
        /// </summary>
        public bool NewOrder(string accountStr, string exchangeStr, string productStr, string symbolStr, string tmpOrderID, DLLTradeTypes tradeType, DLLOrderTypes orderType, bool isGTC, int price, int price2, int lots)
        {
            bool isSuccessful = true;

            Side side;
            OrderType elnoRioOrderType;
            TimeInForce tif;

            OrderInput orderInput;
            Order order;

            // ElnoRio's API wants an Instrument on the OrderInput object - Symbol and Exchange
            // are not enough. The lookup's callbacks set this call's own instrument and handle,
            // so overlapping NewOrder calls each keep their own; a failed lookup leaves it null.
            IInstrument newOrderInstrument = null;
            EventWaitHandle waitNewOrder = new EventWaitHandle(false, EventResetMode.AutoReset);
            // Either the success or the error callback sets the handle, so the wait also ends
            // early when the lookup fails.
            session.GetInstrument((s, instrument) => { newOrderInstrument = instrument; waitNewOrder.Set(); },
                                  (s, error) => { LogMessage("NewError: " + error.ToString()); waitNewOrder.Set(); }, symbolStr);

            // Waits up to 5 seconds for either callback. With no answer by then, or no
            // instrument, the order is refused.
            if (waitNewOrder.WaitOne(TimeSpan.FromSeconds(5)) && newOrderInstrument != null)
            {
                // Unknown trade and order types become Side.None and OrderType.None and are passed
                // on; any exception from building or sending the order then makes the result
                // false.
                switch (tradeType)
                {
                    case DLLTradeTypes.Long:
                        side = Side.Buy;
                    break;

                    case DLLTradeTypes.Short:
                        side = Side.Sell;
                    break;

                    default:
                        side = Side.None;
                    break;
                }

                switch (orderType)
                {
                    case DLLOrderTypes.Market:
                        elnoRioOrderType = OrderType.Market;
                    break;

                    case DLLOrderTypes.Limit:
                        elnoRioOrderType = OrderType.Limit;
                    break;

                    case DLLOrderTypes.Stop:
                        elnoRioOrderType = OrderType.StopMarket;
                    break;

                    case DLLOrderTypes.StopLimit:
                        elnoRioOrderType = OrderType.StopLimit;
                    break;

                    default:
                        elnoRioOrderType = OrderType.None;
                    break;
                }

                // An order that is not GTC is sent with TimeInForce.Day.
                if (isGTC)
                {
                    tif = TimeInForce.GTC;
                }
                else
                {
                    tif = TimeInForce.Day;
                }

                double dPrice, dPrice2;

                // These converted prices feed only the log line; the order's Price objects are
                // made below from the same conversions.
                dPrice = Book.ConvertToPrice(price, newOrderInstrument.TickSize.ToDouble());
                dPrice2 = Book.ConvertToPrice(price2, newOrderInstrument.TickSize.ToDouble());

                bool accountFound = false;
                // Accounts match by exact name. The first match ends the loop whether or not its
                // trading context exists.
                foreach (IAccount iAcct in session.Accounts)
                {
                    if (iAcct.Name == accountStr)
                    {
                        accountFound = true;

                        Trading.Context tradingContext = session.GetTradingContext(iAcct);

                        if (tradingContext != null)
                        {
                            LogMessage("NewOrder: ID=" + tmpOrderID +
                                                   ", Account=" + accountStr +
                                                   ", Market=" + exchangeStr + "/" + symbolStr +
                                                   ", Symbol=" + newOrderInstrument.Symbol +
                                                   ", TT=" + tradeType.ToString() + ", OT=" + orderType.ToString() +
                                                   ", Price=" + price.ToString() + "(" + dPrice.ToString() + ")" +
                                                   ", Price2=" + price2.ToString() + "(" + dPrice2.ToString() + ")" +    
                                                   ", Lots=" + lots.ToString()
                                    );

                            // set trigger/limit based on type of order
                            //
                            Price zfPrice, zfPrice2;

                            // The slot choice mirrors CreateDLLOrder. A stop's trigger arrives as
                            // price and goes in the second slot, with 0 in the first. A
                            // stop-limit's limit arrives as price2 for the first slot and its
                            // trigger as price for the second. Market and limit orders put price
                            // in the first slot.
                            if (orderType == DLLOrderTypes.Stop)
                            {
                                zfPrice = newOrderInstrument.MakePrice(0);
                                zfPrice2 = newOrderInstrument.MakePrice(Book.ConvertToPrice(price, newOrderInstrument.TickSize.ToDouble()));
                            }
                            else if (orderType == DLLOrderTypes.StopLimit)
                            {
                                zfPrice = newOrderInstrument.MakePrice(Book.ConvertToPrice(price2, newOrderInstrument.TickSize.ToDouble()));
                                zfPrice2 = newOrderInstrument.MakePrice(Book.ConvertToPrice(price, newOrderInstrument.TickSize.ToDouble()));
                            }
                            else
                            {
                                zfPrice = newOrderInstrument.MakePrice(Book.ConvertToPrice(price, newOrderInstrument.TickSize.ToDouble()));
                                zfPrice2 = newOrderInstrument.MakePrice(0);
                            }

                            try
                            {
                                // An exception from building the input, creating the order or
                                // sending it makes the result false; nothing is stored in
                                // orderCollection here.
                                orderInput =
                                    tradingContext.MakeOrderInput(newOrderInstrument,
                                                                  elnoRioOrderType,
                                                                  side,
                                                                 (long)lots,
                                                                 zfPrice,
                                                                 zfPrice2,
                                                                 tif,
                                                                 true,
                                                                 LicenseType.RealTrader);

                                order = new Order(orderInput);

                                // keep the client's order id on the order via 'state'
                                //
                                order.State = tmpOrderID;

                                order.Send();
                            }
                            catch
                            {
                                isSuccessful = false;
                            }
                        }
                        else
                        {
                            LogMessage("NewOrder", "No Trading context for account=" + iAcct.Name);

                            isSuccessful = false;
                        }
                        
                        // found account - hook for breaking out of foreach to save cycles
                        break;
                    }

                }
                // With no matching account nothing is sent, and the method returns false.
                if (!accountFound) { isSuccessful = false; }
            }

            else
            {
                LogMessage("NewOrder", "did not find a market for " + exchangeStr + "/" + productStr + "/" + symbolStr);
                isSuccessful = false;
            }

            return isSuccessful;
        }

        /// <summary>
        /// Finds the order by platform id and replaces it with a new input built from the order's
        /// own instrument, type, side and time in force plus the new lots and tick prices. The
        /// price slots follow the same rules as NewOrder, keyed on the order's current type. It
        /// returns false when the order or its trading context is missing, or when building or
        /// replacing throws. The replace's outcome arrives later as order events.
        /// </summary>
        public bool AmendOrder(string orderID, int price, int price2, int lots)
        {
            IOrder myOrder;
            OrderInput orderInput;

            bool isSuccessful = true;

            if ((myOrder = FindOrder(orderID)) != null)
            {
                Trading.Context tradingContext = session.GetTradingContext(myOrder.Account);

                if (tradingContext != null)
                {
                    LogMessage("AmendOrder: ID=" + orderID +
                                           ", Account=" + myOrder.Account.Name +
                                           ", Price=" + price.ToString() +
                                           ", Price2=" + price2.ToString() +
                                           ", Lots=" + lots.ToString()
                            );

                    // set trigger/limit based on type of order
                    //
                    Price zfPrice, zfPrice2;

                    if (myOrder.OrderType == OrderType.StopMarket)
                    {
                        zfPrice = myOrder.Instrument.MakePrice(0);
                        zfPrice2 = myOrder.Instrument.MakePrice(Book.ConvertToPrice(price, myOrder.Instrument.TickSize.ToDouble()));
                    }
                    else if (myOrder.OrderType == OrderType.StopLimit)
                    {
                        zfPrice = myOrder.Instrument.MakePrice(Book.ConvertToPrice(price2, myOrder.Instrument.TickSize.ToDouble()));
                        zfPrice2 = myOrder.Instrument.MakePrice(Book.ConvertToPrice(price, myOrder.Instrument.TickSize.ToDouble()));
                    }
                    else
                    {
                        zfPrice = myOrder.Instrument.MakePrice(Book.ConvertToPrice(price, myOrder.Instrument.TickSize.ToDouble()));
                        zfPrice2 = myOrder.Instrument.MakePrice(0);
                    }

                    // just make an input using the existing order info to force replace
                    //

                    try
                    {
                        orderInput = tradingContext.MakeOrderInput(myOrder.Instrument,
                                                                   myOrder.OrderType,
                                                                   myOrder.Side,
                                                                   (long)lots,
                                                                   zfPrice,
                                                                   zfPrice2,
                                                                   myOrder.TimeInForce,
                                                                   true,
                                                                   LicenseType.RealTrader);

                        myOrder.Replace(orderInput);
                    }
                    catch
                    {
                        isSuccessful = false;
                    }

                }
                else
                {
                    LogMessage("AmendOrder", "No Trading context for account=" + myOrder.Account.Name);
                    isSuccessful = false;
                }
            }

            else
            {
                LogMessage("AmendOrder", "did not find orderID, ID= " + orderID);
                isSuccessful = false;
            }

            return isSuccessful;
        }

        /// <summary>
        /// Sends a cancel for an order found by platform id. An exception from Cancel returns
        /// false, and the result of the cancel itself arrives later through OnOrderEvent.
        /// </summary>
        public bool CancelOrder(string orderID)
        {
            bool isSuccessful = true;

            IOrder myOrder;

            if ((myOrder = FindOrder(orderID)) != null)
            {
                LogMessage("CancelOrder: ID=" + orderID +
                                       ", Account=" + myOrder.Account.Name +
                                       ", Limit=" + myOrder.LimitPrice.ToString() +
                                       ", Stop=" + myOrder.TriggerPrice.ToString() +
                                       ", Lots=" + myOrder.Quantity.ToString()
                        );

                try
                {
                    myOrder.Cancel();
                }
                catch
                {
                    isSuccessful = false;
                }

            }
            else
            {
                LogMessage("CancelOrder", "did not find orderID, ID= " + orderID);
            }

            return isSuccessful;
        }
        #endregion

        #endregion
   }
}
