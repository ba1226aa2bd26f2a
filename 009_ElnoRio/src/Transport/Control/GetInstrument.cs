/*
 * A get_instrument message carrying one instrument id; Serialize resets the serializer, writes the
 * id, and then lets the base class write its part.
 */
using ElnoRio.Transport;

namespace ElnoRio.Transport.Control {
  internal class GetInstrument : Message {
    public InstrumentId Id { get; private set; }

    public GetInstrument(InstrumentId id, MessageId messageId)
      : base(TypeId.get_instrument, messageId) {
      Id = id;
    }

    public override void Serialize(ISerializer serializer) {
      Reset(serializer);
      serializer.Serialize(Id);
      base.Serialize(serializer);
    }
  }
}
