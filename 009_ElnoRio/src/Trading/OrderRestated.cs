/*
 * Represents a restatement of an order, built from a transport order record and tagged with the
 * TradeCancel event type. It exposes only the record's message, and two instances are equal when
 * their messages and base order-event fields match. Text output comes from the base class.
 */
namespace ElnoRio.Trading
{
    public class OrderRestated : OrderEvent
    {
        public string Message { get { return _impl.Message; } }

        public override bool Equals(object obj)
        {
            OrderRestated that = (obj as OrderRestated);
            return that != null && this == that;
        }
        public override int GetHashCode() { return base.GetHashCode(); }

        public static bool operator ==(OrderRestated x, OrderRestated y)
        {
            if (object.ReferenceEquals(x, y)) { return true; }
            // Casting to object keeps these null checks from calling this operator again.
            if (null == (object)x || null == (object)y) { return false; }

            return x.Message == y.Message
                && (OrderEvent)x == (OrderEvent)y;
        }
        public static bool operator !=(OrderRestated x, OrderRestated y) { return !(x == y); }

        internal OrderRestated(Context context, ElnoRio.Transport.Trading.Order impl) : base(context, impl)
        {
            EventType = OrderEventType.TradeCancel;
        }
    }
}
