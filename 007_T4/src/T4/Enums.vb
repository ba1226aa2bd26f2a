Namespace T4

	''' <summary>
	''' Indicates where an order was submitted from.
	''' </summary>
	Public Enum OrderSource

		''' <summary>
		''' The values are explicit, and 6 through 19 are not used.
		''' </summary>
		Unknown = 0

		API = 1
		WebTrader = 2
		Mobile = 3
		DataImport = 4
		AccountHandler = 5

		''' <summary>
		''' The members from 20 onward number up by one. ClientSpreader takes 31, following FIXAPI
		''' at 30.
		''' </summary>
		StaticLadder = 20
		ScrollingLadder = 21
		CenteredLadder = 22
		AutoRecenteredLadder = 23
		Depth = 24
		Quoteboard = 25
		Optionboard = 26
		AdvOptionboard = 27
		Orderbook = 28
		SpreadMatrix = 29
		FIXAPI = 30

		ClientSpreader = 31

		ANTSOptionSheet = 32
		ANTSOptionStrategySolver = 33

		JavaAPI = 34

		ANTSOptionStrategiesWindow = 35

	End Enum

	''' <summary>
	''' Indicates how an order was entered.
	''' </summary>
	Public Enum OrderSourceMethod

		Unknown = 0
		Click = 1
		Prompt = 2
		PriceConfirm = 3
		OrderTicket = 4
		KeyEntry = 5
		OrderLoadBar = 6
		ContractTicket = 7
		QueuedOrderTicket = 8

	End Enum

	''' <summary>
	''' Represents the self registration status of a user.
	''' </summary>
	Public Enum SelfRegStatus

		Unknown = 0
		Registered = 1
		Reregistered = 2
		FollowUpSent = 3
		Deleted = 4
		Extended = 5

	End Enum


	''' <summary>
	''' Represents various statuses of orders and their revisions.
	''' </summary>
	Public Enum OrderStatus
		''' <summary>
		''' The members after None take 1 through 5 in declaration order.
		''' </summary>
		None = 0
		Working
		Finished
		Rejected
		Held
		NoChange
	End Enum

	''' <summary>
	''' Represents various time types of orders.
	''' </summary>
	Public Enum TimeType
		Undefined = -1
		''' <summary>
		''' Normal is 0 and is the default of an unset TimeType field, rather than Undefined. These
		''' numbers differ from the same-named OrderType bits: ImmediateAndCancel is 1 here but 32
		''' there.
		''' </summary>
		Normal = 0
		ImmediateAndCancel
		GoodTillCancelled
		CompleteVolume
		MarketOnOpen
		MarketOnClose
	End Enum

	''' <summary>
	''' Represents various price types of orders.
	''' </summary>
	Public Enum PriceType
		Undefined = -1
		''' <summary>
		''' Market has no explicit value, so it follows Undefined as 0 and is the default of an
		''' unset PriceType field; each later member counts on by one, so inserting a member shifts
		''' every value below it.
		''' </summary>
		Market
		Limit
		StopMarket
		StopLimit
		OvernightPosition
		Pit
		MarketIfTouched
		StopSameLimit
		Join
		Hit
		BackOfficePosition
		SyntheticMarket
		SyntheticLimit
		SyntheticStopMarket
		SyntheticStopLimit
		RFQ
		Flatten
		[Stop] = StopMarket
		OverNight = OvernightPosition
	End Enum

	''' <summary>
	''' Defines various states of portfolio ports.
	''' </summary>
	Public Enum PortStatus
		Unknown = 0
		OK
		''' <summary>
		''' Error is a Visual Basic keyword, so it is bracketed to serve as a member name.
		''' </summary>
		[Error]
	End Enum

	''' <summary>
	''' Represents order origins.
	''' </summary>
	Public Enum Origin

		''' <summary>
		''' The values run from 0 in declaration order, ending at 12 for MarketMaker. The
		''' Description text is the display name, separate from the member name.
		''' </summary>
		<System.ComponentModel.Description("")> Undefined
		<System.ComponentModel.Description("Customer")> Customer
		<System.ComponentModel.Description("Non Customer")> NonCustomer
		<System.ComponentModel.Description("Other Members")> OtherMembers
		<System.ComponentModel.Description("Floor Brokers")> FloorBrokers
		<System.ComponentModel.Description("Posting None")> PostingNone
		<System.ComponentModel.Description("Posting Manual")> PostingManual
		<System.ComponentModel.Description("Posting Automatic")> PostingAutomatic
		<System.ComponentModel.Description("Posting Give Up")> PostingGiveUp
		<System.ComponentModel.Description("Posting Auto And Act Authorisation")> PostingAutoAndActAuthorisation
		<System.ComponentModel.Description("Posting Manual And Act Authorisation")> PostingManualAndActAuthorisation
		<System.ComponentModel.Description("Principal")> Principal
		<System.ComponentModel.Description("Market Maker")> MarketMaker
		<System.ComponentModel.Description("Firm")> Firm = 13
		<System.ComponentModel.Description("Broker")> Broker = 14
		<System.ComponentModel.Description("EoiE")> EoiE = 15

	End Enum

	''' <summary>
	''' Types of order revisions. 
	''' </summary>
	Public Enum RevisionType
		None = 0
		Volume = 1
		LimitTicks = 2
		StopTicks = 3
		TrailTicks = 4
		ActivationValue = 5
		MaximumShowVolume = 6
	End Enum

	''' <summary>
	''' Represents methods of order submission.
	''' </summary>
	Public Enum OrderType As Integer
		None = 0
		''' <summary>
		''' Each value is its own power of two, so several can be combined with Or; for example,
		''' Limit Or ImmediateAndCancel is 34. There is no Flags attribute, so ToString on a
		''' combined value gives "34" rather than the member names.
		''' </summary>
		Market = 1
		Limit = 2
		StopMarket = 4
		StopLimit = 8
		MarketOnOpen = 16
		ImmediateAndCancel = 32
		CompleteVolume = 64
		StatusRequest = 128
		StopSameLimit = 256
		GoodTillCancelled = 512
		MarketOnClose = 1024
		MarketModeReliable = 2048
		ImpliedMatching = 4096
		MaxShow = 8192
		NoQuotes = 16384
		NoStrategyLegFills = 32768
		NoDayOrders = 65536
		RFQ = 131072
		NotReducible = 262144
	End Enum

	''' <summary>
	''' Represents the type of exchange strategy. 
	''' </summary>
	Public Enum StrategyType
		<System.ComponentModel.Description("")> [Any] = -1
		''' <summary>
		''' Any is -1, so None, shown as "Outright", is 0 and is the default. Members without
		''' explicit values number by position, so insert only at the end.
		''' </summary>
		<System.ComponentModel.Description("Outright")> None
		<System.ComponentModel.Description("Calendar Spread")> CalendarSpread
		<System.ComponentModel.Description("Reduced Tick Calendar Spread")> RTCalendarSpread
		<System.ComponentModel.Description("Inter Contract Spread")> InterContractSpread
		<System.ComponentModel.Description("Butterfly")> Butterfly
		<System.ComponentModel.Description("Condor")> Condor
		<System.ComponentModel.Description("Double Butterfly")> DoubleButterfly
		<System.ComponentModel.Description("Horizontal")> Horizontal
		<System.ComponentModel.Description("Bundle")> Bundle
		<System.ComponentModel.Description("Month vs. Pack")> MonthVsPack
		<System.ComponentModel.Description("Pack")> Pack
		<System.ComponentModel.Description("Pack Spread")> PackSpread
		<System.ComponentModel.Description("Pack Butterfly")> PackButterfly
		<System.ComponentModel.Description("Bundle Spread")> BundleSpread
		<System.ComponentModel.Description("Strip")> Strip
		<System.ComponentModel.Description("Crack")> Crack
		<System.ComponentModel.Description("Treasury Spread")> TreasurySpread
		<System.ComponentModel.Description("Crush")> Crush
		''' <summary>
		''' ThreeWay is fixed at 19, so 18 is unused and the members after it count on from 19. A
		''' second member added after Crush would also take 19, and the compiler allows such
		''' duplicate values without warning.
		''' </summary>
		<System.ComponentModel.Description("3-Way")> ThreeWay = 19
		<System.ComponentModel.Description("3-Way: Straddle vs Call")> ThreeWayStraddleVsCall
		<System.ComponentModel.Description("3-Way: Straddle vs Put")> ThreeWayStraddleVsPut
		<System.ComponentModel.Description("Box")> Box
		<System.ComponentModel.Description("XmasTree")> XmasTree
		<System.ComponentModel.Description("Conditional Curve")> ConditionalCurve
		<System.ComponentModel.Description("Double")> [Double]
		<System.ComponentModel.Description("Horizontal Straddle")> HorizontalStraddle
		<System.ComponentModel.Description("Iron Condor")> IronCondor
		<System.ComponentModel.Description("Ratio 1x2")> Ratio1x2
		<System.ComponentModel.Description("Ratio 1x3")> Ratio1x3
		<System.ComponentModel.Description("Ratio 2x3")> Ratio2x3
		<System.ComponentModel.Description("Risk Reversal")> RiskReversal
		<System.ComponentModel.Description("Straddle Strip")> StraddleStrip
		<System.ComponentModel.Description("Straddle")> Straddle
		<System.ComponentModel.Description("Strangle")> Strangle
		<System.ComponentModel.Description("Vertical")> Vertical
		<System.ComponentModel.Description("Jelly Roll")> JellyRoll
		<System.ComponentModel.Description("Iron Butterfly")> IronButterfly
		<System.ComponentModel.Description("Guts")> Guts
		<System.ComponentModel.Description("Generic")> Generic
		<System.ComponentModel.Description("Diagonal")> Diagonal
		<System.ComponentModel.Description("Covered 3-Way")> CoveredThreeWay
		<System.ComponentModel.Description("Covered 3-Way: Straddle vs Call")> CoveredThreeWayStraddleVsCall
		<System.ComponentModel.Description("Covered 3-Way: Straddle vs Put")> CoveredThreeWayStraddleVsPut
		<System.ComponentModel.Description("Covered Box")> CoveredBox
		<System.ComponentModel.Description("Covered XmasTree")> CoveredXmasTree
		<System.ComponentModel.Description("Covered Conditional Curve")> CoveredConditionalCurve
		<System.ComponentModel.Description("Covered Double")> CoveredDouble
		<System.ComponentModel.Description("Covered Horizontal Straddle")> CoveredHorizontalStraddle
		<System.ComponentModel.Description("Covered Iron Condor")> CoveredIronCondor
		<System.ComponentModel.Description("Covered Ratio 1x2")> CoveredRatio1x2
		<System.ComponentModel.Description("Covered Ratio 1x3")> CoveredRatio1x3
		<System.ComponentModel.Description("Covered Ratio 2x3")> CoveredRatio2x3
		<System.ComponentModel.Description("Covered Risk Reversal")> CoveredRiskReversal
		<System.ComponentModel.Description("Covered Straddle Strip")> CoveredStraddleStrip
		<System.ComponentModel.Description("Covered Straddle")> CoveredStraddle
		<System.ComponentModel.Description("Covered Strangle")> CoveredStrangle
		<System.ComponentModel.Description("Covered Vertical")> CoveredVertical
		<System.ComponentModel.Description("Covered Jelly Roll")> CoveredJellyRoll
		<System.ComponentModel.Description("Covered Iron Butterfly")> CoveredIronButterfly
		<System.ComponentModel.Description("Covered Guts")> CoveredGuts
		<System.ComponentModel.Description("Covered Generic")> CoveredGeneric
		<System.ComponentModel.Description("Covered Diagonal")> CoveredDiagonal
		<System.ComponentModel.Description("Covered Butterfly")> CoveredButterfly
		<System.ComponentModel.Description("Covered Condor")> CoveredCondor
		<System.ComponentModel.Description("Covered Horizontal")> CoveredHorizontal
		<System.ComponentModel.Description("Covered Strip")> CoveredStrip
		<System.ComponentModel.Description("Covered Option")> CoveredOption
		<System.ComponentModel.Description("Balanced Strip")> BalancedStrip
		<System.ComponentModel.Description("Unbalanced Strip")> UnbalancedStrip
		<System.ComponentModel.Description("Inter Contract Strip")> InterContractStrip
		<System.ComponentModel.Description("Conversion")> Conversion = 71
	End Enum

	''' <summary>
	''' Defines types of a synthetics calculation.
	''' </summary>
	Public Enum SyntheticCalculation
		Add = 0
		Divide = 1
		Nob = 2
	End Enum

	''' <summary>
	''' Represents type of a synthetics pricing.
	''' </summary>
	Public Enum SyntheticPricing
		Ticks = 0
		[Decimal] = 1
		ThirtySeconds = 2
		Cash = 3
	End Enum

	''' <summary>
	''' Represents response's status in respect to an order submission.
	''' </summary>
	Public Enum ResponsePending
		None = 0
		Submission = 1
		Revision = 2
		Pull = 3
		Status = 4
		NoChange = 5
		Acknowledge = 6
		Reject = 7
	End Enum

	''' <summary>
	''' Represents various formats for a result string.
	''' </summary>
	Public Enum ResourceStringFormatType

		''' <summary>do not append to the value</summary>
		None = 0

		''' <summary>append '...' to value</summary>
		Ellipsis = 1

		''' <summary>append ':' to value</summary>
		Colon = 2

		''' <summary>append '()' to value</summary>
		Parentheses = 3

		''' <summary>do not remove ampersand from value</summary>
		PreserveAmpersand = 4
	End Enum

	''' <summary>
	''' Represents status of a performance counter in respect an output data presentation format.
	''' </summary>
	Public Enum PerformanceCtrType
		''' <summary>
		''' A simple counter number format.
		''' </summary>
		Count
		''' <summary>
		''' A rate per second counter number format. 
		''' </summary>
		Rate
		''' <summary>
		''' A rate per minute counter number format.
		''' </summary>
		RateMinute
	End Enum

	''' <summary>
	''' An enumeration for codes of periods.
	''' </summary>
	Public Enum PeriodCode
		Undefined = 0
		Intraday = 1
		Daily = 2
		Weekly = 3
		Monthly = 4
		Open = 5
	End Enum

	''' <summary>
	''' Represents whether a user is a primary or a secondary user.
	''' </summary>
	Public Enum PrimaryUserType
		''' <summary>
		''' Primary is 0 and is the default.
		''' </summary>
		Primary = 0
		Secondary = 1
		SecondaryApplied = 2
		SecondaryNotApplied = 3
	End Enum

	''' <summary>
	''' Represents special sequence values.
	''' </summary>
	Public Enum Sequence
		None = 0
		''' <summary>
		''' Always is negative, so it cannot clash with a non-negative sequence number. None is 0.
		''' </summary>
		Always = -2
	End Enum

	''' <summary>
	''' Represents data types of a result.
	''' </summary>
	Public Enum RDDataType
		BigInt
		[Int]
		[DateTime]
		[Decimal]
		[Float]
		[Real]
		VarChar
		UniqueIdentifier
		NVarChar
	End Enum

	''' <summary>
	''' Represents an rd's type of an executed command.
	''' </summary>
	''' <remarks>This type determines how the command value will be executed.</remarks>
	Public Enum RDCommandType
		''' <summary>
		''' Text is 0, so an unset command type runs as text, not as a stored procedure.
		''' </summary>
		Text
		StoredProc
	End Enum

	''' <summary>
	''' Represents a type of returned data.
	''' </summary>
	Public Enum RDExecuteType
		''' <summary>
		''' The result will not be returned after the command will be executed. 
		''' </summary>
		ExecOnly

		''' <summary>
		''' After executing the command an datareader will be returned.
		''' </summary>
		Query
    End Enum

    ''' <summary>
    ''' Defines the status results for UDS (User defined strategies) command.
    ''' </summary>
    Public Enum UDSStatus
        Unknown = 0
        Success = 1
        Failed = 2
        AlreadyExists = 3
    End Enum

	''' <summary>
	''' Determines how the option strike is converted.
	''' </summary>
	Public Enum StrikeConversionMethod
		''' <summary>
		''' NoConversion is -1, so the default of 0 is ToTicksFromDisplay.
		''' </summary>
		NoConversion = -1
		ToTicksFromDisplay = 0  ' from display to ticks
		ToTicksFromShortDecimalEighths = 1 ' from short decimals to ticks
	End Enum

	''' <summary>
	''' Represents a try-parse value of a three state value
	''' </summary>
	Public Enum ThreeState
		''' <summary>
		''' These match Visual Basic's integer form of Boolean, where True converts to -1 and False
		''' to 0. This leaves NotSpecified as the only positive value.
		''' </summary>
		[True] = -1
		[False] = 0
		[NotSpecified] = 1
	End Enum

	''' <summary>
	''' Represents snapshot includes requests.
	''' </summary>
	<Flags()>
	Public Enum SnapshotInclude
		''' <summary>
		''' With Flags, requests combine with Or; for example, BestRealBidOffer Or LastTrade is 5.
		''' None is 0, so HasFlag(None) is true for every value and cannot test for an empty
		''' request.
		''' </summary>
		None = 0
		BestRealBidOffer = 1
		BestRealAndImpliedBidOffer = 2
		LastTrade = 4
		LastTradeSpd = 8
		TotalTradedVolume = 16
        Settlement = 32
        HeldSettlement = 64
        OpenInterest = 128
        BestOrders = 256
        BestVolumes = 512
        Last = 1024
        LastVolume = 2048
        PostOnly = 4096
        Settlement2 = 8192
	End Enum

	''' <summary>
	''' Represents results of snapshot requests.
	''' </summary>
	Public Enum SnapshotResult
		''' <summary>
		''' Success is 0, so an unset SnapshotResult reads as Success.
		''' </summary>
		Success
		Failed
		NoPermission
		NoQuoteServer
		Subscribed = 4
	End Enum

	Public Enum StatementType
		''' <summary>
		''' Daily is 0 and MonthlyBundle is 5. The blank line does not break the count, so the
		''' master members follow on from Yearly1099.
		''' </summary>
		Daily
		Monthly
		Yearly1099

		DailyMaster
		MonthlyMaster
		MonthlyBundle
	End Enum

End Namespace
