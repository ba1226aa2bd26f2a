/*
 * Trading messages: a receipt carrying the server order id, and an exception carrying server text.
 */
using System;
using System.Text;

namespace ElnoRio.Transport.Trading
{
    class OrderReceipt : Message
    {
        public OrderId Id;

        public OrderReceipt(ISerializer serializer)
            : base(TypeId.order_msgidmap)
        {
            serializer.Deserialize(out Id);
        }
    }

    class Exception : Message, IException
    {
        public bool CanRetry { get { return !_fromServer; } }

        public string Message { get { return _message; } }

        /// <summary>
        /// Chaining to the parameterless constructor sets the exception type id before decoding
        /// starts.
        /// </summary>
        public Exception(ISerializer serializer)
            : this()
        {
            _fromServer = true;
            // Skips a 32-bit field before the text; its value is not kept.
            serializer.Offset += sizeof(UInt32);
            serializer.Deserialize(out _message);
        }
        public Exception()
            : base(TypeId.exception)
        { }

        public override string ToString()
        {
            StringBuilder s = new StringBuilder(GetType().Name, 64);
            // Prints "Exception(text)", or just the type name when there is no text, as for a
            // locally built one.
            if (!string.IsNullOrEmpty(this.Message))
                s.Append("(").Append(this.Message).Append(")");
            return s.ToString();
        }

        private bool _fromServer;
        private string _message;
    }
}
