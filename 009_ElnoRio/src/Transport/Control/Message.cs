/*
 * Defines control messages and their fixed-size header. Sending takes two steps: a subclass moves
 * the serializer offset past the header and writes its body, then calls the base Serialize. The
 * base uses the final offset as the total length and writes the header at the start of the buffer.
 * Receiving reads the header, picks a concrete message type by its type id, and lets that type
 * read the body.
 */
using System;
using System.Text;
using ElnoRio.Transport;

namespace ElnoRio.Transport.Control {
   internal class Message {
      public TypeId TypeId { get; private set; }
      public MessageId MessageId { get; private set; }

      public Message(TypeId typeId)
      {
         TypeId = typeId;
      }

      protected Message(TypeId typeId, MessageId messageId)
         : this(typeId)
      {
         MessageId = messageId;
      }

      public override string ToString()
      {
         StringBuilder sb = new StringBuilder(TypeId.ToString(), 32);
         sb.Append(' ').Append(MessageId);
         return sb.ToString();
      }

      public virtual void Serialize(ISerializer serializer)
      {
         // The log level is chosen per message type.
         LogLevel logLevel = Logger.Level(TypeId);
         Logger.Log(logLevel, "sending " + this);

         // serializer.Offset here is the end of the body, so the header's body length is that
         // offset minus the header length; for example, a body ending at offset 20 gives 12.
         Header header = new Header(serializer.Offset, TypeId, MessageId);
         header.Serialize(serializer.Buffer);
      }

      public static Message Deserialize(byte[] buffer, int offset)
      {
         Message message = null;
         Serializer serializer = new Serializer(buffer, offset);
         Header header = new Header(serializer);
         TypeId typeId = (TypeId) header.TypeId;
         switch(typeId) {
            case TypeId.def_account: message = new DefAccount(serializer); break;
            case TypeId.def_instrument: message = new DefInstrument(serializer); break;
            case TypeId.exception: message = new Exception(serializer); break;
            case TypeId.ping: message = new Ping(); break;
            case TypeId.session: message = new Session(serializer); break;
            default:
               Logger.Error("cannot deserialize " + typeId);
               // Unknown type ids are logged and give a null result.
               return message;
         }
         // The message id is taken from the header, not from the body-reading constructors.
         message.MessageId = header.MessageId;
         return message;
      }

      public static void Reset(ISerializer serializer)
      {
         serializer.Offset = Header.Length;
      }

      /// <summary>
      /// Eight bytes: the body length in two bytes, in the machine byte order BitConverter uses,
      /// then the type id, the wire version, and the message id from offset 4.
      /// </summary>
      internal struct Header {
         public static int Length = 8;

         public Header(int messageLength, TypeId typeId, MessageId messageId)
         {
            MessageBodyLength = (ushort) (messageLength - Length);
            TypeId = (byte) typeId;
            WireVersion = _wireVersion;
            MessageId = messageId;
         }

         public Header(ISerializer serializer)
         {
            byte[] buffer = serializer.Buffer;
            int start = serializer.Offset;
            MessageBodyLength = BitConverter.ToUInt16(buffer, start);
            TypeId = buffer[start + 2];
            WireVersion = buffer[start + 3];
            MessageId = new MessageId(serializer);

            _validate();
            // The offset moves to just past the header whatever the message id consumed, so the
            // body always starts at start plus Length.
            serializer.Offset = start + Length;
         }

         /// <summary>
         /// Always writes at index 0, unlike the reading constructor, which starts at the
         /// serializer's offset.
         /// </summary>
         public void Serialize(byte[] buffer)
         {
            byte[] b = BitConverter.GetBytes(MessageBodyLength);
            b.CopyTo(buffer, 0);
            buffer[2] = TypeId;
            buffer[3] = WireVersion;

            byte[] mb = MessageId.GetBytes();
            mb.CopyTo(buffer, 4);
         }

         private void _validate()
         {
            // A zero version is accepted; any other mismatch is only logged, and reading goes on.
            if((WireVersion != 0) && (WireVersion != _wireVersion)) {
               Logger.Error("WireVersion = " + WireVersion);
            }
         }

         public ushort MessageBodyLength;
         public byte TypeId;
         public byte WireVersion;
         public MessageId MessageId;

         const byte _wireVersion = 8;
      }
   }
}
