/*
 * Represents a fill on an order, backed by a transport order record. Quantity, execution id and
 * message are read from that record on each access. Exchange and FillPrice need instrument
 * details, so the constructor asks the session for the instrument and fills them in from a
 * callback. Equality compares every execution field and then the base order-event fields.
 */
using System;
using System.Text;

namespace ElnoRio.Trading
{
    public class OrderExecution : OrderEvent, IExecution
    {
        public Exchange Exchange { get; private set; }
        public Price FillPrice { get; private set; }

        public string ExchangeExecutionId { get { return _impl.ExchangeExecId; } }
        public long FillQuantity { get { return _impl.FillQuantity; } }
        public string Message { get { return _impl.Message; } }

        public override string ToString() {
            StringBuilder buf = new StringBuilder(64);

            buf.Append("OrderExecution");
            buf.Append("(").Append(Account);
            buf.Append(", ").Append(_impl.OrderId);
            buf.Append(", ").Append(Instrument);
            buf.Append(", ").Append(OrderType);
            buf.Append(", ").Append(TimeInForce);
            buf.Append(", ").Append(Side);
            // Only the size of the fill is printed, since the side is already shown just before
            // it.
            buf.Append(' ').Append(Math.Abs(FillQuantity));
            buf.Append(" @ ").Append(FillPrice);
            buf.Append(", ").Append(Status);

            // A TradeDate left at its default value is treated as unset and not printed.
            if (TradeDate != default(DateTime)) {
                buf.Append(", ").Append(TradeDate.ToShortDateString());
            }
            // A null or empty exchange execution id adds nothing to the text.
            if (!String.IsNullOrEmpty(ExchangeExecutionId)) {
                buf.Append(", ").Append(ExchangeExecutionId);
            }

            return buf.Append(")").ToString();
        }


        public override bool Equals(object obj)
        {
            OrderExecution that = (obj as OrderExecution);

            return that != null && this == that;
        }
        public override int GetHashCode() { return base.GetHashCode(); }

        public static bool operator ==(OrderExecution x, OrderExecution y)
        {
            if (object.ReferenceEquals(x, y)) { return true; }
            if (null == (object)x || null == (object)y) { return false; }

            // Exchange and FillPrice are part of the comparison, so two executions whose
            // instrument callbacks have not both run can compare unequal even if their records
            // match.
            return x.Exchange == y.Exchange
                && x.FillPrice == y.FillPrice
                && x.ExchangeExecutionId == y.ExchangeExecutionId
                && x.FillQuantity == y.FillQuantity
                && x.Message == y.Message
                && (OrderEvent)x == (OrderEvent)y;
        }
        public static bool operator !=(OrderExecution x, OrderExecution y) { return !(x == y); }

        internal OrderExecution(Context context, ElnoRio.Transport.Trading.Order impl) : base(context, impl)
        {
            EventType = OrderEventType.Trade;

            // Exchange and FillPrice keep their default values until the session calls _initialize
            // with the instrument.
            Account.Session.getInstrument(new OnInstrument(_initialize), InstrumentId);
        }
        /// <summary>
        /// Callback for the instrument lookup started in the constructor; the session argument is
        /// not used.
        /// </summary>
        private void _initialize(Session ignored, IInstrument instrument)
        {
            Exchange = instrument.Exchange;
            // The raw fill price from the record is paired with the instrument's precision to
            // build a Price.
            FillPrice = new Price(instrument.Precision, _impl.FillPrice);
        }
    }
}
