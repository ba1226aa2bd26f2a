/*
 * An end-of-replay trading message that carries only the order_eor type ID and no fields.
 */
using ElnoRio.Server;
using ElnoRio.Transport;

namespace ElnoRio
{
    namespace Transport.Trading
    {
        internal class EndOfReplay : Message
        {
            public EndOfReplay() : base(TypeId.order_eor)
            {
            }
        }
    }
}
