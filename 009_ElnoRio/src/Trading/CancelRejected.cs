/*
 * Represents a rejected cancel request, backed by a transport order record whose error code and
 * message are read on each access rather than copied. Two instances are equal when their error
 * codes, messages and base order-event fields all match. Hashing and most formatting come from the
 * base class.
 */
namespace ElnoRio.Trading
{
    public class CancelRejected : OrderEvent, IRejection
    {
        public ErrorCode ErrorCode { get { return _impl.ErrorCode; } }
        public string Message { get { return _impl.Message; } }

        public override string ToString() { return OrderEvent.toString(base.ToString(), this); }

        public override bool Equals(object obj)
        {
            // The "as" cast yields null for any other type, including other OrderEvent subclasses,
            // so those never compare equal.
            CancelRejected that = (obj as CancelRejected);
            return that != null && this == that;
        }
        public override int GetHashCode() { return base.GetHashCode(); }

        public static bool operator ==(CancelRejected x, CancelRejected y)
        {
            if (object.ReferenceEquals(x, y)) { return true; }
            // The casts to object make these null tests use reference comparison instead of
            // calling this operator again.
            if (null == (object)x || null == (object)y) { return false; }

            return x.ErrorCode == y.ErrorCode
                && x.Message == y.Message
                && (OrderEvent)x == (OrderEvent)y;
        }
        public static bool operator !=(CancelRejected x, CancelRejected y) { return !(x == y); }

        internal CancelRejected(Context context, ElnoRio.Transport.Trading.Order impl) : base(context, impl)
        {
            EventType = OrderEventType.CancelRejected;
        }
    }
}
