using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading;
using LorraRel;
using T4;
using Xunit;

namespace LorraRel.Tests
{
    /// <summary>
    /// T4InterOp with the stand-in T4 server (stubs/T4Server) on the appSetting T4ServerURL, each callback
    /// read back from the file the BWInterOp stand-in writes.
    /// </summary>
    public class T4InterOpTests : IDisposable
    {
        readonly string dir = Path.Combine(Path.GetTempPath(), "t4-" + Guid.NewGuid().ToString("N"));
        readonly T4Server.Server server;
        int seen;
        string lastTrade;

        public T4InterOpTests()
        {
            Directory.CreateDirectory(dir);
            Environment.SetEnvironmentVariable("BWINTEROP_LOG", Path.Combine(dir, "callbacks.txt"));
            server = new T4Server.Server(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "T4World.xml"),
                                         new Uri(ConfigurationManager.AppSettings["T4ServerURL"]).Port);
        }

        public void Dispose()
        {
            server.Dispose();
            Environment.SetEnvironmentVariable("BWINTEROP_LOG", null);
            Directory.Delete(dir, true);
        }

        [Fact]
        public void InitializeFailsOnThePlaceholderLicenceWithException4()
        {
            var t4 = new T4InterOp();
            Assert.False(t4.Initialize("DemoFirm", false, "demo", "Demo1234", dir));
            Assert.False(t4.Initialize("DemoFirm", true, "demo", "Demo1234", dir));    // no host was kept: tried again
            t4.Shutdown();
            string[] calls = File.ReadAllLines(Path.Combine(dir, "callbacks.txt"));
            Assert.Equal(2, calls.Length);
            Assert.All(calls, c => Assert.StartsWith("ExceptionCallback\tutf8\t4\t", c));
        }

        /// <summary>
        /// The next callback of <paramref name="export"/> after the last one taken, waited for up to 15 s: its
        /// arguments joined by '|'.
        /// </summary>
        string Next(string export)
        {
            string file = Path.Combine(dir, "callbacks.txt");
            for (int i = 0; i < 300; i++, Thread.Sleep(50))
            {
                string[] all = File.Exists(file) ? File.ReadAllLines(file) : new string[0];
                int at = Array.FindIndex(all, Math.Min(seen, all.Length), l => l.StartsWith(export + "\t"));
                if (at < 0) continue;
                seen = at + 1;
                return string.Join("|", all[at].Split('\t').Skip(2));
            }
            throw new TimeoutException(export);
        }

        /// <summary>The next OrderCallback as "tmpID state price lots user"; its last trade price goes to lastTrade.</summary>
        string Order()
        {
            string[] f = Next("OrderCallback").Split('|');
            lastTrade = f[21];
            return string.Join(" ", f[10], (DLLOrderStates)int.Parse(f[16]), f[17], f[19], f[12]);
        }

        /// <summary>Gives t4 the test's own host, with its own app licence, where Initialize would have kept one, and waits
        /// for its login.</summary>
        T4.API.Host LogIn(T4InterOp t4)
        {
            var host = new T4.API.Host(APIServerType.Simulator, "LorraRelTests", "3F2A6C1E-8B4D-4E7A-9C5B-1D2E3F4A5B6C",
                                       "DemoFirm", "demo", "Demo1234");
            typeof(T4InterOp).GetField("t4Host", BindingFlags.NonPublic | BindingFlags.Static).SetValue(null, host);
            host.LoginSuccess += t4.T4Host_LoginSuccess;
            Assert.Equal("3||0", Next("StatusCallback"));
            return host;
        }

        [Fact]
        public void CallsBehindTheLicenceCheckDriveAHostTheTestLoggedIn()
        {
            var t4 = new T4InterOp();
            Assert.False(t4.Initialize("DemoFirm", false, "demo", "Demo1234", dir));    // exception callback 4; the log is open
            try
            {
                var host = LogIn(t4);

                // the market's book from T4World.xml (ticks / Numerator 25), with D1001's resting buy at 598000
                const string es = "XCME_Eq ES (H27)";
                Assert.True(t4.Subscribe("CME_Eq", "ES", es));
                Assert.Equal(es + "|0|0|0|24000,23999,23998,23920,0,0,0,0,0,0|12,20,31,1,0,0,0,0,0,0" +
                             "|24001,24002,24003,0,0,0,0,0,0,0|9,18,25,0,0,0,0,0,0,0", Next("PriceUpdateCallback"));

                for (int i = 0; i < 150 && !t4.WaitForPositionsAndOrdersToLoad(); i++) Thread.Sleep(100);
                Assert.True(t4.EnumerateAllPositionsAndOrders());
                Assert.Equal("DEMO-1001|9|100000|6", Next("AccountCallback"));
                Assert.Equal("DEMO-1001|9|100000|6|CME_Eq|6|ES|2|" + es + "|16|0|23980|2|2|0", Next("PositionCallback"));
                Assert.Equal(" Working 23920 1 ", Order());    // carried from an earlier day, by no user
                Assert.Equal("DEMO-1002|9|50000|5", Next("AccountCallback"));

                // a buy below the market works, is amended (revision sent, then done) and cancelled (pull sent, then done); the server's
                // updates name the session's user, the sent states none (Revise and Pull without a user clear it)
                Assert.True(t4.NewOrder("DEMO-1001", "CME_Eq", "ES", es, "T1", DLLTradeTypes.Long, DLLOrderTypes.Limit, false, 23990, 0, 1));
                Assert.Equal("T1 Working 23990 1 demo", Order());
                Assert.Equal("24000", lastTrade);    // the last trade's 600000 ticks / Numerator 25, as the other prices
                Assert.True(t4.AmendOrder("T1", 23995, 0, 2));
                Assert.Equal(new[] { "T1 Working 23990 1 ", "T1 Working 23995 2 demo" }, new[] { Order(), Order() });
                host.EnterLock();    // Pull, unlike Revise, sends without the lock that the answer waits for (UseReceiveQueue 0)
                try { Assert.True(t4.CancelOrder("T1")); } finally { host.ExitLock(); }
                Assert.Equal(new[] { "T1 Working 23995 2 ", "T1 Cancelled 23995 0 demo" }, new[] { Order(), Order() });
                Assert.False(t4.NewOrder("NOACC", "CME_Eq", "ES", es, "T2", DLLTradeTypes.Long, DLLOrderTypes.Limit, false, 23990, 0, 1));   // nothing sent
                Assert.False(t4.AmendOrder("999", 23990, 0, 1));   // no such order: nothing sent
                Assert.True(t4.Unsubscribe("CME_Eq", "ES", es));
            }
            finally
            {
                t4.Shutdown();    // disposes the host and clears t4Host
            }
        }

        [Fact]
        public void CallsWhileTheMarketListsDownload()
        {
            var t4 = new T4InterOp();
            Assert.False(t4.Initialize("DemoFirm", false, "demo", "Demo1234", dir));
            try
            {
                var host = LogIn(t4);

                // two subscribes while CME_Eq's contracts download are both made once the lists are in; the lists complete
                // under the host's lock (UseReceiveQueue 0), so holding it keeps them downloading over both
                const string h27 = "XCME_Eq ES (H27)", m27 = "XCME_Eq ES (M27)";
                host.EnterLock();
                try { Assert.True(t4.Subscribe("CME_Eq", "ES", h27)); Assert.True(t4.Subscribe("CME_Eq", "ES", m27)); } finally { host.ExitLock(); }

                // an order is refused while NYMEX's contracts, then CL's markets, download, and placed once they are in;
                // neither it nor an unsubscribe subscribes CL
                const string cl = "XNYM CL (G27)";
                Assert.True(t4.Unsubscribe("NYMEX", "CL", cl));
                Func<bool> order = () => t4.NewOrder("DEMO-1001", "NYMEX", "CL", cl, "T1", DLLTradeTypes.Long, DLLOrderTypes.Limit, false, 7000, 0, 1);
                Assert.False(order());
                for (int i = 0; i < 150 && !order(); i++) Thread.Sleep(100);
                Assert.Equal("T1 Working 7000 1 demo", Enumerable.Range(0, 5).Select(_ => Order()).First(o => o.StartsWith("T1 ")));   // after the carried order
                Func<string[]> subscribed = () => File.ReadAllLines(Path.Combine(dir, "callbacks.txt"))
                    .Where(l => l.StartsWith("PriceUpdateCallback")).Select(l => l.Split('\t')[2]).Distinct().OrderBy(x => x).ToArray();
                for (int i = 0; i < 150 && subscribed().Length < 2; i++) Thread.Sleep(100);
                Assert.Equal(new[] { h27, m27 }, subscribed());
            }
            finally
            {
                t4.Shutdown();
            }
        }

        /// <summary>MapOrderState for an order in the given state (no public path: T4InterOp gets no orders
        /// without a licensed host).</summary>
        static DLLOrderStates Map(OrderChange change, OrderStatus status = OrderStatus.Working, int filled = 0, string tag = "T1")
        {
            var order = (T4.API.Order)FormatterServices.GetUninitializedObject(typeof(T4.API.Order));
            typeof(T4.API.Order).GetField("moUpdateMessage", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(order,
                new T4.Messages.MsgOrderUpdate { Change = change, Status = status, TotalFillVolume = filled, CurrentVolume = 2, Tag = tag });
            return (DLLOrderStates)typeof(T4InterOp).GetMethod("MapOrderState", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(new T4InterOp(), new object[] { order });
        }

        [Fact]
        public void OrderStateFollowsTheChangeStatusAndFills()
        {
            Assert.Equal(DLLOrderStates.Pending, Map(OrderChange.SubmissionSent));
            Assert.Equal(DLLOrderStates.Undefined, Map(OrderChange.SubmissionSent, tag: ""));
            Assert.Equal(DLLOrderStates.Working, Map(OrderChange.SubmissionSuccess));
            Assert.Equal(DLLOrderStates.Rejected, Map(OrderChange.SubmissionRejected, OrderStatus.Rejected));
            Assert.Equal(DLLOrderStates.Working, Map(OrderChange.RevisionSuccess));
            Assert.Equal(DLLOrderStates.Rejected, Map(OrderChange.RevisionSuccess, OrderStatus.Rejected));
            Assert.Equal(DLLOrderStates.Undefined, Map(OrderChange.RevisionRejected));
            Assert.Equal(DLLOrderStates.Pending, Map(OrderChange.PullSent));
            Assert.Equal(DLLOrderStates.Cancelled, Map(OrderChange.PullSuccess, OrderStatus.Finished));
            Assert.Equal(DLLOrderStates.BalanceCancelled, Map(OrderChange.PullSuccess, OrderStatus.Finished, 1));
            Assert.Equal(DLLOrderStates.Rejected, Map(OrderChange.PullRejected));
            Assert.Equal(DLLOrderStates.Working, Map(OrderChange.Trade, OrderStatus.Working, 1));
            Assert.Equal(DLLOrderStates.Filled, Map(OrderChange.Trade, OrderStatus.Finished, 2));
            Assert.Equal(DLLOrderStates.Filled, Map(OrderChange.TradeCompleted, OrderStatus.Finished, 2));
            Assert.Equal(DLLOrderStates.BalanceCancelled, Map(OrderChange.TradeCompleted, OrderStatus.Finished, 1));
            Assert.Equal(DLLOrderStates.Undefined, Map(OrderChange.TradeBusted));
        }
    }
}
