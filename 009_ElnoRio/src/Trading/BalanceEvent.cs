/*
 * Wraps a transport balance record as an account event. Cash and closed profit are read straight
 * from the shared _impl, and Currency is built once from the record's currency id.
 * BalanceMarkToMarket adds the figures that follow the market and links itself into an IBalance
 * when it is assigned one. A BalanceEvent built from it shares the same record and timestamp and
 * becomes that balance's LastEvent. Equality compares currency and figures, never account or time.
 */
using ElnoRio.Transport;

namespace ElnoRio.Trading
{
    /// <summary>
    /// Cash and closed profit of one currency of an account.
    /// </summary>
    public class BalanceEvent : AccountEvent
    {
        /// <summary>
        /// Every Money property reads through this record. A BalanceEvent made from a
        /// mark-to-market holds the same record, so both report identical figures.
        /// </summary>
        internal ElnoRio.Transport.Trading.Balance _impl;

        public Currency Currency { get; private set; }
        public Money CashOnHand { get { return _impl.CashOnHand; } }
        public Money ClosedPL { get { return _impl.ClosedPL; } }

        public override string ToString()
        {
            return GetType().Name + "(" + Account + ", " + Currency + ", cash " + CashOnHand + ", closed " + ClosedPL + ")";
        }

        public override bool Equals(object obj)
        {
            var other = obj as BalanceEvent;
            return other != null && this == other;
        }

        public override int GetHashCode()
        {
            // Currency alone is enough to stay consistent with ==, since equal events always share
            // a currency.
            return Currency.GetHashCode();
        }

        public static bool operator ==(BalanceEvent x, BalanceEvent y)
        {
            if (object.ReferenceEquals(x, y)) return true;
            if ((object)x == null || (object)y == null) return false;
            // Account and timestamp are not compared, so two reports with the same figures at
            // different times are equal.
            return x.Currency == y.Currency && x.CashOnHand == y.CashOnHand && x.ClosedPL == y.ClosedPL;
        }

        public static bool operator !=(BalanceEvent x, BalanceEvent y)
        {
            return !(x == y);
        }

        /// <summary>
        /// Made from the mark-to-market that changed the balance; it becomes the balance's last
        /// event.
        /// </summary>
        internal BalanceEvent(BalanceMarkToMarket markToMarket)
            : this(markToMarket.TypeId, markToMarket.Account, markToMarket._impl)
        {
            // This copies the mark-to-market's timestamp instead of taking a new one, so the pair
            // carry the same time.
            setTimestamp(markToMarket);
            IBalance balance = markToMarket.Balance;
            // LastEvent is updated only if the mark-to-market's Balance was assigned before this
            // constructor runs.
            if (balance != null) balance.LastEvent = this;
        }

        internal BalanceEvent(TypeId typeId, IAccount account, ElnoRio.Transport.Trading.Balance impl)
            : base(typeId, account)
        {
            _impl = impl;
            Currency = new Currency(impl.CurrencyId);
        }
    }

    /// <summary>
    /// A balance report with the values that follow the market.
    /// </summary>
    public class BalanceMarkToMarket : BalanceEvent
    {
        IBalance _balance;

        /// <summary>
        /// Setting it makes this the balance's mark-to-market.
        /// </summary>
        public IBalance Balance
        {
            get { return _balance; }
            set
            {
                _balance = value;
                // Setting null clears the field but leaves the old balance's MarkToMarket pointing
                // here.
                if (value != null) value.MarkToMarket = this;
            }
        }

        public Money LiquidationValue { get { return _impl.LiquidationValue; } }
        public Money OpenPL { get { return _impl.OpenPL; } }
        public Money NetPL { get { return _impl.NetPL; } }
        /// <summary>
        /// TotalPL is derived here as closed plus open profit, whereas NetPL is read from the
        /// record.
        /// </summary>
        public Money TotalPL { get { return ClosedPL + OpenPL; } }

        public override bool Equals(object obj)
        {
            var other = obj as BalanceMarkToMarket;
            return other != null && this == other;
        }

        public override int GetHashCode()
        {
            // The base hash, currency only, stays valid because the base fields take part in this
            // equality.
            return base.GetHashCode();
        }

        public static bool operator ==(BalanceMarkToMarket x, BalanceMarkToMarket y)
        {
            if (object.ReferenceEquals(x, y)) return true;
            if ((object)x == null || (object)y == null) return false;
            // The casts select BalanceEvent's operator, so currency, cash and closed profit are
            // compared as well.
            return x.LiquidationValue == y.LiquidationValue && x.OpenPL == y.OpenPL && x.NetPL == y.NetPL
                && (BalanceEvent)x == (BalanceEvent)y;
        }

        public static bool operator !=(BalanceMarkToMarket x, BalanceMarkToMarket y)
        {
            return !(x == y);
        }

        internal BalanceMarkToMarket(Context context, ElnoRio.Transport.Trading.Balance balance)
            : base(balance.TypeId, context.Account, balance)
        {
            // This stamps the object at creation. A BalanceEvent made from it later copies this
            // same stamp.
            setTimestamp();
        }
    }
}
