/*
 * Cancel-order request that carries the account, instrument and order ids of the order to
 * withdraw.
 */
using ElnoRio.Transport.Control;

namespace ElnoRio.Transport.Trading
{
  internal class Cancel : Message
  {
    public AccountId AccountId
    {
      get;
      private set;
    }

    public InstrumentId InstrumentId
    {
      get;
      private set;
    }

    public OrderId OrderId
    {
      get;
      private set;
    }

    public Cancel(AccountId accountId, InstrumentId instrumentId,
      OrderId orderId, MessageId messageId)
      : base(TypeId.cancel_order, messageId)
    {
      AccountId = accountId;
      InstrumentId = instrumentId;
      OrderId = orderId;
    }

    public override void Serialize(ISerializer serializer)
    {
      // Fields are written as account, order, then instrument, which differs from the
      // constructor's parameter order, and the base message fields follow.
      Message.Reset(serializer);
      serializer.Serialize(AccountId);
      serializer.Serialize(OrderId);
      serializer.Serialize(InstrumentId);
      base.Serialize(serializer);
    }
  }
}
