using System;

namespace ElnoRio.MarketData {
    /// <summary>
    /// Values are not distinct bits: Halted (18) equals Closed | 16 and NoCancel (14) includes
    /// Open's and Closed's bits, so test them with equality, not HasFlag.
    /// </summary>
    [Flags]
    internal enum TradeMode {
        BookReset = 0,
        Open = 1,
        Closed = 2,
        PreOpen = 10,
        NoCancel = 14,
        Halted = 18
    }

    public enum SecurityTradeStatus {
        None = 0,
        OpenDelay = 1,
        TradingHalt = 2,
        Resume = 3,
        NoOpen = 4,
        ReadyToTrade = 17,
        NotAvailableForTrading = 18,
        NotTradingOnThisMarket = 19,
        PreOpen = 21,
        OpeningRotation = 22,
        NoCancel = 26
    }

    /// <summary>
    /// First (3) equals High | Low, so HasFlag(High) is true for First as well.
    /// </summary>
    [Flags]
    public enum TradeTypes {
        None = 0,
        High = 1,
        Low = 2,
        First = 3
    }

    /// <summary>
    /// Sent to the feed server with each instrument's auth as 4 bytes; each kind of event is one
    /// bit.
    /// </summary>
    [Flags]
    public enum EventFilters {
        Book = 1,
        Best = 2,
        Trade = 4,
        OCS = 8,
        Extreme = 16,
        Volume = 32,
        Status = 64,
        ReplayBook = 128,
        Default = Best | Trade | Status
    }
}
