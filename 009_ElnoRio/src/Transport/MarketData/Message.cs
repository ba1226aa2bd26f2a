using System;



namespace ElnoRio.Transport.MarketData {

    /// <summary>The root of the message object hierarchy.</summary>
    internal class Message {

        /// <summary>The inheritance hierarchy rooted at Message maps fairly directly to TypeId,
        /// with only a few exceptions.  Take this along as you read on.</summary>
        public TypeId TypeId { get; set; }

        /// <summary>The only constructor of the class.</summary>
        public Message(TypeId typeId) {
            this.TypeId = typeId;
        }

        /// <summary>Prints the TypeId.</summary>
        public override string ToString() {
            return this.TypeId.ToString();
        }

        /// <summary>Writes the message to a serialization buffer
        /// <paramref name="serializer"/>.</summary>
        /// <remarks>Subclasses that do not override this implementation will send a message with no
        /// field information.</remarks>
        public virtual void Serialize(ISerializer serializer) {
            Logger.Log(Logger.Level(this.TypeId), "sending " + this);

            Header header = new Header(serializer.Offset, this.TypeId);
            header.Serialize(serializer.Buffer);
        }

        /// <summary>Creates the full inheritance-based message object for a message in 
        /// serialized form found in buffer <paramref name="buffer"/> at position 
        /// <paramref name="offset"/>.</summary>
        /// <returns>Could be one of the types compatible with the return type: Message.</returns>
        public static Message Deserialize(Byte[] buffer, Int32 offset) {
            // Like the trading header, this one reads at the serializer's current offset and
            // moves past it.
            Serializer serializer = new Serializer(buffer, offset);
            Header header = new Header(serializer);
            Logger.Debug("header: " + header);
            TypeId typeId = (TypeId)header.TypeId;
            switch (typeId) {
            case TypeId.exception: return new Exception(serializer);
            case TypeId.ok: return new Ok(serializer);
            case TypeId.nonce: return new Nonce(serializer);
            case TypeId.ping: return new Ping();
            case TypeId.tick_bid:
            case TypeId.tick_ask:
            case TypeId.tick_best_bid:
            case TypeId.tick_best_ask:
            case TypeId.tick_trade:
            case TypeId.tick_open:
            case TypeId.tick_high:
            case TypeId.tick_low:
            case TypeId.tick_close:
            case TypeId.tick_mode:
            case TypeId.tick_volume:
            case TypeId.tick_settlement:
                return new Tick(typeId, serializer);
            // Unknown types are logged and give a null message.
            default: Logger.Error("cannot deserialize " + typeId); break;
            }
            return null;
        }

        /// <summary>
        /// Moves the cursor past the 4-byte header so a body can be written before the header.
        /// </summary>
        public static void Reset(ISerializer serializer) {
            serializer.Offset = Header.Length;
        }

        /// <summary>Message has a 4-byte header whose definition is contained in this
        /// structure.</summary>
        internal struct Header {

            public static Int32 Length = 4;

            const Byte _wireVersion = 3;
            public UInt16 MessageBodyLength;
            public Byte TypeId;
            public Byte WireVersion;

            public Header(Int32 messageLength, TypeId typeId) {
                // Body length excludes the 4-byte header, so a 12-byte message stores 8.
                this.MessageBodyLength = (UInt16)(messageLength - Length);
                this.TypeId = (Byte)typeId;
                this.WireVersion = _wireVersion;
            }

            public Header(ISerializer serializer) {
                Byte[] buffer = serializer.Buffer;
                Int32 offset = serializer.Offset;
                this.MessageBodyLength = BitConverter.ToUInt16(buffer, offset);
                this.TypeId = buffer[offset + 2];
                this.WireVersion = buffer[offset + 3];
                Logger.Debug("TypeId: " + this.TypeId + " Version: " + this.WireVersion);
                this._validate();
                serializer.Offset += Length;
            }

            public override string ToString() {
                return "Header(" + (TypeId)this.TypeId + ", " + this.MessageBodyLength + ")";
            }

            /// <summary>
            /// Always writes at buffer position 0, so the message must start at the front of the
            /// buffer.
            /// </summary>
            public void Serialize(Byte[] buffer) {
                Byte[] tmp = BitConverter.GetBytes(this.MessageBodyLength);
                tmp.CopyTo(buffer, 0);
                buffer[2] = this.TypeId;
                buffer[3] = this.WireVersion;
            }

            void _validate() {
                // A zero version is accepted; any other mismatch is only logged.
                if (this.WireVersion != 0 && this.WireVersion != _wireVersion) {
                    Logger.Error("WireVersion = " + this.WireVersion);
                }
            }
        }
    }

    /// <summary>Superclass capturing header-related logic for a class of messages.</summary>
    internal class HeaderMessage : Message {

        public HeaderMessage(TypeId typeId) : base(typeId) {
        }

        /// <summary>
        /// The cursor is reset first so that the header records an empty body length of zero.
        /// </summary>
        public override void Serialize(ISerializer serializer) {
            Reset(serializer);
            base.Serialize(serializer);
        }
    }

    /// <summary>Superclass capturing message status and domain logic for a class of messages.
    /// </summary>
    internal class StatusMessage : Message {

        public String Message { get; private set; }

        public StatusMessage(TypeId typeId, ISerializer serializer) : this(typeId) {
            // Skips a second 4-byte length field before the text.
            serializer.Offset += 4;	// the body length is repeated.
            this.Message = StatusMessage._hostOrderString(serializer);
        }

        public StatusMessage(TypeId typeId) : base(typeId) {}
        
        public override string ToString() {
            System.Text.StringBuilder builder = new System.Text.StringBuilder(GetType().Name, 64);
            if (!String.IsNullOrEmpty(this.Message)) {
                builder.Append("(").Append(this.Message).Append(")");
            }
            return builder.ToString();
        }

        /// <summary>
        /// Reads a 2-byte length and then ASCII text; a bad offset gives an empty string with the
        /// cursor at the end of the buffer, and a length that is too long is cut to what remains.
        /// </summary>
        static String _hostOrderString(ISerializer serializer) {
            Byte[] buffer = serializer.Buffer;
            Int32 offset = serializer.Offset;
            if (offset < 0 || offset > buffer.Length - 2) {
                Logger.Error("string length outside of buffer at offset " + offset);
                serializer.Offset = buffer.Length;
                return String.Empty;
            }
            UInt16 length = BitConverter.ToUInt16(buffer, offset);
            Int32 start = offset + 2;
            Int32 available = buffer.Length - start;
            Int32 count = length;
            if (count > available) {
                Logger.Error("string length " + length + " exceeds " + available + " available bytes");
                count = available;
            }
            // The cursor moves past only the bytes actually read, so a cut-short string still
            // leaves it inside the buffer.
            serializer.Offset = start + count;

            return System.Text.Encoding.ASCII.GetString(buffer, start, count);
        }
    }
}
