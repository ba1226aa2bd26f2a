/*
 * Pairs one best bid and one best ask entry and classifies a trade price against them.
 */
namespace SharedLibrary
{
        public class TopOfBook
        {
                protected BookEntry bid;        // best bid
                protected BookEntry ask;        // best ask

                public BookEntry Bid      { get{return(bid); } set { bid = value; } }
                public BookEntry Ask      { get{return(ask); } set { ask = value; } }

                /// <summary>
                /// Copies both entries into new BookEntry objects, so the new instance shares no
                /// entry with tob; tob.Bid and tob.Ask must both be non-null.
                /// </summary>
                public TopOfBook(TopOfBook tob)
                {
                        bid = new BookEntry(true,  tob.Bid.Position, tob.Bid.Price, tob.Bid.Size, tob.Bid.NOrders);
                        ask = new BookEntry(false, tob.Ask.Position, tob.Ask.Price, tob.Ask.Size, tob.Ask.NOrders);
                }

                public TopOfBook()
                {
                        bid = new BookEntry(true);
                        ask = new BookEntry(false);
                }

                public TradeType GetTradeType(int lastPrice)
                {
                        TradeType tt = TradeType.Undefined;

                        // Same rule as SymbolBook.GetTradeType but without the empty-side check,
                        // so Undefined is never returned; with bid 100 and ask 104 the threshold
                        // is 102.
                        int half_spread = (ask.Price - bid.Price) / 2;

                        if (lastPrice >= (ask.Price-half_spread))
                        {
                                tt = TradeType.Long;
                        }
                        else if (lastPrice <= (bid.Price+half_spread))
                        {
                                tt = TradeType.Short;
                        }
                        else
                        {
                                tt = TradeType.Short;
                        }

                        return (tt);
                }
        }
}
