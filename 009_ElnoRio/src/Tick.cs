using System;

using ElnoRio.Server;
using ElnoRio.Transport;

namespace ElnoRio
{
    namespace Transport.MarketData
    {
        /// <summary>A message containing trading price and size</summary>
        ///
        internal class Tick : Message
        {
            /// <summary>A message containing trading price and size</summary>
            ///
            /// <param name="typeId">The Type ID.</param>
            ///
            /// <param name="serializer">To Deserialize the message.</param>
            ///
            public Tick(TypeId typeId, ISerializer serializer) : base(typeId)
            {
                // Reads five 4-byte fields in wire order. Offset advances 4 after each, so 20
                // bytes are consumed in total.
                var bytes = serializer.Buffer;

                Price = BitConverter.ToInt32(bytes, serializer.Offset);
                serializer.Offset += 4;

                Size = BitConverter.ToInt32(bytes, serializer.Offset);
                serializer.Offset += 4;

                Timestamp = BitConverter.ToUInt32(bytes, serializer.Offset);
                serializer.Offset += 4;

                USec = BitConverter.ToUInt32(bytes, serializer.Offset);
                serializer.Offset += 4;

                Flags = BitConverter.ToUInt32(bytes, serializer.Offset);
                serializer.Offset += 4;
            }

            /// <value>The trade price.</value>
            ///
            public int Price;

            /// <value>The trade size.</value>
            ///
            public int Size;

            /// <value>The timestamp in seconds.</value>
            ///
            public uint  Timestamp;

            /// <value>The value of <c>usec</c>.</value>
            ///
            public uint  USec;

            /// <value>The trade flags.</value>
            ///
            public uint  Flags;
        }
    }
}
