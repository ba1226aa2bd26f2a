/*
 * A control message asking for an instrument by symbol. Serialize skips the header space, writes
 * the symbol, then lets the base class fill in the header.
 */
namespace ElnoRio.Transport.Control {
   internal class FindInstrument : Message {
      public string Symbol { get; private set; }

      public FindInstrument(string symbol, MessageId messageId) : base(TypeId.find_instrument, messageId)
      {
         Symbol = symbol;
      }

      public override void Serialize(ISerializer serializer)
      {
         Message.Reset(serializer);

         serializer.Serialize(Symbol);

         base.Serialize(serializer);
      }
   }
}
