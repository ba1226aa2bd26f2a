/*
 * Settlement market event for an instrument. It keeps the settlement price, scaled by the
 * instrument's precision, and the settlement date, and prints them as the price followed by the
 * date in parentheses.
 */
using System;
using ElnoRio.Transport;
using ElnoRio.Transport.MarketData;

namespace ElnoRio.MarketData
{
  /// <summary>
  /// Market price of a <see cref="ElnoRio.IInstrument"/> event type.
  /// </summary>
  public class MarketSettlement : MarketEvent
  {
    public Price Price
    {
      get;
      private set;
    }

    public DateTime SettlementDate
    {
      get;
      private set;
    }

    //----------------------------------------------------------------------
    // object members
    //----------------------------------------------------------------------

    #region object members

    public override string ToString()
    {
      // The short date format follows the current culture.
      var settlementDate = SettlementDate.ToShortDateString();
      return ToString(Price) + " (" + settlementDate + ")";
    }
    #endregion

    //----------------------------------------------------------------------
    // internals
    //----------------------------------------------------------------------

    internal MarketSettlement(IInstrument instrument,
                              Tick tick)
      : base(instrument, tick)
    {
      // For settlement ticks the Size field carries the trade date rather than a quantity, and
      // TradeDate turns it into a DateTime.
      Price = new Price(Instrument.Precision, tick.Price);
      var tradeDate = new TradeDate(tick.Size);
      SettlementDate = tradeDate.DateTime;
    }

  }
}
