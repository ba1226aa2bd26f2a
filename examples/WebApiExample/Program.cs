/*
 * Round-trips a ServerMsg through protobuf-net. It sets a logon result and one working order
 * status, serializes the message into a MemoryStream and prints the bytes as hex. It then parses a
 * new ServerMsg from those bytes and prints the fields read back, so they can be compared with the
 * values assigned.
 */
using System;
using System.IO;
using ProtoBuf;
using WebAPI_0;

namespace WebApiExample
{
  /// <summary>
  /// Builds a server message with a logon result and one order status, serialises it, parses the
  /// bytes back and prints what came out.
  /// </summary>
  class Program
  {
    static void Main()
    {
      ServerMsg msg = new ServerMsg();
      msg.logon_result = new LogonResult { result_code = LogonResult.ResultCode.SUCCESS, base_time = "2026-12-14T14:00:00", session_token = "token-1" };

      OrderStatus status = new OrderStatus
      {
        status = OrderStatus.Status.WORKING, order_id = "1001", chain_order_id = "1001", account_id = 7,
        status_utc_time = 1500, submission_utc_time = 1000, remaining_qty = 3, entered_by_user = "alice",
        first_statement_date = 20261214
      };
      status.subscription_id.Add(1);
      msg.order_status.Add(status);

      byte[] bytes;
      using (MemoryStream ms = new MemoryStream())
      {
        Serializer.Serialize(ms, msg);
        // ToArray copies the stream's whole contents whatever its position, so bytes holds the
        // complete encoding after the using block disposes the stream.
        bytes = ms.ToArray();
      }
      Console.WriteLine("ServerMsg: {0} bytes: {1}", bytes.Length, BitConverter.ToString(bytes));

      ServerMsg back;
      // A new stream over the bytes starts at position 0, so Deserialize reads the message from
      // its first byte.
      using (MemoryStream ms = new MemoryStream(bytes))
        back = Serializer.Deserialize<ServerMsg>(ms);

      Console.WriteLine("logon_result: {0}, base_time {1}, session_token {2}",
        back.logon_result.result_code, back.logon_result.base_time, back.logon_result.session_token);
      foreach (OrderStatus os in back.order_status)
        Console.WriteLine("order_status: order {0} {1}, account {2}, user {3}, remaining {4}, subscriptions {5}",
          os.order_id, os.status, os.account_id, os.entered_by_user, os.remaining_qty, string.Join(",", os.subscription_id));
    }
  }
}
