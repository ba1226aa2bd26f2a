/*
 * Market-data status messages; each type can be decoded from a serializer or built locally.
 */
using System;

namespace ElnoRio.Transport.MarketData
{
    class Ok : StatusMessage
    {
        public Ok(ISerializer serializer)
            : base(TypeId.ok, serializer)
        { }
        public Ok()
            : base(TypeId.ok)
        { }
    }

    class Exception : StatusMessage, IException
    {
        /// <summary>
        /// Only locally built exceptions report CanRetry; ones decoded from the server do not.
        /// </summary>
        public bool CanRetry { get { return !_fromServer; } }

        public Exception(ISerializer serializer)
            : base(TypeId.exception, serializer)
        {
            _fromServer = true;
        }
        public Exception()
            : base(TypeId.exception)
        { }

        private bool _fromServer;
    }
}
