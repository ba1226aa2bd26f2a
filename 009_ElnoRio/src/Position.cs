/*
 * Tracks one instrument's position: its balance, the orders and filled executions tied to it, and
 * the latest event and mark-to-market report. Creating a Position registers it with the trading
 * context and with the balance for the instrument's currency. Executions are rebuilt in rounds.
 * saveOldExecutions moves the current list aside, update adds each incoming execution and reuses a
 * matching earlier instance, and clearOldExecutions drops what remains. PositionUtil exposes these
 * operations through IPosition and acts only on the concrete class.
 */
using System;
using System.Collections.Generic;
using ElnoRio.Trading;

namespace ElnoRio
{
    public interface IPosition
    {
            /// <summary>
            /// instrument associated with this position
            /// </summary>
        IInstrument Instrument { get; }

            /// <summary>
            /// balance associated with this position; balance contains position.
            /// </summary>
        IBalance Balance { get; }

        /// <summary>
        /// filled executions for this position (those that were active at last Position update)
        /// </summary>
        IEnumerable<PositionExecution> Executions { get; }


        /// <summary>
        /// orders for this position (those that were active at last Position update)
        /// </summary>
        IEnumerable<IOrder> Orders { get; }

            /// <summary>
            /// most recent update, event that caused this position object to be created/updated
            /// </summary>
        PositionEvent LastEvent { get; set; }

        /// <summary>
        /// most recent position report
        /// </summary>
        PositionMarkToMarket MarkToMarket { get; set; }

        /// <summary>
        /// user-specifiable state
        /// This is not used internally and may be used to track application-specific details for the position
        /// </summary>
        [Obsolete("Do not use", false)]
        object State { get; set; }

            /// <summary>
            /// have the trading engine try to flatten the position.
            /// the trading engine may or may not be able to flatten the position immediately
            /// </summary>
        void Flatten();

    }

    public class Position : IPosition
    {
        Trading.Context _tradingContext;
        public IInstrument    Instrument { get; private set; }
        public IBalance       Balance { get; private set; }
        public PositionEvent  LastEvent { get; set; }
         public PositionMarkToMarket MarkToMarket { get; set; }
        public object         State { get; set; }

        /// <summary>
        /// Returns a copy taken under the lock, so callers can enumerate it while updates continue.
        /// </summary>
        public IEnumerable<PositionExecution> Executions
        {
            get
            {
                IEnumerable<PositionExecution> result;
                lock (_executionsLock) {
                    result = _executions.ToArray();
                }
                return result;
            }
        }
        public IEnumerable<IOrder> Orders
        {
            get
            {
                IEnumerable<IOrder> result;
                // Orders are guarded by locking the list itself; executions use the separate
                // _executionsLock.
                lock (_orders) {
                    result = _orders.ToArray();
                }
                return result;
            }
        }

        /// <summary>
        /// Needs LastEvent to be set; with it null this throws a NullReferenceException.
        /// </summary>
        public override string ToString()
        {
            return LastEvent.ToString();
        }

        public void Flatten()
        {
            _tradingContext.flattenPosition(this);
        }
        List<PositionExecution> _executions = new List<PositionExecution>();
        /// <summary>
        /// Executions from the previous round, kept so update can hand back the same instances.
        /// </summary>
        List<PositionExecution> _oldExecutions = new List<PositionExecution>();
        readonly object _executionsLock = new object();
        List<IOrder>            _orders = new List<IOrder>();


        internal Position(Trading.Context context, IInstrument instrument)
        {
            Instrument = instrument;
            _tradingContext = context;
            var currency = Instrument.Currency;
            // Positions in the same currency share one balance; a new Balance is made only when
            // the context has none for that currency.
            Balance = context.GetBalance(currency);
            if (Balance == null) Balance = new Balance(context, currency);
            Balance.Add(this);
            context.add(this);
        }

        public void Add(IOrder order)
        {
            lock (_orders)
            {
                // Adding the same order twice has no effect.
                if (!_orders.Contains(order)) _orders.Add(order);                
            }
        }

        internal void clearOldExecutions()
        {
            lock (_executionsLock)
            {
                _oldExecutions.Clear();
            }
        }

        public void ClearOrders()
        {
            lock (_orders)
            {
                _orders.Clear();
            }
        }

        internal void saveOldExecutions()
        {
            lock (_executionsLock)
            {
                // The lists are swapped rather than copied. The former old list becomes current
                // without being emptied, so it starts empty only if clearOldExecutions ran after
                // the previous swap.
                var swap = _oldExecutions;
                _oldExecutions = _executions;
                _executions = swap;
            }
        }

        public PositionExecution update(PositionExecution positionExecution)
        {
            PositionExecution keep;
            lock (_executionsLock)
            {
                // Matching uses PositionExecution's == operator, and a match from the previous
                // round is added and returned in place of the argument. _executions is not checked
                // for duplicates, so passing the same execution twice adds it twice.
                keep = _oldExecutions.Find(e => e == positionExecution);
                if (keep == null)
                {
                    keep = positionExecution;
                }
                _executions.Add(keep);
            }
            // Runs outside the lock and links the returned object back to this position.
            keep.Position = this;
            return keep;
        }
    }

    /// <summary>
    /// Each helper works only on the concrete Position class. A null argument or another IPosition
    /// implementation is ignored, and the helpers that return a value give null.
    /// </summary>
    public static class PositionUtil
    {
        internal static void                AddOrder(IPosition pos, IOrder order)
        {
            if (pos == null)      return;
            var posn = pos as Position;
            if (posn == null)     return;
            posn.Add(order);
        }

        internal static PositionExecution UpdateExecutions(IPosition pos, PositionExecution execution)
        {
            if (pos == null) return null;
            var posn = pos as Position;
            if (posn == null) return null;
            return posn.update(execution);
        }

        internal static void ClearOrders(IPosition pos)
        {
            if (pos == null) return;
            var posn = pos as Position;
            if (posn == null) return;
            posn.ClearOrders();
        }

        [Obsolete("Do not use", false)]
        public static void SetState(IPosition pos, object state)
        {
            if (pos == null) return;
            var posn = pos as Position;
            if (posn == null) return;
            posn.State = state;
        }
        [Obsolete("Do not use", false)]
        public static object GetState(IPosition pos)
        {
            if (pos == null) return null;
            var posn = pos as Position;
            if (posn == null) return null;
            return posn.State;
        }

        [Obsolete("Do not use", false)]
        public static void SaveOldExecutions(IPosition pos)
        {
            if (pos == null) return;
            var posn = pos as Position;
            if (posn == null) return;
            posn.saveOldExecutions();
        }
        [Obsolete("Do not use", false)]
        public static void ClearOldExecutions(IPosition pos)
        {
            if (pos == null) return;
            var posn = pos as Position;
            if (posn == null) return;
            posn.clearOldExecutions();
        }

    }

}
