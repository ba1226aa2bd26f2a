using System;
using System.Configuration;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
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
