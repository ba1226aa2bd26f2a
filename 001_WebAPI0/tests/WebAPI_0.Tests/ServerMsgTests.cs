/*
 * Checks that a ServerMsg survives a protobuf-net round trip. One message holds a logon result, an
 * order status with repeated fields and a position status. It is written to bytes, read back and
 * compared field by field, then written again and compared byte for byte.
 */
using System;
using System.IO;
using System.Linq;
using ProtoBuf;
using WebAPI_0;
using Xunit;

namespace WebAPI_0.Tests
{
    public class ServerMsgTests
    {
        /// <summary>
        /// MemoryStream.ToArray copies only the bytes written, so the array is exactly the
        /// serialised message.
        /// </summary>
        static byte[] Write(ServerMsg m) { var ms = new MemoryStream(); Serializer.Serialize(ms, m); return ms.ToArray(); }
        static ServerMsg Read(byte[] b) => Serializer.Deserialize<ServerMsg>(new MemoryStream(b));

        [Fact]
        public void RoundTripKeepsListsAndOptionalFields()
        {
            var m = new ServerMsg { logon_result = new LogonResult { result_code = LogonResult.ResultCode.SUCCESS, base_time = "t0" } };
            // The negative account_id checks that a signed value comes back unchanged.
            var os = new OrderStatus { status = OrderStatus.Status.WORKING, order_id = "9", chain_order_id = "9", account_id = -3, entered_by_user = "u" };
            os.subscription_id.Add(4);
            os.contract_metadata.Add(new ContractMetadata());
            m.order_status.Add(os);
            m.position_status.Add(new PositionStatus { account_id = 1, contract_id = 2, contract_metadata = new ContractMetadata() });
            byte[] b = Write(m);
            Assert.Equal(0x2A, b[0]);                       // order_status: tag 5, length-delimited
            var r = Read(b);
            Assert.Equal(LogonResult.ResultCode.SUCCESS, r.logon_result.result_code);   // required, written though 0
            Assert.Null(r.restore_session_result);
            var o = r.order_status.Single();
            Assert.Equal(new[] { "9", "u" }, new[] { o.order_id, o.entered_by_user });
            Assert.Equal(-3, o.account_id);
            Assert.Equal(4u, o.subscription_id.Single());
            Assert.Single(o.contract_metadata);
            Assert.NotNull(r.position_status.Single().contract_metadata);
            // Writing the read message again must give identical bytes, so reading dropped or
            // reordered nothing.
            Assert.Equal(b, Write(r));
        }
    }
}
