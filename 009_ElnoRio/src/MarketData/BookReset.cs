/*
 * Market event holding just an instrument and tick, created only internally.
 */
using ElnoRio.Transport.MarketData;

namespace ElnoRio.MarketData
{
  public class BookReset : MarketEvent
  {
    internal BookReset(
      IInstrument instrument,
      Tick tick) : base(instrument, tick)
    {}
  }
}
