using System;

using ElnoRio.Server;
using ElnoRio.Transport;

namespace ElnoRio
{
    namespace Transport.Control
    {
        /// <summary>
        /// A message for setting user name and password and logging into
        /// the server.
        /// </summary>
        ///
        internal class Auth : Message
        {
            /// <value>The session associated with the login.</value>
            ///
            public ElnoRio.Session Session
            {
                get;
                private set;
            }

            /// <summary>Creates an instance of Auth.</summary>
            ///
            /// <param name="session">The associated session.</param>
            ///
            /// <param name="messageId">The Message ID.</param>
            ///
            public Auth(ElnoRio.Session session, MessageId messageId) :
                base(TypeId.auth, messageId)
            {
                Session = session;
            }

            public override void Serialize(ISerializer serializer)
            {
                // Reset comes first and base.Serialize last. The field order is the wire layout,
                // and reordering breaks parsing at the server.
                Reset(serializer);

                serializer.Serialize(Session.UserName);
                serializer.Serialize(Session.Password);
                serializer.Serialize(Session.UUID);
                serializer.Serialize(_clientId);

                serializer.Serialize(UserAgent.Application);
                serializer.Serialize(UserAgent.Version);
                serializer.Serialize(UserAgent.Key);
                serializer.Serialize(UserAgent.Build);

                base.Serialize(serializer);
            }

            /// <summary>
            /// Sent as the client id in every Auth message.
            /// </summary>
            static string _clientId = "ElnoRio.Transport.Control";
        }
    }
}
