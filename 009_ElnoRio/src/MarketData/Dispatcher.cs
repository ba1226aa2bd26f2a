/*
 * Delivers queued market events for one subscription to the matching public event handlers. Each
 * event is first checked against the subscription's selection for its instrument, then routed by
 * TypeId and cast to its concrete type. Where one TypeId covers two shapes, the two are told apart
 * by which cast succeeds. Best bid and best ask events can also be turned into book-level or
 * delete events and fed back through dispatch when book events are wanted.
 */
namespace ElnoRio.MarketData
{
   class Dispatcher : Dispatcher<Subscription, MarketEvent>
   {
      public Dispatcher(Subscription subscription) : base(subscription)
      {
         // The dispatcher starts as soon as it is built, using its runtime type.
         this.Start(this.GetType());
      }

      protected override void dispatch(MarketEvent marketEvent)
      {
         var subscription = this.Owner;
         // Events for instruments the subscription has not selected are dropped before any handler
         // runs.
         if (!subscription.selected(marketEvent.Instrument)) return;
         switch (marketEvent.TypeId) {
         case Transport.TypeId.tick_bid:
            var bidLevel = marketEvent as MarketBidLevel;
            // A tick_bid that is not a MarketBidLevel is treated as a MarketBidDelete.
            if (bidLevel != null) {
               // Each handler is copied into a local before the null check, so the check and the
               // call use the same delegate.
               Logger.Debug(bidLevel);
               {var eh = subscription.OnMarketBidLevel; if (eh != null) eh(subscription,bidLevel);}
            }
            else {
               var bidDelete = marketEvent as MarketBidDelete;
               Logger.Debug(bidDelete);
               {var eh = subscription.OnMarketBidDelete; if (eh != null) eh(subscription, bidDelete);}
            }
            break;
         case Transport.TypeId.tick_ask:
            var askLevel = marketEvent as MarketAskLevel;
            if (askLevel != null) {
               Logger.Debug(askLevel);
               {var eh = subscription.OnMarketAskLevel; if (eh != null) eh(subscription,askLevel);}
            }
            else {
               var askDelete = marketEvent as MarketAskDelete;
               Logger.Debug(askDelete);
               {var eh = subscription.OnMarketAskDelete; if (eh != null) eh(subscription,askDelete);}
            }
            break;
         case Transport.TypeId.tick_best_bid:
            var bidState = marketEvent as MarketBid;
            // A best bid with size 0 is not raised as OnMarketBid; it only feeds the book path
            // below.
            if (bidState.Size != 0) {
               Logger.Debug(bidState);
               {var eh = subscription.OnMarketBid;if (eh != null) eh(subscription, bidState);}
            }
            // Only with the Book filter selected and a bid-level handler attached, a size of 5
            // becomes a MarketBidLevel and a size of 0 a MarketBidDelete, each passed into this
            // method again, instrument check included.
            if (subscription.selected(EventFilters.Book) && subscription.OnMarketBidLevel != null) {
               if (bidState.Size != 0) dispatch(new MarketBidLevel(bidState));
               else dispatch(new MarketBidDelete(bidState));
            }
            break;
         case Transport.TypeId.tick_best_ask:
            var askState = marketEvent as MarketAsk;
            if (askState.Size != 0) {
               Logger.Debug(askState);
               {var eh = subscription.OnMarketAsk;if (eh != null) eh(subscription, askState);}
            }
            // Mirrors the bid side: gated on OnMarketAskLevel, and a size of 0 yields a
            // MarketAskDelete.
            if (subscription.selected(EventFilters.Book) && subscription.OnMarketAskLevel != null) {
               if (askState.Size != 0) dispatch(new MarketAskLevel(askState));
               else dispatch(new MarketAskDelete(askState));
            }
            break;
         case Transport.TypeId.tick_trade:
            var trade = marketEvent as MarketTrade;
            Logger.Debug(trade);
            {var eh = subscription.OnMarketTrade;if (eh != null) eh(subscription,trade);}
            break;
         case Transport.TypeId.tick_open:
            var open = marketEvent as MarketOpen;
            Logger.Debug(open);
            {var eh = subscription.OnMarketOpen;if (eh != null) eh(subscription,open);}
            break;
         case Transport.TypeId.tick_high:
            var high = marketEvent as MarketHigh;
            Logger.Debug(high);
            {var eh = subscription.OnMarketHigh;if (eh != null) eh(subscription,high);}
            break;
         case Transport.TypeId.tick_low:
            var low = marketEvent as MarketLow;
            Logger.Debug(low);
            {var eh = subscription.OnMarketLow;if (eh != null) eh(subscription,low);}
            break;
         case Transport.TypeId.tick_close:
            var close = marketEvent as MarketClose;
            Logger.Debug(close);
            {var eh = subscription.OnMarketClose;if (eh != null) eh(subscription,close);}
            break;
         case Transport.TypeId.tick_mode:
            var state = marketEvent as MarketState;
            // A tick_mode event is either a MarketState or, when that cast fails, a BookReset.
            if (state == null) {
               var reset = marketEvent as BookReset;
               Logger.Debug(reset);
               {var eh = subscription.OnBookReset;if (eh != null) eh(subscription,reset);}
            }
            else {
               Logger.Debug(state);
               {var eh = subscription.OnMarketState;if (eh != null) eh(subscription,state);}
            }
            break;
         case Transport.TypeId.tick_volume:
            var volume = marketEvent as MarketVolume;
            Logger.Debug(volume);
            {var eh = subscription.OnMarketVolume;if (eh != null) eh(subscription,volume);}
            break;
         case Transport.TypeId.tick_settlement:
            var settlement = marketEvent as MarketSettlement;
            Logger.Debug(settlement);
            {var eh = subscription.OnMarketSettlement;if (eh != null) eh(subscription,settlement);}
            break;
         }
      }
   }
}
