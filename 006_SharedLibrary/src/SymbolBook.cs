/*
 * Keeps a per-symbol order book and trade record. Bids are kept best-first in descending tick
 * price and asks best-first in ascending price. Depth updates go through UpdateBookEntry, which
 * caps each side at maxDepth and uncrosses the top, while trade ticks can also force the best
 * levels through the TopOfBook overload. Each trade is classified against the current spread,
 * appended to a pending queue that NextTrade drains in arrival order, and added to a rolling
 * time-and-sales window. Public mutators and readers lock on the instance, and hasUpdates flags
 * pending work until the trade queue is drained.
 */
using System;
using System.Collections.Generic;

namespace SharedLibrary
{
        public class SymbolBook
        {
                /// <summary>
                /// Sorted by Price descending, so First is the best bid; each price appears at most
                /// once because an update at an existing price replaces that node instead of adding
                /// one.
                /// </summary>
                protected LinkedList<BookEntry> bids;                      // bids
                /// <summary>
                /// Sorted by Price ascending, so First is the best (lowest) ask; the same
                /// one-node-per-price rule as the bids applies.
                /// </summary>
                protected LinkedList<BookEntry> asks;                      // asks
                /// <summary>
                /// Pending trades not yet taken by NextTrade; whether it was empty decides the
                /// return value of the trade UpdateBook overloads.
                /// </summary>
                protected LinkedList<Tick> lastTrades;                     // last trades
                /// <summary>
                /// Rolling window of the most recent trades, capped at maxTimeAndSales by dropping
                /// the oldest; NextTrade does not consume from it.
                /// </summary>
                protected LinkedList<Tick> timeAndSales;                   // list of time and sales
                /// <summary>
                /// Most recent trade; the same object is also the tail of lastTrades and
                /// timeAndSales. It is null only after Reset, where the Last* getters fall back to
                /// defaults.
                /// </summary>
                protected Tick lastTick;
                /// <summary>
                /// Set by every trade or depth update; cleared by Reset or when NextTrade empties
                /// the trade queue, even if depth changes arrived after those trades.
                /// </summary>
                protected bool hasUpdates;
                protected bool isSignaled;
                /// <summary>
                /// Depth cap per side, enforced only by UpdateBookEntry.
                /// </summary>
                protected int maxDepth;
                /// <summary>
                /// Fixed at 100 by the constructor; nothing in this class changes it.
                /// </summary>
                protected int maxTimeAndSales;
                protected Symbol symbol;

                public SymbolBook(Symbol _symbol, int maxD)
                {
                        this.symbol = _symbol;

                        bids = new LinkedList<BookEntry>();
                        asks = new LinkedList<BookEntry>();
                        lastTrades = new LinkedList<Tick>();
                        timeAndSales = new LinkedList<Tick>();
                        // A default Tick rather than null, so before the first trade LastPrice and
                        // LastSize report that tick's values instead of the 0 fallback.
                        lastTick = new Tick();
                        hasUpdates = false;
                        // With maxD of 0 or less, UpdateBookEntry keeps no levels: tail appends
                        // need Count below the cap and any insert is trimmed away, while the
                        // TopOfBook path still adds levels.
                        maxDepth = maxD;
                        maxTimeAndSales = 100;
                }

                public string AppSymbolName
                {
                        get { return symbol.AppSymbolName; }
                }

                public bool HasUpdates
                {
                        get { return hasUpdates; }
                }

                public bool IsSignaled
                {
                        get { return isSignaled; }
                }

                public bool IsEmpty
                {
                        // True when either side is empty, meaning the book is not two-sided;
                        // GetTradeType returns Undefined in exactly this case.
                        get { return ((bids.Count == 0) || (asks.Count == 0)); }
                }

                public int MaxDepth
                {
                        get { return maxDepth; }
                        // Changing the cap trims nothing at once; levels are cut back only on the
                        // next UpdateBookEntry call whose walk stops inside the list.
                        set { maxDepth = value; }
                }

                public Symbol Symbol
                {
                        get { return symbol; }
                }

                /// <summary>
                /// Clears both sides and the pending trade queue and nulls lastTick, but keeps
                /// timeAndSales. Afterwards LastPrice and LastSize return 0 and LastTime returns
                /// application time.
                /// </summary>
                public void Reset()
                {
                        bids.Clear();
                        asks.Clear();
                        lastTrades.Clear();
                        lastTick = null;
                        hasUpdates = false;
                }

                /// <summary>
                /// Records a trade tick, then applies its top of book. Returns true when the
                /// pending queue was empty before this tick; once NextTrade has drained the queue,
                /// the next tick returns true again, so this is not a first-trade-ever flag.
                /// </summary>
                public bool UpdateBook(Tick t)
                {
                        bool first = false;

                        lock (this)
                        {
                                if (lastTrades.First == null)
                                {
                                        first = true;
                                }
                                // The trade is classified against the book as it stood before this
                                // tick's top of book is applied, so the order of these two steps
                                // matters. GetTradeType takes the same lock again, which Monitor
                                // allows on the owning thread.
                                t.TradeType = GetTradeType(t.Price);
                                lastTick = t;
                                lastTrades.AddLast(t);
                                timeAndSales.AddLast(t);
                                // Example: with 100 entries, adding the 101st raises the count to
                                // 101 and the oldest is dropped, keeping the window at 100.
                                if (timeAndSales.Count > maxTimeAndSales)
                                {
                                        timeAndSales.RemoveFirst();
                                }

                                // update the book top
                                UpdateBook(t.TopOfBook);

                                hasUpdates = true;
                        }
                        // Decided under the lock, so of two racing ticks only one can see the
                        // empty queue and return true.
                        return (first);
                }
                /// <summary>
                /// Same as the Tick overload, but the book top is not touched. The float price is
                /// converted to ticks.
                /// </summary>
                public bool UpdateBook(DateTime tradeTime, float price, int size)
                {
                        bool first = false;
                        Tick t;

                        lock (this)
                        {
                                if (lastTrades.First == null)
                                {
                                        first = true;
                                }
                                // The symbol converts the float price into integer ticks, so all
                                // book comparisons and the trade classification stay in ticks.
                                t = new Tick(tradeTime, symbol.ConvertPriceToTicks(price), size);
                                t.TradeType = GetTradeType(t.Price);
                                lastTick = t;
                                lastTrades.AddLast(t);
                                timeAndSales.AddLast(t);
                                if (timeAndSales.Count > maxTimeAndSales)
                                {
                                        timeAndSales.RemoveFirst();
                                }
                                hasUpdates = true;
                        }
                        return (first);
                }
                /// <summary>
                /// Rewrites the time and price of the latest tick in place. Because lastTick is the
                /// same object already stored in lastTrades and timeAndSales, those entries change
                /// too. No new trade is queued, TradeType is not recomputed and hasUpdates is left
                /// as it was.
                /// </summary>
                public void UpdateBook(DateTime lastTime, int lastPrice)
                {
                        // update the book top
                        lastTick.TradeTime = lastTime;
                        lastTick.Price = lastPrice;
                }
                

                /// <summary>
                /// Forces the given best bid and ask to the head of each side and is called from
                /// UpdateBook(Tick) under its lock. A null side, or one with size 0, is left
                /// untouched, and neither maxDepth nor the uncross step is applied here.
                /// </summary>
                protected void UpdateBook(TopOfBook tob)
                {
                        LinkedListNode<BookEntry>  e = null;
                        BookEntry be = null;

                        if ((tob.Bid != null) && (tob.Bid.Size != 0))
                        {
                                if (bids.First == null)
                                {
                                        bids.AddFirst(tob.Bid);
                                }
                                else
                                {
                                        // Only the head is ever compared. A higher bid becomes the
                                        // new head, an equal one replaces it, and a lower one
                                        // means the better levels are gone, so the head is removed
                                        // and the test repeats. Example: with bids 100,99,98, a
                                        // top bid of 99 drops 100 and then replaces 99, leaving
                                        // 99,98; a top bid of 101 gives 101,100,99,98.
                                        e = bids.First;
                                        be = tob.Bid;
                                        while (e != null)
                                        {
                                                if (be.Price == e.Value.Price)
                                                {
                                                        e.Value = be;
                                                        break;
                                                }
                                                if (be.Price > e.Value.Price)        // insert point
                                                {
                                                        bids.AddBefore(e, be);
                                                        break;
                                                }
                                                else if (be.Price < e.Value.Price)
                                                {
                                                        // all others go away
                                                        bids.RemoveFirst();
                                                        e = bids.First;
                                                        continue;
                                                }
                                                e = e.Next;
                                        }
                                        // Reached only when every bid was removed because the new
                                        // best is below all of them; the new entry becomes the
                                        // only level.
                                        if (e == null)
                                        {
                                                bids.AddFirst(be);
                                        }
                                }
                                // Whichever path ran, the head is now tob.Bid itself, so this
                                // marks that object as updated.
                                bids.First.Value.IsUpdated = true;
                        }
                        if ((tob.Ask != null) && (tob.Ask.Size != 0))
                        {
                                if (asks.First == null)
                                {
                                        asks.AddFirst(tob.Ask);
                                }
                                else
                                {
                                        // Mirror of the bid side with the order reversed: a lower
                                        // ask becomes the head and a higher one removes better
                                        // asks. Example: with asks 101,102, a top ask of 102 drops
                                        // 101 and then replaces 102.
                                        e = asks.First;
                                        be = tob.Ask;

                                        while (e != null)
                                        {
                                                if (be.Price == e.Value.Price)
                                                {
                                                        e.Value = be;
                                                        break;
                                                }
                                                if (be.Price < e.Value.Price)        // insert point
                                                {
                                                        asks.AddBefore(e, be);
                                                        break;
                                                }
                                                else if (be.Price > e.Value.Price)
                                                {
                                                        // all others go away
                                                        asks.RemoveFirst();
                                                        e = asks.First;
                                                        continue;
                                                }
                                                e = e.Next;
                                        }
                                        // Every ask was below the new best and has been removed.
                                        if (e == null)
                                        {
                                                asks.AddFirst(be);
                                        }
                                }
                                asks.First.Value.IsUpdated = true;
                        }
                }

                /// <summary>
                /// Locks and applies a single depth entry; the entry is placed by its price, not by
                /// its position.
                /// </summary>
                public void UpdateBook(BookEntry be)
                {
                        lock (this)
                        {
                                UpdateBookEntry(be);
                        }
                }

                public void UpdateBook(bool isBid, int pos, float price, int size)
                {
                        lock (this)
                        {
                                // A price of 0 is dropped before conversion. pos is only stored in
                                // the new entry, because UpdateBookEntry places entries by price
                                // alone.
                                if (price != 0)
                                {
                                        UpdateBookEntry(new BookEntry(isBid, pos, symbol.ConvertPriceToTicks(price), size));
                                }
                        }
                }

                /// <summary>
                /// Applies one depth level. A size of 0 at an existing price deletes that level; a
                /// size of 0 at a new price adds nothing. Callers must hold the lock.
                /// </summary>
                protected void UpdateBookEntry(BookEntry be)
                {
                        LinkedListNode<BookEntry>  e = null;

                        if (be.IsBid)
                        {
                                // Walks from best to worst until the price matches or the new bid
                                // is better than the node. Example with maxDepth 3 and bids
                                // 100,99,98: a bid of 101 is inserted at the head, the count
                                // reaches 4 and 98 is trimmed; a bid of 97 runs off the end and is
                                // dropped because the side is already full.
                                e = bids.First;
                                while (e != null)
                                {
                                        if (be.Price == e.Value.Price)
                                        {
                                                if (be.Size == 0)
                                                {
                                                        // remove this entry
                                                        bids.Remove(e);
                                                        break;
                                                }

                                                e.Value = be;   // replace entry at same price
                                                break;
                                        }
                                        if (be.Price > e.Value.Price)        // insert point
                                        {
                                                if (be.Size != 0)
                                                        bids.AddBefore(e, be);
                                                break;
                                        }
                                        e = e.Next;
                                }
                                // e is null only when the walk passed every level, meaning the new
                                // price is worse than all of them or the side is empty; the entry
                                // is appended only while there is room.
                                if (e == null)
                                {
                                        // add entry to last if not too big and bigger than last
                                        if ((bids.Count < maxDepth) && (be.Size != 0))
                                        {
                                                bids.AddLast(be);
                                        }
                                }
                                else
                                {
                                        // Reached after a replace, a removal or an insert. Only an
                                        // insert grows the list, and the worst levels are cut back
                                        // to maxDepth, which also applies a cap that was lowered
                                        // earlier.
                                        while (bids.Count > maxDepth)
                                        {
                                                // get rid of last one
                                                bids.RemoveLast();
                                        }
                                }
                        }
                        else
                        {
                                // Asks mirror the bids with the comparison reversed, walking from
                                // the lowest price first.
                                e = asks.First;
                                while (e != null)
                                {
                                        if (be.Price == e.Value.Price)
                                        {
                                                if (be.Size == 0)
                                                {
                                                        // remove this entry
                                                        asks.Remove(e);
                                                        break;
                                                }
                                                e.Value = be;   // replace entry at same price
                                                break;
                                        }
                                        if (be.Price < e.Value.Price)        // insert point
                                        {
                                                if (be.Size != 0)
                                                        asks.AddBefore(e, be);
                                                break;
                                        }
                                        e = e.Next;
                                }
                                if (e == null)
                                {
                                        // add entry to last if not too big and bigger than last
                                        if ((asks.Count < maxDepth) && (be.Size != 0))
                                        {
                                                asks.AddLast(be);
                                        }
                                }
                                else
                                {
                                        while (asks.Count > maxDepth)
                                        {
                                                // get rid of last one
                                                asks.RemoveLast();
                                        }
                                }
                        }

                        // While the best bid is at or above the best ask, both heads are removed
                        // together. Example: bids 101,100 against asks 101,102 lose 101 on each
                        // side, leaving 100 against 102.
                        while ((asks.Count > 0) && (bids.Count > 0))        // uncross the book
                        {
                                if (bids.First.Value.Price >= asks.First.Value.Price)        // not allowed
                                {
                                        bids.RemoveFirst();
                                        asks.RemoveFirst();
                                }
                                else
                                {
                                        break;
                                }
                        }
                        // Set even when the entry changed nothing, such as a zero size at a price
                        // not on the book.
                        hasUpdates = true;
                }

                /// <summary>
                /// Removes the level at an exact tick price on one side without taking the lock;
                /// hasUpdates is set only when a level was found.
                /// </summary>
                protected void RemoveBookEntry(bool isBid, int price)
                {
                        LinkedListNode<BookEntry>  e = null;

                        if (isBid)
                        {
                                e = bids.First;
                                while (e != null)
                                {
                                        if (price == e.Value.Price)
                                        {
                                                // remove this entry
                                                bids.Remove(e);
                                                hasUpdates = true;
                                                return;
                                        }
                                        e = e.Next;
                                }
                        }
                        else
                        {
                                e = asks.First;
                                while (e != null)
                                {
                                        if (price == e.Value.Price)
                                        {
                                                asks.Remove(e);
                                                hasUpdates = true;
                                                return;
                                        }
                                        e = e.Next;
                                }
                        }
                }

                /// <summary>
                /// Classifies a trade price against the current best bid and ask. It returns
                /// Undefined when either side is empty, Long at or above the ask minus half the
                /// spread, and Short otherwise. half_spread uses integer division, so the threshold
                /// rounds toward the ask. Example: bid 100 and ask 105 give half 2 and threshold
                /// 103, so 103 is Long and 102 is Short; with a one-tick spread the threshold is
                /// the ask itself.
                /// </summary>
                protected TradeType GetTradeType(int lastPrice)
                {
                        TradeType tt = TradeType.Undefined;

                        lock (this)
                        {
                                if ((asks.First != null) && (bids.First != null))
                                {
                                        int half_spread = (asks.First.Value.Price - bids.First.Value.Price) / 2;

                                        if (lastPrice >= (asks.First.Value.Price-half_spread))
                                        {
                                                tt = TradeType.Long;
                                        }
                                        else if (lastPrice <= (bids.First.Value.Price+half_spread))
                                        {
                                                tt = TradeType.Short;
                                        }
                                        else
                                        {
                                                tt = TradeType.Short;
                                        }
                                }
                        }
                        return (tt);
                }

                /// <summary>
                /// Head price in ticks, or 0 when there are no bids; the size and ask getters below
                /// follow the same rule.
                /// </summary>
                public int BestBid
                {
                        get
                        {
                                int price;

                                lock (this)
                                {
                                        if (bids.First != null)
                                                price = bids.First.Value.Price;
                                        else
                                                price = 0;
                                }
                                return (price);
                        }
                }

                public int BestBidSize
                {
                        get
                        {
                                int size;

                                lock (this)
                                {
                                        if (bids.First != null)
                                                size = bids.First.Value.Size;
                                        else
                                                size = 0;
                                }
                                return (size);
                        }
                }

                public int BestAsk
                {
                        get
                        {
                                int price;

                                lock (this)
                                {
                                        if (asks.First != null)
                                                price = asks.First.Value.Price;
                                        else
                                                price = 0;
                                }
                                return (price);
                        }
                }

                public int BestAskSize
                {
                        get
                        {
                                int size;

                                lock (this)
                                {
                                        if (asks.First != null)
                                                size = asks.First.Value.Size;
                                        else
                                                size = 0;
                                }
                                return (size);
                        }
                }

                /// <summary>
                /// Returns 0 only after Reset, when lastTick is null.
                /// </summary>
                public int LastPrice
                {
                        get
                        {
                                int lt;

                                lock (this)
                                {
                                        lt = (lastTick != null) ? lastTick.Price : 0;
                                }
                                return (lt);
                        }
                }

                public int LastSize
                {
                        get
                        {
                                int lt;

                                lock (this)
                                {
                                        lt = (lastTick != null) ? lastTick.Size : 0;
                                }
                                return (lt);
                        }
                }

                /// <summary>
                /// Falls back to the current application time when no tick is held.
                /// </summary>
                public DateTime LastTime
                {
                        get
                        {
                                DateTime lt;

                                lock (this)
                                {
                                        lt = (lastTick != null) ? lastTick.TradeTime : SharedAcrossApp.GetApplicationTime();
                                }
                                return (lt);
                        }
                }

                /// <summary>
                /// Dequeues the oldest pending trade, or null when there is none. Once the queue is
                /// empty hasUpdates is cleared, including on a call that found nothing to return.
                /// </summary>
                public Tick NextTrade      
                {
                        get                 
                        {
                                Tick t = null;

                                lock (this)
                                {
                                        if (lastTrades.First != null)
                                        {
                                                t = lastTrades.First.Value;
                                                lastTrades.RemoveFirst();
                                        }
                                        if (lastTrades.First == null)
                                        {
                                                hasUpdates = false;
                                        }
                                }
                                return (t);
                        } 
                }

                /// <summary>
                /// Find the book entry for a given price.
                /// </summary>
                /// <param name="isBid">search the bids if true, else the asks</param>
                /// <param name="price">price to find</param>
                /// <returns>entry found, null if absent</returns>

                public BookEntry FindBookEntry(bool isBid, int price)
                {
                        // Linear scan of one side. The returned object is the one stored in the
                        // list, so changing its fields changes the book.
                        BookEntry be = null;

                        lock (this)
                        {
                                if (isBid)
                                {
                                        foreach (BookEntry bi in bids)
                                        {
                                                if (bi.Price == price)
                                                {
                                                        be = bi;
                                                        break;
                                                }
                                        }
                                }
                                else
                                {
                                        foreach (BookEntry bi in asks)
                                        {
                                                if (bi.Price == price)
                                                {
                                                        be = bi;
                                                        break;
                                                }
                                        }
                                }
                        }
                        return (be);
                }

                /// <summary>
                /// Size at an exact tick price, or 0 when the price is not on the book;
                /// BookValue.Last, like any unhandled value, always yields 0.
                /// </summary>
                public int GetSize(BookValue type, int price)
                {
                        int size = 0;

                        lock (this)
                        {
                                switch (type)
                                {
                                        case BookValue.Asks: 
                                                foreach (BookEntry bi in asks)
                                                {
                                                        if (bi.Price == price)
                                                        {
                                                                size = bi.Size;
                                                                break;
                                                        }
                                                }
                                                break;
                                        case BookValue.Bids: 
                                                foreach (BookEntry bi in bids)
                                                {
                                                        if (bi.Price == price)
                                                        {
                                                                size = bi.Size;
                                                                break;
                                                        }
                                                }
                                                break;
                                        case BookValue.Last: 
                                                break;
                                }
                        }
                        return (size);
                }

                /// <summary>
                /// Lists each level as index, price and size, each prefixed by a comma and a space.
                /// Example: bids of 100x5 and 99x3 give ", 0:100,5, 1:99,3"; an empty side gives an
                /// empty string.
                /// </summary>
                public string BookToString(bool isBid)
                {
                        LinkedListNode<BookEntry>  e;
                        string s;
                        int i;

                        lock (this)
                        {
                                e = (isBid) ? bids.First : asks.First;
                                s = "";
                                i = 0;
                                while (e != null)
                                {
                                        s += ", " + i + ":" + e.Value.Price + "," + e.Value.Size;
                                        ++i;
                                        e = e.Next;
                                }
                        }
                        return (s);
                }
        }
}
