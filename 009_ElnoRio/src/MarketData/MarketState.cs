/*
 * Trading-state event for an instrument. The tick's size field is read as a trade date, and its
 * flags are read as a trade mode that is mapped to a security trade status.
 */
using System;

using ElnoRio.Transport;
using ElnoRio.Transport.MarketData;
using ElnoRio.Transport.Trading;
using Tick = ElnoRio.Transport.MarketData.Tick;

namespace ElnoRio.MarketData
{
public class MarketState : MarketEvent
{
	internal                            MarketState(IInstrument instrument, Tick tick) : base(instrument, tick)
	{
		// The trade date travels in the Size field and is turned into a DateTime through
		// Transport.TradeDate.
		var td      = new Transport.TradeDate(tick.Size);
		TradeDate   = td.DateTime;

		// Any mode outside the five listed maps to SecurityTradeStatus.None.
		switch ((TradeMode)tick.Flags)
		{
			case TradeMode.Open:    TradeStatus = SecurityTradeStatus.ReadyToTrade;             break;
			case TradeMode.Closed:  TradeStatus = SecurityTradeStatus.NotAvailableForTrading;   break;
			case TradeMode.PreOpen: TradeStatus = SecurityTradeStatus.PreOpen;                  break;
			case TradeMode.NoCancel:TradeStatus = SecurityTradeStatus.NoCancel;                 break;
			case TradeMode.Halted:  TradeStatus = SecurityTradeStatus.TradingHalt;              break;
			default:                TradeStatus = SecurityTradeStatus.None;                     break;
		}
	}

	public          DateTime            TradeDate           { get; private set; }
	public          SecurityTradeStatus TradeStatus         { get; private set; }

	public override string      ToString()
	{
		// Prints as the base text followed by, for example, TradingHalt and the date in short form
		// in parentheses.
		string str = TradeStatus + " (" + TradeDate.ToShortDateString() + ")";
		return base.ToString() + ' ' + str;
	}
}

}
