Imports System.ComponentModel
Namespace T4
  ''' <summary>
  ''' Undefined is -1, so Immediate takes 0 and an unassigned ActivationType reads as Immediate.
  ''' Each later member is one more than the one above, so inserting a member renumbers everything
  ''' after it.
  ''' </summary>
  Public Enum ActivationType
    Undefined = -1
    ''' <summary>Order activated immediately.</summary>
    Immediate
    ''' <summary>Order activated when Hold = False.</summary>
    Hold
    ''' <summary>Order activated when update sent from server.</summary>
    Triggered
    ''' <summary>Order activates at or after specified time.</summary>
    AtOrAfterTime
    ''' <summary>Order activates when last trade price of contract is at or above trigger price.</summary>
    AtOrAboveTradeTicks
    ''' <summary>Order activates when last trade price of contract is at or below trigger price.</summary>
    AtOrBelowTradeTicks
    ''' <summary>Order activates on a certain market mode.</summary>
    OnMarketMode
    ''' <summary>Order activates on a specified time and rests in the market.</summary>
    TriggeredAtOrAfterTime
    ''' <summary>Order activates when last trade price of contract is at or above trigger price and rests in the market.</summary>
    TriggeredAtOrAboveTradeTicks
    ''' <summary>Order activates when last trade price of contract is at or below trigger price and rests in the market.</summary>
    TriggeredAtOrBelowTradeTicks
    ''' <summary>Order activates on a certain market mode and rests in the market.</summary>
    TriggeredOnMarketMode
    ''' <summary>Order waits in a queue until it activates.</summary>
    Queue
    ''' <summary>Order waits in a queue until it activates, and rests in the market.</summary>
    TriggeredQueue
    PitFilledQueue
  End Enum
End Namespace

Namespace T4
  ''' <summary>
  ''' None is 0, the value an unassigned AutoPullType holds.
  ''' </summary>
  Public Enum AutoPullType
    None
    Account
    User
  End Enum
  Public Enum CategoryType
    Unknown
    Currency
    InterestRate
    FXCurrency
    SSF
  End Enum
  Public Enum ContractType
    ''' <summary>Any type of contract.</summary>
    Any = -1
    ''' <summary>
    ''' Any is -1, which leaves Unknown at 0, the value an unassigned ContractType holds.
    ''' </summary>
    Unknown = 0
    ''' <summary>
    ''' Brackets are required because Option is a Visual Basic keyword; the member name is still
    ''' Option.
    ''' </summary>
    [Option]
    OptionCall
    OptionPut
    Stock
    Future
    Index
    ''' <summary>Synthetic contract.</summary>
    Synthetic
    BinaryOption
    ''' <summary>User defined strategy contract.</summary>
    UDS
    CallSpread = 10
  End Enum
  ''' <summary>
  ''' Every member is numbered explicitly, so reordering keeps the values. Only SlowSmart, Smart and
  ''' FastSmart carry a non-empty Description.
  ''' </summary>
  Public Enum DepthBuffer
    <Description("")>
    NoSubscription = 0
    <Description("")>
    SlowTrade = 1
    <Description("")>
    SmartTrade = 2
    <Description("Slow")>
    SlowSmart = 3
    <Description("Normal")>
    Smart = 4
    <Description("Fast")>
    FastSmart = 5
    <Description("")>
    All = 6
    <Description("")>
    FastTrade = 7
    <Description("")>
    TradeOnly = 8
    ''' <summary>Not subscribed: the same value as NoSubscription.</summary>
    Undefined = 0
    <Description("")>
    ModeAndLevels = 9
  End Enum
  ''' <summary>
  ''' Values are explicit and not consecutive; casting any other integer to DepthLevels still
  ''' compiles and gives an unnamed value.
  ''' </summary>
  Public Enum DepthLevels
    Undefined = 0
    BestOnly = 1
    Normal = 10
    All = 255
  End Enum
  Public Enum ExchangePermission
    No = 0
    Yes = 1
    BasedOnAccounts = 2
  End Enum
  ''' <summary>
  ''' TOB, Depth and EMini are single bits and combine with Or, e.g. TOB Or Depth = 3. NotSet is -1,
  ''' which has every bit set, so HasFlag reports true for every flag on NotSet; test for NotSet
  ''' before testing bits.
  ''' </summary>
  <Flags()>
  Public Enum MarketDataType
    NotSet = -1
    None = 0
    TOB = 1
    Depth = 2
    EMini = 4
  End Enum
  ''' <summary>
  ''' The values are distinct bits, but without the Flags attribute a combined value such as Fast Or
  ''' PriceLimitsEnabled prints as 3 rather than both names.
  ''' </summary>
  Public Enum MarketFlags
    Undefined
    Fast = 1
    PriceLimitsEnabled = 2
  End Enum
  Public Enum MarketMode
    Undefined
    PreOpen
    Open
    RestrictedOpen
    PreClosed
    Closed
    Suspended
    Halted
    Failed
    PreCross
    Cross
    Expired
    Rejected
    Unavailable
    NoPermission
    TrialExpired
  End Enum
  Public Enum MarketType
    Real = 0
    Synthetic = 1
  End Enum
  Public Enum ModelType
    <Description("")>
    [Undefined] = 0
    <Description("Binomial")>
    CRRBinomial
    <Description("")>
    Black
    <Description("Black Scholes")>
    BlackScholes
    <Description("")>
    GarmanKohlhagen
    <Description("Whaley")>
    WhaleyQuadratic
  End Enum
  Public Enum OptionPayoutType
    Undefined
    Fixed
    Variable
    Linear
  End Enum
End Namespace

Namespace T4
  ''' <summary>
  ''' Every value is explicit. Each action runs through six steps in the same order: risk success,
  ''' risk failure, sent, failed, success, rejected. Submission names its risk failure RiskRejected.
  ''' </summary>
  Public Enum OrderChange
    None = 0
    Failed = 1
    SubmissionRiskSuccess = 2
    SubmissionRiskRejected = 3
    SubmissionSent = 4
    SubmissionFailed = 5
    SubmissionSuccess = 6
    SubmissionRejected = 7
    RevisionRiskSuccess = 8
    RevisionRiskFailed = 9
    RevisionSent = 10
    RevisionFailed = 11
    RevisionSuccess = 12
    RevisionRejected = 13
    PullRiskSuccess = 14
    PullRiskFailed = 15
    PullSent = 16
    PullFailed = 17
    PullSuccess = 18
    PullRejected = 19
    Trade = 20
    TradeCompleted = 21
    TradeBusted = 22
    Handover = 23
    StatusRequestRiskSuccess = 24
    StatusRequestRiskFailed = 25
    StatusRequestSent = 26
    StatusRequestFailed = 27
    StatusRequestSuccess = 28
    StatusRequestRejected = 29
    Rollover = 30
    TagSuccess = 31
    TagFailed = 32
    ' Pit Trade Change
    AddPitTradeSuccess = 33
    AddPitTradeFailed = 34
    AddPitTradeRejected = 35
    ' Changes reported by the plug-in's T4 connector
    CurlOpenAdded = 36
    CurlOpenRejected = 37
    FillReceived = 38
    OpenReceived = 39
    RejectAccepted = 40
    RejectCleared = 41
    StopPlaced = 42
    RevisionReport = 43
    OvernightFill = 44
    CancelReport = 45
    LinkModify = 46
    LinkTrigger = 47
    Modified = 48
    Rejecting = 49
  End Enum
  Public Enum OrderLink
    None = 0
    OCO = 1
    AutoOCO = 2
    Spark = 3
    ClientSynthetic = 4
    Spark2 = 5
    Chain2 = 6
  End Enum
  ''' <summary>
  ''' Undefined (0) is what an unassigned AccountCode holds; None is the separate value 1, so "no
  ''' code" and "never set" stay distinguishable.
  ''' </summary>
  Public Enum AccountCode
    <Description("")>
    Undefined = 0
    <Description("None")>
    None = 1
    <Description("Give Up To Single Firm")>
    GiveUpToSingleFirm = 2
    <Description("Give Up To Multiple Firms")>
    GiveUpToMultipleFirms = 3
    <Description("Market Maker")>
    MarketMaker = 4
    <Description("Agent A1")>
    AgentA1 = 5
    <Description("Give Up G1")>
    GiveUpG1 = 6
    <Description("Give Up G2")>
    GiveUpG2 = 7
    <Description("Market Maker M1")>
    MarketMakerM1 = 8
    <Description("Market Maker M2")>
    MarketMakerM2 = 9
    <Description("Proprietary P1")>
    ProprietaryP1 = 10
    <Description("Proprietary P2")>
    ProprietaryP2 = 11
    <Description("Segregated")>
    Segregated = 12
    <Description("Non Segregated")>
    NonSegregated = 13
    <Description("House")>
    House = 14
    <Description("Local")>
    Local = 15
    <Description("Default")>
    [Default] = 16
    <Description("Allocated")>
    Allocated = 17
    <Description("Split")>
    Split = 18
    <Description("Unassigned")>
    Unassigned = 19
    <Description("Gas Associate")>
    GasAssociate = 20
    <Description("Customer")>
    Customer = 21
    <Description("USCustomerFutures")>
    USCustomerFutures = 22
    <Description("US CustomerSwaps")>
    USCustomerSwaps = 23
    <Description("US Customer FBOT")>
    USCustomerFBOT = 24
    <Description("Firm")>
    Firm = 25
    <Description("Member Customer Segregated Account")>
    MemberCustomerSegregatedAccount = 26
    <Description("MemberHouseAccount")>
    MemberHouseAccount = 27
    <Description("Member SIPC Protected Account")>
    MemberSIPCProtectedAccount = 28
    <Description("User Proxy For Trader Customer Segregated Account")>
    UserProxyForTraderCustomerSegregatedAccount = 29
    <Description("User Proxy For Trader House Account")>
    UserProxyForTraderHouseAccount = 30
    <Description("User ProxyFor Trader SIPC Protected Account")>
    UserProxyForTraderSIPCProtectedAccount = 31
    <Description("Non Member House Account")>
    NonMemberHouseAccount = 32
    <Description("Non Member SIPC Protected Account")>
    NonMemberSIPCProtectedAccount = 33
    <Description("Customer Floor Broker Workstation")>
    CustomerFloorBrokerWorkstation = 34
    <Description("Agent A2")>
    AgentA2 = 35
    <Description("Agent A3")>
    AgentA3 = 36
    <Description("Agent A4")>
    AgentA4 = 37
    <Description("Agent A5")>
    AgentA5 = 38
    <Description("Agent A6")>
    AgentA6 = 39
    <Description("Agent A7")>
    AgentA7 = 40
    <Description("Agent A8")>
    AgentA8 = 41
    <Description("Agent A9")>
    AgentA9 = 42
  End Enum
  ''' <summary>
  ''' None is -1 and Undefined is 0, so an unassigned CTI reads as Undefined, not None.
  ''' </summary>
  Public Enum CTI
    <Description("None")>
    None = -1
    <Description("")>
    Undefined = 0
    <Description("Member")>
    Member = 1
    <Description("Proprietary")>
    Proprietary = 2
    <Description("Broker Member")>
    BrokerMember = 3
    <Description("Broker Customer")>
    BrokerCustomer = 4
  End Enum
End Namespace

Namespace T4
  Public Enum APIServerType
    Unknown
    Live
    Simulator
    Test
    Mirror
    ' Names the login dialog uses for the same server types.
    SERVER_TYPE_UNSET = 0
    SERVER_TYPE_LIVE = 1
    SERVER_TYPE_SIMULATION = 2
    SERVER_TYPE_TEST = 3
    SERVER_TYPE_MIRROR = 4
  End Enum
  Public Enum ApplicationType
    Manual
    ATS
    Professional
    NonProfessional
    Desk
    Wallboard
    SubVendor
  End Enum
  ''' <summary>Access assignment type.</summary>
  Public Enum AssignedType
    ''' <summary>Assigned thru an explicit rule.</summary>
    [Explicit]
    ''' <summary>Assigned thru administrative rule.</summary>
    AdminRiskAll
    CrossFirm
    None = 3
  End Enum
  Public Enum BandwidthType
    <Description("Normal")>
    Normal
    <Description("Reduced")>
    Reduced
    <Description("High")>
    High = 2
  End Enum
  Public Enum BillingFee
    Undefined = 0
    Customer
    EquityMember
    Firm106HJ
    Lessee106FEmployee
    CBOEMember
  End Enum
  ''' <summary>
  ''' Buy and Sell are +1 and -1, so the integer value works as a sign: a quantity of 5 times
  ''' CInt(Sell) is -5. Undefined (0) turns any such product into 0.
  ''' </summary>
  Public Enum BuySell
    ''' <summary>No pre-defined value.</summary>
    Undefined
    ''' <summary>Transaction is a purchase.</summary>
    Buy = 1
    ''' <summary>Transaction is a sale.</summary>
    Sell = -1
    StoreOnly = 2
  End Enum
  Public Enum ChartDataChange
    None
    Trade
    Quote
    MarketMode
    Settlement
    TradeBar
    TradeDate
    TPO
    TickChange
    RFQ
    HeldSettlement
    ClearedVolume
    OpenInterest
    VWAP
    MarketSwitch
    MarketDefinition
  End Enum
  Public Enum ChartDataFormat
    CSV
    T4C
    T4Bin
  End Enum
  Public Enum ChartDataRequestApplication
    Unknown
    Chart
    MarketProfile
    QuoteBoard
    API
    Spreader
    OptionSheet
  End Enum
  Public Enum ChartDataRequestStatus
    Pending
    Processinng
    Complete
    Failed
  End Enum
  ''' <summary>
  ''' Empty is 0, and HasFlag(Empty) is true for every value, so compare with Empty directly
  ''' instead.
  ''' </summary>
  <Flags()>
  Public Enum ChartDataResponseFlags
    Empty = 0
    NoCache = 1
  End Enum
  Public Enum ChartDataType
    Tick
    [Second]
    [Minute]
    [Hour]
    [Day]
    TPO
    TickChange
  End Enum
  Public Enum ChartRequestStatus
    Success
    Failed
    ExceedsLimits
    NoPermission
  End Enum
  Public Enum CommissionAndFees
    None
    Customer
    Member
  End Enum
  Public Enum ConnectionSvrState
    Unknown
    AllDown
    SomeOK
    AllOK
    Web
  End Enum
  Public Enum AccountBuffer
    NoSubscription
    Buffered
    All
  End Enum
  Public Enum AccountEnabled
    Disabled
    Enabled
    BackOfficeOnly
  End Enum
  ''' <summary>
  ''' Unknown is -1, so ByMarket is 0 and is what an unassigned AccountMode holds.
  ''' </summary>
  Public Enum AccountMode
    Unknown = -1
    ByMarket
    ByContract
    ByAccount
    Simulation = 3
  End Enum
  Public Enum AccountStatus
    Unknown
    Blocked
    OK
    Unrestricted
    Deleted
    Disabled
    OutsideActiveTime
    NotAccessible
    NotSubscribed = 8
  End Enum
  ''' <summary>
  ''' None is -1, so API is 0 and is what an unassigned Application holds.
  ''' </summary>
  Public Enum Application
    None = -1
    API
    UserHandler
    AccountHandler
    ExchangeHandler
    RemoteDataHandler
    AccountLoader
    DataImportHandler
    LicenseHandler
    ExchangeMaster
    NewsHandler
    Website
    SelfReg
    LetItTrade
    Simulator
    ChartServer
    Billing
    DataExport
  End Enum
  Public Enum APISystem
    Unknown
    API
    APIPlus
    FIX42
    Java
  End Enum
  ''' <summary>
  ''' The False argument makes any use of this enum a compiler warning, not an error.
  ''' </summary>
  <Obsolete("This enum not needed when all users are required to have completed Market Data Setup.", False)>
  Public Enum AppTypeRequired
    No
    Yes
    NewOnly
  End Enum
  Public Enum MasterType
    Master
    Child
  End Enum
  Public Enum ATSRegulatoryID
    None
    Trailing
    MIT
    ''' <summary>
    ''' Brackets are required because Stop is a Visual Basic keyword.
    ''' </summary>
    [Stop]
    Join
    Hit
    OCO
    AutoOCO
    ActivationTime
    ActivationPrice
    ActivationMode
    Flatten
    Spark
    Chain
    ActivationQueue
  End Enum
  Public Enum DriverMode
    QuoteOnly
    ExecuteOnly
    ExecuteAndQuote
    ChartData
    Heartbeat
    TraceUsers
    WebTrader
    AdminUsers
    WebSite
    All
    ''' <summary>
    ''' QuoteOnly through All take 0 to 9, so fixing this one at 11 leaves 10 unnamed.
    ''' </summary>
    ExecuteAndQuotePro = 11
  End Enum
  Public Enum FIXRejectType
    ' This Enumerations define rejection values for FIX42
    TagInvalid              ' 0  = tag invalid
    TagMissing              ' 1  = tag missing
    TagUndefinedForMessage  ' 2  = Undefined tag for this message
    TagUndefined            ' 3  = tag not defined
    TagNoValue              ' 4  = tag without a value
    TagValueRange           ' 5  = Out of range value for this field
    TagValueFormat          ' 6  = Incorrect data format for value
    Decryption              ' 7  = decryption problem
    Signature               ' 8  = signature problem
    CompID                  ' 9  = Comp ID problem
    TimeAccuracy            ' 10 = Out of time accuracy of send time
    MessageTypeInvalid      ' 11 = Invalid message type
    ''' <summary>
    ''' Only Undetermined is numbered explicitly; the others get 0 to 11 from their order, which
    ''' must keep matching the numbers in the trailing comments.
    ''' </summary>
    Undetermined = 99       ' 99 = Undetermined error
  End Enum
  Public Enum ImpliedPriceType
    <Description("All")>
    All
    <Description("Exchange Matched")>
    ExchangeMatched
    <Description("None")>
    None
  End Enum
  Public Enum ImpliedPricingType
    ExchangeDefined
    ExchangeDefinedAndImplyOthers
    ImplyAll
    SpreadsAndImplyOthers
    ImplyAllOver3MonthsOut
  End Enum
  Public Enum LogMessageType
    Send
    Receive
    Rename
  End Enum
  ''' <summary>
  ''' Undefined is -1, so Open is 0 and an unassigned OpenClose reads as Open, not Undefined.
  ''' </summary>
  Public Enum OpenClose
    [Undefined] = -1
    [Open]
    [Close]
  End Enum
End Namespace
