/*
 * Presents one order update from the transport layer as an account event, with most properties
 * reading straight through to the wrapped transport order. The constructor stores that order, sets
 * the timestamp from seconds plus microseconds, and asks the session for the instrument. Limit and
 * trigger prices are built only once that callback delivers the instrument's precision. Assigning
 * EventType recomputes Status, so subclasses set it in their constructors. OrderRejected adds the
 * error code and message to the text form and to equality.
 */
using ElnoRio.Transport.Trading;

namespace ElnoRio.Trading {
	public abstract class OrderEvent : AccountEvent, IInstrumentReference, IOrderInput {
		/// <summary>
		/// The transport order that every read-through property delegates to; OrderRejected also
		/// reads its error fields from it.
		/// </summary>
		internal ElnoRio.Transport.Trading.Order _impl;
		OrderEventType _eventType;

		public IInstrument Instrument { get; internal set; }
		public IOrder Order { get; internal set; }
		
		public override bool Equals(object obj) {
			var other = obj as OrderEvent;
			return other != null && this == other;
		}

		/// <summary>
		/// Uses only OrderId, which operator == also compares, so equal events always share a hash.
		/// </summary>
		public override int GetHashCode() {
			return OrderId.GetHashCode();
		}
		/// <summary>
		/// Two distinct instances are equal when every listed field matches; the Instrument and
		/// Order references, OrderType and Side take no part.
		/// </summary>
		public static bool operator == (OrderEvent x, OrderEvent y) {
			if (object.ReferenceEquals(x, y))
				return true;
			if ((object) x == null || (object) y == null)
				return false;

			return
				x.InstrumentId  == y.InstrumentId &&
				x.ExchangeId    == y.ExchangeId &&
				x.EventType     == y.EventType &&
				x.Status        == y.Status &&
				x.LimitPrice    == y.LimitPrice &&
				x.TriggerPrice  == y.TriggerPrice &&
				x.AverageFillPrice  == y.AverageFillPrice &&
				x.Quantity          == y.Quantity &&
				x.QuantityFilled    == y.QuantityFilled &&
				x.QuantityOpen      == y.QuantityOpen &&
				x.TimeInForce       == y.TimeInForce &&
				x.IsManual          == y.IsManual &&
				x.LicenseType       == y.LicenseType &&
				x.TradeDate         == y.TradeDate &&
				x.OrderId			== y.OrderId &&
				x.LegType			== y.LegType &&
				x.MultiLegOrderId	== y.MultiLegOrderId;
		}
		public static bool operator != (OrderEvent x, OrderEvent y) {
			return !(x == y);
		}
	
		public OrderEventType EventType {
			get { return _eventType; }
			// Status is derived, not stored independently: each assignment reruns _orderStatus,
			// which reads QuantityOpen and QuantityFilled, so _impl must already be set.
			internal set {
				_eventType = value;
				Status = _orderStatus();
			}
		}

		public InstrumentId InstrumentId {
			get { return _impl.InstrumentId; }
		}
		public string ExchangeId {
			get { return _impl.ExchangeOrderId; }
		}
		public OrderStatus Status { get; private set; }
		public OrderType OrderType {
			get { return _impl.OrderType; }
		}
		public Side Side {
			get { return _impl.Side; }
		}
		/// <summary>
		/// Both stay at their default until _initialize runs with the instrument.
		/// </summary>
		public Price LimitPrice { get; internal set; }
		public Price TriggerPrice { get; internal set; }
		public Money AverageFillPrice {
			get { return _impl.AverageFillPrice; }
		}
		public long Quantity {
			get { return _impl.Quantity; }
		}
		public long QuantityFilled {
			get { return _impl.QuantityFilled; }
		}
		public long QuantityOpen {
			get { return _impl.QuantityOpen; }
		}
		public TimeInForce TimeInForce {
			get { return _impl.TimeInForce; }
		}
		public bool IsManual {
			get { return (_impl.Subtypes & Subtypes.Automatic) == 0; }
		}
		public LicenseType LicenseType {
			get { return _impl.LicenseType; }
		}
		public System.DateTime TradeDate {
			get { return _impl.TradeDate.DateTime; }
		}
		internal OrderId OrderId {
			get { return _impl.OrderId; }
		}
		internal LegType LegType {
			get { return _impl.LegType; }
		}
		internal OrderId MultiLegOrderId {
			get {
				// A single-leg order (LegType.None) reports a default OrderId; otherwise the
				// transport parent id names the multi-leg order.
				return _impl.LegType == LegType.None ?
					new OrderId() : _impl.ParentId;
			}
		}
	
		public override string ToString() {
			return OrderUtil.format(Account, this, 
				OrderId, Status, TradeDate);
		}
	
		internal OrderEvent(Context context, ElnoRio.Transport.Trading.Order impl) : base(impl.TypeId, context.Account) {
			_impl = impl;
			setTimestamp(new Transport.Timestamp(impl.Timestamp, impl.USec));
			// Prices are filled in only when the session invokes _initialize with the resolved
			// instrument.
			Account.Session.getInstrument(_initialize, InstrumentId);
		}
	
		internal LogLevel logLevel() {
			// Replayed orders always log at Info; otherwise rejections log at Error and every
			// other event at Info.
			return TypeId == ElnoRio.Transport.TypeId.order_replay || !(this is IRejection) ?
				LogLevel.Info : LogLevel.Error;
		}
	
		internal static OrderEventType eventType(ElnoRio.Transport.Trading.Order impl) {
			// The server reason takes priority, and the status is consulted only when no listed
			// reason matches; for example, reason Partial yields Trade whatever the status.
			switch (impl.ServerReason) {
				case ElnoRio.Server.Reason.Failed:
				case ElnoRio.Server.Reason.Rejected:
				case ElnoRio.Server.Reason.Invalid:
					return OrderEventType.OrderRejected;
				case ElnoRio.Server.Reason.Canceled:
					return OrderEventType.OrderCanceled;
				case ElnoRio.Server.Reason.Filled:
				case ElnoRio.Server.Reason.Partial:
					return OrderEventType.Trade;
				case ElnoRio.Server.Reason.Busted:
					return OrderEventType.TradeCancel;
				default:
					switch (impl.ServerStatus) {
						case ElnoRio.Server.OrderStatus.Pending:
							return OrderEventType.OrderRequest;
						case ElnoRio.Server.OrderStatus.Open:
						case ElnoRio.Server.OrderStatus.TriggerPending:
							return OrderEventType.OrderAcknowledged;
						case ElnoRio.Server.OrderStatus.ModifyPending:
							return OrderEventType.ReplaceRequest;
					}
					// Unmapped status and reason combinations are logged and yield
					// OrderEventType.None instead of throwing.
					Logger.Error($"no event type for {impl.TypeId}({impl.ServerStatus}/{impl.ServerReason})");
					return OrderEventType.None;
			}
		}
	
		/// <summary>
		/// True only for the three modify-failure type ids.
		/// </summary>
		internal static bool isReplaceRejection(ElnoRio.Transport.TypeId typeId) {
			return typeId == ElnoRio.Transport.TypeId.order_modify_fail ||
				typeId == ElnoRio.Transport.TypeId.order_modify_invalid ||
				typeId == ElnoRio.Transport.TypeId.order_modify_reject;
		}
	
		internal static string toString(string baseString, IRejection rejection) {
			// Produces text such as "base: Code(message)", leaving out the parenthesised part when
			// the message is null or empty.
			var sb = new System.Text.StringBuilder(baseString, 64)
				.Append(": ").Append(rejection.ErrorCode);
			if (!string.IsNullOrEmpty(rejection.Message))
				sb.Append("(").Append(rejection.Message).Append(")");
			return sb.ToString();
		}
	
		private void _initialize(Session _, IInstrument instrument) {
			Instrument = instrument;
			// Both raw transport prices are wrapped with the instrument's precision, which is why
			// they wait for this callback.
			LimitPrice = new Price(instrument.Precision, _impl.LimitPrice);
			TriggerPrice = new Price(instrument.Precision, _impl.TriggerPrice);
		}
	
		private OrderStatus _orderStatus() {
			switch (EventType) {
				case OrderEventType.OrderRequest:
					return OrderStatus.PendingNew;
				case OrderEventType.OrderRejected:
					return OrderStatus.Rejected;
				case OrderEventType.CancelRequest:
					return OrderStatus.PendingCancel;
				case OrderEventType.OrderCanceled:
					return OrderStatus.Canceled;
				case OrderEventType.ReplaceRequest:
					return OrderStatus.PendingReplace;
				case OrderEventType.OrderReplaced:
					return OrderStatus.Replaced;
				case OrderEventType.OrderExpired:
					return OrderStatus.Expired;
				case OrderEventType.TradeCancel:
					return OrderStatus.Restated;
				case OrderEventType.OrderAcknowledged:
				case OrderEventType.Trade:
				case OrderEventType.ReplaceRejected:
				case OrderEventType.CancelRejected:
					// For these events the status comes from quantities. For example, open 5 and
					// filled 3 gives PartiallyFilled, open 5 and filled 0 gives New, and open 0
					// gives Filled.
					if (_impl.QuantityOpen != 0)
						return _impl.QuantityFilled != 0u ? OrderStatus.PartiallyFilled : OrderStatus.New;
					return OrderStatus.Filled;
			}
			// Event types not listed above, such as None, are logged and map to OrderStatus.None.
			Logger.Error($"no order status for {_impl.TypeId}({_impl.ServerStatus}/{_impl.ServerReason})");
			return OrderStatus.None;
		}
	}

	public class OrderRejected : OrderEvent, IRejection {
		public ErrorCode ErrorCode {
			get { return _impl.ErrorCode; }
		}
		public string Message {
			get { return _impl.Message; }
		}
	
		public override string ToString() {
			return OrderEvent.toString(base.ToString(), this);
		}
	
		public override bool Equals(object obj) {
			var other = obj as OrderRejected;
			return other != null && this == other;
		}
	
		public override int GetHashCode() {
			return base.GetHashCode();
		}
		/// <summary>
		/// Adds error code and message to the base comparison; the casts to OrderEvent select the
		/// base operator rather than recursing here.
		/// </summary>
		public static bool operator == (OrderRejected x, OrderRejected y) {
			if (object.ReferenceEquals(x, y))
				return true;
			if ((object) x == null || (object) y == null)
				return false;
	
			return
				x.ErrorCode == y.ErrorCode &&
				x.Message == y.Message &&
				(OrderEvent) x == (OrderEvent) y;
		}
		public static bool operator != (OrderRejected x, OrderRejected y) {
			return !(x == y);
		}
	
		internal OrderRejected(Context context, ElnoRio.Transport.Trading.Order impl) : base(context, impl) {
			// Fixing the event type here makes Status always Rejected for this class.
			EventType = OrderEventType.OrderRejected;
		}
	}
}
