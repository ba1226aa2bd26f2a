using ElnoRio.Transport;

namespace ElnoRio.Transport.Trading
{
   /// <summary>
   /// Reply to the trading auth; it has no body.
   /// </summary>
   class Session : Message
   {
      public Session() :
         base(TypeId.session)
      {}
   }
}
