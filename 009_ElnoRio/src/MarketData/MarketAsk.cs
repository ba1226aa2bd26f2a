/*
 * Ask-side market event built from a transport tick. It holds the quoted price, scaled by the
 * instrument's precision, and the size, and prints the common prefix followed by size @ price.
 */
using ElnoRio.Transport;
using ElnoRio.Transport.MarketData;
using ElnoRio.Transport.Trading;
using Tick = ElnoRio.Transport.MarketData.Tick;

namespace ElnoRio.MarketData
{
public class MarketAsk : MarketEvent
{
	internal                            MarketAsk(IInstrument instrument, Tick tick) : base(instrument, tick)
	{
		Price       = new Price(Instrument.Precision, tick.Price);
		Size        = tick.Size;
	}

	public          Price       Price               { get; private set; }
	public          long        Size                { get; private set; }

	public override string      ToString()
	{
		return ToString(Price, Size);
	}
}

}
