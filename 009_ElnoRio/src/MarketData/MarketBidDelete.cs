/*
 * Event that removes a bid price. It is made either from a transport tick or from an existing
 * MarketBid, and prints only the price after the common prefix.
 */
using ElnoRio.Transport;
using ElnoRio.Transport.MarketData;
using ElnoRio.Transport.Trading;
using Tick = ElnoRio.Transport.MarketData.Tick;

namespace ElnoRio.MarketData
{
public class MarketBidDelete : MarketEvent
{
	internal                            MarketBidDelete(IInstrument instrument, Tick tick) : base(instrument, tick)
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
	/// Level is 1 here and 0 for tick-built events. The type id is fixed to tick_bid, and
	/// instrument and timestamp are copied from the bid.
	/// </summary>
	internal                            MarketBidDelete(MarketBid marketBid) : base(TypeId.tick_bid, marketBid)
	{
		Level       = 1;
		Price       = marketBid.Price;
	}

}

}
