/*
 * Trade print event. Price, size and trade type come from the tick, and the type is shown in the
 * text only when it is not None.
 */
using System;

using ElnoRio.Transport;
using ElnoRio.Transport.MarketData;
using ElnoRio.Transport.Trading;
using Tick = ElnoRio.Transport.MarketData.Tick;

namespace ElnoRio.MarketData
{
public class MarketTrade : MarketEvent
{
	internal                            MarketTrade(IInstrument instrument, Tick tick) : base(instrument, tick)
	{
		Price       = new Price(Instrument.Precision, tick.Price);
		Size        = tick.Size;
		// Flags are cast through int to TradeTypes as they are, without a check against the
		// defined members.
		TradeType   = (TradeTypes)(int)tick.Flags;
	}

	public          Price       Price               { get; private set; }
	public          long        Size                { get; private set; }
	public          TradeTypes  TradeType           { get; private set; }

	public override string      ToString()
	{
		var description     = ToString(Price, Size);

		// Only trade types other than None are shown in the text.
		if (TradeType != TradeTypes.None)
		{
			description     += " (" + TradeType + ")";
		}
		
		return description;
	}
}

}
