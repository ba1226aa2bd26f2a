/*
 * Converts values to and from big-endian bytes at a moving Offset in a shared Buffer. Every
 * Serialize overload writes at Offset and advances it by the bytes written, and every Deserialize
 * overload reads there and advances the same way, so fields must be read in exactly the order they
 * were written. Offset is never checked against Buffer's length, and going past the end throws
 * from the array or encoding call. Strings travel as a two-byte length followed by ASCII bytes.
 * Enums either pass through a switch to a separate wire enum or are cast straight to a fixed
 * width.
 */
using System;
using System.Text;

using ElnoRio.Server;

namespace ElnoRio
{
    namespace Transport
    {
        /// <summary>
        /// Serializes and deserializes fundamental data types.
        /// </summary>
        ///
        /// <remarks>
        ///
        /// The Serializer class serializes fundamental data types into
        /// big endian sequences.
        ///
        /// The Serializer class is a lightweight class designed to exists
        /// for a short period relative to the associated Message.
        ///
        /// The <see cref="Buffer"/> persists throughout the life of a Connection.
        ///
        /// </remarks>
        ///
        public class Serializer : ISerializer
        {
            /// <summary>
            /// Gets or sets the serializer buffer.
            /// </summary>
            ///
            /// <value>The serializer buffer.</value>
            ///
            public byte[] Buffer
            {
                get;
                set;
            }

            public int Offset
            {
                get;
                set;
            }

            /// <summary>
            /// The default buffer is 1024 bytes starting at offset zero and is not resized by any
            /// method here, so a serialized message must fit within it.
            /// </summary>
            public Serializer() : this(new byte[1024], 0) {}

            /// <summary>
            /// Creates an instance of Serializer
            /// </summary>
            ///
            /// <param name="buffer">The serializer buffer.</param>
            ///
            /// <param name="offset">Offset into buffer where serialization starts.</param>
            ///
            public Serializer(byte[] buffer, int offset)
            {
                // The array is kept by reference, so bytes written here land in the caller's
                // buffer.
                Buffer = buffer;
                Offset = offset;
            }

            public override string ToString()
            {
                // Prints every byte of Buffer as a three-digit decimal, including the bytes past
                // Offset.
                var s = "Serializer(" + Offset + ", {";
                foreach (var b in Buffer)
                    s += b.ToString("D3", Format.CultureInfo) + ", ";
                s += "})";
                return s;
            }

            // Serialize
            //

            public void Serialize(byte b)
            {
                // Writes one byte and moves Offset by one; the integer writers below are built
                // from it.
                Buffer[Offset++] = b;
            }

            public void Serialize(byte[] bytes)
            {
                // No length is written, so the reader must already know the count, as
                // Deserialize(int) expects.
                bytes.CopyTo(Buffer, Offset);
                Offset += bytes.Length;
            }

            public void Serialize(string s)
            {
                // Null is written as an empty string and so reads back empty, not null. The length
                // prefix is a ushort, so it can only express up to 65535 characters, and
                // Encoding.ASCII writes '?' for characters above 127. Example: "AB" is written as
                // 00 02 41 42.
                if (s == null) s = string.Empty;
                Serialize((ushort) s.Length);
                Encoding.ASCII.GetBytes(s, 0, s.Length, Buffer, Offset);
                Offset += s.Length;
            }

            public void Serialize(int signed)
            {
                // assumes sizeof(int) == sizeof(uint)
                var byteCount = 4;
                // Post-decrement runs the body with byteCount 3, 2, 1 and 0, shifting by 24, 16, 8
                // and 0 bits, so the most significant byte goes first. Example: 258 becomes 00 00
                // 01 02, and -1 becomes FF FF FF FF.
                while (byteCount-- > 0)
                    Serialize((byte) (0xFF & (signed >> (byteCount << 3))));
            }

            public void Serialize(ushort unsigned)
            {
                // High byte first: 0x1234 becomes 12 34.
                Serialize((byte) (0xFF & (unsigned >> 8)));
                Serialize((byte) (0xFF & (unsigned)));
            }

            public void Serialize(uint unsigned)
            {
                // Same order as the int writer: 0x01020304 becomes 01 02 03 04.
                var byteCount = 4; // sizeof(unsigned) * 8 / 8;
                while (byteCount-- > 0)
                    Serialize((byte) (0xFF & (unsigned >> (byteCount << 3))));
            }

            public void Serialize(ulong unsigned)
            {
                // Eight bytes with shifts from 56 down to 0, most significant first.
                var byteCount = 8;
                while (byteCount-- > 0)
                    Serialize((byte) (0xFF & (unsigned >> (byteCount << 3))));
            }

            public void Serialize(double d)
            {
                // BitConverter returns bytes in the machine's order and the loop emits index 7
                // down to 0, reversing them, which gives big-endian output on a little-endian
                // machine.
                for (var byteCount = 0; byteCount < 8; ++byteCount)
                    Serialize(BitConverter.GetBytes(d)[7 - byteCount]);
            }

            public void Serialize(AccountId id)
            {
                // Identifier types write their own fields by calling back into this serializer.
                id.serialize(this);
            }

            public void Serialize(InstrumentId id)
            {
                id.serialize(this);
            }

            public void Serialize(OrderId id)
            {
                id.serialize(this);
            }

            public void Serialize(Price price)
            {
                // Only Significand is written, and its width is that of the Serialize overload
                // matching its type.
                Serialize(price.Significand);
            }

            // Deserialize
            //

            public void Deserialize(out byte result)
            {
                // Reads one byte and moves Offset by one; the integer readers below are built from
                // it.
                result = Buffer[Offset++];
            }

            public void Deserialize(out string result)
            {
                // Reads the two-byte length, then that many ASCII bytes. Example: 00 02 41 42
                // gives "AB" and moves Offset by four, and a zero length gives an empty string,
                // never null.
                ushort length;
                Deserialize(out length);
                result = Encoding.ASCII.GetString(Buffer, Offset, length);
                Offset += length;
            }

            public void Deserialize(out ushort result)
            {
                // The first byte read becomes the high byte: 12 34 gives 0x1234.
                byte uiByte;
                Deserialize(out uiByte);
                result = uiByte;
                result <<= 8;
                Deserialize(out uiByte);
                result |= uiByte;
            }

            public void Deserialize(out int result)
            {
                byte uiByte;
                Deserialize(out uiByte);
                result = uiByte;

                // assumes sizeof(int) == sizeof(uint)
                var byteCount = 4;
                // The first byte is read before the loop, and pre-decrement runs the loop three
                // times, each shifting left 8 bits and OR-ing in the next byte. Example: FF FF FF
                // FE gives -2 because the first byte ends up in the sign bit.
                while (--byteCount > 0)
                {
                    result <<= 8;
                    Deserialize(out uiByte);
                    result |= uiByte;
                }
            }

            public void Deserialize(out long result)
            {
                byte uiByte;
                Deserialize(out uiByte);
                result = uiByte;

                // Eight bytes in all: one before the loop and seven inside it.
                var byteCount = 8;
                while (--byteCount > 0)
                {
                    result <<= 8;
                    Deserialize(out uiByte);
                    result |= uiByte;
                }
            }

            public void Deserialize(out uint result)
            {
                byte uiByte;
                Deserialize(out uiByte);
                result = uiByte;

                // assumes sizeof(int) == sizeof(uint)
                var byteCount = 4;
                // Four bytes as in the int reader, but the result stays unsigned, so FF FF FF FE
                // gives 4294967294.
                while (--byteCount > 0)
                {
                    result <<= 8;
                    Deserialize(out uiByte);
                    result |= uiByte;
                }
            }

            public void Deserialize(out ulong result)
            {
                byte uiByte;
                Deserialize(out uiByte);
                result = uiByte;

                // Eight bytes, with the first one read becoming the most significant.
                var byteCount = 8;
                while (--byteCount > 0)
                {
                    result <<= 8;
                    Deserialize(out uiByte);
                    result |= uiByte;
                }
            }

            public void Deserialize(out double result)
            {
                var bytes = new byte[8];
                // Filling index 7 down to 0 undoes the reversal in Serialize(double) before
                // BitConverter reads the bytes in the machine's order.
                for (var byteCount = 0; byteCount < 8; ++byteCount)
                    Deserialize(out bytes[7 - byteCount]);
                result = BitConverter.ToDouble(bytes, 0);
            }

            public void Deserialize(out Money result)
            {
                // Money is built from a signed eight-byte big-endian value.
                long benum;
                Deserialize(out benum);
                result = new Money(benum);
            }

            public void Deserialize(out ITradeDate result)
            {
                int yyyymmdd;
                // Trade dates travel as a four-byte signed integer handed unchanged to the
                // TradeDate constructor.
                Deserialize(out yyyymmdd);
                result = new TradeDate(yyyymmdd);
            }

            public byte[] Deserialize(int length)
            {
                // Copies length bytes one at a time and moves Offset by length. A length of zero
                // gives an empty array, and a negative length throws when the array is created.
                var result = new byte[length];
                int resultOffset;
                for (resultOffset = 0; resultOffset < length; ++resultOffset)
                    Deserialize(out result[resultOffset]);
                return result;
            }

            public void Deserialize(out AccountId result)
            {
                // The identifier constructors read their own fields from this serializer, moving
                // Offset as they go.
                result = new AccountId(this);
            }

            public void Deserialize(out InstrumentId result)
            {
                result = new InstrumentId(this);
            }

            public void Deserialize(out OrderId result)
            {
                result = new OrderId(this);
            }


            // Type Conversions
            //

            public void Serialize(InstrumentTypes instrumentType)
            {
                // Cash goes out as Spot and Equity as Security, with the option kinds paired the
                // same way, each as a single byte.
                switch (instrumentType)
                {
                case InstrumentTypes.Future:
                    Serialize((byte) InstrumentType.Future);
                    break;
                case InstrumentTypes.Cash:
                    Serialize((byte) InstrumentType.Spot);
                    break;
                case InstrumentTypes.Equity:
                    Serialize((byte) InstrumentType.Security);
                    break;
                case InstrumentTypes.FutureOption:
                    Serialize((byte) InstrumentType.FutureOption);
                    break;
                case InstrumentTypes.CashOption:
                    Serialize((byte) InstrumentType.SpotOption);
                    break;
                case InstrumentTypes.EquityOption:
                    Serialize((byte) InstrumentType.SecurityOption);
                    break;
                default:
                    // Any unlisted value is written as InstrumentType.None.
                    Serialize((byte) InstrumentType.None);
                    break;
                }
            }

            public void Deserialize(out InstrumentTypes result)
            {
                // Reads the byte directly instead of through Deserialize(out byte), with the same
                // effect; any byte matching none of the six codes gives InstrumentTypes.None.
                var b = Buffer[Offset++];

                switch ((InstrumentType) b)
                {
                case InstrumentType.Future:
                    result = InstrumentTypes.Future;
                    break;
                case InstrumentType.Spot:
                    result = InstrumentTypes.Cash;
                    break;
                case InstrumentType.Security:
                    result = InstrumentTypes.Equity;
                    break;
                case InstrumentType.FutureOption:
                    result = InstrumentTypes.FutureOption;
                    break;
                case InstrumentType.SpotOption:
                    result = InstrumentTypes.CashOption;
                    break;
                case InstrumentType.SecurityOption:
                    result = InstrumentTypes.EquityOption;
                    break;
                default:
                    result = InstrumentTypes.None;
                    break;
                }
            }

            public void Serialize(ElnoRio.Trading.EventFilters eventFilters)
            {
                // The bit in endofReplayMask is set only when Replay is absent, and with Replay
                // present the value goes out unchanged. Example: a filter value of 0 is written as
                // 00 80 00 00.
                var endofReplayMask = 0x800000u;
                var value = (uint) eventFilters;
                if ((eventFilters & ElnoRio.Trading.EventFilters.Replay) == 0)
                    value |= endofReplayMask;
                Serialize(value);
            }

            public void Serialize(ElnoRio.Trading.LegType legType)
            {
                // Only OCA has its own code; every other leg type is written as
                // SyntheticLegType.None, four bytes either way.
                switch (legType)
                {
                case ElnoRio.Trading.LegType.OCA:
                    Serialize((uint) SyntheticLegType.OCA);
                    break;

                default:
                    Serialize((uint) SyntheticLegType.None);
                    break;
                }
            }

            public void Deserialize(out ElnoRio.Trading.LegType result)
            {
                SyntheticLegType value;
                uint i;
                Deserialize(out i);
                value = (SyntheticLegType) i;
                // Any code other than OCA reads as LegType.None, so only OCA and None come back as
                // written.
                switch (value)
                {
                case SyntheticLegType.OCA:
                    result = ElnoRio.Trading.LegType.OCA;
                    break;

                default:
                    result = ElnoRio.Trading.LegType.None;
                    break;
                }
            }

            public void Serialize(ElnoRio.Trading.TimeInForce timeInForce)
            {
                // Each time in force goes out as a one-byte Duration code.
                switch (timeInForce)
                {
                case ElnoRio.Trading.TimeInForce.FOK:
                    Serialize((byte) Duration.FOK);
                    break;
                case ElnoRio.Trading.TimeInForce.Day:
                    Serialize((byte) Duration.Day);
                    break;
                case ElnoRio.Trading.TimeInForce.GTC:
                    Serialize((byte) Duration.GTC);
                    break;
                // Unlisted values write Duration.None, so the fields that follow keep their place.
                default:
                    Serialize((byte) Duration.None);
                    break;
                }
            }

            public void Deserialize(out ElnoRio.Trading.TimeInForce result)
            {
                var b = Buffer[Offset++];
                // Any byte other than the FOK, Day and GTC codes reads as Day, whereas the writer
                // sends Duration.None for unlisted values.
                switch ((Duration) b)
                {
                case Duration.FOK:
                    result = ElnoRio.Trading.TimeInForce.FOK;
                    break;
                case Duration.Day:
                    result = ElnoRio.Trading.TimeInForce.Day;
                    break;
                case Duration.GTC:
                    result = ElnoRio.Trading.TimeInForce.GTC;
                    break;
                default:
                    result = ElnoRio.Trading.TimeInForce.Day;
                    break;
                }
            }

            public void Serialize(LicenseType licenseType)
            {
                // LicenseType is cast straight to a four-byte value, with no mapping table.
                Serialize((uint)licenseType);
            }

            public void Deserialize(out LicenseType result)
            {
                uint i;
                Deserialize(out i);
                // Any four-byte value is accepted, including ones with no named LicenseType.
                result = (LicenseType)i;
            }

            public void Serialize(OrderStatus orderStatus)
            {
                // One byte; this overload and the server OrderStatus overload share the layout but
                // take separate types.
                Serialize((byte)orderStatus);
            }

            public void Deserialize(out OrderStatus result)
            {
                byte i;
                Deserialize(out i);
                result = (OrderStatus)i;
            }

            public void Serialize(ElnoRio.Server.OrderStatus orderStatus)
            {
                Serialize((byte)orderStatus);
            }

            public void Deserialize(out ElnoRio.Server.OrderStatus result)
            {
                byte i;
                Deserialize(out i);
                result = (ElnoRio.Server.OrderStatus)i;
            }

            public void Serialize(ElnoRio.Server.Reason reason)
            {
                Serialize((byte)reason);
            }

            public void Deserialize(out ElnoRio.Server.Reason result)
            {
                byte i;
                Deserialize(out i);
                // Any byte is cast through, so an unknown code yields an unnamed Reason value.
                result = (ElnoRio.Server.Reason)i;
            }

            public void Serialize(ElnoRio.Trading.ErrorCode errorCode)
            {
                // Two bytes, high byte first.
                Serialize((ushort)errorCode);
            }

            public void Deserialize(out ElnoRio.Trading.ErrorCode result)
            {
                ushort i;
                Deserialize(out i);
                result = (ElnoRio.Trading.ErrorCode)i;
            }

            public void Serialize(ElnoRio.Trading.OrderEventType orderEventType)
            {
                Serialize((byte)orderEventType);
            }

            public void Deserialize(out ElnoRio.Trading.OrderEventType result)
            {
                byte i;
                Deserialize(out i);
                result = (ElnoRio.Trading.OrderEventType)i;
            }

            public void Serialize(ElnoRio.Trading.OrderType orderType)
            {
                Serialize((byte)orderType);
            }

            public void Deserialize(out ElnoRio.Trading.OrderType result)
            {
                byte i;
                Deserialize(out i);
                result = (ElnoRio.Trading.OrderType)i;
            }

            public void Serialize(ElnoRio.Trading.Side side)
            {
                Serialize((byte)side);
            }

            public void Deserialize(out ElnoRio.Trading.Side result)
            {
                byte i;
                Deserialize(out i);
                result = (ElnoRio.Trading.Side)i;
            }

            public void Serialize(ElnoRio.Trading.Subtypes subtypes)
            {
                // Cast straight to four bytes, so any bit pattern in Subtypes passes through
                // unchanged in both directions.
                Serialize((uint)subtypes);
            }

            public void Deserialize(out ElnoRio.Trading.Subtypes result)
            {
                uint i;
                Deserialize(out i);
                result = (ElnoRio.Trading.Subtypes)i;
            }
        }
    }
}
