/*
 * Trading enums and callback signatures. The flag enums combine by bit OR, while the others are
 * plain codes. Order callbacks receive the IOrder that an event concerns together with a typed
 * event object. Position, balance and mark-to-market callbacks follow the same pattern for
 * IPosition and IBalance. Several public codes are built from internal parts or share their
 * numbers with ElnoRio.OrderStatus.
 */
using System;

namespace ElnoRio.Trading {
    /// <summary>
    /// Distinct from MarketData.EventFilters, which has the same name, so code using both
    /// namespaces must qualify it. Default is 1|2|4|256 = 263, All adds MarkToMarket for 775, and
    /// the NoDuplicateOrders variants add 4096, giving 4359 and 4871.
    /// </summary>
    [Flags]
    public enum EventFilters {
        None = 0,
        Balances = 1,
        Positions = 2,
        Orders = 4,
        Replay = 256,
        MarkToMarket = 512,
        Default = Replay | Balances | Positions | Orders,
        All = Replay | MarkToMarket | Balances | Positions | Orders,
        NoDuplicateOrders = 4096,
        AllWithNoDuplicateOrders = All | NoDuplicateOrders,
        DefaultWithNoDuplicateOrders = Default | NoDuplicateOrders
    }

    /// <summary>
    /// Only None has an explicit value, so the members count up from 1 (AccountInvalid) to 28
    /// (RmsNotSet); inserting a member mid-list renumbers every later one.
    /// </summary>
    public enum ErrorCode {
        None = 0,
        AccountInvalid,
        AccountPermissionDenied,
        InstrumentInvalid,
        InstrumentPermissionDenied,
        RmsSizeLimit,
        RmsMargin,
        RmsMaxLoss,
        PriceInvalid,
        StopPriceAboveMarket,
        StopPriceBelowMarket,
        ErrorInternal,
        ErrorGateway,
        ErrorExchange,
        DurationInvalid,
        SideInvalid,
        TypeInvalid,
        SizeInvalid,
        AccountOperationInProgress,
        PositionOperationInProgress,
        MarketUnavailable,
        TypeInvalidForSynthetic,
        TypeInvalidForRoute,
        RouteInvalidForType,
        RouteDestinationUnavailable,
        OrderUnknown,
        PriceAboveMarket,
        PriceBelowMarket,
        RmsNotSet
    }

    /// <summary>
    /// Each order callback gets the order the event concerns plus the typed event.
    /// </summary>
    public delegate void OnOrderAcknowledged(IOrder order,
                                             OrderAcknowledged orderAcknowledged);

    public delegate void OnOrderRejected(IOrder order, OrderRejected orderRejected);
    public delegate void OnOrderExecution(IOrder order, OrderExecution orderExecution);
    public delegate void OnReplaceRequest(IOrder order, ReplaceRequest replaceRequest);
    public delegate void OnCancelRequest(IOrder order, CancelRequest cancelRequest);
    public delegate void OnReplaceRejected(IOrder order, ReplaceRejected replaceRejected);
    public delegate void OnCancelRejected(IOrder order, CancelRejected cancelRejected);
    public delegate void OnOrderReplaced(IOrder order, OrderReplaced orderReplaced);
    public delegate void OnOrderRestated(IOrder order, OrderRestated orderRestated);
    public delegate void OnOrderCanceled(IOrder order, OrderCanceled orderCanceled);
    public delegate void OnOrderExpired(IOrder order, OrderExpired orderExpired);
    public delegate void OnPositionEvent(IPosition position, PositionEvent positionEvent);
    public delegate void OnPositionExecution(IPosition position,
                                             PositionExecution positionExecution);
    public delegate void OnBalanceEvent(IBalance balance, BalanceEvent balanceEvent);
    /// <summary>
    /// Differs from ElnoRio.OnConnectionStatus, which is keyed by Session rather than a trading
    /// Context.
    /// </summary>
    public delegate void OnConnectionStatus(Context tradingContext,
                                            ConnectionStatus connectionStatus);

    public delegate void OnBalanceMarkToMarket(IBalance balance,
                                               BalanceMarkToMarket markToMarket);

    public delegate void OnPositionMarkToMarket(IPosition position,
                                                PositionMarkToMarket markToMarket);

    public delegate void OnOrderRequest(IOrder order, OrderRequest orderRequest);
    public delegate void OnEndOfReplay(Context tradingContext);
    /// <summary>
    /// Called with the multi-leg order and the one leg concerned.
    /// </summary>
    public delegate void OnMultiLegOrder(IMultiLegOrder multiLegOrder, IOrder leg);

    /// <summary>
    /// Plain ordinals 0 to 5, not flags.
    /// </summary>
    internal enum TransactionType {
        Order = 0,
        Event = 1,
        Fill = 2,
        OpenOrder = 3,
        OpenPosition = 4,
        ClosePosition = 5
    }

    /// <summary>
    /// The response kinds share their codes with ElnoRio.OrderStatus, for example OrderAcknowledged
    /// 48 with New and OrderCanceled 52 with Canceled.
    /// </summary>
    public enum OrderEventType {
        None = 0,
        OrderRequest = 1,
        CancelRequest = 5,
        ReplaceRequest = 9,
        OrderAcknowledged = 48,
        OrderCanceled = 52,
        OrderReplaced = 53,
        OrderRejected = 56,
        OrderExpired = 67,
        /// <summary>
        /// Trade 70, TradeCancel 72, ReplaceRejected 87 and CancelRejected 89 have no OrderStatus
        /// counterpart. The request kinds 1, 5 and 9 lie below 48, so they never clash with a
        /// status code.
        /// </summary>
        Trade = 70,
        TradeCancel = 72,
        ReplaceRejected = 87,
        CancelRejected = 89
    }

    /// <summary>
    /// Single-bit flags that can be combined, for example PostOnly|Invisible = 12.
    /// </summary>
    [Flags]
    public enum Subtypes {
        None = 0,
        TriggerQuote = 1,
        ConvertToMarket = 2,
        PostOnly = 4,
        Invisible = 8,
        TriggerTrade = 16,
        Automatic = 32
    }

    public enum OrderType {
        None = 0,
        Market = 1,
        Limit = 2,
        StopMarket = 3,
        StopLimit = 4
    }

    internal enum PegType {
        None = 0,
        Primary = 1,
        Market = 2,
        Midpoint = 3
    }

    internal enum Route {
        None = 0,
        ElnoRioSim = 1,
        Globex = 2,
        Lime = 3,
        GlobexCert = 4,
        GlobexNR = 5,
        ElnoRioSynth = 6,
        ElnoRioDev = 7,
        With = 8,
        FastFillDev = 9,
        GlobexLive = 10,
        LimeLive = 11,
        FastFillLive = 12
    }

    public enum Side {
        None = 0,
        Buy = 1,
        Sell = 2
    }

    /// <summary>
    /// Not contiguous: 2 and 3 are unnamed, so a value should be checked before being cast in.
    /// </summary>
    public enum TimeInForce {
        Day = 0,
        GTC = 1,
        FOK = 4
    }

    [Flags]
    public enum CancelModes {
        None = 0,
        CancelCompleteOrders = 1,
        CancelAllEveryOrder = 2,
        CancelOnClose = 16,
        /// <summary>
        /// Default equals None, so it sets no cancel bits.
        /// </summary>
        Default = 0
    }

    /// <summary>
    /// OCA is 1 here but 133 in Server.SyntheticLegType, so the two need an explicit mapping rather
    /// than a cast.
    /// </summary>
    public enum LegType {
        None = 0,
        OCA = 1
    }

    /// <summary>
    /// Each value is an input field ORed with an error kind. Fields 1 to 8 fit in the low four bits
    /// and the kinds start at 16, so value &amp; 15 recovers the field. For example, NoInstrument
    /// is 1|16 = 17, InvalidLimitPrice is 4|32 = 36, and LimitPricePrecision is 4|48 = 52, with 52
    /// &amp; 15 = 4.
    /// </summary>
    public enum OrderInputErrorType {
        None = 0,
        /// <summary>
        /// The int casts are needed because members of the internal enum cannot be ORed into this
        /// enum directly.
        /// </summary>
        NoInstrument = (int) OrderInputErrorValues.Instrument | (int) OrderInputErrorValues.Missing,
        NoOrderType = (int) OrderInputErrorValues.OrderType | (int) OrderInputErrorValues.Missing,
        NoSide = (int) OrderInputErrorValues.Side | (int) OrderInputErrorValues.Missing,
        InvalidLimitPrice = (int) OrderInputErrorValues.LimitPrice | (int) OrderInputErrorValues.Invalid,
        InvalidTriggerPrice = (int) OrderInputErrorValues.TriggerPrice | (int) OrderInputErrorValues.Invalid,
        InvalidQuantity = (int) OrderInputErrorValues.Quantity | (int) OrderInputErrorValues.Invalid,
        InvalidTimeInForce = (int) OrderInputErrorValues.TimeInForce | (int) OrderInputErrorValues.Invalid,
        LimitPricePrecision = (int) OrderInputErrorValues.LimitPrice | (int) OrderInputErrorValues.Precision,
        LimitPriceTickSize = (int) OrderInputErrorValues.LimitPrice | (int) OrderInputErrorValues.TickSize,
        TriggerPricePrecision = (int) OrderInputErrorValues.TriggerPrice | (int) OrderInputErrorValues.Precision,
        TriggerPriceTickSize = (int) OrderInputErrorValues.TriggerPrice | (int) OrderInputErrorValues.TickSize,
        NoChange = (int) OrderInputErrorValues.Replace | (int) OrderInputErrorValues.Missing,
        InvalidReplace = (int) OrderInputErrorValues.Replace | (int) OrderInputErrorValues.Invalid
    }

    /// <summary>
    /// Field codes up to TimeInForce mirror IOrderInput properties; Replace marks replace requests.
    /// </summary>
    internal enum OrderInputErrorValues {
        None = 0,
        Instrument = 1,
        OrderType = 2, 
        Side = 3,
        LimitPrice = 4,
        TriggerPrice = 5,
        Quantity = 6,
        TimeInForce = 7,
        Replace = 8,
        Missing = 16,
        Invalid = 32,
        Precision = 48,
        TickSize = 64
    }
}
