// Stand-in for the ElnoRio broker's servers (control, trading and market-data channels), which
// cannot be had here. It speaks the wire protocol of the ElnoRio library (009) with the library's
// own Serializer and message headers, keeps its world (users, accounts, instruments, book) in a
// small data file, and computes every reply from the request: orders fill against the book by a
// plain rule, positions and balances follow from the fills.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using ElnoRio.Transport;
using ElnoRio.Trading;
using C = ElnoRio.Transport.Control.Message;
using T = ElnoRio.Transport.Trading.Message;
using F = ElnoRio.Transport.MarketData.Message;
using OrderStatus = ElnoRio.OrderStatus;
using ServerStatus = ElnoRio.Server.OrderStatus;
using Reason = ElnoRio.Server.Reason;

namespace ElnoRioServer
{
    public class Account { public uint Id; public string User, Code, Type; public ushort Currency; public double Cash; }
    public class Instrument
    {
        public uint Id; public string Symbol, Product, Description; public byte Exchange; public uint Precision, Tick;
        public ulong PointValue; public ushort Currency; public byte Type;
        public List<int[]> Bids = new List<int[]>(), Asks = new List<int[]>();
        public int Last, LastSize, Open, High, Low, Settlement; public long Volume;
        public double Scale { get { return Math.Pow(10, Precision); } }
    }
    public class Position { public uint Account, Instrument; public int Size; public double Average, Closed; }
    public class Order
    {
        public ulong Id, Parent; public uint Account, Instrument, Quantity, Filled, License, LegType, Subtypes;
        public int Limit, Trigger, SyntheticId, AverageFill; public byte Type, Side, Duration;
        public Server.Status Status; public string Message = "";
        public List<long[]> Fills = new List<long[]>();     // quantity, price, execution number of each fill
        public uint Open { get { return Status == Server.Status.Open ? Quantity - Filled : 0; } }
    }

    /// <summary>
    /// The world read from the data file, with the positions carried from earlier days.
    /// </summary>
    public class World
    {
        public Dictionary<string, string> Users = new Dictionary<string, string>();
        public List<Account> Accounts = new List<Account>();
        public List<Instrument> Instruments = new List<Instrument>();
        public List<Position> Positions = new List<Position>();

        public World(string path)
        {
            foreach (var line in File.ReadAllLines(path))
            {
                var w = line.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                if (w.Length == 0 || w[0].StartsWith("#")) continue;
                Func<int, int> i = n => int.Parse(w[n]);
                var instrument = w.Length > 1 ? Instruments.Find(x => x.Id.ToString() == w[1]) : null;
                switch (w[0])
                {
                    case "user": Users[w[1]] = w[2]; break;
                    case "account": Accounts.Add(new Account { Id = uint.Parse(w[1]), User = w[2], Code = w[3], Type = w[4], Currency = ushort.Parse(w[5]), Cash = double.Parse(w[6]) }); break;
                    case "instrument":
                        Instruments.Add(new Instrument { Id = uint.Parse(w[1]), Symbol = w[2], Exchange = byte.Parse(w[3]), Precision = uint.Parse(w[4]), Tick = uint.Parse(w[5]),
                            PointValue = ulong.Parse(w[6]), Currency = ushort.Parse(w[7]), Type = byte.Parse(w[8]), Product = w[9], Description = string.Join(" ", w.Skip(10)) });
                        break;
                    case "bid": instrument.Bids.Add(new[] { i(2), i(3) }); break;
                    case "ask": instrument.Asks.Add(new[] { i(2), i(3) }); break;
                    case "last": instrument.Last = i(2); instrument.LastSize = i(3); instrument.Volume = long.Parse(w[4]); break;
                    case "session": instrument.Open = i(2); instrument.High = i(3); instrument.Low = i(4); instrument.Settlement = i(5); break;
                    case "position":
                        Positions.Add(new Position { Account = uint.Parse(w[1]), Instrument = uint.Parse(w[2]), Size = i(3),
                            Average = i(4) / Instruments.Find(x => x.Id.ToString() == w[2]).Scale });
                        break;
                }
            }
        }
    }

    /// <summary>
    /// One client connection on one channel: reads whole frames and writes frames under a lock.
    /// </summary>
    public class Link
    {
        public TcpClient Client; public NetworkStream Stream; public int HeaderLength;
        public string User, Nonce; public uint Account; public uint Instrument; public uint Flags;
        public Link(TcpClient client, int headerLength) { Client = client; Stream = client.GetStream(); HeaderLength = headerLength; }

        public byte[] Read()
        {
            var header = _read(HeaderLength);
            if (header == null) return null;
            var body = _read(BitConverter.ToUInt16(header, 0));
            return body == null ? null : header.Concat(body).ToArray();
        }

        public void Write(Serializer s)
        {
            try { lock (this) Stream.Write(s.Buffer, 0, s.Offset); }
            catch (Exception) { Close(); }
        }

        public void Close() { try { Client.Close(); } catch (Exception) { } }

        byte[] _read(int length)
        {
            var buffer = new byte[length];
            for (int n = 0, r; n < length; n += r)
                if ((r = Stream.Read(buffer, n, length - n)) <= 0) return null;
            return buffer;
        }
    }

    public class Server : IDisposable
    {
        public enum Status { Pending, Open, Filled, Canceled, Rejected }

        public World World { get; private set; }
        public int ControlPort { get { return ((IPEndPoint)_listeners[0].LocalEndpoint).Port; } }
        public int TradingPort { get { return ((IPEndPoint)_listeners[1].LocalEndpoint).Port; } }
        public int FeedPort { get { return ((IPEndPoint)_listeners[2].LocalEndpoint).Port; } }

        public Server(string worldPath, int controlPort = 0, int tradingPort = 0, int feedPort = 0)
        {
            World = new World(worldPath);
            _positions.AddRange(World.Positions);
            // Each listener binds to loopback only, and a port of 0 lets the system choose a free
            // port, which ControlPort, TradingPort and FeedPort then report; the broker's own
            // servers are reached over the network, not only from the local machine.
            _listeners = new[] { controlPort, tradingPort, feedPort }.Select(p => new TcpListener(IPAddress.Loopback, p)).ToArray();
            var handlers = new Action<Link, byte[]>[] { _control, _trading, _feed };
            var headers = new[] { 8, 8, 4 };
            for (int n = 0; n < 3; n++)
            {
                var listener = _listeners[n]; var handler = handlers[n]; var header = headers[n];
                listener.Start();
                _thread(() => { while (true) { var link = new Link(listener.AcceptTcpClient(), header); _thread(() => _serve(link, handler)); } });
            }
        }

        public void Dispose()
        {
            foreach (var l in _listeners) l.Stop();
            lock (_links) foreach (var link in _links) link.Close();
        }

        /// <summary>
        /// Closes every trading link, as a server restart would.
        /// </summary>
        public void DropTrading()
        {
            lock (_links) foreach (var link in _links.Where(l => l.Account != 0)) link.Close();
        }

        static void _thread(ThreadStart start) { new Thread(() => { try { start(); } catch (Exception) { } }) { IsBackground = true }.Start(); }

        void _serve(Link link, Action<Link, byte[]> handler)
        {
            lock (_links) _links.Add(link);
            try { for (byte[] frame; (frame = link.Read()) != null;) lock (this) handler(link, frame); }
            catch (IOException) { }
            catch (ObjectDisposedException) { }
            lock (_links) _links.Remove(link);
            link.Close();
        }

        // ---------------------------------------------------------------- framing

        static Serializer _body() { var s = new Serializer(); s.Offset = 8; return s; }

        static void _send(Link link, TypeId typeId, MessageId mid, Serializer s, bool trading)
        {
            if (trading) new T.Header(s.Offset, typeId, mid).Serialize(s.Buffer);
            else new C.Header(s.Offset, typeId, mid).Serialize(s.Buffer);
            link.Write(s);
        }

        static void _exception(Link link, string message, bool trading)
        {
            var s = _body(); s.Serialize(0u); s.Serialize(message);
            _send(link, TypeId.exception, default(MessageId), s, trading);
        }

        static string _hex(byte[] bytes) { return string.Concat(bytes.Select(b => b.ToString("x2"))); }
        static string _sha1(string text) { using (var sha = SHA1.Create()) return _hex(sha.ComputeHash(Encoding.ASCII.GetBytes(text))); }
        static void _money(Serializer s, double value) { s.Serialize((ulong)(long)Math.Round(value * 1e8)); }
        static int _today { get { var d = DateTime.UtcNow.AddHours(-6); return d.Year * 10000 + d.Month * 100 + d.Day; } }

        // ---------------------------------------------------------------- control

        void _control(Link link, byte[] frame)
        {
            var s = new Serializer(frame, 0);
            var header = new C.Header(s);
            string user, password, uuid;
            switch ((TypeId)header.TypeId)
            {
                case TypeId.auth:
                    s.Deserialize(out user); s.Deserialize(out password); s.Deserialize(out uuid);
                    string known;
                    if (!World.Users.TryGetValue(user, out known) || known != password) { _exception(link, "invalid user name or password", false); return; }
                    if (string.IsNullOrEmpty(uuid)) uuid = Guid.NewGuid().ToString();
                    var key = _hex(Guid.NewGuid().ToByteArray());
                    _sessions[uuid] = key;
                    link.User = user;
                    var accounts = World.Accounts.FindAll(a => a.User == user);
                    var reply = _body(); reply.Serialize(uuid); reply.Serialize(key); reply.Serialize((uint)accounts.Count);
                    _send(link, TypeId.session, header.MessageId, reply, false);
                    foreach (var a in accounts)
                    {
                        var d = _body();
                        d.Serialize(a.Id); d.Serialize((ushort)0); d.Serialize((ushort)0); d.Serialize((ushort)0); d.Serialize(a.Currency);
                        d.Serialize(a.Code); d.Serialize("");
                        for (int n = 0; n < 5; n++) d.Serialize(0u);
                        d.Serialize(0ul);
                        for (int n = 0; n < 4; n++) d.Serialize("");
                        d.Serialize("{\"account_type\":\"" + a.Type + "\"}");
                        _send(link, TypeId.def_account, default(MessageId), d, false);
                    }
                    break;
                case TypeId.find_instrument:
                    string symbol; s.Deserialize(out symbol);
                    _defInstrument(link, header.MessageId, World.Instruments.Find(i => i.Symbol == symbol), symbol);
                    break;
                case TypeId.get_instrument:
                    uint id; s.Deserialize(out id);
                    _defInstrument(link, header.MessageId, World.Instruments.Find(i => i.Id == id), "");
                    break;
                case TypeId.ping:
                    _send(link, TypeId.ping, default(MessageId), _body(), false);
                    break;
            }
        }

        void _defInstrument(Link link, MessageId mid, Instrument i, string symbol)
        {
            var s = _body();
            s.Serialize(i == null ? 0u : i.Id); s.Serialize(i == null ? symbol : i.Symbol);
            s.Serialize(i == null ? (byte)0 : i.Exchange); s.Serialize(i == null ? 0u : i.Precision);
            s.Serialize(i == null ? "" : i.Product); s.Serialize(i == null ? "" : i.Description);
            s.Serialize(i == null ? 0u : i.Tick); s.Serialize(i == null ? 0ul : i.PointValue);
            s.Serialize(i == null ? (ushort)0 : i.Currency); s.Serialize(0u);
            s.Serialize(i == null ? (byte)0 : i.Type); s.Serialize((byte)0);
            _send(link, TypeId.def_instrument, mid, s, false);
        }

        // ---------------------------------------------------------------- trading

        void _trading(Link link, byte[] frame)
        {
            var s = new Serializer(frame, 0);
            var header = new T.Header(s);
            var mid = header.MessageId;
            switch ((TypeId)header.TypeId)
            {
                case TypeId.init:
                    string user, password, text, uuid; ulong build; uint accountId, filters;
                    s.Deserialize(out user); s.Deserialize(out password);
                    for (int n = 0; n < 4; n++) s.Deserialize(out text);
                    s.Deserialize(out build); s.Deserialize(out uuid); s.Deserialize(out accountId); s.Deserialize(out filters);
                    string known;
                    var account = World.Accounts.Find(a => a.Id == accountId && a.User == user);
                    if (!World.Users.TryGetValue(user, out known) || known != password || account == null || !_sessions.ContainsKey(uuid))
                    {
                        _exception(link, "not authorized for account " + accountId, true);
                        return;
                    }
                    link.User = user; link.Account = accountId;
                    _send(link, TypeId.session, mid, _body(), true);
                    if ((filters & (uint)EventFilters.Replay) == 0) return;
                    _balance(link, account, TypeId.balance_replay);
                    foreach (var p in _positions.Where(p => p.Account == accountId)) _position(link, p, TypeId.position_replay);
                    // each order as it stands, once with each fill it had (once with none if it has none)
                    foreach (var o in _orders.Where(o => o.Account == accountId))
                        foreach (var f in o.Fills.DefaultIfEmpty(new long[3]))
                            _order(new[] { link }, o, TypeId.order_replay, (int)f[0], (int)f[1], f[2] == 0 ? "" : "E" + f[2]);
                    _send(link, TypeId.order_eor, default(MessageId), _body(), true);
                    break;
                case TypeId.place_order:
                case TypeId.modify_order:
                    _request(link, (TypeId)header.TypeId, mid, s);
                    break;
                case TypeId.cancel_order:
                    uint account2, instrument; ulong orderId;
                    s.Deserialize(out account2); s.Deserialize(out orderId); s.Deserialize(out instrument);
                    var order = _orders.Find(o => o.Id == orderId && o.Account == link.Account);
                    if (order == null || order.Status != Status.Open) { _reject(link, order, orderId, TypeId.order_cancel_reject, ErrorCode.OrderUnknown, "order unknown or complete"); return; }
                    foreach (var leg in _group(order)) _cancel(leg);
                    break;
                case TypeId.flatten_position:
                    uint account3, instrument3; ulong zero;
                    s.Deserialize(out account3); s.Deserialize(out zero); s.Deserialize(out instrument3);
                    var position = _positions.Find(p => p.Account == link.Account && p.Instrument == instrument3);
                    if (position == null || position.Size == 0) return;
                    var flat = new Order { Id = ++_orderId, Account = link.Account, Instrument = instrument3, Quantity = (uint)Math.Abs(position.Size),
                        Type = 1, Side = (byte)(position.Size > 0 ? 2 : 1), Duration = 2, Status = Status.Open };
                    _orders.Add(flat);
                    _match(flat);
                    break;
                case TypeId.ping:
                    _send(link, TypeId.ping, default(MessageId), _body(), true);
                    break;
                case TypeId.close:
                    link.Close();
                    break;
            }
        }

        void _request(Link link, TypeId typeId, MessageId mid, Serializer s)
        {
            ulong uuid, orderId, parentId, sessionId; uint instrumentId, accountId, userId, quantity, minQty, maxShow, subtypes, license, legType;
            int limit, trigger, syntheticId; byte type, side, duration, route;
            s.Deserialize(out uuid); s.Deserialize(out orderId); s.Deserialize(out parentId); s.Deserialize(out sessionId);
            s.Deserialize(out instrumentId); s.Deserialize(out accountId); s.Deserialize(out userId); s.Deserialize(out quantity);
            s.Deserialize(out limit); s.Deserialize(out trigger); s.Deserialize(out minQty); s.Deserialize(out maxShow);
            s.Deserialize(out subtypes); s.Deserialize(out type); s.Deserialize(out side); s.Deserialize(out duration);
            s.Deserialize(out route); s.Deserialize(out license);
            string tag; s.Deserialize(out tag); s.Deserialize(out tag); s.Deserialize(out tag);
            byte peg; double offset; s.Deserialize(out peg); s.Deserialize(out offset);
            s.Deserialize(out legType); s.Deserialize(out syntheticId);
            var instrument = World.Instruments.Find(i => i.Id == instrumentId);
            var error = ErrorCode.None; string message = "";
            Func<int, bool> offTick = p => instrument != null && p % (int)instrument.Tick != 0;
            if (accountId != link.Account) { error = ErrorCode.AccountInvalid; message = "account " + accountId; }
            else if (instrument == null) { error = ErrorCode.InstrumentInvalid; message = "instrument " + instrumentId; }
            else if (quantity == 0) { error = ErrorCode.SizeInvalid; message = "quantity 0"; }
            else if (duration < 1 || duration > 3) { error = ErrorCode.DurationInvalid; message = "duration " + duration; }
            else if (offTick(limit) || offTick(trigger)) { error = ErrorCode.PriceInvalid; message = "price off the tick grid"; }
            if (typeId == TypeId.modify_order)
            {
                var order = _orders.Find(o => o.Id == orderId && o.Account == link.Account);
                if (order == null || order.Status != Status.Open) { error = ErrorCode.OrderUnknown; message = "order unknown or complete"; }
                if (error != ErrorCode.None) { _reject(link, order, orderId, TypeId.order_modify_reject, error, message); return; }
                _order(_accountLinks(order.Account), order, TypeId.order_modify_pending, 0, 0, "");
                order.Quantity = Math.Max(quantity, order.Filled); order.Limit = limit; order.Trigger = trigger;
                _order(_accountLinks(order.Account), order, TypeId.order_modified, 0, 0, "");
                _match(order);
                return;
            }
            var placed = new Order { Id = ++_orderId, Account = accountId, Instrument = instrumentId, Quantity = quantity, Limit = limit, Trigger = trigger,
                Type = type, Side = side, Duration = duration, License = license, Subtypes = subtypes, LegType = legType, SyntheticId = syntheticId };
            if (legType != 0)
            {
                var key = accountId + "/" + syntheticId;
                if (!_groups.TryGetValue(key, out placed.Parent)) _groups[key] = placed.Parent = ++_orderId;
            }
            var receipt = _body(); receipt.Serialize(placed.Id);
            _send(link, TypeId.order_msgidmap, mid, receipt, true);
            _orders.Add(placed);
            if (error != ErrorCode.None) { placed.Status = Status.Rejected; placed.Message = message; _reject(link, placed, placed.Id, TypeId.order_reject, error, message); return; }
            _order(_accountLinks(accountId), placed, TypeId.order_pending, 0, 0, "");
            placed.Status = Status.Open;
            _order(_accountLinks(accountId), placed, TypeId.order_opened, 0, 0, "");
            _match(placed);
        }

        /// <summary>
        /// The plain rule: a buy whose limit (or market) reaches the best ask fills its open
        /// quantity at that ask, a sell likewise against the best bid; stops act once the last
        /// trade reaches the trigger. A fill cancels the other legs of its OCA group.
        /// </summary>
        void _match(Order order)
        {
            var i = World.Instruments.Find(x => x.Id == order.Instrument);
            bool buy = order.Side == 1;
            if (order.Type >= 3 && (buy ? i.Last < order.Trigger : i.Last > order.Trigger)) return;
            var book = buy ? i.Asks : i.Bids;
            if (order.Open == 0 || book.Count == 0) return;
            int price = book[0][0];
            if ((order.Type == 2 || order.Type == 4) && (buy ? order.Limit < price : order.Limit > price)) return;
            // The whole open quantity fills at once at the best price, whatever size that level
            // shows, and the book itself is left unchanged, so one price can fill any number of
            // orders; a real market fills only against the size on offer and uses it up.
            int quantity = (int)order.Open;
            order.AverageFill = (int)((order.AverageFill * (long)order.Filled + price * (long)quantity) / (order.Filled + quantity));
            order.Filled += (uint)quantity;
            if (order.Open == 0) order.Status = Status.Filled;
            i.Last = price; i.LastSize = quantity; i.Volume += quantity;
            i.High = Math.Max(i.High, price); i.Low = Math.Min(i.Low, price);
            var links = _accountLinks(order.Account);
            order.Fills.Add(new long[] { quantity, price, ++_executionId });
            _order(links, order, TypeId.fill_report, quantity, price, "E" + _executionId);
            var account = World.Accounts.Find(a => a.Id == order.Account);
            var position = _positions.Find(p => p.Account == order.Account && p.Instrument == order.Instrument);
            if (position == null) _positions.Add(position = new Position { Account = order.Account, Instrument = order.Instrument });
            int signed = buy ? quantity : -quantity;
            double fill = price / i.Scale;
            if (position.Size != 0 && Math.Sign(position.Size) != Math.Sign(signed))
            {
                int closing = Math.Min(Math.Abs(signed), Math.Abs(position.Size));
                double pl = (fill - position.Average) * closing * Math.Sign(position.Size) * i.PointValue;
                position.Closed += pl; account.Cash += pl;
            }
            int size = position.Size + signed;
            if (size == 0) position.Average = 0;
            else if (Math.Sign(size) != Math.Sign(position.Size)) position.Average = fill;
            else if (Math.Abs(size) > Math.Abs(position.Size)) position.Average = (position.Average * position.Size + fill * signed) / size;
            position.Size = size;
            foreach (var link in links) { _position(link, position, TypeId.position_report); _balance(link, account, TypeId.balance_report); }
            foreach (var leg in _group(order).Where(o => o != order && o.Status == Status.Open)) _cancel(leg);
            _tick(i, TypeId.tick_trade, price, quantity, 0);
            _tick(i, TypeId.tick_volume, price, (int)i.Volume, 0);
        }

        IEnumerable<Order> _group(Order order)
        {
            return order.Parent == 0 ? new[] { order } : _orders.Where(o => o.Parent == order.Parent).ToArray();
        }

        void _cancel(Order order)
        {
            if (order.Status != Status.Open) return;
            var links = _accountLinks(order.Account);
            _order(links, order, TypeId.order_cancel_pending, 0, 0, "");
            order.Status = Status.Canceled;
            _order(links, order, TypeId.order_canceled, 0, 0, "");
        }

        void _reject(Link link, Order order, ulong orderId, TypeId typeId, ErrorCode error, string message)
        {
            var o = order ?? new Order { Id = orderId, Account = link.Account };
            _order(new[] { link }, o, typeId, 0, 0, "", error, message);
        }

        Link[] _accountLinks(uint account)
        {
            lock (_links) return _links.Where(l => l.Account == account).ToArray();
        }

        void _order(IEnumerable<Link> links, Order o, TypeId typeId, int fillQuantity, int fillPrice, string execId, ErrorCode error = ErrorCode.None, string message = null)
        {
            var i = World.Instruments.Find(x => x.Id == o.Instrument);
            var now = DateTime.UtcNow - new DateTime(1970, 1, 1);
            var serverStatus = o.Status == Status.Open ? ServerStatus.Open : o.Status == Status.Pending ? ServerStatus.Pending : ServerStatus.Complete;
            var reason = o.Status == Status.Filled ? Reason.Filled : o.Status == Status.Canceled ? Reason.Canceled : o.Status == Status.Rejected ? Reason.Rejected
                : o.Filled > 0 ? Reason.Partial : Reason.None;
            var status = o.Status == Status.Filled ? OrderStatus.Filled : o.Status == Status.Canceled ? OrderStatus.Canceled : o.Status == Status.Rejected ? OrderStatus.Rejected
                : o.Filled > 0 ? OrderStatus.PartiallyFilled : OrderStatus.New;
            var s = _body();
            s.Serialize(0ul); s.Serialize(o.Id); s.Serialize(o.Id); s.Serialize(o.Parent); s.Serialize(o.Id); s.Serialize((ushort)0);
            s.Serialize(o.Account); s.Serialize(o.Instrument); s.Serialize(0ul); s.Serialize(0u); s.Serialize((byte)0); s.Serialize((byte)0);
            s.Serialize("X" + o.Id); s.Serialize(execId); s.Serialize((ulong)now.TotalSeconds); s.Serialize((ulong)(now.Ticks / 10 % 1000000));
            s.Serialize(o.Type); s.Serialize(o.Side); s.Serialize(o.Duration); s.Serialize((byte)0);
            s.Serialize(serverStatus); s.Serialize(reason); s.Serialize(status); s.Serialize((byte)0); s.Serialize((byte)0);
            s.Serialize(fillQuantity); s.Serialize(fillPrice);
            foreach (var q in new[] { o.Quantity, o.Open, o.Filled, o.Status == Status.Rejected ? o.Quantity : 0u, 0u, 0u, 0u, 0u, 0u }) s.Serialize(q);
            s.Serialize(o.Limit); s.Serialize(o.Trigger); _money(s, i == null ? 0 : o.AverageFill / i.Scale);
            s.Serialize(o.Subtypes); s.Serialize(o.License); s.Serialize(error);
            s.Serialize(message ?? o.Message); s.Serialize(""); s.Serialize(""); s.Serialize("");
            _money(s, 0); _money(s, 0); s.Serialize(_today); s.Serialize((byte)0); s.Serialize(o.LegType); s.Serialize("");
            foreach (var link in links) _send(link, typeId, default(MessageId), s, true);
        }

        void _position(Link link, Position p, TypeId typeId)
        {
            double open = _openPL(p);
            var s = _body();
            s.Serialize(p.Account); s.Serialize(p.Instrument); _money(s, p.Average); s.Serialize(p.Size);
            _money(s, open); _money(s, p.Closed); _money(s, open); _money(s, p.Closed); s.Serialize(1.0);
            s.Serialize(_working(p, 1)); s.Serialize(_working(p, 2));
            for (int n = 0; n < 3; n++) _money(s, 0);
            s.Serialize(0); s.Serialize(0);
            for (int n = 0; n < 4; n++) _money(s, 0);
            s.Serialize(0u);
            _send(link, typeId, default(MessageId), s, true);
        }

        /// <summary>
        /// Open profit of the position at the instrument's last trade.
        /// </summary>
        double _openPL(Position p)
        {
            var i = World.Instruments.Find(x => x.Id == p.Instrument);
            return (i.Last / i.Scale - p.Average) * p.Size * i.PointValue;
        }

        int _working(Position p, byte side)
        {
            return (int)_orders.Where(o => o.Account == p.Account && o.Instrument == p.Instrument && o.Side == side).Sum(o => o.Open);
        }

        void _balance(Link link, Account a, TypeId typeId)
        {
            var positions = _positions.Where(p => p.Account == a.Id).ToList();
            double open = positions.Sum(p => _openPL(p));
            double closed = positions.Sum(p => p.Closed);
            var s = _body();
            s.Serialize(a.Currency); s.Serialize((ushort)0);
            foreach (var m in new[] { a.Cash + open, a.Cash, 0, open, closed, 0, 0, a.Cash + open, open, 0, 0, closed + open, 0 }) _money(s, m);
            s.Serialize(positions.Sum(p => p.Size)); s.Serialize(positions.Count(p => p.Size != 0)); s.Serialize(a.Currency); s.Serialize(1.0);
            _send(link, typeId, default(MessageId), s, true);
        }

        // ---------------------------------------------------------------- market data

        void _feed(Link link, byte[] frame)
        {
            var s = new Serializer(frame, 0);
            var header = new F.Header(s);
            switch ((TypeId)header.TypeId)
            {
                case TypeId.init:
                    var nonce = _hex(Guid.NewGuid().ToByteArray()) + _hex(Guid.NewGuid().ToByteArray()).Substring(0, 8);
                    link.Nonce = nonce;
                    var n = new Serializer(); n.Offset = F.Header.Length; n.Serialize(Encoding.ASCII.GetBytes(nonce));
                    _sendFeed(link, TypeId.nonce, n);
                    break;
                case TypeId.auth:
                    var uuid = Encoding.ASCII.GetString(s.Deserialize(header.MessageBodyLength - 48));
                    var digest = Encoding.ASCII.GetString(s.Deserialize(40));
                    uint id = BitConverter.ToUInt32(s.Deserialize(4), 0), flags = BitConverter.ToUInt32(s.Deserialize(4), 0);
                    string key;
                    var i = World.Instruments.Find(x => x.Id == id);
                    bool ok = _sessions.TryGetValue(uuid, out key) && digest == _sha1(_sha1(uuid) + ":" + link.Nonce + ":" + _sha1(key)) && i != null;
                    var status = new Serializer(); status.Offset = F.Header.Length; status.Serialize(0u);
                    var text = ok ? "ok" : "authentication failed";
                    status.Serialize(BitConverter.GetBytes((ushort)text.Length)); status.Serialize(Encoding.ASCII.GetBytes(text));
                    _sendFeed(link, ok ? TypeId.ok : TypeId.exception, status);
                    if (!ok) return;
                    link.Instrument = id; link.Flags = flags;
                    _snapshot(link, i);
                    break;
                case TypeId.ping:
                    var p = new Serializer(); p.Offset = F.Header.Length;
                    _sendFeed(link, TypeId.ping, p);
                    break;
                case TypeId.close:
                    link.Close();
                    break;
            }
        }

        static void _sendFeed(Link link, TypeId typeId, Serializer s)
        {
            new F.Header(s.Offset, typeId).Serialize(s.Buffer);
            link.Write(s);
        }

        /// <summary>
        /// The book, best prices, last trade and session values of the instrument, each sent
        /// when the link's filter asks for it (Book 1, Best 2, Trade 4, OCS 8, Extreme 16,
        /// Volume 32).
        /// </summary>
        void _snapshot(Link link, Instrument i)
        {
            var f = link.Flags; var to = new[] { link };
            if ((f & 1) != 0)
            {
                _tick(i, TypeId.tick_mode, 0, 0, 0, to);
                _tick(i, TypeId.tick_mode, 0, _today, 1, to);
                foreach (var b in i.Bids) _tick(i, TypeId.tick_bid, b[0], b[1], 0, to);
                foreach (var a in i.Asks) _tick(i, TypeId.tick_ask, a[0], a[1], 0, to);
            }
            if ((f & 2) != 0 && i.Bids.Count > 0) _tick(i, TypeId.tick_best_bid, i.Bids[0][0], i.Bids[0][1], 0, to);
            if ((f & 2) != 0 && i.Asks.Count > 0) _tick(i, TypeId.tick_best_ask, i.Asks[0][0], i.Asks[0][1], 0, to);
            if ((f & 4) != 0) _tick(i, TypeId.tick_trade, i.Last, i.LastSize, 0, to);
            if ((f & 8) != 0) { _tick(i, TypeId.tick_open, i.Open, 0, 0, to); _tick(i, TypeId.tick_settlement, i.Settlement, _today, 0, to); }
            if ((f & 16) != 0) { _tick(i, TypeId.tick_high, i.High, 0, 0, to); _tick(i, TypeId.tick_low, i.Low, 0, 0, to); }
            if ((f & 32) != 0) _tick(i, TypeId.tick_volume, i.Last, (int)i.Volume, 0, to);
        }

        void _tick(Instrument i, TypeId typeId, int price, int size, uint flags, Link[] to = null)
        {
            if (to == null) lock (_links) to = _links.Where(l => l.Instrument == i.Id).ToArray();
            var now = DateTime.UtcNow - new DateTime(1970, 1, 1);
            var s = new Serializer(); s.Offset = F.Header.Length;
            foreach (var v in new[] { BitConverter.GetBytes(price), BitConverter.GetBytes(size), BitConverter.GetBytes((uint)now.TotalSeconds),
                                      BitConverter.GetBytes((uint)(now.Ticks / 10 % 1000000)), BitConverter.GetBytes(flags) }) s.Serialize(v);
            foreach (var link in to) _sendFeed(link, typeId, s);
        }

        TcpListener[] _listeners;
        List<Link> _links = new List<Link>();
        Dictionary<string, string> _sessions = new Dictionary<string, string>();
        Dictionary<string, ulong> _groups = new Dictionary<string, ulong>();
        List<Order> _orders = new List<Order>();
        List<Position> _positions = new List<Position>();
        ulong _orderId = 7000; long _executionId;
    }
}
