/*
 * Declares enumerations for order and trade state, broker and price feed backends, clearing firms,
 * billing, subscriptions, reports and customer groupings. No member is given an explicit value.
 * Each member is therefore numbered by its position from zero, and the default value of every one
 * of these types is its first member.
 */
namespace SharedLibrary
{
    /// <summary>
    /// The default value is Bids (0). There is no Undefined member, so an unset field of this type
    /// reads as Bids.
    /// </summary>
    public enum BookValue
    {
        Bids,
        Asks,
        Last,
    }

    /// <summary>
    /// Members are numbered in order: Sim 0, Sim2 1, Sim10 2, Sim11 3, PATSGHCO 4, so CQG is 8.
    /// Inserting a member anywhere shifts every later number, which changes any value kept or
    /// exchanged as an integer.
    /// </summary>
    public enum Backends
    {
        Sim, Sim2, Sim10, Sim11,
        PATSGHCO, PATSGHCO2,
        PATSRCG, PATSRCG2,
        CQG, CQG2, CQG3, CQG4, CQG5, CQG6,
            /// <summary>
            /// The extra indent is only layout. CQGDemo is an ordinary member numbered 14, right
            /// after CQG6 at 13.
            /// </summary>
            CQGDemo,
        OEC, OEC2,
            OECDemo, OECDev,
        T4,
        Transact, Transact2,
            TransactDemo,
        Rithmic01, Rithmic01_2, Rithmic01_3, Rithmic01_4,
            RithmicSim,
            Rithmic04,
        ElnoRio, ElnoRio_2, ElnoRio_3, ElnoRio_4,
        LFLocalHost,
        eSignal,
        PFGA, PFGB, PFGC,
            PFGDemo,
        Replay,
    }

    /// <summary>
    /// Undefined is 0, so a field of this type that is never assigned reads as Undefined.
    /// </summary>
    public enum FCMs
    {
        Undefined,
        Penson,
        Vision,
        ClearChicago,
        PFG,
        RJO,
        RCG,
        AMPClearing,
        Straits,
        Transact,
        FCStone,
        Dorman,
        GAIN,
        ADM,
        CTS,
    }

    public enum PriceFormatType
    {
        PointFraction,
        PointDecimal,
        Integer,
    }

    /// <summary>
    /// Undefined (0) is what both Tick constructors assign, so a tick reads as neither Long nor
    /// Short until its TradeType is set.
    /// </summary>
    public enum TradeType
    {
        Undefined,
        Long,
        Short,
    }

    public enum OrderType
    {
        Undefined,
        Market,
        Limit,
        Stop,
        StopLimit,
    }

    /// <summary>
    /// Undefined is 0 and Rejected is 8, in the listed order. Any comparison of states by their
    /// numbers depends on this order, so a member added or moved here renumbers the ones after it.
    /// </summary>
    public enum OrderState
    {
        Undefined,
        NewPending,
        ModifyPending,
        CancelPending,
        Working,
        Cancelled,
        PartialFilled,
        Filled,
        Rejected,
    }

    /// <summary>
    /// There is no Undefined member, so the default value is Pending (0).
    /// </summary>
    public enum OrderEvent
    {
        Pending,
        Working,
        Cancelled,
        Fill,
        Rejected,
    }

    /// <summary>
    /// The default value is Open (0).
    /// </summary>
    public enum OrderStatusGroup
    {
        Open,
        Completed,
        Cancelled,
        Filled,
    }

    public enum PLTypes
    {
        Undefined,
        Winning,
        Losing,
        Scratched
    }

    public enum ExecutionBackend
    {
        Undefined,
        Simulation,
        CQG,
        Rithmic,
        ElnoRio,
        Transact,
        T4,
        OEC,
    }

    /// <summary>
    /// The blank line before FullyFundedTrader does not affect numbering. It is 13, following
    /// Alpari at 12.
    /// </summary>
    public enum BillingCodes
    {
        Undefined,
        TradeMaven,
        TradingAdvantage,
        TradingAdvantagePropTrader,
        Vision,
        PFG,
        KingsView,
        AMP,
        LibertyFinancial,
        Straits,
        RobbinsTrading,
        Infinity,
        Alpari,

        FullyFundedTrader,
    }

    public enum PricefeedProvider
    {
        Undefined,
        IQFeed,
        eSignal,
        CQGWeb,
        OEC,
        Rithmic,
        T4,
        Transact,
    }

    /// <summary>
    /// The default value is Info (0).
    /// </summary>
    public enum NotificationTypes
    {
        Info,
        Trial,
        Charge,
        Alert,
        Technical,
    }

    /// <summary>
    /// Blank lines only group the members for reading. Numbering runs straight through, so Standard
    /// is 3, right after Promotion at 2.
    /// </summary>
    public enum PermissionItemTypes
    {
        Undefined,
        Discount,
        Promotion,

        Standard,
        Auto,
        Professional,

        BluewaterTrader,
        BluewaterPrice,

        InsideEdge,
        InsideEdgeData,
        InsideEdgeCommentary,
        InsideEdgeRoomCoachingYear,
        InsideEdgeRoomCoaching,
        InsideEdgeRoomEMini,
        InsideEdgeRoomGold,
        InsideEdgeRoomBond,
        MarketProfile,
        SimTradeServer,
        SimTradeEvent,

        TradingAdvantage,
        TradingAdvantage99,
        TradingAdvantage149,
        TradingAdvantage169,
        TradingAdvantage199,
        TradingAdvantageProp,
        TradingAdvantageSecrets,

        Woodies,
        BernieM,
        TradersInternational,
        Tsunami,
        Felton,
        TraderDNA,
        CME,
        CBOT,
        NYMEX,
        COMEX,
        EUREX,
        ICE,
        NYSELiffe,
        BATS,
    }

    public enum ReportTypes
    {
        Undefined,
        TANoTraderID,
        TACreditCardWithChargeID,
        TACreditCardWithChargeID99,
        TACreditCardWithChargeID149,
        TACreditCardWithChargeID169,
        TACreditCardWithChargeID199,
        TACreditCardWithoutChargeID,
        VisionNoTraderID,
        VisionCreditCardWithChargeID,
        VisionCreditCardWithoutChargeID,
        DuplicateEmails,
        ExpiredTrials,
        CustomersWithoutChargeID,
        CustomersWithChargeID,
        CustomersNotBilledWithoutChargeID,
        CustomersNotBilledWithChargeID,
        CustomersExcludeInternalAndOther,
        CustomersExcludeInternalAndOtherWithoutChargeID,
        CustomersInactivatedSince,
        CustomersLoggedInSince,
        CustomersLoggedInSinceExcludeInternalAndOther,
        CustomersCreatedSince,
        IIECustomersWithoutChargeID,
        IIECustomersWithChargeID,
        IIECustomers,
        IIECustomersExcludeInternalAndOther,
        IIECustomersExcludeInternalAndOtherWithoutChargeID,
        IIESalesWebinar,
        IIEMarketProfileClass,
        IIEBasicClass,
        IIERoomTrial,
        CMEMarketDataReport,
        CMEMarketDataReportNC,
        CMEMarketDataReportNC2,
        CMEMarketDataReportNC3,
        CMEMarketProfileReport,
        BillingTA,
        BillingTA99,
        BillingTA149,
        BillingTA169,
        BillingTA199,
        BillingTAPropTrader,
        BillingTAPropTraderCGTA,
        BillingTAPropTraderCGTAProp,
        BillingTAPropTraderSincePermDate,
        BillingTAPropTraderPermDate,
        BillingTAPropTraderDiff,
        BillingVision,
        BillingLiberty,
        BillingKingsview,
        BillingRobbins,
        BillingFullyFundedTrader,
        BillingInsideEdgeLease,
        BillingInsideEdgeBuyout,
        PricefeedReport,
    }

    public enum ClassNames
    {
        Undefined,
        IERoomTrial,
        IESalesWebinar,
        IEMarketProfile,
        IEBasic,
        IERoomTrial_ESRoom,
    }

    /// <summary>
    /// There is no Undefined member, so the default value is Internal (0) and an unset field of
    /// this type reads as Internal.
    /// </summary>
    public enum SubscriptionTypes
    {
        Internal,
        Trial,
        Lease,
        Buyout,
        Other,
    }

    public enum SubscriptionCategory
    {
        Undefined, Internal, Support, Educator, Moderator, Developer,
        Local,
        CTA,
        SpecialDeal,
    }

    public enum EventTypes
    {
        Undefined,
        Competition,
        PerformanceScreening,
        TrainingPeriod,
    }

    public enum ChargeGateway
    {
        Undefined,
        CCTradeMavenSoftware,
        CCInsideEdge,
    }

    public enum ChargeTypes
    {
        Undefined,
        Free,
        Monthly,
        SemiAnnual,
        Annual,
    }

    public enum ChargeMethods
    {
        Undefined,
        CreditCard,
        CheckOrOther,
        Bill_CreditCard,
        Bill_DebitAccount,
    }

    /// <summary>
    /// The default value is Download (0).
    /// </summary>
    public enum DocumentGroups
    {
        Download,
        TMStandard, TMAuto, TMProfessional,
        InsideEdge, InsideEdgeWebinar, InsideEdgeCommentary,
        BluewaterTrader,
    }

    /// <summary>
    /// The default value is Customer (0), and Admin is 2, so an unset role reads as Customer.
    /// </summary>
    public enum Roles
    {
        Customer,
        LimitedAdmin,
        Admin,
    }

    public enum CustomerGroups
    {
        Undefined,
        ALL,
        Bluewater,
        InsideEdge,
        TradeMaven, TradeMavenInsideEdge,
        TradingAdvantage, TradingAdvantagePropTrader, Vision, BestDirect, BestDirectInsideEdge, Optimus, TradeWithCharlieInsideEdge, KingsView, AMP, Gibraltar, LibertyFinancial, Mirus, RobbinsTrading, Straits, Infinity, Transact, Alpari,
        FullyFundedTrader,
        EMiniFuturesBroker,
        LidoIsleAdvisors,
        TradeFutures4Less, ManOverMarket,
        Zenrevel,
    }

    public enum LeadGroups
    {
        Undefined,
        LewisBorsellino,
        MichaelRamos,
        EricSolheim,
    }
}
