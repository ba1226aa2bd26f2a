/*
 * Opening-price event. The tick's price is wrapped with the instrument's precision and printed
 * after the common type, time and symbol text.
 */
using ElnoRio.Transport;
using ElnoRio.Transport.MarketData;
using ElnoRio.Transport.Trading;
using Tick = ElnoRio.Transport.MarketData.Tick;

namespace ElnoRio.MarketData
{
public class MarketOpen : MarketEvent
{
	internal                            MarketOpen(IInstrument instrument, Tick tick) : base(instrument, tick)
	{
		Price       = new Price(Instrument.Precision, tick.Price);
	}

	public          Price       Price               { get; private set; }

	public override string      ToString()
	{
		return ToString(Price);
	}
}

}
