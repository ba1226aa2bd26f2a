using System;

namespace ElnoRio.Transport.Control
{
    /// <summary>
    /// Login reply: the session UUID, the key for the market data digest and the number of
    /// def_account messages that follow.
    /// </summary>
    class Session : Message
    {
        public string UUID;
        public string Key;
        public UInt32 Accounts;

        public Session(ISerializer serializer)
            : base(TypeId.session)
        {
            serializer.Deserialize(out UUID);
            serializer.Deserialize(out Key);
            serializer.Deserialize(out Accounts);
        }
    }
}
