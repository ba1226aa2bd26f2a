/*
 * Shared order helpers for Order and the trading layer. They build one-line text for orders,
 * decide whether a status is terminal, and serialize an order into an OrderRequest, including the
 * link to a multi-leg parent. The cancel, send and input helpers act only on the concrete Order
 * type and return nothing, or null, for null or for any other IOrder implementation.
 */
using System;
using System.Text;
using ElnoRio.Trading;
using ElnoRio.Transport;
using ElnoRio.Transport.Trading;

namespace ElnoRio
{
  /// <summary>
  /// Order utilities (not for application use).
  /// </summary>
  public static class OrderUtil
  {
    internal static string format(IAccount account,
      IOrderInput input, OrderId id, OrderStatus status,
      DateTime tradeDate)
    {
      // Uses the input's runtime class name as the prefix.
      var typeName = input.GetType().Name;
      return _format(typeName, account, input, id, status, tradeDate);
    }

    internal static string format(string typeName, IAccount account,
      IOrderInput input, OrderId id, OrderStatus status)
    {
      // Passing default(DateTime) keeps the trade date out of the text.
      return _format(typeName, account, input, id, status, default(DateTime));
    }

    private static string _format(string typeName, IAccount account,
      IOrderInput input, OrderId id, OrderStatus status,
      DateTime tradeDate)
    {
      // The output shape is TypeName(account[, id], instrument, order type, time in force, side
      // quantity[ @ limit][ [trigger]][, status][, date]), and 64 is only the starting capacity.
      var s = new StringBuilder(typeName, 64);
      s.Append("(").Append(account);
      if (id.IsValid)
      {
        s.Append(", ").Append(id);
      }
      s.Append(", ").Append(input.Instrument);
      s.Append(", ").Append(input.OrderType);
      s.Append(", ").Append(input.TimeInForce);
      s.Append(", ").Append(input.Side);
      s.Append(' ').Append(input.Quantity);
      if (!input.LimitPrice.IsZero)
      {
        s.Append(" @ ").Append(input.LimitPrice);
      }

      if (!input.TriggerPrice.IsZero)
      {
        s.Append(" [").Append(input.TriggerPrice).Append("]");
      }

      if (status != OrderStatus.None)
      {
        s.Append(", ").Append(status);
      }

      if (tradeDate != default(DateTime))
      {
        s.Append(", ").Append(tradeDate.ToShortDateString());
      }

      return s.Append(")").ToString();
    }

    /// <summary>
    /// Returns true if specified status is a "complete state".
    /// </summary>
    /// <param name="status"></param>
    /// <returns></returns>
    public static bool isComplete(OrderStatus status)
    {
      // Filled, DoneForDay, Canceled, Rejected, Calculated and Expired count as complete, and
      // every other status, None included, returns false.
      switch (status)
      {
      case OrderStatus.Filled:
      case OrderStatus.DoneForDay:
      case OrderStatus.Canceled:
      case OrderStatus.Rejected:
      case OrderStatus.Calculated:
      case OrderStatus.Expired:
        return true;
      }
      return false;
    }

    internal static void Serialize(ISerializer serializer, IOrder order,
      TypeId typeId, MessageId messageId)
    {
      var message = new ElnoRio.Transport.Trading.OrderRequest(typeId, messageId);
      order.OrderInput.initializeRequest(message);
      message.OrderId = order.Id;
      // A leg order links to its parent by the parent's id once that id is valid, and otherwise by
      // the concrete MultiLegOrder's temporary id. A parent of any other IMultiLegOrder type sets
      // neither field.
      if (order.MultiLegOrder != null)
      {
        message.LegType = order.LegType;
        if (order.MultiLegOrder.Id.IsValid)
        {
          message.ParentId = order.MultiLegOrder.Id;
        }
        else
        {
          var multiLegOrder = order.MultiLegOrder as MultiLegOrder;
          if (multiLegOrder != null)
          {
            message.SyntheticId = multiLegOrder.TemporaryId;
          }
        }
      }

      message.Serialize(serializer);
    }

    internal static void Cancel(IOrder order)
    {
      if (order == null)
      {
        return;
      }

      var o = order as Order;
      if (o == null)
      {
        return;
      }

      // Throws OrderException when the order was never sent or has no valid id.
      o._validate();
      o._tradingContext.cancelOrder(o);
    }

    /// <summary>
    /// Sends specified order.
    /// </summary>
    /// <param name="order"></param>
    public static void send(IOrder order)
    {
      if (order == null)
      {
        return;
      }

      var o = order as Order;
      if (o == null)
      {
        return;
      }

      // Unlike Order.Send, this path has no check for an order already sent or for a multi-leg
      // leg.
      o._sent = true;
      o._tradingContext.sendOrder(o);
    }

    public static OrderInput OrderInput(IOrder order)
    {
      if (order == null) { return null; }

      var o = order as Order;
      if (o == null) { return null; }
      // Builds a new input from the order's context and current input, the same way MakeOrderInput
      // does.
      return new ElnoRio.Trading.OrderInput(o._tradingContext, o._input);
    }

    public static OrderInput MakeOrderInput(IOrder order)
    {
      if (order == null) { return null; }

      var o = order as Order;
      if (o == null) { return null; }

      return new ElnoRio.Trading.OrderInput(o._tradingContext, o._input);
    }
  }
}
