/*
 * Thrown for a session that is not connected, naming the session in its message.
 */
using System;

namespace ElnoRio
{
    public class SessionException : Exception
    {
        public Session Session { get; private set; }

        internal SessionException(Session session)
            : base(session + " not connected")
        {
            Session = session;
        }
    }
}
