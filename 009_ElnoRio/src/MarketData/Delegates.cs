/*
 * Callback signatures for market data, one per event class: each receives the Subscription the
 * event arrived on and the typed event object. They cover best bid and ask, bid and ask book
 * levels and their deletes, trades, open, high, low, close, settlement, volume, market state and
 * book resets. Because the subscription is passed in, one handler can be registered on several
 * subscriptions and still tell their events apart.
 */
namespace ElnoRio.MarketData {
    public delegate void OnMarketAskLevel(Subscription subscription, MarketAskLevel marketEvent);
    public delegate void OnMarketBid(Subscription subscription, MarketBid marketEvent);
    public delegate void OnMarketBidDelete(Subscription subscription,
                                           MarketBidDelete marketEvent);
    public delegate void OnMarketTrade(Subscription subscription, MarketTrade marketEvent);
    public delegate void OnMarketState(Subscription subscription, MarketState marketEvent);
    public delegate void OnMarketClose(Subscription subscription, MarketClose marketEvent);
    public delegate void OnMarketHigh(Subscription subscription, MarketHigh marketEvent);
    public delegate void OnMarketLow(Subscription subscription, MarketLow marketEvent);
    public delegate void OnMarketOpen(Subscription subscription, MarketOpen marketEvent);
    public delegate void OnMarketSettlement(Subscription subscription,
                                            MarketSettlement marketEvent);
    public delegate void OnMarketBidLevel(Subscription subscription,
                                          MarketBidLevel marketEvent);
    public delegate void OnMarketVolume(Subscription subscription, MarketVolume marketEvent);
    public delegate void OnMarketAsk(Subscription subscription, MarketAsk marketEvent);
    public delegate void OnMarketAskDelete(Subscription subscription,
                                           MarketAskDelete marketEvent);
    public delegate void OnBookReset(Subscription subscription, BookReset marketEvent);
}
