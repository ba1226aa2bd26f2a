Option Strict Off
Option Explicit On

Imports System.Xml
Imports System.Text

''' <summary>
''' Collateral report: the inquiry link, parties, fees, cash and position figures, and the account's
''' risk settings in AccountDetails. All values stay strings as received.
''' </summary>
Public Class MsgFIXCollateralReport : Inherits MsgFIXBase
	''' <summary>
	''' The T4 body opens with this tag. Like the count tags and the leading tag of each group
	''' entry, it is passed to AddTag with False as the last argument, while the other scalar tags
	''' pass True.
	''' </summary>
	Public CollReportID As String
	Public CollInquiryID As String
	Public CollStatus As String
	Public TotNumReports As String
	Public LastReportRequested As String
	Public Account As String
	Public AccountType As String
	Public Text As String
    ''' <summary>
    ''' ParseTag fills this list in arrival order, adding one FIXParty for each PartyID tag. The
    ''' list order therefore matches the tag order, and BuildMessageXML adds the parties' XML in
    ''' that same order.
    ''' </summary>
    Public Parties As List(Of FIXParty)
    ''' <summary>
    ''' Each entry starts on a MiscFeeAmt tag. The currency, type and basis tags always update the
    ''' entry that was added most recently.
    ''' </summary>
    Public MiscFees As List(Of FIXMiscFees)
	''' <summary>
	''' Currency through TradeDate each map to one named FixTags member, and the writer emits them
	''' in this declaration order.
	''' </summary>
	Public Currency As String
	Public MarginExcess As String
	Public TotalNetValue As String
	Public CashOutstanding As String
	Public StartCash As String
	Public EndCash As String
	Public Quantity As String
	Public QuantityType As String
	Public Symbol As String
	Public SecurityID As String
	Public SecurityExchange As String
	Public MaturityMonthYear As String
	Public SecurityType As String
	Public PutOrCall As String
	Public StrikePrice As String
	Public TradeDate As String
    ''' <summary>
    ''' Buys through TotalOpenVolume have no FixTags member. They use the numeric tags 3000 to 3011
    ''' in declaration order, so Buys is 3000, Sells is 3001 and TotalOpenVolume is 3011.
    ''' </summary>
    Public Buys As String
    Public Sells As String
    Public WorkingBuys As String
    Public WorkingSells As String
    Public OvernightUPL As String
    Public AverageOpenTicks As String
    Public OvernightPosition As String
    Public CurrencyRate As String
    Public TotalBuyFillTicks As String
    Public TotalSellFillTicks As String
    Public TotalOpenTicks As String
    Public TotalOpenVolume As String
	''' <summary>
	''' This object receives tags 3100 to 3139 and the Commission and CommType tags. In
	''' BuildMessageXML it adds its own XML to the root node instead of this class saving those
	''' values as attributes.
	''' </summary>
	Public AccountDetails As FIXAccount
	Public Sub New()
        ' Both constructors pass the same message type and category. This one takes no wire data;
        ' the other also forwards the version and the raw bytes to the base.
        MyBase.New(MessageType.FIXCollateralReport, MessageCategory.Misc)
	End Sub
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXCollateralReport, MessageCategory.Misc, piMessageVersion, pbData)
	End Sub

    ''' <summary>
    ''' Every string starts empty, both lists start empty and AccountDetails is a new FIXAccount.
    ''' This lets the writer read list counts and AccountDetails members without checking for
    ''' Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
		' The base fields are reset first, then this class resets its own.
		BaseInitMessageData()

		CollReportID = ""
		CollInquiryID = ""
		CollStatus = ""
		TotNumReports = ""
		LastReportRequested = ""
		Account = ""
		AccountType = ""
		Text = ""
		Currency = ""
		MarginExcess = ""
		TotalNetValue = ""
		CashOutstanding = ""
		StartCash = ""
		EndCash = ""
		Quantity = ""
		QuantityType = ""
		Symbol = ""
		SecurityID = ""
		SecurityExchange = ""
		MaturityMonthYear = ""
		SecurityType = ""
		PutOrCall = ""
		StrikePrice = ""
		TradeDate = ""
        Buys = ""
        Sells = ""
        WorkingBuys = ""
        WorkingSells = ""
        OvernightUPL = ""
        AverageOpenTicks = ""
        OvernightPosition = ""
        CurrencyRate = ""
        TotalBuyFillTicks = ""
        TotalSellFillTicks = ""
        TotalOpenTicks = ""
        TotalOpenVolume = ""
        ' New lists are created instead of clearing the old ones. A list a caller kept from before
        ' is therefore left as it was and is no longer attached to this message.
        Parties = New List(Of FIXParty)
        MiscFees = New List(Of FIXMiscFees)
		' ParseTag writes straight into AccountDetails members for the 3100-series tags and for
		' Commission and CommType, so this object must exist before the first of those tags
		' arrives.
		AccountDetails = New FIXAccount
	End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
		' The base part is added first, and the body tags follow in the order written below.
		Dim sFIX As New System.Text.StringBuilder()
		sFIX.Append(BaseBuildMessage())

		Dim oParty As FIXParty
		Dim oFee As FIXMiscFees

		' Only the T4 version writes body tags; other versions produce the base part alone.
		Select Case MessageVersion
			' MessageVersion selects the layout. ParseTag does not check the version, but only
			' this case writes a body.
			Case FIXUtil.FixMessageVersion.T4
				' Scalar tags are written one per field in a fixed order. A field is written even
				' when it still holds the empty string set by InitMessageData.
				AddTag(sFIX, FIXUtil.FixTags.CollReportID, CollReportID, False)
				AddTag(sFIX, FIXUtil.FixTags.CollInquiryID, CollInquiryID, True)
				AddTag(sFIX, FIXUtil.FixTags.CollStatus, CollStatus, True)
				AddTag(sFIX, FIXUtil.FixTags.TotNumReports, TotNumReports, True)
				AddTag(sFIX, FIXUtil.FixTags.LastReportRequested, LastReportRequested, True)
				AddTag(sFIX, FIXUtil.FixTags.Account, Account, True)
				AddTag(sFIX, FIXUtil.FixTags.AccountType, AccountType, True)
				' PartyID must come before PartyRole in each entry, because ParseTag opens a new
				' party on PartyID and fills the last one on PartyRole.
				If Parties.Count > 0 Then
					' Example: parties (A, role 1) and (B, role 3) give NoPartyIDs 2, PartyID A,
					' PartyRole 1, PartyID B, PartyRole 3. ParseTag rebuilds the same two entries
					' because each PartyID opens one.
					AddTag(sFIX, FIXUtil.FixTags.NoPartyIDs, Parties.Count, False)
					For Each oParty In Parties
						AddTag(sFIX, FIXUtil.FixTags.PartyID, oParty.PartyID, False)
						' The role goes straight after its PartyID. Placed before it, the role
						' would land on the previous party or throw on the first one.
						AddTag(sFIX, FIXUtil.FixTags.PartyRole, oParty.PartyRole, True)
					Next
				End If

				' The count tag is written only for a non-empty list. MiscFeeAmt must lead each
				' fee because ParseTag starts a new fee on it. Currency, type and basis then fill
				' the latest fee in any order.
				If MiscFees.Count > 0 Then
					' Example: one fee gives NoMiscFees 1, then its amount, currency, type and
					' basis. An empty list writes none of these tags, so the parsed list also
					' stays empty.
					AddTag(sFIX, FIXUtil.FixTags.NoMiscFees, MiscFees.Count, False)
					For Each oFee In MiscFees
						' The amount is written first for every fee, even when empty, because on
						' the reading side it is the only tag that creates the fee entry.
						AddTag(sFIX, FIXUtil.FixTags.MiscFeeAmt, oFee.MiscFeeAmt, False)
						AddTag(sFIX, FIXUtil.FixTags.MiscFeeCurr, oFee.MiscFeeCurr, True)
						AddTag(sFIX, FIXUtil.FixTags.MiscFeeType, oFee.MiscFeeType, True)
						AddTag(sFIX, FIXUtil.FixTags.MiscFeeBasis, oFee.MiscFeeBasis, True)
					Next
				End If

				' After the groups, ParseTag would accept these scalar tags in any order, since
				' each case sets only its own field.
				AddTag(sFIX, FIXUtil.FixTags.Text_58, Text, True)
				AddTag(sFIX, FIXUtil.FixTags.Currency, Currency, True)
				AddTag(sFIX, FIXUtil.FixTags.MarginExcess, MarginExcess, True)
				AddTag(sFIX, FIXUtil.FixTags.TotalNetValue, TotalNetValue, True)
				AddTag(sFIX, FIXUtil.FixTags.CashOutstanding, CashOutstanding, True)
				AddTag(sFIX, FIXUtil.FixTags.StartCash, StartCash, True)
				AddTag(sFIX, FIXUtil.FixTags.EndCash, EndCash, True)
				AddTag(sFIX, FIXUtil.FixTags.Quantity, Quantity, True)
				AddTag(sFIX, FIXUtil.FixTags.QuantityType, QuantityType, True)
				AddTag(sFIX, FIXUtil.FixTags.Symbol, Symbol, True)
				AddTag(sFIX, FIXUtil.FixTags.SecurityID, SecurityID, True)
				AddTag(sFIX, FIXUtil.FixTags.SecurityExchange, SecurityExchange, True)
				AddTag(sFIX, FIXUtil.FixTags.MaturityMonthYear, MaturityMonthYear, True)
				AddTag(sFIX, FIXUtil.FixTags.SecurityType, SecurityType, True)
				AddTag(sFIX, FIXUtil.FixTags.PutOrCall, PutOrCall, True)
				AddTag(sFIX, FIXUtil.FixTags.StrikePrice, StrikePrice, True)
				' TradeDate is the last tag with a named FixTags member before the numeric custom
				' tags begin.
				AddTag(sFIX, FIXUtil.FixTags.TradeDate, TradeDate, True)
                ' Tags 3000 to 3011 are string literals here and integer cases in ParseTag, so a
                ' renumbering must change both places.
                AddTag(sFIX, "3000", Buys, True)
                AddTag(sFIX, "3001", Sells, True)
                AddTag(sFIX, "3002", WorkingBuys, True)
                AddTag(sFIX, "3003", WorkingSells, True)
                AddTag(sFIX, "3004", OvernightUPL, True)
                AddTag(sFIX, "3005", AverageOpenTicks, True)
                AddTag(sFIX, "3006", OvernightPosition, True)
                AddTag(sFIX, "3007", CurrencyRate, True)
                AddTag(sFIX, "3008", TotalBuyFillTicks, True)
                AddTag(sFIX, "3009", TotalSellFillTicks, True)
                AddTag(sFIX, "3010", TotalOpenTicks, True)
                AddTag(sFIX, "3011", TotalOpenVolume, True)
				' AccountDetails members use tags 3100 to 3128 and 3131 to 3139. Neither side
				' handles 3129 or 3130, so a received 3129 or 3130 reaches Case Else and returns
				' False.
				AddTag(sFIX, "3100", AccountDetails.AccountID, True)
				AddTag(sFIX, "3101", AccountDetails.AccountName, True)
				AddTag(sFIX, "3102", AccountDetails.ActiveTimeStart, True)
				AddTag(sFIX, "3103", AccountDetails.ActiveTimeStop, True)
				AddTag(sFIX, "3104", AccountDetails.BlockExpiring, True)
				AddTag(sFIX, "3105", AccountDetails.DayLossLimit, True)
				AddTag(sFIX, "3106", AccountDetails.Deleted, True)
				AddTag(sFIX, "3107", AccountDetails.DisplayName, True)
				AddTag(sFIX, "3108", AccountDetails.EditMargin, True)
				AddTag(sFIX, "3109", AccountDetails.EMail, True)
				AddTag(sFIX, "3110", AccountDetails.Enabled, True)
				AddTag(sFIX, "3111", AccountDetails.Firm, True)
				AddTag(sFIX, "3112", AccountDetails.FirmID, True)
				AddTag(sFIX, "3113", AccountDetails.LossLimit, True)
				AddTag(sFIX, "3114", AccountDetails.LossLimitPC, True)
				AddTag(sFIX, "3115", AccountDetails.MarginPC, True)
				AddTag(sFIX, "3116", AccountDetails.MaxAccountPosition, True)
				AddTag(sFIX, "3117", AccountDetails.MaxClipSize, True)
				AddTag(sFIX, "3118", AccountDetails.MaxContractMargin, True)
				AddTag(sFIX, "3119", AccountDetails.MaxPosition, True)
				AddTag(sFIX, "3120", AccountDetails.MinBalance, True)
				AddTag(sFIX, "3121", AccountDetails.Mode, True)
				AddTag(sFIX, "3122", AccountDetails.OrderRouting, True)
				AddTag(sFIX, "3123", AccountDetails.OvernightMarginPC, True)
				AddTag(sFIX, "3124", AccountDetails.ParentFirmID, True)
				AddTag(sFIX, "3125", AccountDetails.PLRollover, True)
				AddTag(sFIX, "3126", AccountDetails.PositionRollover, True)
				AddTag(sFIX, "3127", AccountDetails.PreTradeDisabled, True)
				AddTag(sFIX, "3128", AccountDetails.RiskAlerts, True)
				' The numbering jumps from 3128 to 3131 here. The reader has matching cases that
				' skip the same two numbers.
				AddTag(sFIX, "3131", AccountDetails.StrategyMaxClipSize, True)
				AddTag(sFIX, "3132", AccountDetails.StrategyMaxPosition, True)
				AddTag(sFIX, "3133", AccountDetails.StrategyTotalPitTrades, True)
				AddTag(sFIX, "3134", AccountDetails.TotalPitTrades, True)
				AddTag(sFIX, "3135", AccountDetails.UsePLForMargin, True)
				AddTag(sFIX, "3136", AccountDetails.WarningThresholdLossLimit, True)
				AddTag(sFIX, "3137", AccountDetails.WarningThresholdMargin, True)
				AddTag(sFIX, "3138", AccountDetails.WarningThresholdPL, True)
				' WideMarket at 3139 is the last numeric tag. The two standard-tag account values
				' follow it.
				AddTag(sFIX, "3139", AccountDetails.WideMarket, True)
				' Commission and CommType use standard tags but are stored in AccountDetails, not
				' in fields of the report.
				AddTag(sFIX, FIXUtil.FixTags.Commission, AccountDetails.Commission, True)
				AddTag(sFIX, FIXUtil.FixTags.CommType, AccountDetails.CommType, True)

		End Select

		' Non-ASCII characters become '?' in the encoded bytes.
		Return System.Text.Encoding.ASCII.GetBytes(sFIX.ToString)

	End Function

    ''' <summary>
    ''' Each known tag sets one field, and a repeated tag keeps the last value. Unknown tags return
    ''' False.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
		Select Case piTag
			' Each case compares piTag with the enum value converted to Integer, so the enum's
			' numbers decide which field a tag fills.
			Case CInt(FIXUtil.FixTags.CollReportID)
				CollReportID = psValue
			Case CInt(FIXUtil.FixTags.CollInquiryID)
				CollInquiryID = psValue
			Case CInt(FIXUtil.FixTags.CollStatus)
				CollStatus = psValue
			Case CInt(FIXUtil.FixTags.TotNumReports)
				TotNumReports = psValue
			Case CInt(FIXUtil.FixTags.LastReportRequested)
				LastReportRequested = psValue
			Case CInt(FIXUtil.FixTags.Account)
				Account = psValue
			Case CInt(FIXUtil.FixTags.AccountType)
				AccountType = psValue
			' The party count is ignored; the number of PartyID tags sets the list length.
			Case CInt(FIXUtil.FixTags.NoPartyIDs)

			' Adding first and then writing through the last index gives the value to the new
			' party. Example: PartyID A, PartyRole 1, PartyID B leaves two entries; the first has
			' role 1 and the second has only its ID.
			Case CInt(FIXUtil.FixTags.PartyID)
				Parties.Add(New FIXParty)
				Parties(Parties.Count - 1).PartyID = psValue
			Case CInt(FIXUtil.FixTags.PartyRole)
				' A PartyRole that arrives before any PartyID indexes -1 and throws
				' ArgumentOutOfRangeException.
				Parties(Parties.Count - 1).PartyRole = psValue

			' The fee count is ignored; each MiscFeeAmt adds one fee, so a wrong count goes
			' unnoticed.
			Case CInt(FIXUtil.FixTags.NoMiscFees)

			' A second MiscFeeAmt starts a second fee, so a currency, type or basis tag that
			' follows it fills the second fee and leaves the first unchanged.
			Case CInt(FIXUtil.FixTags.MiscFeeAmt)
				MiscFees.Add(New FIXMiscFees)
				MiscFees(MiscFees.Count - 1).MiscFeeAmt = psValue
			Case CInt(FIXUtil.FixTags.MiscFeeCurr)
				' This and the next two cases write to the last fee. If none has been opened, the
				' index is -1 and the call throws.
				MiscFees(MiscFees.Count - 1).MiscFeeCurr = psValue
			Case CInt(FIXUtil.FixTags.MiscFeeType)
				' Example: MiscFeeAmt 5, MiscFeeType X, MiscFeeType Y gives one fee whose type is
				' Y, because later tags overwrite the same entry.
				MiscFees(MiscFees.Count - 1).MiscFeeType = psValue
			Case CInt(FIXUtil.FixTags.MiscFeeBasis)
				' Basis behaves like currency and type. Repeating it inside one fee keeps only the
				' last value.
				MiscFees(MiscFees.Count - 1).MiscFeeBasis = psValue

			' From here to TradeDate every case overwrites a plain field. A second copy of a tag
			' replaces the first without any error.
			Case CInt(FIXUtil.FixTags.Text_58)
				Text = psValue
			Case CInt(FIXUtil.FixTags.Currency)
				Currency = psValue
			Case CInt(FIXUtil.FixTags.MarginExcess)
				MarginExcess = psValue
			Case CInt(FIXUtil.FixTags.TotalNetValue)
				TotalNetValue = psValue
			Case CInt(FIXUtil.FixTags.CashOutstanding)
				CashOutstanding = psValue
			Case CInt(FIXUtil.FixTags.StartCash)
				StartCash = psValue
			Case CInt(FIXUtil.FixTags.EndCash)
				EndCash = psValue
			Case CInt(FIXUtil.FixTags.Quantity)
				Quantity = psValue
			Case CInt(FIXUtil.FixTags.QuantityType)
				QuantityType = psValue
			Case CInt(FIXUtil.FixTags.Symbol)
				Symbol = psValue
			Case CInt(FIXUtil.FixTags.SecurityID)
				SecurityID = psValue
			Case CInt(FIXUtil.FixTags.SecurityExchange)
				SecurityExchange = psValue
			Case CInt(FIXUtil.FixTags.MaturityMonthYear)
				MaturityMonthYear = psValue
			Case CInt(FIXUtil.FixTags.SecurityType)
				SecurityType = psValue
			Case CInt(FIXUtil.FixTags.PutOrCall)
				PutOrCall = psValue
			Case CInt(FIXUtil.FixTags.StrikePrice)
				StrikePrice = psValue
			Case CInt(FIXUtil.FixTags.TradeDate)
				TradeDate = psValue
            ' These integers must match the string literals written in BuildMessageBytes.
            Case 3000
                Buys = psValue
            Case 3001
                Sells = psValue
            Case 3002
                WorkingBuys = psValue
            Case 3003
                WorkingSells = psValue
            Case 3004
                OvernightUPL = psValue
            Case 3005
                AverageOpenTicks = psValue
            Case 3006
                OvernightPosition = psValue
            Case 3007
                CurrencyRate = psValue
            Case 3008
                TotalBuyFillTicks = psValue
            Case 3009
                TotalSellFillTicks = psValue
            Case 3010
                TotalOpenTicks = psValue
            Case 3011
                TotalOpenVolume = psValue
			' Account setting tags fill AccountDetails; the numbers must match the writer's
			' literals.
			Case 3100
				AccountDetails.AccountID = psValue
			Case 3101
				AccountDetails.AccountName = psValue
			Case 3102
				AccountDetails.ActiveTimeStart = psValue
			Case 3103
				AccountDetails.ActiveTimeStop = psValue
			Case 3104
				AccountDetails.BlockExpiring = psValue
			Case 3105
				AccountDetails.DayLossLimit = psValue
			Case 3106
				AccountDetails.Deleted = psValue
			Case 3107
				AccountDetails.DisplayName = psValue
			Case 3108
				AccountDetails.EditMargin = psValue
			Case 3109
				AccountDetails.EMail = psValue
			Case 3110
				AccountDetails.Enabled = psValue
			Case 3111
				AccountDetails.Firm = psValue
			Case 3112
				AccountDetails.FirmID = psValue
			Case 3113
				AccountDetails.LossLimit = psValue
			Case 3114
				AccountDetails.LossLimitPC = psValue
			Case 3115
				AccountDetails.MarginPC = psValue
			Case 3116
				AccountDetails.MaxAccountPosition = psValue
			Case 3117
				AccountDetails.MaxClipSize = psValue
			Case 3118
				AccountDetails.MaxContractMargin = psValue
			Case 3119
				AccountDetails.MaxPosition = psValue
			Case 3120
				AccountDetails.MinBalance = psValue
			Case 3121
				AccountDetails.Mode = psValue
			Case 3122
				AccountDetails.OrderRouting = psValue
			Case 3123
				AccountDetails.OvernightMarginPC = psValue
			Case 3124
				AccountDetails.ParentFirmID = psValue
			Case 3125
				AccountDetails.PLRollover = psValue
			Case 3126
				AccountDetails.PositionRollover = psValue
			Case 3127
				AccountDetails.PreTradeDisabled = psValue
			Case 3128
				AccountDetails.RiskAlerts = psValue
			Case 3131
				AccountDetails.StrategyMaxClipSize = psValue
			Case 3132
				AccountDetails.StrategyMaxPosition = psValue
			Case 3133
				AccountDetails.StrategyTotalPitTrades = psValue
			Case 3134
				AccountDetails.TotalPitTrades = psValue
			Case 3135
				AccountDetails.UsePLForMargin = psValue
			Case 3136
				AccountDetails.WarningThresholdLossLimit = psValue
			Case 3137
				AccountDetails.WarningThresholdMargin = psValue
			Case 3138
				AccountDetails.WarningThresholdPL = psValue
			Case 3139
				AccountDetails.WideMarket = psValue
			' Commission and CommType are read into AccountDetails, matching where the writer
			' takes them from.
			Case CInt(FIXUtil.FixTags.Commission)
				AccountDetails.Commission = psValue
			Case CInt(FIXUtil.FixTags.CommType)
				AccountDetails.CommType = psValue
			' Returning False leaves every field unchanged and tells the caller this class did not
			' handle the tag. That includes 3129 and 3130, and any number above 3139 that does not
			' match Commission or CommType.
			Case Else
				Return False
		End Select

		' Every handled tag returns True, including the two count tags, whose cases do nothing.
		Return True

	End Function
	''' <summary>
	''' Scalar fields become attributes first. AccountDetails then adds its own XML, followed by one
	''' child per party and per fee.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		' Each call builds a new document, so repeated calls share no nodes.
		Dim oXD As New XmlDocument
		' The root element takes its name from MessageType.ToString and has no namespace, since
		' the URI passed is empty.
		Dim oNode As XmlNode = oXD.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
		oXD.AppendChild(oNode)

		' Base attributes are saved first, so they come before the report's own attributes on the
		' element.
		Me.SaveBaseAttributes(oNode)
		' Attribute names equal the field names, so the XML uses the same names as the code.
		XMLUtil.SaveAttribute(oNode, "CollReportID", CollReportID, False)
		XMLUtil.SaveAttribute(oNode, "CollInquiryID", CollInquiryID, False)
		XMLUtil.SaveAttribute(oNode, "CollStatus", CollStatus, False)
		XMLUtil.SaveAttribute(oNode, "TotNumReports", TotNumReports, False)
		XMLUtil.SaveAttribute(oNode, "LastReportRequested", LastReportRequested, False)
		XMLUtil.SaveAttribute(oNode, "Account", Account, False)
		XMLUtil.SaveAttribute(oNode, "AccountType", AccountType, False)
		XMLUtil.SaveAttribute(oNode, "Text", Text, False)
		XMLUtil.SaveAttribute(oNode, "Currency", Currency, False)
		XMLUtil.SaveAttribute(oNode, "MarginExcess", MarginExcess, False)
		XMLUtil.SaveAttribute(oNode, "TotalNetValue", TotalNetValue, False)
		XMLUtil.SaveAttribute(oNode, "CashOutstanding", CashOutstanding, False)
		XMLUtil.SaveAttribute(oNode, "StartCash", StartCash, False)
		XMLUtil.SaveAttribute(oNode, "EndCash", EndCash, False)
		XMLUtil.SaveAttribute(oNode, "Quantity", Quantity, False)
		XMLUtil.SaveAttribute(oNode, "QuantityType", QuantityType, False)
		XMLUtil.SaveAttribute(oNode, "Symbol", Symbol, False)
		XMLUtil.SaveAttribute(oNode, "SecurityID", SecurityID, False)
		XMLUtil.SaveAttribute(oNode, "SecurityExchange", SecurityExchange, False)
		XMLUtil.SaveAttribute(oNode, "MaturityMonthYear", MaturityMonthYear, False)
		XMLUtil.SaveAttribute(oNode, "SecurityType", SecurityType, False)
		XMLUtil.SaveAttribute(oNode, "PutOrCall", PutOrCall, False)
		XMLUtil.SaveAttribute(oNode, "StrikePrice", StrikePrice, False)
		XMLUtil.SaveAttribute(oNode, "TradeDate", TradeDate, False)
        XMLUtil.SaveAttribute(oNode, "Buys", Buys, False)
        XMLUtil.SaveAttribute(oNode, "Sells", Sells, False)
        XMLUtil.SaveAttribute(oNode, "WorkingBuys", WorkingBuys, False)
        XMLUtil.SaveAttribute(oNode, "WorkingSells", WorkingSells, False)
        XMLUtil.SaveAttribute(oNode, "OvernightUPL", OvernightUPL, False)
        XMLUtil.SaveAttribute(oNode, "AverageOpenTicks", AverageOpenTicks, False)
        XMLUtil.SaveAttribute(oNode, "OvernightPosition", OvernightPosition, False)
        XMLUtil.SaveAttribute(oNode, "CurrencyRate", CurrencyRate, False)
        XMLUtil.SaveAttribute(oNode, "TotalBuyFillTicks", TotalBuyFillTicks, False)
        XMLUtil.SaveAttribute(oNode, "TotalSellFillTicks", TotalSellFillTicks, False)
        XMLUtil.SaveAttribute(oNode, "TotalOpenTicks", TotalOpenTicks, False)
        XMLUtil.SaveAttribute(oNode, "TotalOpenVolume", TotalOpenVolume, False)

		' AccountDetails adds its XML before the parties and fees, so anything it appends comes
		' before their children.
		Me.AccountDetails.AddMessageXML(oNode)

		Dim oParty As FIXParty
		For Each oParty In Parties
			' Each party adds its own XML in list order. An empty list adds nothing.
			oParty.AddMessageXML(oNode)
		Next oParty
		Dim oFee As FIXMiscFees
		For Each oFee In MiscFees
			' Fees follow the parties, in list order, the same way.
			oFee.AddMessageXML(oNode)
		Next oFee

		' Only the root element's markup is returned, not the document, so the string carries no
		' XML declaration.
		Return oNode.OuterXml

	End Function


End Class
