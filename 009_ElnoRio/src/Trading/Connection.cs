/*
 * Trading connection for one account context. It serializes outgoing requests (auth, place,
 * modify, cancel, flatten, ping, close) and routes incoming messages. Each order or position
 * request returns false and sends nothing when the connection is not open. Message ids come from a
 * counter guarded by a lock, and connect restarts that counter for the Auth message. A placed
 * order is held by message id until its order_msgidmap receipt supplies the server order id and
 * the order is added to the context. Once close clears _context, incoming messages and status
 * changes are ignored.
 */
using System;
using System.Linq;
using System.Collections.Generic;

using ElnoRio.Network;
using ElnoRio.Transport;
using ElnoRio.Transport.Trading;

namespace ElnoRio.Trading
{
    class Connection : MonitoredConnection
    {
        public Connection(Context context)
            : base(context.Account.Session,
                   ConnectionTypes.Trading,
                   Configuration.TradingEndPoint,
                   Transport.Trading.Message.Header.Length,
                   Context.BufferLength)
        {
            _context = context;
        }

        public bool CancelOrder(IOrder order)
        {
            if (!IsOpen)
                return false;

            AccountId aid = _context.Account.Id;
            // Needs the order's instrument to be set, since its id is part of the cancel message.
            InstrumentId iid = order.Instrument.Id;
            // Ids are assigned under a lock, so sends from several threads each get their own id.
            MessageId mid = nextMessageId();
            var m = new Cancel(aid, iid, order.Id, mid);
            var s = new Transport.Serializer();
            m.Serialize(s);
            this.Send(s);

            return true;
        }

        public bool ReplaceOrder(IOrder order)
        {
            if (!IsOpen)
                return false;
            // Unlike SendOrder, this records nothing in the message-id map, so no receipt is
            // matched to a modify.
            MessageId mid = nextMessageId();
            var s = new Transport.Serializer();
            OrderUtil.Serialize(s, order, TypeId.modify_order, mid);
            this.Send(s);
            return true;
        }

        public bool SendOrder(IOrder order)
        {
            if (!IsOpen)
                return false;
            MessageId mid = nextMessageId();
            // Recorded before sending, so a receipt that arrives straight away can still be
            // matched.
            _messageIdOrderMap.Add(mid, order);
            var s = new Transport.Serializer();
            OrderUtil.Serialize(s, order, TypeId.place_order, mid);
            this.Send(s);
            return true;
        }

        public bool FlattenPosition(IPosition position)
        {
            if (!IsOpen)
                return false;

            AccountId aid = _context.Account.Id;
            InstrumentId iid = position.Instrument.Id;
            MessageId mid = nextMessageId();
            var m = new Flatten(aid, iid, mid);
            var s = new Transport.Serializer();
            m.Serialize(s);
            this.Send(s);

            return true;
        }

        protected override void close()
        {
            var m = new Transport.Trading.Close(nextMessageId());
            var s = new Transport.Serializer();
            m.Serialize(s);
            this.Send(s);
            // Cleared after Close is sent; _receive and onConnectionStatus both skip their work
            // when it is null.
            _context = null;
        }

        protected override void connect()
        {
            // Authenticates only if the account still belongs to the session.
            if (Session.Accounts.Contains(_context.Account))
            {
                // Restarts numbering: Auth uses the id one past the default, and later requests
                // continue from it.
                MessageId mid = default(MessageId);
                _messageId = ++mid;
                var m = new Auth(_context, mid);
                var s = new Transport.Serializer();
                m.Serialize(s);
                this.Send(s);
            }
        }

        protected override void onConnectionStatus()
        {
            // Read once into a local, so a concurrent close cannot null it partway through;
            // handler exceptions are logged instead of propagated.
            Context context = _context;
            if (context != null)
                try
                {
                    context.onConnectionStatus(this.ConnectionStatus);
                }
                catch (System.Exception x)
                {
                    Logger.Error(x);
                }
        }

        protected override void ping()
        {
            var s = new Transport.Serializer();
            var m = new Transport.Trading.Ping();
            m.Serialize(s);
            this.Send(s);
        }

        protected override void receive(Object ignored, Transfer transfer)
        {
            byte[] buffer = transfer.Buffer;
            int offset = transfer.Offset;
            // A failed transfer becomes a locally built Exception message, whose CanRetry is true.
            Transport.Trading.Message m = transfer.Exception == null
                ? Transport.Trading.Message.Deserialize(buffer, offset)
                : new Transport.Trading.Exception();
            _receive(m);
        }

        private void _receive(Transport.Trading.Message message)
        {
            Context context = _context;
            if (context == null || message == null)
                return;
            switch (message.TypeId)
            {
                case TypeId.order_msgidmap:
                    {
                        var r = message as Transport.Trading.OrderReceipt;
                        // A receipt with no matching message id is logged and dropped.
                        IOrder order = _messageIdOrderMap.Remove(message.MessageId);
                        if (order == null)
                        {
                            Logger.Error("no order for " + message);
                            break;
                        }
                        order.Id = r.Id;
                        context.add(order);
                        Logger.Info("placed " + order);
                    }
                    break;

                case TypeId.order_pending:
                case TypeId.order_opened:
                case TypeId.order_modify_pending:
                case TypeId.order_modified:
                case TypeId.order_canceled:
                case TypeId.order_busted:
                case TypeId.order_invalid:
                case TypeId.order_fail:
                case TypeId.order_reject:
                case TypeId.order_modify_invalid:
                case TypeId.order_modify_fail:
                case TypeId.order_modify_reject:
                case TypeId.order_cancel_pending:
                case TypeId.order_cancel_reject:

                case TypeId.position_report:
                case TypeId.fill_report:
                case TypeId.balance_report:

                case TypeId.order_report:
                case TypeId.position_replay:
                case TypeId.balance_replay:
                case TypeId.order_replay:
                case TypeId.order_eor:
                    // Messages counts account events and pings received.
                    ++Messages;
                    context.onAccountEvent(message);
                    break;

                case TypeId.exception:
                    Logger.Error(message);
                    // Server exception messages are logged and reported as a connect error.
                    OnConnectError(message);
                    break;

                case TypeId.session:
                    // Unless the replay filter is selected, the session message hands this
                    // connection to the session's monitoring.
                    if (context.selected(EventFilters.Replay) == false)
                        context.Account.Session.monitorConnection(this, true);
                    break;

                case TypeId.ping:
                    ++Messages;
                    break;
            }
        }

        private MessageIdOrderMap _messageIdOrderMap = new MessageIdOrderMap();

        /// <summary>
        /// Lock-guarded list pairing message ids with placed orders. Remove takes the first
        /// matching entry and returns its order, or null when none matches.
        /// </summary>
        class MessageIdOrderMap
        {
            public void Add(MessageId id, IOrder order)
            {
                lock (_cache)
                    _cache.Add(new Entry(id, order));
            }
            public IOrder Remove(MessageId id)
            {
                Entry entry;
                lock (_cache)
                    entry = _cache.Remove(e => e.MessageId == id);
                return entry == null ? null : entry.Order;
            }

            private Cache<Entry> _cache = new Cache<Entry>();

            private class Entry
            {
                public MessageId MessageId { get; private set; }
                public IOrder Order { get; private set; }
                public Entry(MessageId messageId, IOrder order)
                {
                    MessageId = messageId;
                    Order = order;
                }
            }
        }

        private Context _context;
        /// <summary>
        /// Last message id issued.
        /// </summary>
        private MessageId _messageId;
        private readonly object _messageIdLock = new object();

        private MessageId nextMessageId()
        {
            // Increments and stores under one lock, so concurrent callers never share an id.
            lock (_messageIdLock)
                return _messageId = ++_messageId;
        }
    }
}
