/*
 * Extends the general connection status with the instrument a market-data connection serves, and
 * connectionTypes always reports MarketData.
 */
using ElnoRio.Transport;
using ElnoRio.Transport.MarketData;

namespace ElnoRio.MarketData
{
   public class ConnectionStatus : ElnoRio.ConnectionStatus
   {
      public IInstrument Instrument { get; private set; }

      public override string ToString()
      {
         // With an instrument set, the text is the instrument, a space, then the base text.
         if (this.Instrument != null) return this.Instrument.ToString() + ' ' + base.ToString();
         return base.ToString();
      }

      public ElnoRio.ConnectionTypes connectionTypes { get { return ElnoRio.ConnectionTypes.MarketData; } }

      internal ConnectionStatus(ConnectionStatus connectionStatus)
         : base(connectionStatus)
      {
      }

      internal ConnectionStatus(IInstrument instrument, ElnoRio.ConnectionStatus connectionStatus)
         : base(connectionStatus)
      {
         this.Instrument = instrument;
      }
   }
}
