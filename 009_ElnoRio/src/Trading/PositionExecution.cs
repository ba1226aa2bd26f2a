/*
 * Wraps a transport order record that reports a fill against a position. Side, quantity, exchange
 * execution id and message are exposed straight from the record. Instrument, Exchange and
 * FillPrice stay unset until the session's instrument lookup calls back, and that callback also
 * attaches the context's position if none was set. Equality compares every reported fill field but
 * not account or time.
 */
using System;
using ElnoRio.Transport;

namespace ElnoRio.Trading
{
    /// <summary>
    /// A fill reported for a position rather than for one of the account's orders.
    /// </summary>
    public class PositionExecution : AccountEvent, IInstrumentReference, IExecution
    {
        internal ElnoRio.Transport.Trading.Order _impl;

        public IPosition Position { get; set; }
        public IInstrument Instrument { get; private set; }
        public InstrumentId InstrumentId { get { return _impl.InstrumentId; } }
        public Side Side { get { return _impl.Side; } }
        public long FillQuantity { get { return _impl.FillQuantity; } }
        public Price FillPrice { get; private set; }
        public Exchange Exchange { get; private set; }
        public string ExchangeExecutionId { get { return _impl.ExchangeExecId; } }
        public string Message { get { return _impl.Message; } }

        public override string ToString()
        {
            // The size is printed with Math.Abs next to Side, so the text reads the same for
            // either sign of FillQuantity.
            return "PositionExecution(" + Account + ", " + Instrument + ", " + Side + " " + Math.Abs(FillQuantity)
                + " @ " + FillPrice + ", " + ExchangeExecutionId + ")";
        }

        public override bool Equals(object obj)
        {
            var other = obj as PositionExecution;
            return other != null && this == other;
        }

        public override int GetHashCode()
        {
            // Instrument id alone stays consistent with ==, since equal executions share it.
            return InstrumentId.GetHashCode();
        }

        public static bool operator ==(PositionExecution x, PositionExecution y)
        {
            if (object.ReferenceEquals(x, y)) return true;
            if ((object)x == null || (object)y == null) return false;
            return x.InstrumentId == y.InstrumentId && x.Side == y.Side && x.FillQuantity == y.FillQuantity
                && x.FillPrice == y.FillPrice && x.ExchangeExecutionId == y.ExchangeExecutionId && x.Message == y.Message;
        }

        public static bool operator !=(PositionExecution x, PositionExecution y)
        {
            return !(x == y);
        }

        internal PositionExecution(Context context, ElnoRio.Transport.Trading.Order impl)
            : base(impl.TypeId, context.Account)
        {
            _impl = impl;
            // _context is set before getInstrument is called, because _initialize reads it and the
            // callback could run at once.
            _context = context;
            // The time comes from the record's Timestamp and USec fields instead of the current
            // clock.
            setTimestamp(new Transport.Timestamp(impl.Timestamp, impl.USec));
            Account.Session.getInstrument(_initialize, InstrumentId);
        }

        private void _initialize(Session ignored, IInstrument instrument)
        {
            Instrument = instrument;
            Exchange = instrument.Exchange;
            // The record's fill price is a raw significand at the instrument's precision, so
            // 450025 at precision 2 becomes 4500.25.
            FillPrice = new Price(instrument.Precision, _impl.FillPrice);
            // A Position already assigned from outside is kept. The context fills it only when it
            // is still empty.
            if (Position == null) Position = _context.GetPosition(instrument);
        }

        private Context _context;
    }
}
