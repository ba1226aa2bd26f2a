/*
 * Ping message with only a header and a new MessageId.
 */
using ElnoRio.Transport;

namespace ElnoRio.Transport.Trading
{
   class Ping : HeaderMessage
   {
      public Ping() : 
         base(TypeId.ping,new MessageId())
      {}
   }
}
