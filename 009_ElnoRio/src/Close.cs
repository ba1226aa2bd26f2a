/*
 * A trading close message: a header message holding only the close type ID and a message ID.
 */
using ElnoRio.Server;
using ElnoRio.Transport;

namespace ElnoRio
{
    namespace Transport.Trading
    {
        internal class Close : HeaderMessage
        {
            public Close(MessageId messageId) : base(TypeId.close, messageId)
            {
            }
        }
    }
}
