/*
 * Login message for a trading context. It writes the session credentials, a fixed client id, the
 * user-agent fields, the session UUID, the account id and the context filter, and then the base
 * message fields.
 */
using System;
using ElnoRio.Trading;

namespace ElnoRio.Transport.Trading
{
    class Auth : Message
    {
        public Context Context {get;private set;}
        public Auth(Context context, MessageId messageId) : 
           base(TypeId.init, messageId)
        {
           Context = context;
        }

        public override void Serialize(ISerializer serializer)
        {
           // Fields are written in this fixed order after Reset, so reordering them changes the
           // message layout.
           Message.Reset(serializer);
           var account = Context.Account;
           var session = account.Session;
           serializer.Serialize(session.UserName);
           serializer.Serialize(session.Password);
           serializer.Serialize(_clientId);
           serializer.Serialize(UserAgent.Application);
           serializer.Serialize(UserAgent.Version);
           serializer.Serialize(UserAgent.Key);
           serializer.Serialize(UserAgent.Build);
           serializer.Serialize(session.UUID);
           serializer.Serialize(Context.Account.Id);
           serializer.Serialize(Context.Filter);
           base.Serialize(serializer);
        }

        const string _clientId = "ElnoRio.Transport.Trading";
   }
}
