using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading;
using LorraRel;
using Xunit;

namespace LorraRel.Tests
{
    /// <summary>
    /// ElnoRioInterOp against the ElnoRio stand-in server (stubs/ElnoRioServer, world.txt, with DEMO-LIVE long 3 CLF7
    /// at 71.80 carried from an earlier day) started on free loopback ports, each callback read back from the file
    /// the BWInterOp stand-in writes.
    /// </summary>
    public class ElnoRioInterOpTests : IDisposable
    {
        readonly string dir = Path.Combine(Path.GetTempPath(), "elnorio-" + Guid.NewGuid().ToString("N"));
        readonly ElnoRioServer.Server server;
        readonly ElnoRioInterOp elnoRio = new ElnoRioInterOp();
        int seen;

        public ElnoRioInterOpTests()
        {
            Directory.CreateDirectory(dir);
            string world = Path.Combine(dir, "world.txt");
            File.WriteAllLines(world, File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "world.txt")).Concat(new[] { "position 1002 5002 3 7180" }));
            server = new ElnoRioServer.Server(world);
            Environment.SetEnvironmentVariable("BWINTEROP_LOG", Path.Combine(dir, "callbacks.txt"));
        }

        public void Dispose()
        {
            elnoRio.Shutdown();
            server.Dispose();
            Environment.SetEnvironmentVariable("BWINTEROP_LOG", null);
            Directory.Delete(dir, true);
        }

        void LogIn(ElnoRioInterOp connector = null, string password = "demo123")
        {
            Assert.True((connector ?? elnoRio).Initialize("demo", password, "localhost:" + server.ControlPort, "localhost:" + server.FeedPort,
                                                         "localhost:" + server.TradingPort, dir));
        }

        /// <summary>
        /// The callbacks since the last call, once at least <paramref name="count"/> have come and no more
        /// follow: fields joined by '|' without the encoding column.
        /// </summary>
        List<string> Calls(int count)
        {
            string file = Path.Combine(dir, "callbacks.txt");
            Func<string[]> read = () => File.Exists(file) ? File.ReadAllLines(file) : new string[0];
            for (int i = 0; i < 200 && read().Length < seen + count; i++) Thread.Sleep(50);
            Thread.Sleep(300);
            string[] all = read();
            var calls = all.Skip(seen).Select(l => { var f = l.Split('\t').ToList(); f.RemoveAt(1); return string.Join("|", f); }).ToList();
            seen = all.Length;
            return calls;
        }

        /// <summary>OrderCallback as "orderID tmpID state price lots nFilled fillPrice fillSize isFill".</summary>
        static string Order(string call)
        {
            string[] f = call.Split('|');
            Assert.Equal("OrderCallback", f[0]);
            return string.Join(" ", f[9], f[11], (DLLOrderStates)int.Parse(f[17]), f[18], f[20], f[21], f[23], f[24], f[27]);
        }

        [Fact]
        public void InitializeReportsLoginAndWritesTheTraders()
        {
            var refused = new ElnoRioInterOp();
            LogIn(refused, "wrong");
            Assert.Equal(new[] { "StatusCallback|4||0" }, Calls(1));
            refused.Shutdown();

            LogIn();
            Assert.Equal(new[] { "StatusCallback|3||0" }, Calls(1));
            Assert.Equal(new[] { "[DEMO-SIM,1]", "[DEMO-LIVE,1]" }, File.ReadAllLines(Path.Combine(dir, "traders.txt")));
            Assert.True(File.Exists(Path.Combine(dir, "elnorioLibrary.log")));     // the library's own log, beside the connector's
        }

        [Fact]
        public void SubscribeSendsTheBookAndTheLastTrade()
        {
            LogIn();
            Calls(1);
            Assert.True(elnoRio.Subscribe("", "", "ESZ6"));
            var calls = Calls(11);
            const string book = "|18000,17999,17998,0,0,0,0,0,0,0|12,20,31,0,0,0,0,0,0,0|18001,18002,18003,0,0,0,0,0,0,0|9,18,25,0,0,0,0,0,0,0";
            Assert.Equal("PriceUpdateCallback|ESZ6|0|0|0" + book, calls[calls.Count - 2]);
            string[] trade = calls.Last().Split('|');
            Assert.Equal("PriceUpdateCallback|ESZ6|18000|3" + book, string.Join("|", trade.Take(3).Concat(trade.Skip(4))));
            DateTime central = TimeZoneInfo.ConvertTimeBySystemTimeZoneId(DateTime.Now, Book.CentralTimeZoneId);
            Assert.InRange(int.Parse(trade[3]), Book.ConvertToPlatformET(central.AddSeconds(-10)), Book.ConvertToPlatformET(central));
        }

        [Fact]
        public void OrdersGoThroughTheirStatesAndFillsReachPositions()
        {
            LogIn();
            Calls(1);
            for (int i = 0; i < 150 && !elnoRio.WaitForPositionsAndOrdersToLoad(); i++) Thread.Sleep(100);
            // the carried position: its start-of-day part at its average in ticks, then a day part with no fills
            Assert.True(elnoRio.EnumerateAllPositionsAndOrders());
            string live = "PositionCallback|DEMO-LIVE|9|250000|6|NYMEX|5|CL|2|CLF7|4|";
            Assert.Equal(new[] { "AccountCallback|DEMO-SIM|8|100000|6", "AccountCallback|DEMO-LIVE|9|250000|6", live + "1|7180|3|0|0", live + "0|0|0|0|0" },
                         Calls(4));

            // a buy limit below the market works; amended to 3 @ 17995 and cancelled
            Assert.True(elnoRio.NewOrder("DEMO-SIM", "CME", "ES", "ESZ6", "T1", DLLTradeTypes.Long, DLLOrderTypes.Limit, false, 17990, 0, 2));
            Assert.Equal(new[] { "7001 T1 Pending 17990 2 0 0 0 0", "7001 T1 Working 17990 2 0 0 0 0" }, Calls(2).Select(Order));
            Assert.True(elnoRio.AmendOrder("7001", 17995, 0, 3));
            Assert.Equal(new[] { "7001 T1 Pending 17990 2 0 0 0 0", "7001 T1 Working 17995 3 0 0 0 0" }, Calls(2).Select(Order));
            Assert.True(elnoRio.CancelOrder("7001"));
            Assert.Equal(new[] { "7001 T1 Pending 17995 3 0 0 0 0", "7001 T1 Cancelled 17995 3 0 0 0 0" }, Calls(2).Select(Order));
            Assert.False(elnoRio.AmendOrder("999", 1, 0, 1));
            Assert.False(elnoRio.NewOrder("NOACC", "CME", "ES", "ESZ6", "T9", DLLTradeTypes.Long, DLLOrderTypes.Limit, false, 17990, 0, 2));   // nothing sent

            // a market buy fills 2 at the ask
            Assert.True(elnoRio.NewOrder("DEMO-SIM", "CME", "ES", "ESZ6", "T2", DLLTradeTypes.Long, DLLOrderTypes.Market, false, 0, 0, 2));
            Assert.Equal(new[] { "7002 T2 Pending 0 2 0 0 0 0", "7002 T2 Working 0 2 0 0 0 0", "7002 T2 Filled 0 2 2 18001 2 1" },
                         Calls(3).Select(Order));
            // a market sell of 3 fills at the bid: short 1 at (2 x 18001 - 3 x 18000) / -1
            Assert.True(elnoRio.NewOrder("DEMO-SIM", "CME", "ES", "ESZ6", "T3", DLLTradeTypes.Short, DLLOrderTypes.Market, false, 0, 0, 3));
            Assert.Equal(new[] { "7003 T3 Pending 0 3 0 0 0 0", "7003 T3 Working 0 3 0 0 0 0", "7003 T3 Filled 0 3 3 18000 3 1" },
                         Calls(3).Select(Order));

            // a market sell of 1 on the carried CLF7 long fills at the bid
            Assert.True(elnoRio.NewOrder("DEMO-LIVE", "NYMEX", "CL", "CLF7", "T4", DLLTradeTypes.Short, DLLOrderTypes.Market, false, 0, 0, 1));
            Assert.Equal(new[] { "7004 T4 Pending 0 1 0 0 0 0", "7004 T4 Working 0 1 0 0 0 0", "7004 T4 Filled 0 1 1 7215 1 1" },
                         Calls(3).Select(Order));

            Assert.True(elnoRio.EnumerateAllPositionsAndOrders());
            var calls = Calls(12);
            Assert.Equal(new[] { "AccountCallback|DEMO-SIM|8|99975|5", "PositionCallback|DEMO-SIM|8|99975|5|CME|3|ES|2|ESZ6|4|0|17998|-1|2|3" },
                         calls.Take(2));
            Assert.Equal(new[] { "7001 T1 Cancelled 17995 3 0 0 0 0", "7002 T2 Filled 0 2 2 0 0 0", "7003 T3 Filled 0 3 3 0 0 0",
                                 "7002 T2 Filled 0 2 2 18001 2 1", "7003 T3 Filled 0 3 3 18000 3 1" },
                         calls.Skip(2).Take(5).Select(Order));
            // the broker's 2 less the day's sell of 1 gives the 3 carried at 71.80; the day is 1 sold at 72.15
            live = live.Replace("250000|6", "250350|6");
            Assert.Equal(new[] { "AccountCallback|DEMO-LIVE|9|250350|6", live + "1|7180|3|0|0", live + "0|7215|-1|0|1" }, calls.Skip(7).Take(3));
            Assert.Equal(new[] { "7004 T4 Filled 0 1 1 0 0 0", "7004 T4 Filled 0 1 1 7215 1 1" }, calls.Skip(10).Select(Order));
        }

        [Fact]
        public void NewOrderIsRefusedWhenTheInstrumentLookupIsNotAnswered()
        {
            LogIn();
            Calls(1);
            server.Dispose();
            var order = System.Threading.Tasks.Task.Run(() => elnoRio.NewOrder("DEMO-SIM", "CME", "ES", "ESZ6", "T1", DLLTradeTypes.Long, DLLOrderTypes.Market, false, 0, 0, 1));
            Assert.True(order.Wait(15000));
            Assert.False(order.Result);
        }

        /// <summary>MapOrderState for an order whose last event has the status (the stand-in sends none of these).</summary>
        static DLLOrderStates Map(ElnoRio.OrderStatus status, int executions = 0)
        {
            Func<Type, object> blank = FormatterServices.GetUninitializedObject;
            var orderEvent = blank(typeof(ElnoRio.Trading.OrderExecution));
            typeof(ElnoRio.Trading.OrderEvent).GetField("<Status>k__BackingField", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(orderEvent, status);
            var order = blank(typeof(ElnoRio.Order));
            typeof(ElnoRio.Order).GetField("_lastEvent", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(order, orderEvent);
            typeof(ElnoRio.Order).GetField("_executions", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(order,
                Enumerable.Range(0, executions).Select(i => (ElnoRio.Trading.OrderExecution)blank(typeof(ElnoRio.Trading.OrderExecution))).ToList());
            return (DLLOrderStates)typeof(ElnoRioInterOp).GetMethod("MapOrderState", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(new ElnoRioInterOp(), new[] { order });
        }

        [Fact]
        public void OrderStateOfTheStatusesTheServerDoesNotSend()
        {
            Assert.Equal(DLLOrderStates.Working, Map(ElnoRio.OrderStatus.PartiallyFilled));
            Assert.Equal(DLLOrderStates.Rejected, Map(ElnoRio.OrderStatus.Rejected));
            Assert.Equal(DLLOrderStates.Cancelled, Map(ElnoRio.OrderStatus.Expired));
            Assert.Equal(DLLOrderStates.Cancelled, Map(ElnoRio.OrderStatus.DoneForDay));
            Assert.Equal(DLLOrderStates.BalanceCancelled, Map(ElnoRio.OrderStatus.DoneForDay, 1));
            Assert.Equal(DLLOrderStates.Undefined, Map(ElnoRio.OrderStatus.Suspended));
        }
    }
}
