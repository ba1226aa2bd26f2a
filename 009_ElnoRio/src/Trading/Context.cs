/*
 * Holds one account's trading state (balances, positions, orders and multi-leg orders) and turns
 * incoming transport messages into typed events for user callbacks. onAccountEvent drops stale
 * orders, applies the event filter, wraps each message as an event and queues it on the
 * Dispatcher. dispatch(AccountEvent) routes each event to a _dispatch overload, which updates the
 * stored state and then invokes the matching callback. Open must follow a connected session; it
 * creates the Dispatcher and Connection, which Close and Dispose tear down. Each shared collection
 * is guarded by locking on itself.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using ElnoRio.Trading;
using ElnoRio.Transport;
using ElnoRio.Transport.Trading;
using M = ElnoRio.Transport.Trading.Message;
using O = ElnoRio.Transport.Trading.Order;
using B = ElnoRio.Transport.Trading.Balance;
using P = ElnoRio.Transport.Trading.Position;

namespace ElnoRio.Trading
{
	public sealed class Context : IDisposable
	{
		/// <summary>
		/// Each _dispatch method copies a callback into a local before testing it for null, so a
		/// concurrent reassignment to null cannot cause a null invocation.
		/// </summary>
		public OnOrderRequest OnOrderRequest { get; set; }
		public OnOrderRejected OnOrderRejected { get; set; }
		public OnOrderAcknowledged OnOrderAcknowledged { get; set; }
		public OnCancelRequest OnCancelRequest { get; set; }
		public OnCancelRejected OnCancelRejected { get; set; }
		public OnOrderCanceled OnOrderCanceled { get; set; }
		public OnReplaceRequest OnReplaceRequest { get; set; }
		public OnReplaceRejected OnReplaceRejected { get; set; }
		public OnOrderReplaced OnOrderReplaced { get; set; }
		public OnOrderRestated OnOrderRestated { get; set; }
		public OnOrderExpired OnOrderExpired { get; set; }
		public OnOrderExecution OnOrderExecution { get; set; }
		public OnMultiLegOrder OnMultiLegOrder { get; set; }
		public OnPositionEvent OnPositionEvent { get; set; }
		public OnPositionMarkToMarket OnPositionMarkToMarket { get; set; }
		public OnPositionExecution OnPositionExecution { get; set; }
		public OnBalanceEvent OnBalanceEvent { get; set; }
		public OnBalanceMarkToMarket OnBalanceMarkToMarket { get; set; }
		public OnEndOfReplay OnEndOfReplay { get; set; }
		public OnInstrument OnInstrument { get; set; }
		/// <summary>
		/// Flags read here are CancelAllEveryOrder (CancelAllOrders), CancelCompleteOrders
		/// (cancelOrder/replaceOrder) and CancelOnClose (_close).
		/// </summary>
		public CancelModes CancelMode { get; set; }
		public IAccount Account { get; private set; }
		public ConnectionStatus ConnectionStatus { get; private set; }
		/// <summary>
		/// Filter is the caller's request; routing uses ActualFilter, which may carry extra bits,
		/// while balance callbacks still check Filter itself.
		/// </summary>
		public EventFilters Filter { get; private set; }
		public IEnumerable<IBalance> Balances
		{
			get
			{
                lock (_balances)
                {
                    // Returns a snapshot taken under the lock, so callers can enumerate it while
                    // other threads keep adding balances.
                    return _balances.ToArray();
                }
			}
		}

		public override string ToString() {
			return Account.ToString();
		}

		public DispatcherStatistics Statistics {
			get {
				return Dispatcher.Statistics;
			}
		}

		/// <summary>
		/// Unlike Close, gives no warning when already closed, and it also detaches this context
		/// from its session.
		/// </summary>
		public void Dispose()
		{
			_close();
            Account.Session.remove(this);
			GC.SuppressFinalize(this);
		}

		public void Close()
		{
			if (Dispatcher == null) {
				Logger.Warning(this + " already closed");
				return;
			}
			_close();
		}

		/// <summary>
		/// Throws SessionException when the session is disconnected; a second Open while open only
		/// logs a warning and keeps the existing Dispatcher and Connection.
		/// </summary>
		public void Open()
		{
			if (!Account.Session.IsConnected) {
				throw new SessionException(Account.Session);
			}
			if (Dispatcher == null) {
                Dispatcher = new Dispatcher(this);
                _connection = new Connection(this);
                _connection.Open();
			}
			else {
				Logger.Warning(this + " already open");
			}
		}

		/// <summary>
		/// Without CancelAllEveryOrder, orders whose OrderInput is null are skipped. Legs of a
		/// multi-leg order are not cancelled one by one; their parent is collected and cancelled
		/// once after the lock is released. For example, three legs of one multi-leg order give one
		/// Cancel call.
		/// </summary>
		public void CancelAllOrders() {
			bool allMode = (CancelMode & CancelModes.CancelAllEveryOrder) != 0;
			var multiLegOrders = new List<IMultiLegOrder>();
			lock (_orders) {
				foreach (var order in _orders.Values) {
					if (allMode || order.OrderInput != null) {
						if (order.MultiLegOrder == null) {
							order.Cancel();
						}
						else {
							multiLegOrders.Add(order.MultiLegOrder);
						}
					}
				}
			}
			foreach (var multiLegOrder in multiLegOrders.Distinct()) {
				multiLegOrder.Cancel();
			}
		}

		public IBalance GetBalance(Currency currency) {
			// Find returns null when no balance has this currency.
			lock (_balances) {return _balances.Find(b => b.Currency == currency);}
		}

		public IPosition GetPosition(IInstrument instrument) {
			lock (_positions) {return _positions.Find(p => p.Instrument == instrument);}
		}

		/// <summary>
		/// Reports an unknown id as null instead of letting KeyNotFoundException escape.
		/// </summary>
		public IOrder GetOrder(OrderId orderId) {
			try {
				lock (_orders) {return _orders[orderId];}
			}
			catch (KeyNotFoundException) {
				return null;
			}
		}

        /// <summary>
        /// Linear scan; returns null when no multi-leg order has this id.
        /// </summary>
        public IMultiLegOrder GetMultiLegOrder(OrderId orderId) {
            lock (_multiLegOrders) {
                return _multiLegOrders.FirstOrDefault(o => o.Id == orderId);
            }
        }

		public OrderInput MakeOrderInput() {
			return new OrderInput(this);
		}

		public OrderInput MakeOrderInput(IInstrument instrument, OrderType orderType, Side side, long quantity, Price limitPrice, Price triggerPrice, TimeInForce timeInForce, bool isManual, LicenseType licenseType)
		{
			return new OrderInput(this, instrument, orderType, side, quantity, limitPrice, triggerPrice, timeInForce, isManual, licenseType);
		}

		public IOrder MakeOrder(IInstrument instrument, OrderType orderType, Side side, long quantity, Price limitPrice, Price triggerPrice, TimeInForce timeInForce, bool isManual, LicenseType licenseType)
		{
			return new Order(this, instrument, orderType, side, quantity, limitPrice, triggerPrice, timeInForce, isManual, licenseType);
		}

		/// <summary>
		/// Registers the OCA order so GetMultiLegOrder and updateMultiLegOrder can find it later.
		/// </summary>
		public OCAOrder MakeOCAOrder() {
			var oca = new OCAOrder(Account, false);
			_add(oca);
			return oca;
		}

		/// <summary>
		/// Filter plus any bits the constructor adds; this is what selected tests.
		/// </summary>
		internal EventFilters ActualFilter { get; private set; }
		internal Dispatcher Dispatcher { get; private set; }
		internal IEnumerable<IPosition> Positions
		{
			get
			{
                lock (_positions)
                {
                    return _positions.ToArray();
                }
			}
		}
		internal static int BufferLength {
			get { return 8192; }
		}

		/// <summary>
		/// Selecting Replay forces Balances into ActualFilter, so balance messages are still
		/// processed. The trade date is fixed here once and never refreshed.
		/// </summary>
		internal Context(IAccount account, OnConnectionStatus onConnectionStatus, EventFilters eventFilter)
		{
			Account = account;
			ActualFilter = Filter = eventFilter;
			Logger.Status(this + " filter: " + Filter);
            if (selected(EventFilters.Replay)) {
                ActualFilter |= EventFilters.Balances;
            }
            _onConnectionStatus = onConnectionStatus;
            _initializeTradeDate();
		}

		internal void add(IBalance balance) {
			lock (_balances) { _balances.Add(balance); }
		}

		internal void add(IPosition position)
		{
            lock (_positions) { _positions.Add(position); }
		}

		/// <summary>
		/// Overwrites any entry with the same Id and returns the stored order.
		/// </summary>
		internal IOrder add(IOrder result) {
			lock (_orders) {return _orders[result.Id] = result;}
		}

		/// <summary>
		/// Exceptions are logged and swallowed, so one failing event does not stop later events.
		/// Events that are not instrument references or end-of-replay are treated as
		/// BalanceMarkToMarket.
		/// </summary>
		internal void dispatch(AccountEvent accountEvent) {
			var instrumentReference = accountEvent as IInstrumentReference;
            try {
                if (instrumentReference != null) {
                    dispatch(instrumentReference);
                }
                else if (accountEvent.TypeId == TypeId.order_eor) {
                    _dispatch(accountEvent as EndOfReplay);
                }
                else {
                    _dispatch(accountEvent as BalanceMarkToMarket);
                }
            }
            catch (System.Exception exc) {
                Logger.Error(exc);
            }
		}

		/// <summary>
		/// The instrument is dispatched first, so OnInstrument can fire before that instrument's
		/// first order or position callback. Any reference that is neither an OrderEvent nor a
		/// PositionMarkToMarket is cast to PositionExecution.
		/// </summary>
		internal void dispatch(IInstrumentReference reference)
		{
			try {
				_dispatch(reference.Instrument);
				OrderEvent orderEvent = reference as OrderEvent;
				if (orderEvent != null) {
					_dispatch(orderEvent);
				}
				else {
					PositionMarkToMarket markToMarket = reference as PositionMarkToMarket;
					if (markToMarket == null) {
						dispatch(reference as PositionExecution);
					}
					else {
						_dispatch(markToMarket);
					}
				}
			} catch (System.Exception exc) {
				Logger.Error(exc);
			}
		}

		internal void dispatch(PositionExecution execution) {
			Logger.Info(execution);
			var onPositionExecution = OnPositionExecution;
			if (onPositionExecution != null) {
				onPositionExecution(execution.Position, execution);
			}
		}

		/// <summary>
		/// Creates and registers an Order from the event when the id is unknown; otherwise records
		/// the event as the order's LastEvent.
		/// </summary>
		internal IOrder getOrder(OrderEvent orderEvent) {
			var order = GetOrder(orderEvent.OrderId);
			if (order == null) {
				order = add(new Order(this, orderEvent));
			}
			else {
				order.LastEvent = orderEvent;
			}
			return order;
		}
        		
		/// <summary>
		/// order is null for non-order messages, and _isStale returns false on null, so only order
		/// messages can be dropped as stale. This check runs before any filter.
		/// </summary>
		internal void onAccountEvent(M message) {
			var order = message as ElnoRio.Transport.Trading.Order;
			if (_isStale(order)) {
				Logger.Debug("ignoring " + order + " (" + order.TradeDate + ")");
				return;
			}
			switch (message.TypeId) {
			case TypeId.balance_report:
			case TypeId.balance_replay:
				if (!selected(EventFilters.Balances)) break;
				ElnoRio.Transport.Trading.Balance balance = message as ElnoRio.Transport.Trading.Balance;
				if (Dispatcher != null) {
					Dispatcher.Add(new BalanceMarkToMarket(this, balance));
				}
                break;
			case TypeId.fill_report:
				if (!selected(EventFilters.Orders)) break;
				Dispatcher.Add(new OrderExecution(this, order));
                break;
			case TypeId.order_busted:
				if (!selected(EventFilters.Orders)) break;
				Dispatcher.Add(new OrderRestated(this, order));
                break;
			case TypeId.order_cancel_pending:
				if (!selected(EventFilters.Orders)) break;
				Dispatcher.Add(new CancelRequest(this, order));
                break;
			case TypeId.order_canceled:
				if (!selected(EventFilters.Orders)) break;
				Dispatcher.Add(new OrderCanceled(this, order));
                break;
			case TypeId.order_fail: case TypeId.order_reject: case TypeId.order_invalid:
				if (!selected(EventFilters.Orders)) break;
				Dispatcher.Add(new OrderRejected(this, order));
                break;
			case TypeId.order_cancel_reject:
				if (!selected(EventFilters.Orders)) break;
				Dispatcher.Add(new CancelRejected(this, order));
                break;
			case TypeId.order_modified:
				if (!selected(EventFilters.Orders)) break;
				Dispatcher.Add(new OrderReplaced(this, order));
                break;
			case TypeId.order_modify_fail: case TypeId.order_modify_reject: case TypeId.order_modify_invalid:
				if (!selected(EventFilters.Orders)) break;
				Dispatcher.Add(new ReplaceRejected(this, order));
				break;
			case TypeId.order_modify_pending:
				if (!selected(EventFilters.Orders)) break;
				Dispatcher.Add(new ReplaceRequest(this, order));
				break;
			case TypeId.order_opened:
				if (!selected(EventFilters.Orders)) break;
				Dispatcher.Add(new OrderAcknowledged(this, order));
				break;
			case TypeId.order_pending:
				if (!selected(EventFilters.Orders)) break;
				Dispatcher.Add(new OrderRequest(this, order));
				break;
			case TypeId.order_eor:
				if (!selected(EventFilters.Replay)) break;
				Dispatcher.Add(new EndOfReplay());
				break;
            // History messages are accepted but produce no event.
            case TypeId.order_history_eor:
                break;
            case TypeId.order_history_replay:
                break;
            case TypeId.order_replay:
            case TypeId.order_report:
				// Reports with a valid OrderId become order events when Orders is selected;
				// reports without one are position executions when Positions is selected.
				bool valid = order.OrderId.IsValid;
				if (valid) {
					if (selected(EventFilters.Orders)) {
						OrderEvent orderEvent = _orderEvent(order);
						if (orderEvent != null) {
							Dispatcher.Add(orderEvent);
						}
					}
				}
				if (!valid && selected(EventFilters.Positions)) {
					Dispatcher.Add(new PositionExecution(this, order));
				}
				break;
            case TypeId.position_report:
            case TypeId.position_replay:
                if (selected(EventFilters.Positions)) {
                    ElnoRio.Transport.Trading.Position position = message as ElnoRio.Transport.Trading.Position;
                    Dispatcher.Add(new PositionMarkToMarket(this, position));
                }
                break;
			}
		}

		/// <summary>
		/// The status is stored before the callback and session run, so both see the new value.
		/// RetryPending also resets the Dispatcher.
		/// </summary>
		internal void onConnectionStatus(ConnectionStatus connectionStatus)
		{
			ConnectionStatus = connectionStatus;
			LogLevel logLevel = connectionStatus.logLevel();
			Logger.Log(logLevel, this + " " + connectionStatus);
			if (_onConnectionStatus != null) {
				_onConnectionStatus.Invoke(this, connectionStatus);
			}
			Account.Session.onConnectionStatus();
			switch (connectionStatus.StatusType)
			{
				case ConnectionStatusType.RetryPending: Dispatcher.Reset(); break;
			}
		}

        /// <summary>
        /// Complete orders are skipped unless CancelCompleteOrders is set. A false return from the
        /// connection becomes an OrderException.
        /// </summary>
        internal void cancelOrder(IOrder order) {
			if ((CancelMode & CancelModes.CancelCompleteOrders) != 0 || !order.isComplete()) {
				if (!_connection.CancelOrder(order)) {
					_noContext(order);
				}
			}
		}

        internal void replaceOrder(IOrder order) {
			if ((CancelMode & CancelModes.CancelCompleteOrders) != 0 || !order.isComplete()) {
				if (!_connection.ReplaceOrder(order)) {
					_noContext(order);
				}
			}
        }

        /// <summary>
        /// Unlike orders, there is no completeness check, and a false return throws
        /// PositionException.
        /// </summary>
        internal void flattenPosition(IPosition position) {
        	if (!_connection.FlattenPosition(position)) {
        		throw new PositionException(position, "no context");
        	}
        }

        /// <summary>
        /// True when any bit of filter is in ActualFilter, so a combined filter passes if even one
        /// of its flags is selected.
        /// </summary>
        internal bool selected(EventFilters filter)
        {
            return (ActualFilter & filter) != 0;
        }

        internal void sendOrder(IOrder order)
        {
            if (!_connection.SendOrder(order)) {
                _noContext(order);
            }
        }

        /// <summary>
        /// Finds the parent by the leg's own link, then by MultiLegOrderId, and otherwise creates
        /// and registers a new one. Each case ends in Update with the leg event.
        /// </summary>
        internal void updateMultiLegOrder(OrderEvent legEvent)
        {
    		var multiLegOrder = legEvent.Order.MultiLegOrder;
    		if (multiLegOrder == null) {
                multiLegOrder = GetMultiLegOrder(legEvent.MultiLegOrderId);
    		}
    		if (multiLegOrder == null) {
    			multiLegOrder = MultiLegOrderUtil.make(Account, legEvent);
    			_add(multiLegOrder);
    		}
    		multiLegOrder.Update(legEvent);
        }

        private void _add(IMultiLegOrder multiLegOrder) {
            lock (_multiLegOrders) {_multiLegOrders.Add(multiLegOrder);}
        }

		/// <summary>
		/// Dispatcher is nulled before cancelling, so a later Close sees the context as closed.
		/// Orders are cancelled before the connection is disposed, because cancelOrder sends
		/// through _connection; cancel errors are logged only at debug level.
		/// </summary>
		private void _close()
		{
			if (Dispatcher == null) {
				return;
			}
			Dispatcher.Dispose();
			Dispatcher = null;
			if ((CancelMode & CancelModes.CancelOnClose) != 0) {
				try {
					CancelAllOrders();
				} catch (System.Exception exc) {
					Logger.Debug(exc);
				}
			}
			_connection.Dispose();
			_connection = null;
		}
		
		/// <summary>
		/// order.update returns the event to publish. If the incoming event became LastEvent, it is
		/// published as is. A null result means the event is ignored. A result equal to the input
		/// that did not become LastEvent is dropped as redundant when NoDuplicateOrders is
		/// selected.
		/// </summary>
		private void _dispatch(OrderEvent orderEvent) {
			var order = getOrder(orderEvent);
            PositionUtil.AddOrder(order.Position, order);
            var previous = orderEvent;
			orderEvent = order.update(previous);
			if (ReferenceEquals(previous, order.LastEvent)) {
                orderEvent = previous;
            }
            else if (orderEvent == null) {
                Logger.Debug(previous + " [ignored]");
                return;
			}
            else if (ReferenceEquals(orderEvent, previous) && selected(EventFilters.NoDuplicateOrders)) {
                Logger.Debug(previous + " [redundant]");
                return;
            }
			Logger.Log(orderEvent.logLevel(), orderEvent);
			switch (orderEvent.EventType)
			{
				case OrderEventType.OrderRequest:
					var onOrderRequest = OnOrderRequest;
					if (onOrderRequest != null) {
						onOrderRequest(order, orderEvent as OrderRequest);
					}
					break;
				case OrderEventType.CancelRequest:
					var onCancelRequest = OnCancelRequest;
					if (onCancelRequest != null) {
						onCancelRequest(order, orderEvent as CancelRequest);
					}
					break;
				case OrderEventType.ReplaceRequest:
					var onReplaceRequest = OnReplaceRequest;
					if (onReplaceRequest != null) {
						onReplaceRequest(order, orderEvent as ReplaceRequest);
					}
					break;
				// The OrderAcknowledged type also covers replace rejections and cancel-pending
				// messages, so TypeId picks the callback.
				case OrderEventType.OrderAcknowledged:
					if (OrderEvent.isReplaceRejection(orderEvent.TypeId)) {
						var replaceRejected = orderEvent as ReplaceRejected;
						var onReplaceRejected2 = OnReplaceRejected;
						if (onReplaceRejected2 != null) {
							onReplaceRejected2(order, replaceRejected);
						}
					}
					else if (orderEvent.TypeId == TypeId.order_cancel_pending) {
						var cancelRequest = orderEvent as CancelRequest;
						var onCancelRequest2 = OnCancelRequest;
						if (onCancelRequest2 != null) {
							onCancelRequest2(order, cancelRequest);
						}
					}
					else {
					    var orderAcknowledged = orderEvent as OrderAcknowledged;
					    var onOrderAcknowledged = OnOrderAcknowledged;
						if (onOrderAcknowledged != null) {
							onOrderAcknowledged(order, orderAcknowledged);
						}
					}
					break;
				case OrderEventType.OrderRejected:
					var onOrderRejected = OnOrderRejected;
					if (onOrderRejected != null) {
						onOrderRejected(order, orderEvent as OrderRejected);
					}
					break;
				case OrderEventType.CancelRejected:
					var onCancelRejected = OnCancelRejected;
					if (onCancelRejected != null) {
						onCancelRejected(order, orderEvent as CancelRejected);
					}
					break;
				case OrderEventType.OrderCanceled:
					var onOrderCanceled = OnOrderCanceled;
					if (onOrderCanceled != null) {
						onOrderCanceled(order, orderEvent as OrderCanceled);
					}
					break;
				case OrderEventType.OrderReplaced:
					var onOrderReplaced = OnOrderReplaced;
					if (onOrderReplaced != null) {
						onOrderReplaced(order, orderEvent as OrderReplaced);
					}
					break;
				case OrderEventType.ReplaceRejected:
					var onReplaceRejected = OnReplaceRejected;
					if (onReplaceRejected != null) {
						onReplaceRejected(order, orderEvent as ReplaceRejected);
					}
					break;
				case OrderEventType.TradeCancel:
					var onOrderRestated = OnOrderRestated;
					if (onOrderRestated != null) {
						onOrderRestated(order, orderEvent as OrderRestated);
					}
					break;
				case OrderEventType.Trade:
					var onOrderExecution = OnOrderExecution;
					if (onOrderExecution != null) {
						onOrderExecution(order, orderEvent as OrderExecution);
					}
					break;
			}
			// The multi-leg callback runs after the leg's own callback, and only when
			// shouldDispatch agrees.
			var multiLegOrder = order.MultiLegOrder;
			if (multiLegOrder != null) {
				if (MultiLegOrderUtil.shouldDispatch(multiLegOrder, order)) {
					Logger.Info(multiLegOrder);
					var onMultiLegOrder = OnMultiLegOrder;
					if (onMultiLegOrder != null) {
						onMultiLegOrder(multiLegOrder, order);
					}
				}
				else {
					Logger.Debug(multiLegOrder + " [redundant]");
				}
			}
		}
		
		/// <summary>
		/// A new Position is built for an unknown instrument. A mark identical to the position's
		/// current one ends the method. OnPositionEvent fires when the mark differs from LastEvent;
		/// OnPositionMarkToMarket fires only if MarkToMarket is selected.
		/// </summary>
		private void _dispatch(PositionMarkToMarket markToMarket)
		{
			var instrument = markToMarket.Instrument;
			var position = GetPosition(instrument);
			if (position == null) {
				position = new Position(this, instrument);
			}
			if (markToMarket == position.MarkToMarket) {
				Logger.Trace(markToMarket + " [redundant]");
				return;
			}
			markToMarket.Position = position;
			PositionEvent lastEvent = position.LastEvent;
			if (lastEvent == null || lastEvent != markToMarket) {
				var positionEvent = new PositionEvent(markToMarket);
				Logger.Info(position);
				var onPositionEvent = OnPositionEvent;
				if (onPositionEvent != null) {
					onPositionEvent(position, positionEvent);
				}
			}
			if (selected(EventFilters.MarkToMarket)) {
				Logger.Debug(markToMarket);
				var action = OnPositionMarkToMarket;
				if (action != null) {
					action(position, markToMarket);
				}
			}
		}

		/// <summary>
		/// The mark is attached to the balance before the Filter check. Balances forced in only
		/// through Replay therefore update state but raise no balance callbacks, because this
		/// checks Filter rather than ActualFilter.
		/// </summary>
		private void _dispatch(BalanceMarkToMarket markToMarket)
		{
		    Logger.Trace("[BalanceMarkToMarket] begin");
            var currency = markToMarket.Currency;
			var balance = GetBalance(currency);
			if (balance == null) {
				balance = new Balance(this, currency);
			}
			if (markToMarket == balance.MarkToMarket) {
				Logger.Trace("[BalanceMarkToMarket] no change: " + markToMarket + " -> " + balance.MarkToMarket);
				return;
			}
			Logger.Info("[BalanceMarkToMarket] change: " + balance.MarkToMarket + " -> " + markToMarket);
			markToMarket.Balance = balance;
			if ((Filter & EventFilters.Balances) == 0) {
				return;
			}
			BalanceEvent lastEvent = balance.LastEvent;
			if (lastEvent == null || lastEvent != markToMarket) {
				var balanceEvent = new BalanceEvent(markToMarket);
				Logger.Trace("[BalanceMarkToMarket]: " + balance);
				var onBalanceEvent = OnBalanceEvent;
				if (onBalanceEvent != null) {
				    Logger.Debug("[BalanceMarkToMarket] calling onBalanceEvent: " + balance + " event: " + balanceEvent);
					onBalanceEvent(balance, balanceEvent);
				}
			}
			if (selected(EventFilters.MarkToMarket)) {
				Logger.Debug(markToMarket);
				var action = OnBalanceMarkToMarket;
				if (action != null) {
				    Logger.Trace("[BalanceMarkToMarket] calling onBalanceMarkToMarket: " + balance + " markToMarket: " + markToMarket);
					action(balance, markToMarket);
				}
			}
		}
		
		/// <summary>
		/// After the user callback, the session starts monitoring this context's connection.
		/// </summary>
		private void _dispatch(EndOfReplay endOfReplay) {
			Logger.Info(endOfReplay);
			var onEndOfReplay = OnEndOfReplay;
			if (onEndOfReplay != null) {
				onEndOfReplay(this);
			}
			Account.Session.monitorConnection(_connection, true);
		}

		/// <summary>
		/// Each instrument is passed on at most once per context, and it is recorded before the
		/// session is asked. When the session's dispatch returns true, OnInstrument is not called
		/// for it, and it is never retried.
		/// </summary>
		private void _dispatch(IInstrument instrument) {
			if (_dispatched.Contains(instrument)) return;
			_dispatched.Add(instrument);
			if (Account.Session.dispatch(instrument)) return;
			var onInstrument = OnInstrument;
			if (onInstrument == null) return;
			onInstrument(Account.Session, instrument);
			Logger.Info("dispatched " + instrument + " (" + Account + ")");
		}

		/// <summary>
		/// Returns null for event types without a case, after logging an error; the caller then
		/// queues nothing.
		/// </summary>
		private OrderEvent _orderEvent(O order) {
			OrderEventType eventType = OrderEvent.eventType(order);
			switch (eventType) {
				case OrderEventType.OrderRequest: return new OrderRequest(this, order);
				case OrderEventType.OrderRejected: return new OrderRejected(this, order);
				case OrderEventType.OrderAcknowledged: return new OrderAcknowledged(this, order);
				case OrderEventType.CancelRequest: return new CancelRequest(this, order);
				case OrderEventType.CancelRejected: return new CancelRejected(this, order);
				case OrderEventType.OrderCanceled: return new OrderCanceled(this, order);
				case OrderEventType.ReplaceRequest: return new ReplaceRequest(this, order);
				case OrderEventType.ReplaceRejected: return new ReplaceRejected(this, order);
				case OrderEventType.OrderReplaced: return new OrderReplaced(this, order);
				case OrderEventType.TradeCancel: return new OrderRestated(this, order);
				case OrderEventType.OrderExpired: return new OrderExpired(this, order);
				case OrderEventType.Trade: return new OrderExecution(this, order);
                default:
                    Logger.Error("ignoring " + eventType + " event");
				    return null;
			}
		}

		private static void _noContext(IOrder order)
		{
			throw new OrderException(order, "no context");
		}
		
		/// <summary>
		/// The trade date is today's date in Central time; _yesterday is exactly 24 hours earlier.
		/// </summary>
		void _initializeTradeDate()
		{
            TimeZoneInfo tz = _cst.TimeZoneInfo;
            Logger.Debug("trade date time zone: " + tz);
            _tradeDate = TimeZoneInfo.ConvertTime(DateTime.UtcNow, tz).Date;
            Logger.Status("trade date: " + _tradeDate.ToShortDateString());
            _yesterday = _tradeDate - new TimeSpan(24, 0, 0);
		}
		
		/// <summary>
		/// Stale means a valid order id and a valid trade date that is before _tradeDate. ZFES
		/// instruments are also kept when the date equals _yesterday. Example: one day old and ZFES
		/// gives kept; one day old and not ZFES gives stale; two days old gives stale either way.
		/// </summary>
		bool _isStale(O order) {
            return order != null &&
            		order.OrderId.IsValid &&
                   order.TradeDate.IsValid &&
                   order.TradeDate.DateTime < _tradeDate &&
            		(!order.InstrumentId.ZFES || order.TradeDate.DateTime != _yesterday);
        }

        /// <summary>
        /// Shared by all contexts; it resolves the time zone once, when the type is first used.
        /// </summary>
        static CentralStandardTime _cst = new CentralStandardTime();
        class CentralStandardTime
        {
            public TimeZoneInfo TimeZoneInfo { get; private set; }
            public CentralStandardTime() {
                var standardName = "Central Standard Time";
                try {
                    TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(standardName);
                }
                catch (System.Exception) {
                    // The fallback is a fixed UTC-06:00 offset with no daylight-saving rules, so
                    // during daylight time it lags real Chicago time by one hour.
                    var displayName = "(UTC-06:00) Chicago";
                    var offset = new TimeSpan(-6, 0, 0);
                    var zfName = "ElnoRio Time";
                    TimeZoneInfo = TimeZoneInfo.CreateCustomTimeZone(zfName, offset, displayName, zfName);
                    Logger.Warning("using UTC-06:00 (no " + standardName + ")");
                }
            }
        }
		DateTime _tradeDate;
		DateTime _yesterday;

		OnConnectionStatus _onConnectionStatus;
		Connection _connection;

		List<IBalance> _balances = new List<IBalance>();
		/// <summary>
		/// Instruments already seen by _dispatch(IInstrument); it is only touched from that method
		/// and has no lock.
		/// </summary>
		List<IInstrument> _dispatched = new List<IInstrument>();
		List<IMultiLegOrder> _multiLegOrders = new List<IMultiLegOrder>();
		/// <summary>
		/// Keyed by OrderId, so add replaces an earlier order with the same id.
		/// </summary>
		Dictionary<OrderId, IOrder> _orders = new Dictionary<OrderId, IOrder>();
		List<IPosition> _positions = new List<IPosition>();
	}
}
