/*
 * Declares the Flatten trading message and two event types. Flatten writes the account id, a
 * default OrderId and the instrument id before the base message fields. AccountEvent holds an
 * account and a timestamp that one of its setTimestamp overloads fills in. OrderRequest marks an
 * order event as a request.
 */
using System;
using ElnoRio.Transport;
using ElnoRio.Transport.Trading;

namespace ElnoRio.Transport.Trading
{
   class Flatten : Message
   {
      public AccountId AccountId { get; private set; }
      public InstrumentId InstrumentId { get; private set; }
      public Flatten(AccountId accountId, InstrumentId instrumentId, MessageId messageId)
         : base(Transport.TypeId.flatten_position,messageId)
      {
         this.AccountId = accountId;
         this.InstrumentId = instrumentId;
      }
      public override void Serialize(ISerializer serializer)
      {
         Message.Reset(serializer);
         serializer.Serialize(this.AccountId);
         // The message has no order of its own, so a new default OrderId fills the order-id
         // position between account and instrument.
         serializer.Serialize(new OrderId());
         serializer.Serialize(this.InstrumentId);
         base.Serialize(serializer);
      }
   }
}

namespace ElnoRio.Trading
{
   public class AccountEvent
   {
      public IAccount Account { get; private set; }
      /// <summary>
      /// Timestamp stays at its default until a setTimestamp overload runs, giving the current UTC
      /// time, another event's time, or a transport Timestamp's DateTime.
      /// </summary>
      public DateTime Timestamp { get; private set; }
      public override string ToString() { return this.GetType().Name + "(" + this.Account + ")"; }

      internal Transport.TypeId TypeId { get; set; }

      internal AccountEvent(Transport.TypeId typeId, IAccount account)
      {
         this.Account = account;
         this.TypeId = typeId;
      }
      internal void setTimestamp() { this.Timestamp = DateTime.UtcNow; }
      internal void setTimestamp(AccountEvent accountEvent) { this.Timestamp = accountEvent.Timestamp; }
      internal void setTimestamp(Timestamp timestamp) { this.Timestamp = timestamp.DateTime; }
   }

   public class OrderRequest : OrderEvent
   {
      internal OrderRequest(Context context, Transport.Trading.Order impl)
         : base(context,impl)
      {
         this.EventType = OrderEventType.OrderRequest;
      }
   }
}
