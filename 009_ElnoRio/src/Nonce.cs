using ElnoRio.Server;
using ElnoRio.Transport;

namespace ElnoRio
{
    namespace Transport.MarketData
    {
        /// <summary>The Nonce message.</summary>
        ///
        internal class Nonce : Message
        {
            /// <value>The array of 40 bytes.</value>
            ///
            public byte[] Bytes;

            /// <summary>
            /// Create an instance of Nonce.
            /// </summary>
            ///
            /// <param name="serializer">Deserialize 40 bytes.</param>
            ///
            public Nonce(ISerializer serializer) :
                base(TypeId.nonce)
            {
                // Consumes exactly 40 bytes and advances Offset by 40.
                Bytes = serializer.Deserialize(40);
            }
        }
    }
}
