/*
 * Frames trading messages with an 8-byte header: the body length as a UInt16, a type id byte, a
 * wire version byte and the MessageId, written from byte 4. Deserialize reads the header, picks a
 * subclass by TypeId that reads its own body from the same serializer, and then stamps the
 * header's MessageId on the result. Sending code calls Reset, lets the subclass write its body,
 * and then Serialize writes the header at the front of the buffer.
 */
using System;
using System.Text;

using BitConverter = System.BitConverter;



namespace ElnoRio.Transport.Trading {

    internal class Message {

        public TypeId TypeId { get; private set; }
        public MessageId MessageId { get; private set; }

        public Message(TypeId typeId) {
            this.TypeId = typeId;
        }

        public override string ToString() {
            StringBuilder builder = new StringBuilder(this.TypeId.ToString(), 32);
            builder.Append(' ').Append(this.MessageId);

            return builder.ToString();
        }

        /// <summary>
        /// The header's body length comes from the serializer's current offset, so this must run
        /// after the body is written; a 20-byte body leaves Offset at 28 and gives a
        /// MessageBodyLength of 20.
        /// </summary>
        public virtual void Serialize(ISerializer serializer) {
            LogLevel level = Logger.Level(this.TypeId);
            Logger.Log(level, "sending " + this);

            Header header = new Header(serializer.Offset, this.TypeId, this.MessageId);
            header.Serialize(serializer.Buffer);
        }

        /// <summary>
        /// Returns null for the balance and position end-of-replay markers, which are only logged,
        /// and for any unknown TypeId, so callers must check for null.
        /// </summary>
        public static Message Deserialize(Byte[] buffer, Int32 offset) {
            Message message = null;
            Serializer serializer = new Serializer(buffer, offset);

            Header header = new Header(serializer);
            TypeId typeId = (TypeId)header.TypeId;
            switch (typeId) {
            case TypeId.exception:
                message = new Exception(serializer);
                break;
            case TypeId.session:
                message = new Session();
                break;
            case TypeId.ping:
                message = new Ping();
                break;
            case TypeId.balance_report:
            case TypeId.balance_replay:
                message = new Balance(typeId, serializer);
                break;
            case TypeId.position_report:
            case TypeId.position_replay:
                message = new Position(typeId, serializer);
                break;
            case TypeId.order_eor:
                message = new EndOfReplay();
                break;
            case TypeId.order_msgidmap:
                message = new OrderReceipt(serializer);
                break;
            case TypeId.order_report: case TypeId.fill_report: case TypeId.order_replay:
            case TypeId.order_pending: case TypeId.order_opened:
            case TypeId.order_modify_pending: case TypeId.order_modified:
            case TypeId.order_canceled: case TypeId.order_busted:
            case TypeId.order_invalid: case TypeId.order_fail: case TypeId.order_reject:
            case TypeId.order_modify_invalid: case TypeId.order_modify_fail:
            case TypeId.order_modify_reject:
            case TypeId.order_cancel_pending: case TypeId.order_cancel_reject:
                message = new Order(typeId, serializer);
                break;
            case TypeId.balance_eor:
            case TypeId.position_eor:
                Logger.Debug("ignoring " + typeId);
                return message;
            default:
                Logger.Error("cannot deserialize " + typeId);
                return message;
            }
            // MessageId has a private setter, so it is assigned here from the header rather than
            // in each subclass constructor.
            message.MessageId = header.MessageId;

            return message;
        }

        /// <summary>
        /// Skips the header space so that the body is written from byte 8 onward.
        /// </summary>
        public static void Reset(ISerializer serializer) {
            serializer.Offset = Header.Length;
        }

        /// <summary>
        /// Lets subclasses create outgoing messages that already carry a MessageId.
        /// </summary>
        protected Message(TypeId typeId, MessageId messageId) : this(typeId) {
            this.MessageId = messageId;
        }

        internal struct Header {

            public static Int32 Length = 8;

            const Byte _wireVersion = 10;
            public UInt16 MessageBodyLength;
            public Byte TypeId;
            public Byte WireVersion;
            public MessageId MessageId;

            /// <summary>
            /// messageLength counts the header too, so Length is subtracted to get the body length.
            /// </summary>
            public Header(Int32 messageLength, TypeId typeId, MessageId messageId) {
                this.MessageBodyLength = (UInt16)(messageLength - Length);
                this.TypeId = (Byte)typeId;
                this.WireVersion = _wireVersion;
                this.MessageId = messageId;
            }

            /// <summary>
            /// Reads at the serializer's starting offset, where the frame begins in the receive
            /// buffer.
            /// </summary>
            public Header(ISerializer serializer) {
                // Offset is set to start + Length afterwards, whatever MessageId's constructor did
                // to it, so the body is always read from byte 8 of the frame.
                Byte[] buffer = serializer.Buffer;
                Int32 start = serializer.Offset;
                this.MessageBodyLength = BitConverter.ToUInt16(buffer, start);
                this.TypeId = buffer[start + 2];
                this.WireVersion = buffer[start + 3];
                this.MessageId = new MessageId(serializer);
                this._validate();
                serializer.Offset = start + Length;
            }

            /// <summary>
            /// Writes at index 0 of the buffer rather than at the serializer's offset, so an
            /// outgoing frame must begin at the start of the buffer.
            /// </summary>
            public void Serialize(Byte[] buffer) {
                Byte[] tmp = BitConverter.GetBytes(this.MessageBodyLength);
                tmp.CopyTo(buffer, 0);
                buffer[2] = this.TypeId;
                buffer[3] = this.WireVersion;

                tmp = this.MessageId.GetBytes();
                tmp.CopyTo(buffer, 4);
            }

            /// <summary>
            /// Version 0 is accepted alongside 10; any other version is only logged, and parsing
            /// continues.
            /// </summary>
            void _validate() {
                if (this.WireVersion != 0 && this.WireVersion != _wireVersion) {
                    Logger.Error("WireVersion = " + this.WireVersion);
                }
            }
        }
    }
}
