/*
 * Builds the instrument metadata message by reading its fields from the serializer in the
 * constructor. Each read advances the shared offset, so the Deserialize calls must stay in the
 * order the fields were written; moving or adding a line shifts every field after it.
 */
using System;

using ElnoRio;
using ElnoRio.Server;
using ElnoRio.Transport;

namespace ElnoRio
{
    namespace Transport.Control
    {
        /// <summary>
        /// The Instrument Metadata Message.
        /// </summary>
        ///
        internal class DefInstrument : Message
        {
            public InstrumentId Id;
            public string Symbol;
            public byte Exchange;
            public uint Precision;
            public string ProductCode;
            public string Description;
            public uint TickSize;
            public ulong PointValue;
            public ushort CurrencyId;
            public uint PriceFormat;
            public InstrumentTypes Type;
            public byte Status;

            public DefInstrument(ISerializer serializer) :
                base(TypeId.def_instrument)
            {
                serializer.Deserialize(out Id);
                serializer.Deserialize(out Symbol);
                serializer.Deserialize(out Exchange);
                serializer.Deserialize(out Precision);
                serializer.Deserialize(out ProductCode);
                serializer.Deserialize(out Description);
                serializer.Deserialize(out TickSize);
                serializer.Deserialize(out PointValue);
                serializer.Deserialize(out CurrencyId);
                serializer.Deserialize(out PriceFormat);
                // Type comes from one byte mapped by the serializer's InstrumentType switch, and a
                // byte with no match becomes InstrumentTypes.None.
                serializer.Deserialize(out Type);
                serializer.Deserialize(out Status);
            }
        }
    }
}
