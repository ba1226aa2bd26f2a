using System;
using System.Collections.Generic;

namespace LorraRel
{
    public partial class OECInterOp
    {
        /// <summary>
        /// The connector's book of one subscribed symbol.
        /// </summary>
        public class Book : LorraRel.Book
        {
            public Book(string symbol) : base(symbol) { }
        }

        /// <summary>
        /// Sends the newest received trade of a subscribed symbol with its book to the platform:
        /// price in ticks, time in platform time. Symbols not in subscribedSymbols are ignored.
        /// </summary>
        private void oecClient_OnTicksReceived(OEC.API.Contract contract, OEC.API.Ticks ticks)
        {
            Book book;
            int last = ticks.Prices.Length - 1;
            lock (subscribedSymbols)
            {
                if (last >= 0 && subscribedSymbols.TryGetValue(contract.Symbol, out book))
                {
                    DateTime dT = TimeZoneInfo.ConvertTimeBySystemTimeZoneId(ticks.Timestamps[last].ToLocalTime(), Book.CentralTimeZoneId);
                    book.lastTime = Book.ConvertToPlatformET(dT);
                    book.lastPrice = Book.ConvertToTicks(ticks.Prices[last], contract.TickSize);
                    book.lastSize = ticks.Volumes[last];
                    PriceUpdateCallback(book.symbolName, book.lastPrice, book.lastTime, book.lastSize, book.bidPrice, book.bidSize, book.askPrice, book.askSize);
                }
            }
        }
    }
}
