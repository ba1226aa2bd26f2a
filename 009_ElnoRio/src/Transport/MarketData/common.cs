/*
 * Defines two market-data messages. Ping carries only a header with the ping type id, while Auth
 * carries the session UUID, the login digest, the instrument id and filter flags.
 */
using System;

namespace ElnoRio.Transport.MarketData
{
   class Ping : HeaderMessage
   {
      public Ping() : base(ElnoRio.Transport.TypeId.ping)
      {
      }
   }
}

namespace ElnoRio.Transport.MarketData
{
   class Auth : Message
   {
      public byte[] UUID { get; private set; }
      public byte[] Digest { get; private set; }
      public InstrumentId InstrumentId { get; private set; }
      public uint Flags { get; private set; }

      public Auth(byte[] uuid, byte[] digest, InstrumentId instrumentId, uint flags) 
      : base(ElnoRio.Transport.TypeId.auth)
      {
         this.UUID = uuid;
         this.Digest = digest;
         this.InstrumentId = instrumentId;
         this.Flags = flags;
      }
      public override void Serialize(ISerializer serializer)
      {
         Message.Reset(serializer);
         serializer.Serialize(this.UUID);
         serializer.Serialize(this.Digest);
         serializer.Serialize(this.InstrumentId.getBytes());
         // Flags are written as BitConverter bytes, so their byte order follows the host machine.
         serializer.Serialize(BitConverter.GetBytes(this.Flags));
         base.Serialize(serializer);
      }
   }
}
