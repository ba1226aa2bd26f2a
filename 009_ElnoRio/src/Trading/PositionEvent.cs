/*
 * Wraps a transport position record as an account event, reading quantity and average fill price
 * straight from _impl. The instrument is looked up by id through the account's session and filled
 * in by a callback, so ToString copes with Instrument still being null by printing the id.
 * PositionMarkToMarket hides Position behind a setter that links itself into the IPosition. A
 * PositionEvent made from it shares the record, instrument, position and timestamp, and becomes
 * the position's LastEvent.
 */
using ElnoRio.Transport;

namespace ElnoRio.Trading
{
    /// <summary>
    /// Net quantity and average fill price of an account in one instrument.
    /// </summary>
    public class PositionEvent : AccountEvent, IInstrumentReference
    {
        internal ElnoRio.Transport.Trading.Position _impl;

        public IInstrument Instrument { get; internal set; }
        public InstrumentId InstrumentId { get { return _impl.InstrumentId; } }
        public IPosition Position { get; set; }
        /// <summary>
        /// This is the signed size from the record. The tests treat a negative value as short.
        /// </summary>
        public long Quantity { get { return _impl.Size; } }
        public Money AverageFillPrice { get { return _impl.AverageFillPrice; } }

        public override string ToString()
        {
            return GetType().Name + "(" + Account + ", " + (Instrument == null ? InstrumentId.ToString() : Instrument.Symbol)
                + ", " + Quantity + " @ " + AverageFillPrice + ")";
        }

        public override bool Equals(object obj)
        {
            var other = obj as PositionEvent;
            return other != null && this == other;
        }

        public override int GetHashCode()
        {
            // Instrument id alone stays consistent with ==, since equal events share it.
            return InstrumentId.GetHashCode();
        }

        public static bool operator ==(PositionEvent x, PositionEvent y)
        {
            if (object.ReferenceEquals(x, y)) return true;
            if ((object)x == null || (object)y == null) return false;
            // Account and timestamp are left out, so identical positions reported at different
            // times are equal.
            return x.InstrumentId == y.InstrumentId && x.Quantity == y.Quantity && x.AverageFillPrice == y.AverageFillPrice;
        }

        public static bool operator !=(PositionEvent x, PositionEvent y)
        {
            return !(x == y);
        }

        /// <summary>
        /// Made from the mark-to-market that changed the position; it becomes the position's last
        /// event.
        /// </summary>
        internal PositionEvent(PositionMarkToMarket markToMarket)
            : base(markToMarket.TypeId, markToMarket.Account)
        {
            // The record and instrument are shared with the mark-to-market instead of looking the
            // instrument up again.
            _impl = markToMarket._impl;
            Instrument = markToMarket.Instrument;
            Position = markToMarket.Position;
            setTimestamp(markToMarket);
            // The tests rely on this: the event a context reports is the very object found in the
            // position's LastEvent.
            if (Position != null) Position.LastEvent = this;
        }

        internal PositionEvent(TypeId typeId, IAccount account, ElnoRio.Transport.Trading.Position impl)
            : base(typeId, account)
        {
            _impl = impl;
            setTimestamp();
            // Instrument is set only when this callback runs, and the session argument it passes
            // is ignored.
            Account.Session.getInstrument(_initialize, InstrumentId);
        }

        private void _initialize(Session ignored, IInstrument instrument)
        {
            Instrument = instrument;
        }
    }

    /// <summary>
    /// A position report; setting <see cref="PositionEvent.Position"/> through it makes it the
    /// position's mark-to-market.
    /// </summary>
    public class PositionMarkToMarket : PositionEvent
    {
        /// <summary>
        /// new hides the base property, so the MarkToMarket link happens only when the property is
        /// set through a PositionMarkToMarket reference. Setting it through a PositionEvent
        /// reference uses the plain base setter.
        /// </summary>
        public new IPosition Position
        {
            get { return base.Position; }
            set
            {
                base.Position = value;
                if (value != null) value.MarkToMarket = this;
            }
        }

        internal PositionMarkToMarket(Context context, ElnoRio.Transport.Trading.Position position)
            : base(position.TypeId, context.Account, position)
        {
        }
    }
}
