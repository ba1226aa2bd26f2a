/*
 * Base of every market event. It holds the instrument, the event time built from the tick's
 * timestamp and microsecond fields, and the transport type id. Subclasses set their own fields and
 * call the ToString overloads, which append a price or size @ price to a shared "TypeName [time]
 * symbol" prefix.
 */
using System;
using System.Text;

using ElnoRio.Transport;
using ElnoRio.Transport.MarketData;
using ElnoRio.Transport.Trading;
using Tick = ElnoRio.Transport.MarketData.Tick;

namespace ElnoRio.MarketData
{
public abstract class MarketEvent
{
	internal                            MarketEvent(IInstrument instrument, Tick tick)
	{
		Instrument  = instrument;
		var t       = new Transport.Timestamp(tick.Timestamp, tick.USec);
		Timestamp   = t.DateTime;
		TypeId      = tick.TypeId;
	}

	public          IInstrument   Instrument          { get; private set; }
	public          DateTime            Timestamp           { get; private set; }

	public override string      ToString()
	{
		return _toString();
	}

	internal        TypeId      TypeId              { get; private set; }

	/// <summary>
	/// Derives one event from another: the instrument and timestamp are copied and only the type id
	/// is replaced.
	/// </summary>
	internal                            MarketEvent(TypeId typeId, MarketEvent marketEvent)
	{
		Instrument  = marketEvent.Instrument;
		Timestamp   = marketEvent.Timestamp;
		TypeId      = typeId;
	}

	internal        string      ToString(Price price)
	{
		return _toString() + ' ' + price;
	}

	internal        string      ToString(Price price, long size)
	{
		return _toString() + ' ' + size + " @ " + price;
	}

	/// <summary>
	/// Static, so one Timestamp formatter serves the ToString of every event.
	/// </summary>
	private static Timestamp    _timestamp = new Timestamp();

	private         string      _toString()
	{
		var symbol              = Instrument.Symbol;
		var time                = _timestamp.Update(Timestamp);
		string typeName         = GetType().Name;
		// The 4 covers the " [" and "] " separators. For example, MarketAsk, a 12-character time
		// and the symbol ES need 9+12+2+4=27 characters.
		var capacity            = typeName.Length + time.Length + symbol.Length + 4;
		var description         = new StringBuilder(typeName, capacity);
		
		description.Append(" [").Append(time)   .Append("] ");
		description.Append(Instrument.Symbol);

		return description.ToString();
	}
}

}
