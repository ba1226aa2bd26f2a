/*
 * Groups leg orders under one parent order, works out the parent's status from its legs, and
 * queues the leg events the parent should pass on. Subclasses do the real sending and cancelling
 * in DoSend and DoCancel. Send, Cancel, Add and Remove first check the current status and throw
 * MultiLegOrderException when it forbids the call. Update takes incoming leg events: it attaches
 * unknown legs, remembers the first completing status and queues some events in _dispatch.
 * MultiLegOrderUtil.shouldDispatch later removes each queued event once.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElnoRio
{
    public abstract class MultiLegOrder : IMultiLegOrder
    {
        /// <summary>
        /// The first read takes the next value of the shared static counter (counter at 4 gives 5).
        /// Later reads return the same id, and zero means not yet assigned.
        /// </summary>
        internal int TemporaryId
        {
            get
            {
                if (_temporaryId == 0)
                    _temporaryId = ++_syntheticId;
                return _temporaryId;
            }
        }

        public IAccount Account { get; private set; }
        public OrderId Id { get; set; }

        public OrderStatus Status { get { return _status(); } }
        public object State { get; set; }

        /// <summary>
        /// Events queued by Update and removed one at a time by MultiLegOrderUtil.shouldDispatch.
        /// </summary>
        internal List<Trading.OrderEvent> _dispatch = new List<Trading.OrderEvent>();

        private List<IOrder> _legs = new List<IOrder>();
        /// <summary>
        /// Status of the first complete leg event; it becomes the parent's status once every leg is
        /// complete.
        /// </summary>
        private OrderStatus _completeStatus;
        /// <summary>
        /// Makes Status read New while every leg is still None.
        /// </summary>
        private bool _sent;
        private int _temporaryId;

        protected abstract void DoSend();
        protected abstract void DoCancel();

        internal MultiLegOrder(IAccount account, bool sent)
        {
            _sent = sent;
            Account = account;
            Logger.Info(this + ": created");
        }

        public void Add(Trading.LegType legType, IOrder leg)
        {
            // A leg may join only while the parent is incomplete and the leg itself has not been
            // sent.
            string message
                = OrderUtil.isComplete(this.Status)
                ? this + ": cannot add leg (" + Status + ")"
                : leg.Status != OrderStatus.None
                ? this + ": cannot add leg (leg already sent)"
                : null;
            if (string.IsNullOrEmpty(message))
            {
                _add(leg);
                leg.LegType = legType;
                Logger.Info(this + ": added " + leg);
                // If the parent is already working, the new leg is sent at once; otherwise it
                // waits for Send.
                if (_isOpen())
                    OrderUtil.send(leg);
            }
            else
            {
                Logger.Error(message);
                throw new MultiLegOrderException(this, message);
            }
        }

        public void Send()
        {
            // Send needs at least one leg and a None status, which means it has never been sent.
            if (_legs.Count == 0)
            {
                string message = this + ": cannot send (no legs)";
                Logger.Error(message);
                throw new MultiLegOrderException(this, message);
            }
            if (Status != OrderStatus.None)
            {
                string message = this + ": already sent";
                Logger.Error(message);
                throw new MultiLegOrderException(this, message);
            }

            Logger.Info(this + ": sending ...");
            // Set before DoSend, so Status already reads New while DoSend runs, and a repeated
            // Send is refused even if DoSend throws.
            _sent = true;
            DoSend();
        }

        public void Cancel()
        {
            // Only a never-sent order is refused here; completed orders still reach DoCancel.
            if (Status == OrderStatus.None)
            {
                string message = this + ": cannot cancel (never sent)";
                Logger.Error(message);
                throw new MultiLegOrderException(this, message);
            }

            Logger.Info(this + ": canceling ...");
            DoCancel();
        }

        public IEnumerable<IOrder> Legs
        {
            get
            {
                // Returns a copy taken under the lock, so callers can enumerate it while legs are
                // added.
                lock (_legs)
                    return _legs.ToArray();
            }
        }

        /// <summary>
        /// Builds text such as "OCAOrder(account, id, instrument, New)", leaving out any part that
        /// is not set.
        /// </summary>
        public override string ToString()
        {
            System.Text.StringBuilder s = new System.Text.StringBuilder(GetType().Name, 64);
            s.Append("(").Append(this.Account);
            if (this.Id.IsValid)
                s.Append(", ").Append(this.Id);
            if (this.Instrument != null)
                s.Append(", ").Append(this.Instrument);
            if (this.Status != OrderStatus.None)
                s.Append(", ").Append(this.Status);
            return s.Append(")").ToString();
        }

        public void Update(Trading.OrderEvent legEvent)
        {
            // Each event overwrites the parent id with the one it carries.
            Id = legEvent.MultiLegOrderId;
            IOrder leg = legEvent.Order;
            if (!_legs.Contains(leg))
                _add(leg);

            bool complete = OrderUtil.isComplete(legEvent.Status);
            if (_completeStatus == OrderStatus.None)
                if (complete)
                    _completeStatus = legEvent.Status;

            // Queues the leg's first event, any execution, or a completing event when every other
            // leg is already complete.
            if (leg.LastEvent == null
                || legEvent is Trading.OrderExecution
                || complete
                && _legs.All(l => l == leg || l.isComplete()))
            {
                _dispatch.Add(legEvent);
            }
        }

        /// <summary>
        /// Sets the leg's back-reference before the leg becomes visible in the list.
        /// </summary>
        private void _add(IOrder leg)
        {
            leg.MultiLegOrder = this;
            lock (_legs)
                _legs.Add(leg);
        }

        public void Remove(IOrder leg)
        {
            string message;
            // Legs can be removed only before sending; removing an absent leg is logged and does
            // not throw.
            if (Status != OrderStatus.None)
            {
                message = this + ": cannot remove leg (already sent)";
                Logger.Error(message);
                throw new MultiLegOrderException(this, message);
            }
            lock (_legs)
                if (_legs.Remove(leg))
                    Logger.Info(this + ": removed " + leg);
                else
                    Logger.Error(this + ": does not contain " + leg);
        }

        private bool _isOpen()
        {
            return Status == OrderStatus.New
                || Status == OrderStatus.PartiallyFilled;
        }

        private OrderStatus _status()
        {
            OrderStatus status = OrderStatus.None;
            // With no legs, or every leg None, the result is New once sent and None otherwise.
            if (_legs.All(l => l.Status == status))
                return _sent ? OrderStatus.New : status;
            else if (_legs.All(l => l.isComplete()))
                return _completeStatus;
            // Mixed states: PartiallyFilled if any leg is partly filled, else New. For example
            // {Filled, New} gives New.
            status = OrderStatus.PartiallyFilled;
            return _legs.Any(l => l.Status == status)
                ? status
                : OrderStatus.New;
        }

        public IInstrument Instrument
        {
            get
            {
                // Null when there are no legs or when legs refer to different instrument objects.
                IEnumerable<IOrder> legs = Legs;
                if (legs.Count() == 0)
                    return null;

                IOrder one = legs.First();
                foreach (IOrder leg in legs.Skip(1))
                    if (leg.Instrument != one.Instrument)
                        return null;

                return one.Instrument;
            }
        }

        /// <summary>
        /// Resolves an event's instrument id through the session, then passes the event on to the
        /// context.
        /// </summary>
        internal class UpdateIntl
        {
            public UpdateIntl(Trading.Context context, Trading.OrderEvent legEvent)
            {
                _context = context;
                _legEvent = legEvent;

                context.Account.Session.getInstrument(_dispatch, _legEvent.InstrumentId);
            }

            /// <summary>
            /// This _dispatch is the callback given to getInstrument, not the outer event queue.
            /// </summary>
            private void _dispatch(Session ignored, IInstrument instrument)
            {
                _legEvent.Instrument = instrument;
                _context.getOrder(_legEvent);
            }

            private Trading.Context _context;
            private Trading.OrderEvent _legEvent;
        }

        /// <summary>
        /// Shared by every multi-leg order to hand out TemporaryId values.
        /// </summary>
        private static int _syntheticId;
    }

    public static class MultiLegOrderUtil
    {
        public static MultiLegOrder make(IAccount account, Trading.OrderEvent legEvent)
        {
            // Only OCA leg events yield a parent, built as already sent; other leg types return
            // null.
            switch (legEvent.LegType)
            {
                case Trading.LegType.OCA:
                    return new OCAOrder(account, true);

                default:
                    return null;
            }
        }

        public static bool shouldDispatch(IMultiLegOrder mlo, IOrder leg)
        {
            // True only if the leg's last event was queued, and removing it means it is dispatched
            // once.
            return mlo == null
                ? false
                : mlo is MultiLegOrder
                ? (mlo as MultiLegOrder)._dispatch.Remove(leg.LastEvent)
                : false;
        }
    }
}
