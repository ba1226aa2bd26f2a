/*
 * Client session that owns one connection and coordinates accounts, instrument lookups, market
 * data subscriptions and trading contexts. connect stores the credentials and opens the
 * connection. initialize then takes a transport session message, stores the UUID and key, and sets
 * up the announced number of accounts. add runs once per account; when the last one arrives, it
 * sends every pending instrument request and starts connection monitoring. onConnectionStatus
 * merges the connection, subscription and trading statuses for the callback, while Disconnect
 * stops the parts and Dispose also disposes them.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ElnoRio.MarketData;
using ElnoRio.Trading;
using ElnoRio.Transport;
using ElnoRio.Transport.Control;
using ElnoRio.Transport.MarketData;
using ElnoRio.Transport.Trading;

namespace ElnoRio
{
public sealed class Session : IDisposable
{
	private Connection _connection;
	/// <summary>
	/// Id of the last request sent. It is incremented under _messageIdLock for each instrument
	/// request.
	/// </summary>
	private MessageId _messageId;
	private readonly object _messageIdLock = new object();
	private OnConnectionStatus _onConnectionStatus;
	private ConnectionMonitor _connectionMonitor;
	private InstrumentCache _instrumentCache = new InstrumentCache();
	private List<IAccount> _accounts = new List<IAccount>();
	/// <summary>
	/// Account list from before the last initialize. add uses it to reuse an account object with
	/// the same Id.
	/// </summary>
	private List<IAccount> _originalAccounts;
	private List<MarketData.Subscription> _subscriptions = new List<MarketData.Subscription>();
	private Status _status = new Status();
	private List<Trading.Context> _tradingContexts = new List<Trading.Context>();

	/// <summary>
	/// Returns a copy taken under the lock, so callers can enumerate while accounts are still being
	/// added.
	/// </summary>
	public IEnumerable<IAccount>        Accounts                { get { lock (_accounts) return _accounts.ToArray(); } }
	public ConnectionStatus             ConnectedStatus         { get { return _status.Connected; } }
	public ConnectionStatus             DisconnectedStatus      { get { return _status.Disconnected; } }
	public bool     MarketDataSessionCallbackEnabled = true;
	public bool     IsConnected { get {
		return _connection.IsOpen;
	} }
	public IEnumerable<Trading.Context> TradingContexts         { get { lock (_tradingContexts) return _tradingContexts.ToArray(); } }

	internal                            Session()
	{
		_connection = new Connection(this);
	}

	/// <summary>
	/// add reads _originalAccounts, so initialize must run before the first call.
	/// </summary>
	internal void       add(IAccount account)
	{
		var isLastAccount = false;
		// Reusing the earlier object keeps existing trading contexts reachable, because
		// _getTradingContext matches accounts with ==.
		var recreatedAccount = _originalAccounts.Find(_ => _.Id == account.Id);

		lock (_accounts)
		{
			if (recreatedAccount != null)
			{
				_accounts.Add(recreatedAccount);
			}
			else if (account.AccountType != 0)
			{
				_accounts.Add(account);
			}
			else
			{
				Logger.Error("ignoring " + account + " (no account type)");
				// An ignored account lowers the expected count. For example, with 3 announced and
				// one lacking a type, capacity becomes 2 and the second valid add completes the
				// set.
				--_accounts.Capacity;
			}
			
			// Capacity holds the number of accounts still expected since initialize, so reaching
			// it marks the last account.
			isLastAccount = _accounts.Count == _accounts.Capacity;
		}
		
		// last account
		if (isLastAccount)
		{
			var accounts = _accounts.Select(_ => _.Name + " (" + _.AccountType + ")");
			var accountList = Format.CommaSeparatedList(accounts);
		
			Logger.Status(this + " accounts: " + accountList);
			// Sends every request that the instrument cache returns from FindPending, then hands
			// the connection to the monitor.
			_getInstrument();
			monitorConnection(_connection, true);
		}
	}

	internal void       connect(OnConnectionStatus onConnectionStatus, string userName, string password)
	{
		Logger.Debug("[session] Session.connect()");
		// After this, _messageId is one past the default, so the first instrument request gets the
		// value after that.
		_messageId          = default(MessageId);
		_messageId++;
		Name                = userName;
		_onConnectionStatus = onConnectionStatus;
		UserName            = userName;
		Password            = password;

		Logger.Debug ("[session] connection.Open()");
		_connection.Open();
	}
	
	public void Dispose()
	{
		// Disconnect runs first, so the monitor, subscriptions and contexts are stopped before
		// they are disposed.
		Disconnect();
		
		if (_connectionMonitor != null)
		{
			_connectionMonitor.Dispose();
		}
		
		foreach (var subscription in _subscriptions)
		{
			subscription.Dispose();
		}
		
		// TradingContexts returns a locked copy, so this loop does not walk the live list.
		foreach (var context in TradingContexts)
		{
			context.Dispose();
		}

		if (_connection != null)
		{
			_connection.Dispose();
		}
		
		GC.SuppressFinalize(this);
	}

	public void         Disconnect()
	{
		if (_connectionMonitor != null)
		{
			_connectionMonitor.Stop();
		}

		foreach (var subscription in Subscriptions)
		{
			subscription.Stop();
		}

		foreach (var context in TradingContexts)
		{
			context.Close();
		}

		if (_connection != null)
		{
			_connection.Close();
		}

		// Cleared so that no instrument from this connection stays in the cache.
		_instrumentCache.Clear();
	}

	public void         GetInstrument(OnInstrument onInstrument, OnInstrumentError onInstrumentError, string symbol)
	{
		// A symbol containing ZF- is cut to the five characters that start there; for example,
		// XZF-ABCD becomes ZF-AB.
		var index = symbol.IndexOf("ZF-");

		if (index >= 0)
		{
			symbol = symbol.Substring(index, 5);
		}

		_instrumentCache.GetInstrument(symbol, this, onInstrument, onInstrumentError);
	}

	public IInstrument  GetInstrument(string symbol)
	{
		// Same ZF- trimming as the callback overload, and the result comes straight from the
		// cache.
		var index = symbol.IndexOf("ZF-");

		if (index >= 0)
		{
			symbol = symbol.Substring(index, 5);
		}

		return _instrumentCache.GetInstrument(symbol, this);
	}

	internal bool       dispatch(IInstrument instrument)
	{
		return _instrumentCache.Dispatch(instrument);
	}

	internal void       dispatch(ElnoRio.Transport.Control.DefInstrument defInstrument)
	{
		_instrumentCache.Dispatch(defInstrument);
	}
	
	internal void       getInstrument(OnInstrument onInstrument, InstrumentId id)
	{
		_instrumentCache.GetInstrument(id, this, onInstrument);
	}

	/// <summary>
	/// While the connection is closed nothing is sent here; add later sends whatever FindPending
	/// returns.
	/// </summary>
	internal void       getInstrument(InstrumentDispatcher dispatcher)
	{
		if (_connection.IsOpen)
		{
			_getInstrument(dispatcher);
		}
	}

	private void _getInstrument()
	{
		foreach (var i in _instrumentCache.FindPending())
		{
			_getInstrument(i);
		}
	}

	private void _getInstrument(InstrumentDispatcher dispatcher)
	{
		try
		{
			var serializer  = new Serializer();
			MessageId messageId;
			// Ids are taken under the lock so that concurrent requests never share one.
			lock (_messageIdLock) messageId = ++_messageId;
			var message     = dispatcher.Serialize(serializer, messageId);
			_connection.Send(serializer);
			Logger.Info(message);
		}
		catch (System.Exception e)
		{
			Logger.Debug(e);
		}
	}

	/// <summary>
	/// Returns null when the account has no context.
	/// </summary>
	public Trading.Context  GetTradingContext(IAccount account)
	{
		lock (_tradingContexts)
		{
			return _getTradingContext(account);
		}
	}

	public MarketData.Subscription MakeMarketDataSubscription(MarketData.OnConnectionStatus onConnectionStatus)
	{
		return MakeMarketDataSubscription(onConnectionStatus, MarketData.EventFilters.Default);
	}

	public MarketData.Subscription MakeMarketDataSubscription(MarketData.OnConnectionStatus onConnectionStatus, MarketData.EventFilters eventFilter)
	{
		// Uses the session-wide MarketDataSessionCallbackEnabled flag, as it stands at this call.
		return MakeMarketDataSubscription(onConnectionStatus, eventFilter, MarketDataSessionCallbackEnabled);
	}

	public MarketData.Subscription MakeMarketDataSubscription(MarketData.OnConnectionStatus onConnectionStatus, MarketData.EventFilters eventFilter, Boolean sessionCallbackEnabled)
	{
		lock (_subscriptions)
		{
			var subscription = new MarketData.Subscription(this, onConnectionStatus, eventFilter, sessionCallbackEnabled);
			_subscriptions.Add(subscription);
			return subscription;
		}
	}

	public Trading.Context  MakeTradingContext(IAccount account, Trading.OnConnectionStatus onConnectionStatus)
	{
		return MakeTradingContext(account, onConnectionStatus, Trading.EventFilters.Default);
	}

	public Trading.Context  MakeTradingContext(IAccount account, Trading.OnConnectionStatus onConnectionStatus, Trading.EventFilters eventFilter)
	{
		lock (_tradingContexts)
		{
			return _makeTradingContext(account, onConnectionStatus, eventFilter);
		}
	}

	private Trading.Context _makeTradingContext(IAccount account, Trading.OnConnectionStatus onConnectionStatus, Trading.EventFilters eventFilter)
	{
		// Only one context is allowed per account: a second request logs an error and returns
		// null.
		if (_getTradingContext(account) != null)
		{
			Logger.Error(account + " already has a trading context");
			return null;
		}

		var context = new Trading.Context(account, onConnectionStatus, eventFilter);
		_tradingContexts.Add(context);
		return context;
	}

	public override string ToString()
	{
		return "Session(" + Name + ")";
	}

	// ----------------------------
	// internals

	internal string                     UserName            { get; private set; }
	internal string                     Password            { get; private set; }
	internal string                     Key                 { get; private set; }
	internal string                     UUID                { get; private set; }
	internal string                     Name                { get; private set; }
	internal static int                 BufferLength        { get { return 128; } }
	internal IEnumerable<MarketData.Subscription>
	                                    Subscriptions       { get { lock (_subscriptions) return _subscriptions.ToArray(); } }
	
	internal delegate void              MonitorConnection(IMonitoredConnection connection, bool monitor);
	/// <summary>
	/// Delegate bound to the monitor's Update method; the monitor is created in initialize.
	/// </summary>
	internal       MonitorConnection    monitorConnection   { get { return _connectionMonitor.Update; } }
	
	internal void       initialize(ElnoRio.Transport.Control.Session session)
	{
		lock (_accounts)
		{
			// Keeps the previous list for add and starts an empty one sized to the announced
			// account count, which add treats as the number still expected.
			_originalAccounts = _accounts;
			_accounts = new List<IAccount>();
			_accounts.Capacity = (int)session.Accounts;
		}
		UUID = session.UUID;
		Key = session.Key;

		// Only the last dash-separated part of the UUID, dash included, is kept in the name; for
		// example, "a-b-c7" gives "uuid-c7". A UUID without a dash is kept whole.
		Name = UserName + ", uuid" + UUID.Substring(Math.Max(0, UUID.LastIndexOf('-')));
		Logger.Status(this + " UUID: " + UUID);
		
		// The monitor is created once and kept across later initialize calls.
		if (_connectionMonitor == null)
		{
			_connectionMonitor = new ConnectionMonitor(this);
		}
	}

	internal void       onConnectionStatus()
	{
		var status = new Status();
		status.Update(_connection.ConnectionStatus);
		status.Update(_marketDataStatus());
		status.Update(_tradingStatus());
		// A fresh Status is built and then swapped in whole, so readers of ConnectedStatus and
		// DisconnectedStatus do not see one that is still being merged.
		_status = status;
		
		var s = status.ConnectionStatus;
		var level = s.logLevel();
		
		Logger.Log(level, ToString() + ' ' + s);
		Logger.Debug("[session] onConnectionStatus callback: " + _onConnectionStatus);
		
		// The callback stored by connect receives the combined status.
		_onConnectionStatus(this, s);
	}
	
	internal void       remove(Trading.Context tradingContext)
	{
		lock (_tradingContexts)
		{
			_tradingContexts.Remove(tradingContext);
		}
	}

	private Trading.Context _getTradingContext(IAccount account)
	{
		// Matches by reference, since == on an interface type compares references.
		return _tradingContexts.Find (_ => _.Account == account);
	}

	private ConnectionStatus    _marketDataStatus()
	{
		lock (_subscriptions)
		{
			var list = _subscriptions.Select(s => s.ConnectionStatus);

			// worstStatus reduces the statuses of all subscriptions to one.
			return ConnectionStatus.worstStatus(list);
		}
	}

	private ConnectionStatus    _tradingStatus()
	{
		lock (_tradingContexts)
		{
			return ConnectionStatus.worstStatus(_tradingContexts.Select(c => c.ConnectionStatus));
		}
	}

	/// <summary>
	/// Sorts incoming statuses into a connected bucket and a disconnected bucket. Any disconnected
	/// one makes ConnectionStatus report the disconnected bucket.
	/// </summary>
	private class Status
	{
		private ConnectionStatus _connected;
		private ConnectionStatus _disconnected;

		public ConnectionStatus Connected       { get { return _connected; } }
		public ConnectionStatus Disconnected    { get { return _disconnected; } }
		public ConnectionStatus ConnectionStatus{ get { return Disconnected ?? Connected; } }

		public void             Update(ConnectionStatus connectionStatus)
		{
			// A null status is skipped and leaves both buckets as they were.
			if (connectionStatus == null)
			{
				return;
			}
			
			if (connectionStatus.IsConnected)
			{
				_update(ref _connected, connectionStatus);
			}
			else
			{
				_update(ref _disconnected, connectionStatus);
			}
		}

		/// <summary>
		/// The first status of a kind is copied into a new ConnectionStatus, and later ones are
		/// merged into it with update.
		/// </summary>
		private static void     _update(ref ConnectionStatus refStatus, ConnectionStatus status)
		{
			if (refStatus == null)
			{
				refStatus = new ConnectionStatus(status);
				return;
			}

			refStatus.update(status);
		}
	}
}

}
