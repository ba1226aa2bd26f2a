/*
 * Ask price level with a size. It is made from a transport tick (Level 0) or converted from a
 * MarketAsk (Level 1), and prints as size @ price.
 */
using ElnoRio.Transport;
using ElnoRio.Transport.MarketData;
using ElnoRio.Transport.Trading;
using Tick = ElnoRio.Transport.MarketData.Tick;

namespace ElnoRio.MarketData
{
public class MarketAskLevel : MarketEvent
{
	internal                            MarketAskLevel(IInstrument instrument, Tick tick) : base(instrument, tick)
	{
		Level       = 0;
		Price       = new Price(Instrument.Precision, tick.Price);
		Size        = tick.Size;
	}

	public          int         Level               { get; private set; }
	public          Price       Price               { get; private set; }
	public          long        Size                { get; private set; }

	public override string      ToString()
	{
		return ToString(Price, Size);
	}

	/// <summary>
	/// Copies the instrument, timestamp, price and size from the ask and sets the type id to
	/// tick_ask, so the level matches the event it came from.
	/// </summary>
	internal                            MarketAskLevel(MarketAsk marketAsk) : base(TypeId.tick_ask, marketAsk)
	{
		Level       = 1;
		Price       = marketAsk.Price;
		Size        = marketAsk.Size;
	}
}

}
