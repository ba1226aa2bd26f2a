/*
 * Event that removes an ask price. It is made either from a transport tick or from an existing
 * MarketAsk, and prints only the price after the common prefix.
 */
using ElnoRio.Transport;
using ElnoRio.Transport.MarketData;
using ElnoRio.Transport.Trading;
using Tick = ElnoRio.Transport.MarketData.Tick;

namespace ElnoRio.MarketData
{
public class MarketAskDelete : MarketEvent
{
	internal                            MarketAskDelete(IInstrument instrument, Tick tick) : base(instrument, tick)
	{
		Level       = 0;
		Price       = new Price(Instrument.Precision, tick.Price);
	}

	public          int         Level               { get; private set; }
	public          Price       Price               { get; private set; }

	public override string      ToString()
	{
		return ToString(Price);
	}
	
	/// <summary>
	/// Level is 1 here and 0 for tick-built events. The type id is fixed to tick_ask, and
	/// instrument and timestamp are copied from the ask.
	/// </summary>
	internal                            MarketAskDelete(MarketAsk marketAsk) : base(TypeId.tick_ask, marketAsk)
	{
		Level       = 1;
		Price       = marketAsk.Price;
	}
}

}
