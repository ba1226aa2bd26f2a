/*
 * Volume market event for an instrument that copies the tick's size as the traded volume and
 * appends it to the base event text.
 */
using ElnoRio.Transport.MarketData;

namespace ElnoRio.MarketData
{
  /// <summary>
  /// Market volume of a <see cref="ElnoRio.IInstrument"/> event type.
  /// </summary>
  public class MarketVolume : MarketEvent
  {
    /// <summary>
    /// Volume size.
    /// </summary>
    public long Size
    {
      get;
      private set;
    }

    //----------------------------------------------------------------------
    // internals
    //----------------------------------------------------------------------

    internal MarketVolume(IInstrument instrument,
                          Tick tick)
      : base(instrument, tick)
    {
      // Size is taken as is from the tick, with no precision scaling as is done for settlement
      // prices.
      Size = tick.Size;
    }

    //----------------------------------------------------------------------
    // object members
    //----------------------------------------------------------------------

    #region object members

    public override string ToString()
    {
      // The text is the base text, then a space, then the size, such as 1200.
      return base.ToString() + " " + Size;
    }
    #endregion
  }
}
