/*
 * A market-data init header message with the init type ID and no fields of its own.
 */
using ElnoRio.Server;
using ElnoRio.Transport;

namespace ElnoRio
{
    namespace Transport.MarketData
    {
        internal class Init : HeaderMessage
        {
            public Init() : base(TypeId.init)
            {
            }
        }
    }
}
