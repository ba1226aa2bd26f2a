using System;
using System.Collections.Generic;
using System.Linq;

namespace ElnoRio.MarketData
{
	using Transport.MarketData;
	using ElnoRio.Transport;
	
	#region "delegate OnConnectionStatus"
	/// <summary>
	/// The method with this signature is called by the Subscription object when connection to the feed status changes. This 
	/// callback will be on the Subscription thread. 
	/// </summary>
	/// <param name="subscription"> the subscription whose connection to the feed has a changed status</param>
	/// <param name="status">the connection status</param>
	public delegate void OnConnectionStatus(Subscription subscription, ConnectionStatus status);
	#endregion

	/// <summary>
	/// Subscription to ElnoRio MarketData. created, destroyed and controlled from
	/// a ElnoRio Session.
	///
	/// The Subscription should be created before a connection to the ElnoRio server is made.
	/// Once created, application can set up callbacks (On*) to handle MarketData events.
	/// 
	/// Events (extends EventArgs): BookReset, MarketBidLevel, MarketAskLevel, 
    ///     MarketBidDelete,MarketAskDelete, MarketBid, MarketAsk, MarketTrade, MarketOpen, 
	///     MarketHigh, MarketLow, MarketClose, MarketState, MarketVolume, MarketSettlement.
	///
	/// After callbacks are set, the application should call Add() for the instruments
	/// desired. It may add or remove instruments later.
	///
	/// Call Start() to begin the subscription.
	///
	/// Once Start() has been called session a session provider may be created. When messages arrive
	/// they will be dispatched via a thread pool. Messages are queued in separate FIFO queues per
	/// instruments to ensure the order of messages from the same instrument is honored.
	///
	/// Application can stops the subscription by calling Stop() or by disposing the subscription. These
	/// operations can be performed individually i.e. the subscription can remain active and with the
	/// callback intact until disposed.
	///
	/// If feed connection fails, the callback for (ConnectionStatus) network failure will occur and the connection 
	/// will be automatically reopened.
	/// </summary>
	public sealed class Subscription : IDisposable
	{
		#region Public Methods
		
		/// <summary>
		///  Call Dispose to stop subscription and release resources tied to the subscription.
		/// </summary>
		public void Dispose()
		{
            // Dispose does the same as Stop, and calling it again has no further effect because
            // Stop returns once the subscription is inactive.
            Stop();
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Stop incoming data to the subscription
		///
		/// Ignored is subscription is not active.
		/// </summary>
		public void Stop()
		{
			Dispatcher dispatcher;
			
			// The check and the clearing of _dispatcher happen under the same lock, so only one
			// Stop call does the shutdown and any later call returns here.
			lock(_connections) {
				if(_dispatcher == null) 
					return;

				// _dispatcher is cleared before anything is closed, so Start and Add already treat
				// the subscription as inactive while the connections shut down.
				dispatcher = _dispatcher;
				_dispatcher = null;

				// The dispatcher is stopped before the connections close and disposed only after
				// they have closed.
				dispatcher.Stop();
                if (_statusConnection != null)
                {
                    // When no instrument was ever added, the only connection is the status-only
                    // one, so it is disposed here as well.
                    _statusConnection.Dispose();
                    _statusConnection = null;
                }
				foreach(var c in _connections) {
					c.Close();
				}
				
				dispatcher.Dispose();
			}
		}

		/// <summary>
        /// Start the subscription if not already started. Ignored if already active.
        /// 
        /// A subscription connects to the ElnoRio server to receive instruments
        /// that have been configured into the subscription using the Add method.
        /// 
        /// If the session provider is connected to the ElnoRio API when this
        /// subscription is started, the subscription will result in marketdata 
        /// being displayed for the instruments that are currently selected.
        /// 
        /// Once a subscription has been started, additional instruments can be
        /// added or removed from the subscription using the Add/Remove methods.
        /// 
        /// If a subscription is not desired to be started then an instrument
        /// could be directly connected.  
        /// 
        /// A subscription is stopped by calling the Stop method.
		/// </summary>
		public void Start()
		{
			// This check runs before the lock is taken, and nothing has changed yet when it
			// throws.
			if(! Session.IsConnected)
				throw new SessionException(Session);
			
			lock(_connections) {
				if(_dispatcher != null) {
					Logger.Warning(this + " already started");
					return;
				}
				_dispatcher = new Dispatcher(this);
				
				// With no instruments yet, a connection without an instrument is opened so that
				// feed status is still reported. The first Add takes it over instead of creating a
				// new connection.
				if(_connections.Count == 0) {
                    _statusConnection = new Connection(this);
                    _statusConnection.Open();
                }
				else {
					// Connections added while the subscription was stopped were never opened; they
					// are opened here.
					foreach(Connection c in _connections) {
						c.Open();
					}
				}
			}
        }

        /// <summary>
        /// Add an instrument to the subscription. Unless the subscription has already been 
        /// stopped, once added the instrument becomes eligible for getting marketdata as 
        /// the marketdata is received from the server.
        /// 
        /// However based on the marketdata feature being configured, not all marketdata events
        /// may be provided to the application. For example if only trade's are ask
        /// for, then only trade events will be published.
        /// </summary>
        /// <param name="instrument"></param>
        public void Add(IInstrument instrument)
		{
			lock(_connections) {
				// An instrument is held at most once. A repeated Add only logs a warning.
				var instruments = _connections.Select(c => c.Instrument);
				if(instruments.Contains(instrument)) {
					Logger.Warning(this + " already contains " + instrument);
                    return;
				}

                if (_statusConnection == null)
                {
                    Connection c = new Connection(this, instrument);
                    _connections.Add(c);
                    // Before Start, the connection is only recorded, and Start opens it later.
                    if (_dispatcher != null)
                        c.Open();
                }
                else
                {
                    // The open status-only connection is reused for the first instrument, which is
                    // why it is opened with Open(instrument) rather than replaced.
                    Connection c = _statusConnection;
                    _statusConnection = null;
                    _connections.Add(c);
                    c.Open(instrument);
                }
			}
        }
        
        /// <summary>
        /// Remove an instrument from the subscription. Any marketdata that arrives for this instrument 
        /// after removing it will be ignored. 
        /// </summary>
        /// <param name="instrument"></param>
        public void Remove(IInstrument instrument)
		{
			// The removal is done in place under the lock on _connections, so readers of
			// _connections never see a partly changed list.
					
			Connection remove;
			
			lock(_connections)
				remove = _connections.Remove(
					delegate(Connection c) {
						return (c.Instrument == instrument);
					});

			// Removing an instrument that is not held is logged as an error and changes nothing.
			if(remove == null) {
				Logger.Error(this + " does not contain " + instrument);
				return;
			}
			
			// Once removed from the list, selected(instrument) is false for the removed
			// instrument, so its later ticks are dropped before the connection is even closed.
			
			remove.Close();

			lock (_status)
			{
				_status.RemoveAll(s => s.Instrument == instrument);
				if (_status.Count > 0)
					ConnectionStatus = ElnoRio.ConnectionStatus.worstStatus(_status.Cast<ElnoRio.ConnectionStatus>());
			}
				
			Logger.Info(this + " removed " + instrument);
			
			remove.Dispose();
		}
		
		/// <summary>
		/// OnBookReset event is triggered whenever the book data for an instrument needs to be be clear or reset. This
		/// happens when the server replays the book upon startup and when sending a snap of the book.	
		/// </summary>
		public OnBookReset OnBookReset { get; set; }

		/// <summary>
		/// OnMarketBidLevel event is triggered on price/size changes to  	
		/// one of the aggregate bids in an instrument.
		/// </summary>
		public OnMarketBidLevel OnMarketBidLevel { get; set; }

		/// <summary>
		/// OnMarketAskLevel event is triggered on price/size changes to  	
		/// one of the aggregate offers in an instrument.
		/// </summary>
		public OnMarketAskLevel OnMarketAskLevel { get; set; }

		/// <summary>
		/// OnMarketBidDelete event is triggered when an aggregate bid for an 	
		/// instrument is to be removed from the book. If the marketdata already
		/// contained an event to remove an entry at a pricepoint, duplicate events
		/// would not be generated.
		/// </summary>
		public OnMarketBidDelete OnMarketBidDelete { get; set; }

		/// <summary>
		/// OnMarketAskDelete event is triggered when an aggregate offers		
		/// for an instrument is to be removed from the book. If the marketdata already
		/// contained an event to remove an entry at a pricepoint, duplicate events
		/// would not be generated.
		/// </summary>
		public OnMarketAskDelete OnMarketAskDelete { get; set; }

		
		/// <summary>
		/// OnMarketBid event is triggered for instruments subscribed to book in 
		/// The Globex FIRM Book (GFB) mode, for updates to "best bid"
		/// </summary>
		public OnMarketBid OnMarketBid { get; set; }

		/// <summary>
		/// OnMarketAsk event is triggered for instruments subscribed to book in 
		/// The Globex FIRM Book (GFB) mode, for updates to "best offer"
		/// </summary>
		public OnMarketAsk OnMarketAsk { get; set; }

		/// <summary>
		/// OnMarketTrade" event is triggered if the back end provides  			
		/// information on a transaction that was executed.
		/// </summary>
		public OnMarketTrade OnMarketTrade { get; set; }


        /// <summary>
        /// OnMarketOpen event is triggered when the back end provides information  
        /// on the opening value of the instrument.
        /// </summary>
        public OnMarketOpen OnMarketOpen { get; set; }

        /// <summary>
        /// OnMarketHigh" event is triggered when the back end provides the highest 
        /// value the instrument reached.
        /// </summary>
        public OnMarketHigh OnMarketHigh { get; set; }

        /// <summary>
        /// OnMarketLow" event is triggered when the back end provides the lowest 
        /// value the instrument reached.
        /// </summary>
        public OnMarketLow OnMarketLow { get; set; }

        /// <summary>
		/// OnMarketClose" event is triggered when the back end provides 
		/// the close value of the instrument.
		/// </summary>
		public OnMarketClose OnMarketClose { get; set; }


		/// <summary>
		/// OnMarketState" event is triggered if the instrument state changes for an 
		/// instrument whose market condition is not set to NONE. While the market
		/// conditions provided vary by markets and products the inofrmation end up being
		/// conveyed as either "BEGINNING", which means the market has gone live and is open, or 
		/// "ENDING", which means that the market is closed.
		/// </summary>
		public OnMarketState OnMarketState { get; set; }

		/// <summary>
		/// OnMarketVolume" event is triggered if the back end provides 
		/// volume information on an instrument.
		/// </summary>
		public OnMarketVolume OnMarketVolume { get; set; }


		/// <summary>
		/// OnMarketSettlement" event is triggered if the instrument has a settlement price.
		/// </summary>
		public OnMarketSettlement OnMarketSettlement { get; set; }


        /// <summary>
        /// subscription connection status
        /// </summary>
        public ElnoRio.ConnectionStatus ConnectionStatus { get; private set; }

        /// <summary>
        /// the events that are enabled in the subscription filter (EventFilter) 
        /// </summary>
        public EventFilters Filter { get; private set; }

        #endregion

        #region Private





        /// <summary>
        /// Status changes are passed on to the Session by default.
        /// </summary>
        internal Subscription(Session session, OnConnectionStatus onConnectionStatus, EventFilters eventFilter) : this(session, onConnectionStatus, eventFilter, true)
        {
        }

        // the following are used to track and update status
        Cache<Connection> _connections = new Cache<Connection>();
        List<ConnectionStatus> _status = new List<ConnectionStatus>();

        internal Subscription(Session session, OnConnectionStatus onConnectionStatus, EventFilters eventFilter, bool sessionCallback)
        {
            SessionCallback = sessionCallback;

            // Filter keeps what the caller asked for, while ActualFilter is widened below and is
            // the one that gates events.
            ActualFilter = Filter = eventFilter;
            _name = "Subscription(" + Filter + ")";
            Logger.Status(_name + " created");

            // set actual filter correctly.
            if (selected(EventFilters.Book))
            {
                // Book implies best price, status and book replay. For example, a Filter of Book
                // alone still lets tick_best_bid through as a MarketBid event.
                ActualFilter |= EventFilters.Best;
                ActualFilter |= EventFilters.Status;
                ActualFilter |= EventFilters.ReplayBook;
            }
            Session = session;

            if (onConnectionStatus != null)
                _onConnectionStatus = new OnConnectionStatus(onConnectionStatus);
        }



        internal void onConnectionStatus(IInstrument instrument, ElnoRio.ConnectionStatus connectionStatus)
        {
            LogLevel loglevel = connectionStatus.logLevel();
            ConnectionStatus status = new ConnectionStatus(instrument, connectionStatus);

            Logger.Log(loglevel, ToString() + ' ' + status);

            // The aggregate status is updated before the callback runs, so the callback and the
            // Session read the new ConnectionStatus.
            _updateStatus(status);

            // The delegate is copied to a local so the null check and the call use the same value.
            OnConnectionStatus callback = _onConnectionStatus;
            if (callback != null)
                callback(this, status);

            if (SessionCallback)
                Session.onConnectionStatus();
        }

        private void _updateStatus(ConnectionStatus status)
        {
            IInstrument instrument = status.Instrument;
            // A status without an instrument comes from the status-only connection and replaces
            // the overall status directly.
            if (instrument == null)
            {
                ConnectionStatus = new ElnoRio.ConnectionStatus((ElnoRio.ConnectionStatus)status);
                return;
            }

            lock (_status) 
            {
				// Only the latest status is kept per instrument, and the overall status is the
				// worst of these. For example, one failed instrument among several connected ones
				// makes the whole subscription report the failure.
				int pos = _status.FindIndex(s => s.Instrument == instrument);
				if(pos < 0)
	                _status.Add(status);
				else
					_status[pos] = status;
                ConnectionStatus = ElnoRio.ConnectionStatus.worstStatus(_status.Cast<ElnoRio.ConnectionStatus>());
            }
        }

        public override string ToString()
        {
            return _name;
        }

        internal void onMarketEvent(IInstrument instrument, Tick tick)
        {
            // Ticks for instruments that are not in the subscription, including ones just removed,
            // are dropped here.
            if (!selected(instrument))
                return;

            // A local copy is used so that a concurrent Stop cannot clear it mid-dispatch.
            Dispatcher dispatcher = this._dispatcher;
            if (dispatcher == null)
                return;

            // TypeIds that are not listed produce no event.
            switch (tick.TypeId)
            {
                case TypeId.tick_bid:
                    if (selected(EventFilters.Book))
                    {
                        // A bid with size 0 means the price level is gone, so it becomes a delete
                        // rather than a level update.
                        if (tick.Size == 0)
                            dispatcher.Add(new MarketBidDelete(instrument, tick));
                        else
                            dispatcher.Add(new MarketBidLevel(instrument, tick));
                    }
                    return;

                case TypeId.tick_ask:
                    if (selected(EventFilters.Book))
                    {
                        // As with bids, an ask with size 0 removes the level.
                        if (tick.Size == 0)
                            dispatcher.Add(new MarketAskDelete(instrument, tick));
                        else
                            dispatcher.Add(new MarketAskLevel(instrument, tick));
                    }
                    return;

                case TypeId.tick_best_bid:
                    if (selected(EventFilters.Best))
                        dispatcher.Add(new MarketBid(instrument, tick));
                    return;

                case TypeId.tick_best_ask:
                    if (selected(EventFilters.Best))
                        dispatcher.Add(new MarketAsk(instrument, tick));
                    return;

                case TypeId.tick_trade:
                    if (selected(EventFilters.Trade))
                        dispatcher.Add(new MarketTrade(instrument, tick));
                    return;

                case TypeId.tick_open:
                    // Open, close and settlement are all gated by OCS.
                    if (selected(EventFilters.OCS))
                        dispatcher.Add(new MarketOpen(instrument, tick));
                    return;

                case TypeId.tick_high:
                    // High and low are both gated by Extreme.
                    if (selected(EventFilters.Extreme))
                        dispatcher.Add(new MarketHigh(instrument, tick));
                    return;

                case TypeId.tick_low:
                    if (selected(EventFilters.Extreme))
                        dispatcher.Add(new MarketLow(instrument, tick));
                    return;

                case TypeId.tick_close:
                    if (selected(EventFilters.OCS))
                        dispatcher.Add(new MarketClose(instrument, tick));
                    return;

                case TypeId.tick_mode:
                    // Mode ticks with Flags 0 reset the book, and any other Flags value is
                    // reported as a market state change. The reset is gated on Book, the state on
                    // Status.
                    if (tick.Flags == 0)
                    {
                        if (selected(EventFilters.Book))
                            dispatcher.Add(new BookReset(instrument, tick));
                    }
                    else
                    {
                        if (selected(EventFilters.Status))
                            dispatcher.Add(new MarketState(instrument, tick));
                    }
                    return;

                case TypeId.tick_volume:
                    if (selected(EventFilters.Volume))
                        dispatcher.Add(new MarketVolume(instrument, tick));
                    return;

                case TypeId.tick_settlement:
                    if (selected(EventFilters.OCS))
                        dispatcher.Add(new MarketSettlement(instrument, tick));
                    return;
            }
        }

        internal bool selected(EventFilters filter)
        {
            // True when the filter shares any bit with ActualFilter, so passing several flags
            // matches if any one of them is enabled.
            return !((ActualFilter & filter) == 0);
        }

        internal bool selected(IInstrument instrument)
        {
            bool ret;
            lock(_connections) {
                // The lookup is done under the lock because Remove and Add change the list from
                // other threads.
                ret = _connections.Select(c => c.Instrument).Contains(instrument);
            }
            return ret;
        }

		public IEnumerable<IInstrument> Instruments
		{
			get {
				IEnumerable<IInstrument> instruments, list;
				
				lock(_connections) {
					// Select is lazy, so the result is copied into a list inside the lock. Callers
					// get a snapshot that later Add or Remove calls do not change.
					instruments = _connections.Select(c => c.Instrument);
					list = new List<IInstrument>(instruments);
				}
				return list;
			}
		}
		
		internal EventFilters ActualFilter { get; private set; }
        public bool SessionCallback { get; set; }
        
        #endregion

        // for connection status
        OnConnectionStatus _onConnectionStatus;
        Connection _statusConnection;

        // dispatcher
        Dispatcher _dispatcher = null;
        string _name = "";

        internal Session Session { get; private set; }
        internal static int BufferLength
        {
            get { return 2040; }
        }
    }
}
