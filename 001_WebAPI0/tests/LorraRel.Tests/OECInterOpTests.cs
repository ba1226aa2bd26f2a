using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using LorraRel;
using Xunit;

namespace LorraRel.Tests
{
    /// <summary>
    /// OECInterOp against the OEC.API stand-in broker (world: stubs/OEC.API/OECWorld.txt), each callback
    /// read back from the file the BWInterOp stand-in writes.
    /// </summary>
    public class OECInterOpTests : IDisposable
    {
        readonly string dir = Path.Combine(Path.GetTempPath(), "oec-" + Guid.NewGuid().ToString("N"));
        readonly OEC.API.Broker broker;
        readonly OECInterOp oec = new OECInterOp();
        int seen;

        public OECInterOpTests()
        {
            Directory.CreateDirectory(dir);
            Environment.SetEnvironmentVariable("BWINTEROP_LOG", Path.Combine(dir, "callbacks.txt"));
            broker = OEC.API.Broker.Start("127.0.0.1", 9200, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "OECWorld.txt"));
        }

        public void Dispose()
        {
            broker.Stop();
            oec.Shutdown();
            Environment.SetEnvironmentVariable("BWINTEROP_LOG", null);
            Directory.Delete(dir, true);
        }

        /// <summary>
        /// The callbacks since the last call, once at least <paramref name="count"/> have come (the broker
        /// answers on its own thread) and no more follow: fields joined by '|' without the encoding column.
        /// </summary>
        List<string> Calls(int count)
        {
            string file = Path.Combine(dir, "callbacks.txt");
            Func<string[]> read = () => File.Exists(file) ? File.ReadAllLines(file) : new string[0];
            for (int i = 0; i < 100 && read().Length < seen + count; i++) Thread.Sleep(50);
            Thread.Sleep(150);
            string[] all = read();
            Assert.All(all.Skip(seen), l => Assert.Matches("^[A-Za-z]+\t(utf8|-)\t", l));
            var calls = all.Skip(seen).Select(l => { var f = l.Split('\t').ToList(); f.RemoveAt(1); return string.Join("|", f); }).ToList();
            seen = all.Length;
            return calls;
        }

        /// <summary>OrderCallback as "orderID tmpID state nFilled fillPrice fillSize isFill".</summary>
        static string Order(string call)
        {
            string[] f = call.Split('|');
            Assert.Equal("OrderCallback", f[0]);
            return string.Join(" ", f[9], f[11], (DLLOrderStates)int.Parse(f[17]), f[21], f[23], f[24], f[27]);
        }

        void LogIn(string user = "alice", string password = "secret")
        {
            Assert.True(oec.Initialize(user, password, "", "", "127.0.0.1", dir, "uuid"));
        }

        [Fact]
        public void InitializeReportsLoginAccountsAndDisconnect()
        {
            LogIn("alice", "wrong");
            Assert.Equal(new[] { "StatusCallback|4|InvalidUserOrPassword|21" }, Calls(1));

            LogIn();
            Assert.Equal(new[] { "StatusCallback|1||0", "StatusCallback|3||0" }, Calls(2));
            Assert.Equal(new[] { "[ACC1,1]", "[ACC2,1]" }, File.ReadAllLines(Path.Combine(dir, "traders.txt")));

            // Shutdown logs the client out, so after a new login only one client hears the broker stop
            oec.Shutdown();
            Assert.Equal(new[] { "StatusCallback|2||0" }, Calls(1));
            LogIn();
            Calls(2);

            broker.Stop();
            Assert.Equal(new[] { "StatusCallback|2||0" }, Calls(1));
            Assert.False(oec.Initialize("alice", "secret", "", "", "127.0.0.1", dir, "uuid"));   // nothing listens any more
        }

        [Fact]
        public void SubscribeSendsTheBookAndTradesUntilUnsubscribed()
        {
            LogIn();
            Calls(2);
            Assert.True(oec.Subscribe("CME", "ES", "ES"));            // two contracts match: nothing subscribed
            Assert.True(oec.Subscribe("CME", "ES", "ESZ6"));
            Assert.Equal(new[] { "PriceUpdateCallback|ESZ6|0|0|0|18000,17999,17998,17997,17996,0,0,0,0,0|10,20,30,40,50,0,0,0,0,0" +
                                 "|18001,18002,18003,18004,18005,0,0,0,0,0|10,20,30,40,50,0,0,0,0,0" }, Calls(1));

            Assert.True(oec.NewOrder("ACC1", "CME", "ES", "ESZ6", "T1", DLLTradeTypes.Short, DLLOrderTypes.Market, false, 0, 0, 2));
            var trade = Calls(6).Single(c => c.StartsWith("PriceUpdateCallback")).Split('|');
            Assert.Equal(new[] { "ESZ6", "18000", "2" }, new[] { trade[1], trade[2], trade[4] });
            DateTime central = TimeZoneInfo.ConvertTimeBySystemTimeZoneId(DateTime.Now, Book.CentralTimeZoneId);
            Assert.InRange(int.Parse(trade[3]), Book.ConvertToPlatformET(central.AddSeconds(-5)), Book.ConvertToPlatformET(central));

            Assert.True(oec.Unsubscribe("", "", "ESZ6"));
            Assert.False(oec.Unsubscribe("", "", "CLF7"));
            oec.NewOrder("ACC1", "CME", "ES", "ESZ6", "T2", DLLTradeTypes.Long, DLLOrderTypes.Market, false, 0, 0, 2);
            Assert.DoesNotContain(Calls(5), c => c.StartsWith("PriceUpdateCallback"));
        }

        [Fact]
        public void OrdersGoThroughTheirStatesAndFillsReachPositions()
        {
            LogIn();
            Calls(2);
            // buy limit below the market: works; amended up to the ask it fills; a cancel then changes nothing
            Assert.True(oec.NewOrder("ACC1", "CME", "ES", "ESZ6", "T1", DLLTradeTypes.Long, DLLOrderTypes.Limit, false, 17990, 0, 1));
            Assert.Equal(new[] { "-1 T1 Pending 0 0 0 0", "-1 T1 Working 0 0 0 0", "1001 T1 Working 0 0 0 0" }, Calls(3).Select(Order));
            Assert.True(oec.AmendOrder("1001", 18001, 0, 1));
            Assert.Equal(new[] { "1001 T1 Filled 1 18001 1 1", "1001 T1 Filled 1 0 0 0" }, Calls(2).Select(Order));
            Assert.True(oec.CancelOrder("1001"));
            Assert.Equal(new[] { "1001 T1 Filled 1 0 0 0" }, Calls(1).Select(Order));
            Assert.False(oec.AmendOrder("999", 1, 0, 1));

            // a working stop is cancelled; an order above the account's maximum is rejected
            oec.NewOrder("ACC1", "CME", "ES", "ESZ6", "T2", DLLTradeTypes.Long, DLLOrderTypes.Stop, true, 18010, 0, 1);
            Assert.Equal("1002 T2 Working 0 0 0 0", Order(Calls(3).Last()));
            // an invalid draft (no lots) or an unknown account sends nothing and returns false
            Assert.False(oec.AmendOrder("1002", 18010, 0, 0));
            Assert.False(oec.NewOrder("ACC1", "CME", "ES", "ESZ6", "T5", DLLTradeTypes.Long, DLLOrderTypes.Market, false, 0, 0, 0));
            Assert.False(oec.NewOrder("NOACC", "CME", "ES", "ESZ6", "T6", DLLTradeTypes.Long, DLLOrderTypes.Market, false, 0, 0, 1));
            oec.CancelOrder("1002");
            Assert.Equal(new[] { "1002 T2 Working 0 0 0 0", "1002 T2 Cancelled 0 0 0 0" }, Calls(2).Select(Order));
            oec.NewOrder("ACC2", "CME", "ES", "ESZ6", "T3", DLLTradeTypes.Short, DLLOrderTypes.Market, false, 0, 0, 6);
            Assert.Equal(new[] { "-3 T3 Pending 0 0 0 0", "-3 T3 Rejected 0 0 0 0" }, Calls(2).Select(Order));
            Assert.False(oec.NewOrder("ACC1", "CME", "ES", "NOPE", "T4", DLLTradeTypes.Long, DLLOrderTypes.Market, false, 0, 0, 1));

            // start of day 2 @ 4495.00 plus the day's 1 @ 4500.25: overnight 2 @ 17980, net 3 @ (8990 + 4500.25) / 3 = 17987
            Assert.True(oec.EnumerateAllPositionsAndOrders());
            var calls = Calls(10);
            Assert.Equal(new[]
            {
                "AccountCallback|ACC1|4|100000|6",
                "PositionCallback|ACC1|4|100000|6|CME|3|ES|2|ESZ6|4|1|17980|2|0|0",
                "PositionCallback|ACC1|4|100000|6|CME|3|ES|2|ESZ6|4|0|17987|3|1|0",
                "PositionCallback|ACC1|4|100000|6|CBOT|4|ZN|2|ZNZ6|4|1|7056|-1|0|0",
                "PositionCallback|ACC1|4|100000|6|CBOT|4|ZN|2|ZNZ6|4|0|7056|-1|0|0",
            }, calls.Take(5));
            Assert.Equal(new[] { "1001 T1 Filled 1 0 0 0", "1002 T2 Cancelled 0 0 0 0", "1001 T1 Filled 1 18001 1 1" }, calls.Skip(5).Take(3).Select(Order));
            Assert.Equal(new[] { "AccountCallback|ACC2|4|25000|5", "OrderCallback" }, calls.Skip(8).Select(c => c.Split('|')[0] == "OrderCallback" ? "OrderCallback" : c));
        }
        object Call(string method, params object[] args)
        {
            return typeof(OECInterOp).GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(oec, args);
        }

        [Fact]
        public void OrderStateFollowsFillsAndAPendingCancel()
        {
            Func<OEC.Data.OrderState, OEC.API.Command, bool, int[], DLLOrderStates> map = (state, command, isFill, fills) =>
            {
                var o = new OEC.API.Order { CurrentState = state, Quantity = 5 };
                o.Fills.AddRange(fills.Select(q => new OEC.API.Fill { Quantity = q }));
                return (DLLOrderStates)Call("MapOrderState", o, command, isFill);
            };
            var cancel = new OEC.API.Command { Type = OEC.Data.CommandType.Cancel, State = OEC.Data.CommandState.None };
            var none = new int[0];
            Assert.Equal(DLLOrderStates.Working, map(OEC.Data.OrderState.Confirmed, null, false, none));
            Assert.Equal(DLLOrderStates.Pending, map(OEC.Data.OrderState.Confirmed, cancel, false, none));
            Assert.Equal(DLLOrderStates.Filled, map(OEC.Data.OrderState.Confirmed, cancel, true, none));
            Assert.Equal(DLLOrderStates.Cancelled, map(OEC.Data.OrderState.Cancelled, null, false, none));
            Assert.Equal(DLLOrderStates.BalanceCancelled, map(OEC.Data.OrderState.Cancelled, null, false, new[] { 1 }));
            Assert.Equal(DLLOrderStates.Cancelled, map(OEC.Data.OrderState.Filled, null, false, none));
            Assert.Equal(DLLOrderStates.BalanceCancelled, map(OEC.Data.OrderState.Filled, null, false, new[] { 1, -2 }));
            Assert.Equal(DLLOrderStates.Filled, map(OEC.Data.OrderState.Filled, null, false, new[] { 2, 3 }));
            Assert.Equal(DLLOrderStates.Undefined, map(OEC.Data.OrderState.CancelReject, null, false, none));
        }

        /// <summary>
        /// CalcNetPosition over fills of { quantity, price, 1 for a day fill } with the broker's net: the net,
        /// then sodPos, sodPrice, buys, sells and avgPrice (prices in ticks of 0.5).
        /// </summary>
        object[] NetPosition(int brokerNet, params double[][] fills)
        {
            var c = new OEC.API.Contract { Symbol = "X", TickSize = 0.5 };
            var p = new OEC.API.Position { Contract = c };
            foreach (var f in fills) p.Fills.Add(new OEC.API.PositionFill { SourceFill = f[2] == 1 ? new OEC.API.Fill() : null, Quantity = (int)f[0], Price = f[1] });
            p.Net.Volume = brokerNet;
            p.Net.Price = 101;
            var a = new OEC.API.Account();
            a.AvgPositions[c] = p;
            object[] args = { a, new OEC.API.PositionList { p }, 0, 0, 0, 0, 0 };
            return new[] { Call("CalcNetPosition", args) }.Concat(args.Skip(2)).ToArray();
        }

        [Fact]
        public void NetPositionTakesTheBrokersNetWhenTheFillsDisagree()
        {
            // broker net 5 with day buys 3 and sells 1: start of day 3 at the broker's 101, net 2 at (300 - 104) / 2
            Assert.Equal(new object[] { 2, 3, 202, 3, 1, 196 }, NetPosition(5, new double[] { 3, 100, 1 }, new double[] { -1, 104, 1 }));
            // broker net 6 with start of day 3 @ 100: the day's 3 @ 102 and -1 @ 104 average (306 - 104) / 2 without the start of day
            Assert.Equal(new object[] { 2, 4, 202, 3, 1, 202 },
                         NetPosition(6, new double[] { 3, 100, 0 }, new double[] { 3, 102, 1 }, new double[] { -1, 104, 1 }));
        }

        [Fact]
        public void NetPositionAveragesSellsAgainstBuys()
        {
            // long: start of day 3 @ 100 and -1 @ 104 give 2 @ 98; the day's 2 @ 105 and -1 @ 106 give 3 @ (196 + 210 - 106) / 3
            Assert.Equal(new object[] { 3, 2, 196, 2, 1, 200 },
                         NetPosition(3, new double[] { 3, 100, 0 }, new double[] { -1, 104, 0 }, new double[] { 2, 105, 1 }, new double[] { -1, 106, 1 }));
            // short: start of day -2 @ 100; the day's -2 @ 104 and 1 @ 102 give -3 @ (-200 - 208 + 102) / -3
            Assert.Equal(new object[] { -3, -2, 200, 1, 2, 204 },
                         NetPosition(-3, new double[] { -2, 100, 0 }, new double[] { -2, 104, 1 }, new double[] { 1, 102, 1 }));
        }
    }
}
