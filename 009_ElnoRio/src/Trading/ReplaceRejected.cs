/*
 * Represents a rejected replace request, backed by a transport order record whose error code and
 * message are read on each access. Equality requires matching error codes, messages and base
 * order-event fields. Hashing comes from the base class, and the text form joins the base output
 * with the rejection details.
 */
namespace ElnoRio.Trading
{
    public class ReplaceRejected : OrderEvent, IRejection
    {
        public ErrorCode ErrorCode { get { return _impl.ErrorCode; } }
        public string Message { get { return _impl.Message; } }

        public override string ToString() { return OrderEvent.toString(base.ToString(), this); }

        public override bool Equals(object obj)
        {
            // Objects of any other type, including other order events, give null here and compare
            // unequal.
            ReplaceRejected that = (obj as ReplaceRejected);
            return that != null && this == that;
        }
        public override int GetHashCode() { return base.GetHashCode(); }

        public static bool operator ==(ReplaceRejected x, ReplaceRejected y)
        {
            if (object.ReferenceEquals(x, y)) { return true; }
            // The object casts make these checks compare references instead of calling this
            // operator again.
            if (null == (object)x || null == (object)y) { return false; }

            return x.ErrorCode == y.ErrorCode
                && x.Message == y.Message
                && (OrderEvent)x == (OrderEvent)y;
        }
        public static bool operator !=(ReplaceRejected x, ReplaceRejected y) { return !(x == y); }

        internal ReplaceRejected(Context context, ElnoRio.Transport.Trading.Order impl) : base(context, impl)
        {
            EventType = OrderEventType.ReplaceRejected;
        }
    }
}
