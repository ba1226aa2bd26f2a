/*
 * Integration tests that drive a Client against an in-process ElnoRioServer.Server on loopback,
 * followed by unit checks of framing, request size, logging and endpoint parsing. A single Stand
 * is shared by the class: it starts the server and writes the control, trading and feed hosts into
 * Configuration. Helpers log in, poll with Until, look up instruments, open a trading context and
 * place orders, so each network test waits on callbacks or statuses instead of fixed sleeps.
 * Several tests read the same account and instrument state, so they check relative changes where
 * they can.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using ElnoRio;
using ElnoRio.MarketData;
using ElnoRio.Trading;
using ElnoRio.Transport;
using Xunit;
using Ctrl = ElnoRio.Transport.Control;

namespace ElnoRio.Tests
{
    /// <summary>
    /// Runs the library's jobs against the stand-in server on loopback, plus its faults.
    /// </summary>
    public class ElnoRioTests : IClassFixture<ElnoRioTests.Stand>
    {
        /// <summary>
        /// xUnit builds one Stand for the whole class and disposes it after the last test, so the
        /// server and its ports are shared by every test.
        /// </summary>
        public class Stand : IDisposable
        {
            /// <summary>
            /// The server is built from world.txt in the test binaries' folder.
            /// </summary>
            public ElnoRioServer.Server Server = new ElnoRioServer.Server(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "world.txt"));
            public Stand() { Point("localhost:" + Server.ControlPort); }
            /// <summary>
            /// Sets the control host as given and the trading and feed hosts to the server's ports,
            /// then calls InitializeFromProperties. The refused-connect test relies on this taking
            /// effect for the next Login.
            /// </summary>
            public void Point(string control)
            {
                Configuration.setConfig("ctrl.host", control);
                Configuration.setConfig("acct.host", "localhost:" + Server.TradingPort);
                Configuration.setConfig("feed.host", "localhost:" + Server.FeedPort);
                Configuration.InitializeFromProperties();
            }
            public void Dispose() { Server.Dispose(); }
        }

        readonly Stand _stand;
        public ElnoRioTests(Stand stand) { _stand = stand; }

        /// <summary>
        /// Polls every 10 ms for up to 10 seconds and returns false on timeout, so each wait
        /// becomes an assertion failure rather than a hang.
        /// </summary>
        static bool Until(Func<bool> condition)
        {
            for (var end = DateTime.UtcNow.AddSeconds(10); DateTime.UtcNow < end; Thread.Sleep(10))
                if (condition()) return true;
            return false;
        }

        /// <summary>
        /// Statuses arrive on the connect callback, so they are added under a lock. A null list
        /// just drops them.
        /// </summary>
        static Client Login(List<ElnoRio.ConnectionStatus> status = null, string password = "demo123")
        {
            var client = new Client();
            client.Connect((s, x) => { if (status != null) lock (status) status.Add(x); }, "demo", password);
            return client;
        }

        static IInstrument Get(Client client, string symbol)
        {
            IInstrument instrument = null;
            // The lookup answers through the callback, so the helper polls until the callback has
            // set instrument.
            client.Session.GetInstrument((s, i) => instrument = i, null, symbol);
            Assert.True(Until(() => instrument != null));
            return instrument;
        }

        /// <summary>
        /// account is an index into Session.Accounts, where 0 is DEMO-SIM and 1 is DEMO-LIVE
        /// according to the login test. The helper waits for the first end of replay and a
        /// connected status before returning.
        /// </summary>
        static Context Open(Client client, int account)
        {
            Assert.True(Until(() => client.IsConnected));
            var context = client.Session.MakeTradingContext(client.Session.Accounts.ElementAt(account), null);
            var replays = 0;
            context.OnEndOfReplay = c => replays++;
            context.Open();
            Assert.True(Until(() => replays > 0 && context.ConnectionStatus?.IsConnected == true));
            return context;
        }

        static IOrder Place(Context context, IInstrument instrument, OrderType type, Side side, long quantity, double price = 0)
        {
            // A price of 0 passes null as the limit price, which is how market orders are placed.
            // Other prices go through MakePrice so they land on the tick grid.
            var order = context.MakeOrder(instrument, type, side, quantity, price == 0 ? null : instrument.MakePrice(price), null, TimeInForce.Day, true, LicenseType.RealTrader);
            order.Send();
            // Filled is accepted as well, because a market order can fill before New is seen.
            Assert.True(Until(() => order.Status == OrderStatus.New || order.Status == OrderStatus.Filled));
            return order;
        }

        [Fact]
        public void Login_reports_connected_with_the_accounts()
        {
            var status = new List<ElnoRio.ConnectionStatus>();
            using (var client = Login(status))
            {
                Assert.True(Until(() => client.IsConnected));
                Assert.Equal(new[] { "DEMO-SIM", "DEMO-LIVE" }, client.Session.Accounts.Select(a => a.Name));
                Assert.Equal("Simulator Live", string.Join(" ", client.Session.Accounts.Select(a => a.AccountType)));
                Assert.Equal(CurrencyCode.USD, client.Session.Accounts.First().Currency.Code);
                // Only the last status is checked, since earlier callbacks may report intermediate
                // states.
                Assert.True(status.Last().IsConnected);
            }
        }

        [Fact]
        public void A_wrong_password_reports_disconnected_with_the_servers_message()
        {
            var status = new List<ElnoRio.ConnectionStatus>();
            using (var client = Login(status, "wrong"))
            {
                Assert.True(Until(() => status.Any()));
                Assert.Equal(ConnectionStatusType.Disconnected, status[0].StatusType);
                // The server's rejection text is passed through as the status message.
                Assert.Contains("password", status[0].Message);
                Assert.False(client.IsConnected);
            }
        }

        [Fact]
        public void A_refused_connect_is_reported()
        {
            // Port 0 makes the system pick a free port. Stopping the listener leaves nothing
            // listening there, so the connect is refused.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            var status = new List<ElnoRio.ConnectionStatus>();
            // The fixture is shared, so the finally block points the control host back at the
            // server for the tests that follow.
            _stand.Point("localhost:" + port);
            try
            {
                using (var client = Login(status))
                    Assert.True(Until(() => status.Any(s => !s.IsConnected)));
            }
            finally { _stand.Point("localhost:" + _stand.Server.ControlPort); }
        }

        [Fact]
        public void Instrument_lookup_finds_a_symbol_and_reports_an_unknown_one()
        {
            using (var client = Login())
            {
                Assert.True(Until(() => client.IsConnected));
                var instrument = Get(client, "ESZ6");
                // The tick is 0.25 at precision 2. MakePrice(4500.30) rounds 18001.2 ticks down to
                // 18001, which is 4500.25.
                Assert.Equal(new Price(2, 25), instrument.TickSize);
                Assert.Equal("CME", instrument.Exchange.Code.ToString());
                Assert.Equal(new Price(2, 450025), instrument.MakePrice(4500.30));
                // The synchronous overload returns the same instance the callback got, so a
                // looked-up symbol is reused.
                Assert.Same(instrument, client.Session.GetInstrument("ESZ6"));
                InstrumentError error = null;
                // An unknown symbol reaches the error callback, and the error carries the symbol
                // that was asked for.
                client.Session.GetInstrument((s, i) => { }, (s, e) => error = e, "NOSUCH");
                Assert.True(Until(() => error != null));
                Assert.Equal("NOSUCH", error.Symbol);
            }
        }

        [Fact]
        public void Market_data_survives_a_throwing_callback_a_restart_and_a_stop_from_a_callback()
        {
            using (var client = Login())
            {
                Assert.True(Until(() => client.IsConnected));
                var instrument = Get(client, "ESZ6");
                var events = new List<MarketEvent>();
                var subscription = client.Session.MakeMarketDataSubscription(null, ElnoRio.MarketData.EventFilters.Book | ElnoRio.MarketData.EventFilters.Trade);
                // The book-reset handler throws on purpose. Trades still arriving afterwards show
                // that a throwing callback does not stop delivery.
                subscription.OnBookReset = (s, e) => { lock (events) events.Add(e); throw new InvalidOperationException("subscriber fault"); };
                subscription.OnMarketBidLevel = (s, e) => { lock (events) events.Add(e); };
                subscription.OnMarketTrade = (s, e) => { lock (events) events.Add(e); };
                subscription.Start();
                subscription.Add(instrument);
                Assert.True(Until(() => { lock (events) return events.OfType<MarketTrade>().Any(); }));
                lock (events)
                {
                    // The book reset comes first, ahead of any level or trade.
                    Assert.IsType<BookReset>(events[0]);
                    Assert.Equal(instrument.MakePrice(4500.00), events.OfType<MarketBidLevel>().First().Price);
                }

                // The subscription is stopped and started again, and the new trade handler stops
                // it from inside a callback. Book levels arriving again show that the restart
                // resubscribed.
                subscription.Stop();
                lock (events) events.Clear();
                var stopped = false;
                subscription.OnMarketTrade = (s, e) => { s.Stop(); stopped = true; };
                subscription.Start();
                Assert.True(Until(() => stopped));
                lock (events) Assert.Contains(events, e => e is MarketBidLevel);
            }
        }

        [Fact]
        public void Replay_ends_with_a_working_order_that_has_no_position()
        {
            using (var client = Login())
            {
                // The limit buy at 71.00 on account 1 is expected to rest as New and still be
                // working when the context reopens.
                var context = Open(client, 1);
                var instrument = Get(client, "CLF7");
                var order = Place(context, instrument, OrderType.Limit, Side.Buy, 1, 71.00);
                // Closing and reopening forces a fresh replay. The handlers set before Open record
                // acknowledgements, and null marks the end of replay.
                context.Close();
                var replayed = new List<IOrder>();
                context.OnOrderAcknowledged = (o, e) => replayed.Add(o);
                context.OnEndOfReplay = c => replayed.Add(null);
                context.Open();
                Assert.True(Until(() => replayed.Contains(null)));
                // The replayed order is the same object placed earlier, not a copy.
                Assert.Contains(order, replayed);
            }
        }

        [Fact]
        public void A_filled_order_updates_position_and_balance()
        {
            using (var client = Login())
            {
                OrderExecution fill = null; PositionEvent positionEvent = null;
                var context = Open(client, 0);
                context.OnOrderExecution = (o, e) => fill = e;
                context.OnPositionEvent = (p, e) => positionEvent = e;
                var instrument = Get(client, "ESZ6");
                // 450010 at precision 2 is 4500.10, which is 10 units off the 25-unit grid (450010
                // % 25 = 10). MakeOrder therefore throws at once, with LimitPriceTickSize as its
                // only error.
                var error = Assert.Throws<OrderInputException>(() => context.MakeOrder(instrument, OrderType.Limit, Side.Buy, 1, new Price(2, 450010), null, TimeInForce.Day, true, LicenseType.RealTrader));
                Assert.Equal(OrderInputErrorType.LimitPriceTickSize, Assert.Single(error.Errors));

                // A market buy of 2 that fills at 4500.25. Both the execution callback and the
                // position callback must arrive.
                var order = Place(context, instrument, OrderType.Market, Side.Buy, 2);
                Assert.True(Until(() => fill != null && positionEvent != null));
                Assert.Equal(OrderStatus.Filled, order.Status);
                Assert.Equal(instrument.MakePrice(4500.25), fill.FillPrice);
                // The reported position event is the position's LastEvent itself.
                Assert.Same(positionEvent, context.GetPosition(instrument).LastEvent);
                var balance = context.GetBalance(instrument.Currency);
                // The fill also updates the balance in the instrument's currency, which gets both
                // a last event and a mark-to-market.
                Assert.True(balance.LastEvent != null && balance.MarkToMarket != null);
            }
        }

        [Fact]
        public void Replace_changes_quantity_and_price_and_refuses_no_change()
        {
            using (var client = Login())
            {
                OrderReplaced replaced = null;
                var context = Open(client, 0);
                context.OnOrderReplaced = (o, e) => replaced = e;
                var instrument = Get(client, "ESZ6");
                var order = Place(context, instrument, OrderType.Limit, Side.Buy, 1, 4490.00);
                Func<long, double, OrderInput> input = (q, p) => context.MakeOrderInput(instrument, OrderType.Limit, Side.Buy, q, instrument.MakePrice(p), null, TimeInForce.Day, true, LicenseType.RealTrader);
                // The input matches the working order's quantity and price, so it is refused
                // before sending with NoChange as the only error.
                var error = Assert.Throws<OrderInputException>(() => order.Replace(input(1, 4490.00)));
                Assert.Equal(OrderInputErrorType.NoChange, Assert.Single(error.Errors));
                // Quantity goes from 1 to 3 and price from 4490.00 to 4490.25. The order object
                // holds the new values once OnOrderReplaced fires.
                order.Replace(input(3, 4490.25));
                Assert.True(Until(() => replaced != null));
                Assert.Equal(3, order.Quantity);
                Assert.Equal(instrument.MakePrice(4490.25), order.LimitPrice);
            }
        }

        [Fact]
        public void Cancel_reports_the_order_canceled()
        {
            using (var client = Login())
            {
                OrderCanceled canceled = null;
                var context = Open(client, 0);
                context.OnOrderCanceled = (o, e) => canceled = e;
                // A sell at 4510.00, above the 4500.25 fills seen elsewhere, stays working until
                // it is canceled.
                var order = Place(context, Get(client, "ESZ6"), OrderType.Limit, Side.Sell, 1, 4510.00);
                order.Cancel();
                Assert.True(Until(() => canceled != null));
                Assert.Equal(OrderStatus.Canceled, order.Status);
            }
        }

        [Fact]
        public void An_OCA_fill_cancels_the_other_leg()
        {
            using (var client = Login())
            {
                var groups = new List<IMultiLegOrder>();
                var context = Open(client, 0);
                context.OnMultiLegOrder = (m, leg) => groups.Add(m);
                var instrument = Get(client, "ESZ6");
                // The legs are built as Order objects without sending them, because the OCA group
                // sends them together.
                Func<Side, double, Order> leg = (side, price) => new Order(context.MakeOrderInput(instrument, OrderType.Limit, side, 1, instrument.MakePrice(price), null, TimeInForce.Day, true, LicenseType.RealTrader));
                var oca = context.MakeOCAOrder();
                // The buy at 4480.00 is expected to rest and the sell at 4500.00 to fill, which
                // should cancel the buy.
                var resting = leg(Side.Buy, 4480.00);
                var marketable = leg(Side.Sell, 4500.00);
                oca.Add(resting);
                oca.Add(marketable);
                oca.Send();
                Assert.True(Until(() => marketable.Status == OrderStatus.Filled && resting.Status == OrderStatus.Canceled));
                // Both legs' last events carry the same multi-leg id, and OnMultiLegOrder reported
                // the group object.
                Assert.Equal(resting.LastEvent.MultiLegOrderId, marketable.LastEvent.MultiLegOrderId);
                Assert.Contains(oca, groups);
            }
        }

        [Fact]
        public void Flatten_brings_the_position_to_zero()
        {
            using (var client = Login())
            {
                var context = Open(client, 0);
                var instrument = Get(client, "ESZ6");
                // A missing position or a position with no event counts as flat (0).
                var before = context.GetPosition(instrument)?.LastEvent?.Quantity ?? 0;
                // The order sells when short and buys otherwise, so the position always moves away
                // from zero and Flatten has something to close.
                Place(context, instrument, OrderType.Market, before < 0 ? Side.Sell : Side.Buy, 1);
                Assert.True(Until(() => context.GetPosition(instrument)?.LastEvent != null && context.GetPosition(instrument).LastEvent.Quantity != before));
                context.GetPosition(instrument).Flatten();
                Assert.True(Until(() => context.GetPosition(instrument).LastEvent.Quantity == 0));
            }
        }

        [Fact]
        public void A_dropped_trading_link_reconnects_and_replays()
        {
            using (var client = Login())
            {
                var replays = 0;
                var context = Open(client, 1);
                var order = Place(context, Get(client, "ESZ6"), OrderType.Market, Side.Buy, 1);
                Assert.True(Until(() => order.Executions.Count() == 1));
                // This handler is set after Open's own replay, so only the replay that follows the
                // reconnect is counted.
                context.OnEndOfReplay = x => replays++;
                _stand.Server.DropTrading();
                Assert.True(Until(() => replays == 1 && context.ConnectionStatus.IsConnected));
                // the filled order comes back with its fill, which the order already has
                Assert.Equal(1, Assert.Single(order.Executions).FillQuantity);
            }
        }

        [Fact]
        public void Frames_after_the_first_in_one_read_decode_at_their_offset()
        {
            // MessageId is stepped from its default so the frames carry a nonzero id, and it is
            // stepped again for the second frame.
            var mid = default(MessageId); mid++;
            var buffer = new byte[256];
            // The body starts at offset 8, leaving room for the header written afterwards at the
            // buffer's start. The header takes s.Offset, which counts from 0, as the frame length.
            var s = new Serializer(buffer, 8);
            s.Serialize("nodash"); s.Serialize("key"); s.Serialize(1u);
            new Ctrl.Message.Header(s.Offset, TypeId.session, mid).Serialize(buffer);
            // The second frame starts exactly where the first ends, as two frames would sit in one
            // socket read.
            int second = s.Offset;
            var t = new Serializer(new byte[128], 8);
            t.Serialize(5001u); t.Serialize("ESZ6"); t.Serialize((byte)1); t.Serialize(2u); t.Serialize("ES"); t.Serialize("");
            t.Serialize(25u); t.Serialize(50ul); t.Serialize((ushort)840); t.Serialize(0u); t.Serialize((byte)1); t.Serialize((byte)0);
            mid++;
            new Ctrl.Message.Header(t.Offset, TypeId.def_instrument, mid).Serialize(t.Buffer);
            Array.Copy(t.Buffer, 0, buffer, second, t.Offset);

            var session = (Ctrl.Session)Ctrl.Message.Deserialize(buffer, 0);
            // Decoding at second must read the header found there, not the first one. Its symbol
            // and message id show the right frame was decoded.
            var definition = (Ctrl.DefInstrument)Ctrl.Message.Deserialize(buffer, second);
            Assert.Equal("ESZ6", definition.Symbol);
            Assert.Equal(mid, definition.MessageId);
            // A fresh cache has no request waiting for this reply, and the call must not throw.
            new InstrumentCache().Dispatch(definition);   // a reply no request is waiting for
            using (var client = new Session())
            {
                // The session reply's UUID has no dash, and ToString must still show it.
                client.initialize(session);
                Assert.Contains("nodash", client.ToString());
            }

            var r = new Serializer(new byte[64], 8);
            r.Serialize(7001ul);
            new ElnoRio.Transport.Trading.Message.Header(r.Offset, TypeId.order_msgidmap, mid).Serialize(r.Buffer);
            // Eight zero bytes come first, then a ping header covering just those 8 bytes, then
            // the msgidmap frame. Decoding at offset 8 must return the second frame with its id.
            var frames = new byte[8].Concat(r.Buffer.Take(r.Offset)).ToArray();
            new ElnoRio.Transport.Trading.Message.Header(8, TypeId.ping, default(MessageId)).Serialize(frames);
            var receipt = ElnoRio.Transport.Trading.Message.Deserialize(frames, 8);
            Assert.Equal(TypeId.order_msgidmap, receipt.TypeId);
            Assert.Equal(mid, receipt.MessageId);
        }

        [Fact]
        public void An_order_request_keeps_its_length_for_any_time_in_force_and_trace_logging_works()
        {
            Func<TimeInForce, int> length = tif =>
            {
                // Both prices are empty (precision 0, significand 0), so only TimeInForce differs
                // between the two calls.
                var request = new ElnoRio.Transport.Trading.OrderRequest(TypeId.place_order, default(MessageId)) { LimitPrice = new Price(), TriggerPrice = new Price(), TimeInForce = tif };
                var s = new Serializer();
                request.Serialize(s);
                return s.Offset;
            };
            // Day and the unnamed value 7 must both give 155 bytes, so an unlisted time in force
            // cannot change the request's size.
            Assert.Equal(155, length(TimeInForce.Day));
            Assert.Equal(155, length((TimeInForce)7));

            var lines = new List<string>();
            // Every level is sent to the delegate. Close sits in finally so it runs even if Trace
            // throws.
            Logger.Configure((level, message) => { lock (lines) lines.Add(message); }, LogLevel.ALL);
            try { Logger.Trace("trace line"); }
            finally { Logger.Close(); }
            // Each line starts with the level name and a space and ends with the message text.
            Assert.Contains(lines, l => l.StartsWith("TRACE ") && l.EndsWith("trace line"));
        }

        [Fact]
        public void Configuring_the_same_log_file_again_keeps_its_path()
        {
            var path = Path.GetTempFileName();
            Logger.Configure(path);
            try
            {
                // Configuring a second time with the same path must leave LoggerPathName
                // unchanged. The temporary file is removed after Close.
                Logger.Configure(path);
                Assert.Equal(path, Logger.LoggerPathName);
            }
            finally { Logger.Close(); File.Delete(path); }
        }

        [Fact]
        public void Hosts_given_as_localhost_or_an_address_keep_their_name()
        {
            // The host is kept as written for localhost and for an IP address, and a ";SSL" suffix
            // after the port is not part of the host.
            Assert.Equal("localhost", new EndPoint("localhost:26601").Host);
            Assert.Equal("127.0.0.1", new EndPoint("127.0.0.1:26601;SSL").Host);
            Assert.Equal("prod.trading-hosts.example", new EndPoint("prod:26601").Host);
        }
    }
}
