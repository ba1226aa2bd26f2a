/*
 * A control ping message with no fields of its own; Serialize calls Reset before letting the base
 * class write, the same order Auth uses.
 */
using ElnoRio;
using ElnoRio.Server;
using ElnoRio.Transport;

namespace ElnoRio
{
    namespace Transport.Control
    {
        internal class Ping : Message
        {
            public Ping() : base(TypeId.ping)
            {
            }

            public override void Serialize(ISerializer serializer)
            {
                Reset(serializer);
                base.Serialize(serializer);
            }
        }
    }
}
