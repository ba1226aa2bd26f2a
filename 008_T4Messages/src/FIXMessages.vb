' Defines three FIX market data messages: incremental refresh, request reject and market data
' report. Each class has two constructors: one with no data for building a message, and one that
' passes a version number and received bytes to the base class. Each class also overrides four
' base hooks. InitMessageData resets fields, BuildMessageBytes writes base content and then
' version-specific tags, ParseTag takes one tag/value pair at a time, and BuildMessageXML renders
' the fields as XML attributes. The incremental class holds a cursor so that tags from a flat
' stream are attached to the repeating entry opened most recently.
Option Strict On

Imports System.Text
Imports System.Xml

''' <summary>
''' Holds message-level fields and a list of FIXMDEntry groups. The wire layout of both depends on
''' MessageVersion, and parsing rebuilds the list from a flat tag stream, so the order of tags
''' inside each entry matters.
''' </summary>
Public Class MsgFIXMarketDataIncremental
	Inherits MsgFIXBase

	''' <summary>
	''' Written as tag 262 in versions 2, 4, 5 and 8, and read from tag 262 whatever the version.
	''' </summary>
	Public MDReqID As String ' string[10]

	''' <summary>
	''' Sent at message level only in version 3. Parsing tag 75 also copies the value onto the open
	''' entry, so this field ends up holding the last tag 75 seen, including ones inside version 4
	''' entries.
	''' </summary>
	Public TradeDate As String ' string[10]
	''' <summary>
	''' These report fields and MDEntryTradeType are written only in version 4, after the entry
	''' loop. The width notes are not enforced anywhere in this class.
	''' </summary>
	Public MDReportCode As String ' string[10]
	Public MDReportName As String ' string[10]
	Public MDReportVersion As String ' string[10]
	Public MDReportFragmentNo As String ' string[10]
	Public MDReportLastFragment As String ' string[10]
	Public MDEntryTradeType As String ' string[50]

	''' <summary>
	''' Written only for versions 9 and 10, ahead of the entry count.
	''' </summary>
	Public MarketSegmentID As String ' string[50]

	''' <summary>
	''' On build, its Count becomes tag 268. On parse, it grows by one entry for each tag 279
	''' received.
	''' </summary>
	Public MDEntries As List(Of FIXMDEntry)

	''' <summary>
	''' Parse cursor pointing to the most recently added entry. It stays Nothing until the first tag
	''' 279 arrives. Some entry tags check it for Nothing and drop their value when no entry is open
	''' yet.
	''' </summary>
	Private moLastMDEntry As FIXMDEntry

	''' <summary>
	''' Create a new message of this type. 
	''' </summary>
	''' <remarks>Typically used to create an outgoing message.</remarks>
	Public Sub New()
		MyBase.New(MessageType.FIXMarketDataIncremental, MessageCategory.Depth)

	End Sub


	''' <summary>
	''' Create a new message instance based on the binary data received from the communication stream.
	''' </summary>
	''' <param name="piMessageVersion"></param>
	''' <param name="pbData"></param>
	''' <remarks></remarks>
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		' The version and raw bytes go to the base class unchanged; this class only adds the
		' ParseTag override for field values.
		MyBase.New(MessageType.FIXMarketDataIncremental, MessageCategory.Depth, piMessageVersion, pbData)

	End Sub

	''' <summary>
	''' Provide the message data fields with their default value.
	''' </summary>
	''' <remarks></remarks>
	Protected Overrides Sub InitMessageData()

		' Base fields are reset before this class's own fields.
		BaseInitMessageData()


		' A fresh list means BuildMessageBytes can read Count and loop, and ParseTag can Add on
		' tag 279, without first checking for Nothing.
		MDEntries = New List(Of FIXMDEntry)

		'If you add new variable types then make sure you initialize then here...
		MDReqID = ""

		TradeDate = ""
		MDReportCode = ""
		MDReportName = ""
		MDReportVersion = ""
		MDReportFragmentNo = ""
		MDReportLastFragment = ""
		MDEntryTradeType = ""

		MarketSegmentID = ""

	End Sub

	''' <summary>
	''' Build the message for the communication stream.
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Protected Overrides Function BuildMessageBytes() As Byte()
		' The base part comes first and the version-specific body is appended after it. The whole
		' string is then encoded in one step.
		Dim sMessage As New StringBuilder

		sMessage.Append(BaseBuildMessage())

		' Six layouts are chosen here: versions 2, 3, 4, 5, 8, and 9 with 10. Any other version
		' produces only the base part. In every layout the first tag inside each entry loop is
		' 279, which is the tag ParseTag uses to open a new entry, so it must stay first.
		Select Case MessageVersion
			Case 2
				AddTag(sMessage, "262", MDReqID, False)
				' The count is the decimal text of the list size; three entries give "3".
				AddTag(sMessage, "268", CStr(MDEntries.Count), False)
				For Each oMDEntry As FIXMDEntry In MDEntries
					AddTag(sMessage, "279", oMDEntry.MDUpdateAction, False)
					AddTag(sMessage, "285", oMDEntry.DeleteReason, True)
					AddTag(sMessage, "269", oMDEntry.MDEntryType, False)
					AddTag(sMessage, "55", oMDEntry.Symbol, False)
					AddTag(sMessage, "270", oMDEntry.MDEntryPx, False)
					AddTag(sMessage, "271", oMDEntry.MDEntrySize, False)
					AddTag(sMessage, "272", oMDEntry.MDEntryDate, False)
					AddTag(sMessage, "273", oMDEntry.MDEntryTime, False)
					AddTag(sMessage, "59", oMDEntry.TimeInForce, False)
					AddTag(sMessage, "37", oMDEntry.OrderID, False)
					AddTag(sMessage, "40", oMDEntry.OrdType, False)
					AddTag(sMessage, "418", oMDEntry.TradeType, False)
					AddTag(sMessage, "9175", oMDEntry.OrderState, False)
					AddTag(sMessage, "9141", oMDEntry.SequenceId, False)
					AddTag(sMessage, "9003", oMDEntry.ImpliedIndicator, True)
					AddTag(sMessage, "387", oMDEntry.TotalVolumeTraded, False)
					AddTag(sMessage, "58", oMDEntry.Text, True)
				Next
			Case 3
				' Version 3 sends TradeDate in the message header position where the other
				' versions send MDReqID or MarketSegmentID.
				AddTag(sMessage, "75", TradeDate, False)
				AddTag(sMessage, "268", CStr(MDEntries.Count), False)
				For Each oMDEntry As FIXMDEntry In MDEntries
					AddTag(sMessage, "279", oMDEntry.MDUpdateAction, False)
					AddTag(sMessage, "269", oMDEntry.MDEntryType, False)
					AddTag(sMessage, "286", oMDEntry.OpenCloseSettleFlag, False)
					AddTag(sMessage, "83", oMDEntry.RptSeq, False)
					AddTag(sMessage, "276", oMDEntry.QuoteCondition, False)
					AddTag(sMessage, "277", oMDEntry.TradeCondition, False)
					AddTag(sMessage, "1023", oMDEntry.MDPriceLevel, False)
					AddTag(sMessage, "273", oMDEntry.MDEntryTime, False)
					AddTag(sMessage, "271", oMDEntry.MDEntrySize, False)
					AddTag(sMessage, "270", oMDEntry.MDEntryPx, False)
					AddTag(sMessage, "346", oMDEntry.NumberOfOrders, False)
					AddTag(sMessage, "48", oMDEntry.SecurityID, False)
					AddTag(sMessage, "22", oMDEntry.SecurityIDSource, False)
					AddTag(sMessage, "336", oMDEntry.TradingSessionID, False)
					AddTag(sMessage, "274", oMDEntry.TickDirection, False)
					AddTag(sMessage, "451", oMDEntry.NetChgPrevDay, False)
					AddTag(sMessage, "1020", oMDEntry.TradeVolume, False)
					AddTag(sMessage, "1070", oMDEntry.MDQuoteType, False)
					AddTag(sMessage, "5797", oMDEntry.AggressorSide, False)
					AddTag(sMessage, "5799", oMDEntry.MatchEventIndicator, False)
					AddTag(sMessage, "64", oMDEntry.SettlDate, False)
					AddTag(sMessage, "5790", oMDEntry.FixingBracket, False)
					' TradeID goes out only in version 3. ParseTag reads it from tag 1003 for any
					' version.
					AddTag(sMessage, "1003", oMDEntry.TradeID, False)

				Next
			Case 4
				AddTag(sMessage, "262", MDReqID, False)

				AddTag(sMessage, "268", CStr(MDEntries.Count), False)
				For Each oMDEntry As FIXMDEntry In MDEntries
					AddTag(sMessage, "279", oMDEntry.MDUpdateAction, False)
					AddTag(sMessage, "269", oMDEntry.MDEntryType, False)
					AddTag(sMessage, "55", oMDEntry.Symbol, False)
					AddTag(sMessage, "461", oMDEntry.CFICode, False)
					' Version 4 nests legs: tag 10010 carries the leg count, then each leg
					' follows. ParseTag ignores 10010 and opens a new leg on every 10004, so 10004
					' must lead each leg. For two legs the stream is 10010=2, 10004, 10000, 541,
					' 10001, 10004, ..., which yields two FIXInstrumentLeg objects.
					AddTag(sMessage, "10010", CStr(oMDEntry.InstrumentLegs.Count), True)
					For Each oInstrumentLeg As FIXInstrumentLeg In oMDEntry.InstrumentLegs
						AddTag(sMessage, "10004", oInstrumentLeg.PromptType, False)
						AddTag(sMessage, "10000", oInstrumentLeg.MaturityRollingPrompt, True)
						AddTag(sMessage, "541", oInstrumentLeg.MaturityDate, True)
						AddTag(sMessage, "10001", oInstrumentLeg.MaturityAveragePrompt, True)
					Next
					AddTag(sMessage, "202", oMDEntry.StrikePrice, True)
					AddTag(sMessage, "270", oMDEntry.MDEntryPx, False)
					AddTag(sMessage, "10013", oMDEntry.MDEntryPxType, False)
					AddTag(sMessage, "15", oMDEntry.Currency, False)
					AddTag(sMessage, "10029", oMDEntry.MDEntryPriceDifferential, False)
					AddTag(sMessage, "10036", oMDEntry.MDEntryPremium, False)
					AddTag(sMessage, "10039", oMDEntry.MDEntryMarketMakerID, False)
					AddTag(sMessage, "271", oMDEntry.MDEntrySize, False)
					AddTag(sMessage, "272", oMDEntry.MDEntryDate, False)
					AddTag(sMessage, "273", oMDEntry.MDEntryTime, False)
					AddTag(sMessage, "277", oMDEntry.TradeCondition, False)
					AddTag(sMessage, "7555", oMDEntry.TradeSeqNoSeries, False)
					AddTag(sMessage, "7554", oMDEntry.TradeSeqNo, False)
					' This is the entry-level TradeDate. When parsed, it also overwrites the
					' message-level TradeDate.
					AddTag(sMessage, "75", oMDEntry.TradeDate, False)
					AddTag(sMessage, "10040", oMDEntry.TradeTime, False)
					AddTag(sMessage, "574", oMDEntry.MatchType, False)
					AddTag(sMessage, "10037", oMDEntry.MDEntrySession, False)
					AddTag(sMessage, "10035", oMDEntry.MDSource, False)
					AddTag(sMessage, "290", oMDEntry.MDEntryPositionNo, True)
				Next

				' Report fields are written once, after every entry.
				AddTag(sMessage, "10030", MDReportCode, False)
				AddTag(sMessage, "10031", MDReportName, False)
				AddTag(sMessage, "10032", MDReportVersion, False)
				AddTag(sMessage, "10033", MDReportFragmentNo, False)
				AddTag(sMessage, "10034", MDReportLastFragment, False)
				' XMLDataLen and XMLData are not declared in this class. ParseTag has no case for
				' 212 or 213, so it returns False for them.
				AddTag(sMessage, "212", XMLDataLen, False)
				AddTag(sMessage, "213", XMLData, False)
				AddTag(sMessage, "10038", MDEntryTradeType, False)

			Case 5
				AddTag(sMessage, "262", MDReqID, False)
				AddTag(sMessage, "268", CStr(MDEntries.Count), False)
				For Each oMDEntry As FIXMDEntry In MDEntries
					AddTag(sMessage, "279", oMDEntry.MDUpdateAction, False)
					AddTag(sMessage, "269", oMDEntry.MDEntryType, False)
					' Version 5 is the only layout here that sends MDEntryID (278) right after the
					' entry type.
					AddTag(sMessage, "278", oMDEntry.MDEntryID, False)
					AddTag(sMessage, "55", oMDEntry.Symbol, False)
					AddTag(sMessage, "270", oMDEntry.MDEntryPx, False)
					AddTag(sMessage, "271", oMDEntry.MDEntrySize, False)
					AddTag(sMessage, "290", oMDEntry.MDEntryPositionNo, False)
				Next

			Case 8
				' In version 8 most entry tags use True as the final AddTag argument, while 268,
				' 279, 269 and 1023 use False.
				AddTag(sMessage, "262", MDReqID, True)

				AddTag(sMessage, "268", CStr(MDEntries.Count), False)
				For Each oMDEntry As FIXMDEntry In MDEntries
					AddTag(sMessage, "279", oMDEntry.MDUpdateAction, False)
					AddTag(sMessage, "269", oMDEntry.MDEntryType, False)
					AddTag(sMessage, "83", oMDEntry.RptSeq, True)

					AddTag(sMessage, "1023", oMDEntry.MDPriceLevel, False)

					AddTag(sMessage, "273", oMDEntry.MDEntryTime, True)
					AddTag(sMessage, "271", oMDEntry.MDEntrySize, True)
					AddTag(sMessage, "270", oMDEntry.MDEntryPx, True)

					AddTag(sMessage, "55", oMDEntry.Symbol, True)
					AddTag(sMessage, "275", oMDEntry.MDMkt, True)
					AddTag(sMessage, "48", oMDEntry.SecurityID, True)
					AddTag(sMessage, "274", oMDEntry.TickDirection, True)
					AddTag(sMessage, "1020", oMDEntry.TradeVolume, True)
					AddTag(sMessage, "58", oMDEntry.Text, True)
					AddTag(sMessage, "326", oMDEntry.SecurityTradingStatus, True)

				Next

			' Versions 9 and 10 share one layout.
			Case 9, 10
				AddTag(sMessage, "1300", MarketSegmentID, False)

				AddTag(sMessage, "268", CStr(MDEntries.Count), False)
				For Each oMDEntry As FIXMDEntry In MDEntries

					AddTag(sMessage, "279", oMDEntry.MDUpdateAction, False)
					AddTag(sMessage, "269", oMDEntry.MDEntryType, False)
					AddTag(sMessage, "48", oMDEntry.SecurityID, False)
					AddTag(sMessage, "22", oMDEntry.SecurityIDSource, False)

					AddTag(sMessage, "270", oMDEntry.MDEntryPx, True)
					AddTag(sMessage, "271", oMDEntry.MDEntrySize, True)
					AddTag(sMessage, "346", oMDEntry.NumberOfOrders, True)
					AddTag(sMessage, "1023", oMDEntry.MDPriceLevel, True)
					AddTag(sMessage, "273", oMDEntry.MDEntryTime, True)
					' TradeType is sent as 828 here and as 418 in version 2. ParseTag stores both
					' tags into the same TradeType field.
					AddTag(sMessage, "828", oMDEntry.TradeType, True)
					AddTag(sMessage, "1020", oMDEntry.TradeVolume, True)
					AddTag(sMessage, "277", oMDEntry.TradeCondition, True)
					AddTag(sMessage, "28819", oMDEntry.MDGapIndicator, True)
					AddTag(sMessage, "28820", oMDEntry.AggressorTimestamp, True)
					' AggressorSide uses 28731 here and 5797 in version 3, and both tags parse
					' into the same field.
					AddTag(sMessage, "28731", oMDEntry.AggressorSide, True)
					AddTag(sMessage, "28821", oMDEntry.NumberOfBuyOrders, True)
					AddTag(sMessage, "28822", oMDEntry.NumberOfSellOrders, True)
					AddTag(sMessage, "278", oMDEntry.MDEntryID, True)

				Next

		End Select

		' Encoding.ASCII replaces any character outside ASCII with '?', so field text should stay
		' within ASCII.
		Return System.Text.Encoding.ASCII.GetBytes(sMessage.ToString)

	End Function


	''' <summary>
	''' Unpack a message field from the communication stream.
	''' </summary>
	''' <param name="piTag"></param>
	''' <param name="psValue"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
		' Message-level tags set fields on this object, and entry-level tags go to moLastMDEntry.
		' Tags from every version share one Select, so a tag number maps to the same field
		' whatever MessageVersion is. The return value tells the caller whether this class
		' consumed the tag.
		Dim oMDEntry As FIXMDEntry

		Select Case piTag
			Case 262
				MDReqID = psValue

			Case 55
				If moLastMDEntry IsNot Nothing Then moLastMDEntry.Symbol = psValue
			Case 461
				If moLastMDEntry IsNot Nothing Then moLastMDEntry.CFICode = psValue
			' The leg count is accepted but not stored, because legs are counted by the 10004 tags
			' themselves.
			Case 10010
			Case 10004
				' Each 10004 appends a new leg to the open entry and sets PromptType on it. This
				' makes 10004 the marker for the start of a leg.
				If moLastMDEntry IsNot Nothing Then
					moLastMDEntry.InstrumentLegs.Add(New FIXInstrumentLeg())
					moLastMDEntry.InstrumentLegs(moLastMDEntry.InstrumentLegs.Count - 1).PromptType = psValue
				End If
			Case 10000
				If moLastMDEntry IsNot Nothing Then
					' Index Count - 1 targets the leg opened most recently; after two 10004 tags
					' Count is 2, so index 1, the second leg, receives the value.
					moLastMDEntry.InstrumentLegs(moLastMDEntry.InstrumentLegs.Count - 1).MaturityRollingPrompt = psValue
				End If
			Case 541
				If moLastMDEntry IsNot Nothing Then
					moLastMDEntry.InstrumentLegs(moLastMDEntry.InstrumentLegs.Count - 1).MaturityDate = psValue
				End If
			Case 10001
				If moLastMDEntry IsNot Nothing Then
					moLastMDEntry.InstrumentLegs(moLastMDEntry.InstrumentLegs.Count - 1).MaturityAveragePrompt = psValue
				End If
			Case 202
				moLastMDEntry.StrikePrice = psValue

			Case 75
				TradeDate = psValue
				' Tag 75 sets both the message-level TradeDate and, when an entry is open, the
				' entry's TradeDate.
				If moLastMDEntry IsNot Nothing Then moLastMDEntry.TradeDate = psValue
			Case 10040
				moLastMDEntry.TradeTime = psValue
			Case 574
				moLastMDEntry.MatchType = psValue
			Case 10037
				moLastMDEntry.MDEntrySession = psValue
			Case 10035
				moLastMDEntry.MDSource = psValue
			' The entry count is accepted but not stored; BuildMessageBytes writes MDEntries.Count
			' instead.
			Case 268
			Case 279
				' Tag 279 opens a new entry, appends it, and makes it the cursor for the following
				' tags. For example, 279=0, 269=0, 270=100, 279=1, 269=1 yields two entries, and
				' only the first has a price of 100.
				oMDEntry = New FIXMDEntry
				MDEntries.Add(oMDEntry)
				oMDEntry.MDUpdateAction = psValue
				moLastMDEntry = oMDEntry

			Case 285
				moLastMDEntry.DeleteReason = psValue
			Case 269
				moLastMDEntry.MDEntryType = psValue
			Case 270
				moLastMDEntry.MDEntryPx = psValue
			Case 10013
				moLastMDEntry.MDEntryPxType = psValue
			Case 15
				moLastMDEntry.Currency = psValue
			Case 10029
				moLastMDEntry.MDEntryPriceDifferential = psValue
			Case 10036
				moLastMDEntry.MDEntryPremium = psValue
			Case 271
				moLastMDEntry.MDEntrySize = psValue
			Case 272
				moLastMDEntry.MDEntryDate = psValue
			Case 273
				moLastMDEntry.MDEntryTime = psValue
			Case 290
				moLastMDEntry.MDEntryPositionNo = psValue
			Case 59
				moLastMDEntry.TimeInForce = psValue
			Case 37
				moLastMDEntry.OrderID = psValue
			Case 40
				moLastMDEntry.OrdType = psValue
			Case 418
				moLastMDEntry.TradeType = psValue
			Case 9175
				moLastMDEntry.OrderState = psValue
			Case 9141
				moLastMDEntry.SequenceId = psValue
			Case 9003
				moLastMDEntry.ImpliedIndicator = psValue
			Case 387
				moLastMDEntry.TotalVolumeTraded = psValue
			Case 58
				moLastMDEntry.Text = psValue
			Case 286
				moLastMDEntry.OpenCloseSettleFlag = psValue
			Case 83
				moLastMDEntry.RptSeq = psValue
			Case 276
				moLastMDEntry.QuoteCondition = psValue
			Case 277
				moLastMDEntry.TradeCondition = psValue
			Case 7555
				moLastMDEntry.TradeSeqNoSeries = psValue
			Case 1023
				moLastMDEntry.MDPriceLevel = psValue
			Case 346
				moLastMDEntry.NumberOfOrders = psValue
			Case 48
				moLastMDEntry.SecurityID = psValue
			Case 22
				moLastMDEntry.SecurityIDSource = psValue
			Case 336
				moLastMDEntry.TradingSessionID = psValue
			Case 274
				moLastMDEntry.TickDirection = psValue
			Case 451
				moLastMDEntry.NetChgPrevDay = psValue
			Case 1020
				moLastMDEntry.TradeVolume = psValue
			Case 1070
				moLastMDEntry.MDQuoteType = psValue
			Case 5797
				moLastMDEntry.AggressorSide = psValue
			Case 5799
				moLastMDEntry.MatchEventIndicator = psValue
			Case 64
				moLastMDEntry.SettlDate = psValue
			Case 5790
				moLastMDEntry.FixingBracket = psValue
			Case 278
				moLastMDEntry.MDEntryID = psValue
			' Report tags are message-level and do not depend on an open entry.
			Case 10030
				MDReportCode = psValue
			Case 10031
				MDReportName = psValue
			Case 10032
				MDReportVersion = psValue
			Case 10033
				MDReportFragmentNo = psValue
			Case 10034
				MDReportLastFragment = psValue
			Case 10038
				MDEntryTradeType = psValue

			Case 275
				If moLastMDEntry IsNot Nothing Then moLastMDEntry.MDMkt = psValue

			' Message-level value; it does not touch the open entry.
			Case 1300
				MarketSegmentID = psValue

			Case 828
				' Tag 828 shares TradeType with tag 418, so whichever arrives later wins.
				moLastMDEntry.TradeType = psValue

			Case 28819
				moLastMDEntry.MDGapIndicator = psValue
			Case 28820
				moLastMDEntry.AggressorTimestamp = psValue
			Case 28731
				moLastMDEntry.AggressorSide = psValue
			Case 28821
				moLastMDEntry.NumberOfBuyOrders = psValue
			Case 28822
				moLastMDEntry.NumberOfSellOrders = psValue
			Case 1003 ' trade id for LMEL COMP-TRADE/TRADECAPTUREREPORT 
				moLastMDEntry.TradeID = psValue
			Case 326
				moLastMDEntry.SecurityTradingStatus = psValue

			' False tells the caller that this class did not take the tag.
			Case Else
				Return False
		End Select

		Return True

	End Function

	''' <summary>
	''' Builds a throwaway XmlDocument, names the root element after MessageType, and adds base
	''' attributes and then this class's attributes. Each entry then adds its own XML under the
	''' root. Only the root's OuterXml is returned.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String

		Dim oDoc As XmlDocument = New XmlDocument

		Dim oRoot As XmlNode = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
		oDoc.AppendChild(oRoot)
		SaveBaseAttributes(oRoot)

		' Every message-level field is saved whatever MessageVersion is, unlike BuildMessageBytes,
		' which writes only the fields of the active layout.
		XMLUtil.SaveAttribute(oRoot, "MDReqID", MDReqID, False)
		XMLUtil.SaveAttribute(oRoot, "TradeDate", TradeDate, False)
		XMLUtil.SaveAttribute(oRoot, "MDReportCode", MDReportCode, False)
		XMLUtil.SaveAttribute(oRoot, "MDReportName", MDReportName, False)
		XMLUtil.SaveAttribute(oRoot, "MDReportVersion", MDReportVersion, False)
		XMLUtil.SaveAttribute(oRoot, "MDReportFragmentNo", MDReportFragmentNo, False)
		XMLUtil.SaveAttribute(oRoot, "MDReportLastFragment", MDReportLastFragment, False)
		XMLUtil.SaveAttribute(oRoot, "MDEntryTradeType", MDEntryTradeType, False)

		XMLUtil.SaveAttribute(oRoot, "MarketSegmentID", MarketSegmentID, False)

		' Entries are written in list order, which is the same order in which they were parsed or
		' added.
		For Each oMDEntry As FIXMDEntry In MDEntries
			oMDEntry.AddMessageXML(oRoot)
		Next

		Return oRoot.OuterXml

	End Function

End Class

''' <summary>
''' A flat reject message with no repeating groups, so ParseTag assigns fields directly and needs no
''' cursor.
''' </summary>
Public Class MsgFIXMarketDataReject
	Inherits MsgFIXBase

	''' <summary>
	''' The width notes on these fields are not enforced by this class.
	''' </summary>
	Public MDReqID As String ' string[16]
	Public MDReqRejReason As String ' string[1]
	Public Text As String ' string[255]

	Public Symbol As String ' string[8]
	Public SecurityID As String ' string[12]


	''' <summary>
	''' Create a new message of this type. 
	''' </summary>
	''' <remarks>Typically used to create an outgoing message.</remarks>
	Public Sub New()
		MyBase.New(MessageType.FIXMarketDataReject, MessageCategory.Depth)

	End Sub


	''' <summary>
	''' Create a new message instance based on the binary data received from the communication stream.
	''' </summary>
	''' <param name="piMessageVersion"></param>
	''' <param name="pbData"></param>
	''' <remarks></remarks>
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.FIXMarketDataReject, MessageCategory.Depth, piMessageVersion, pbData)

	End Sub

	''' <summary>
	''' Provide the message data fields with their default value.
	''' </summary>
	''' <remarks></remarks>
	Protected Overrides Sub InitMessageData()

		BaseInitMessageData()

		'If you add new variable types then make sure you initialize there here...
		MDReqID = ""
		MDReqRejReason = ""
		Text = ""

		Symbol = ""

		SecurityID = ""

	End Sub

	''' <summary>
	''' Build the message for the communication stream.
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim sMessage As New StringBuilder

		sMessage.Append(BaseBuildMessage())

		Select Case MessageVersion
			Case 2
				AddTag(sMessage, "262", MDReqID, False)
				' Tag 281 appears in versions 2, 4, 5, 6 and 8.
				AddTag(sMessage, "281", MDReqRejReason, True)
				AddTag(sMessage, "58", Text, True)

			Case 3
				' ApplID is not declared in this class, and ParseTag has no case for tag 1180, so
				' only outgoing messages carry it.
				AddTag(sMessage, "1180", ApplID, False)
				AddTag(sMessage, "262", MDReqID, False)
				AddTag(sMessage, "58", Text, True)
			Case 4
				AddTag(sMessage, "262", MDReqID, False)
				AddTag(sMessage, "281", MDReqRejReason, True)
				AddTag(sMessage, "58", Text, True)
			Case 5
				AddTag(sMessage, "262", MDReqID, False)
				' Symbol is sent only in version 5, and SecurityID only in version 8; ParseTag
				' reads either one whatever the version.
				AddTag(sMessage, "55", Symbol, False)
				AddTag(sMessage, "281", MDReqRejReason, False)
				AddTag(sMessage, "58", Text, True)

			' Version 6 exists for this message but not for the incremental message above.
			Case 6
				AddTag(sMessage, "262", MDReqID, False)
				AddTag(sMessage, "281", MDReqRejReason, False)
				AddTag(sMessage, "58", Text, True)

			Case 8
				AddTag(sMessage, "262", MDReqID, False)
				AddTag(sMessage, "48", SecurityID, False)
				AddTag(sMessage, "281", MDReqRejReason, True)
				AddTag(sMessage, "58", Text, True)

		End Select

		' Any version without a case sends only the base part.
		Return System.Text.Encoding.ASCII.GetBytes(sMessage.ToString)

	End Function


	''' <summary>
	''' Unpack a message field from the communication stream.
	''' </summary>
	''' <param name="piTag"></param>
	''' <param name="psValue"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean

		' Each layout's tags are a subset of these five plus 1180, so unknown tags fall to Case
		' Else.
		Select Case piTag
			Case 262
				MDReqID = psValue
			Case 281
				MDReqRejReason = psValue
			Case 58
				Text = psValue
			Case 55
				Symbol = psValue
			Case 48
				SecurityID = psValue

			Case Else
				Return False
		End Select

		Return True

	End Function

	Protected Overrides Function BuildMessageXML() As String

		Dim oDoc As XmlDocument = New XmlDocument

		Dim oRoot As XmlNode = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
		oDoc.AppendChild(oRoot)
		SaveBaseAttributes(oRoot)

		' All five fields are saved whatever MessageVersion is.
		XMLUtil.SaveAttribute(oRoot, "MDReqID", MDReqID, False)
		XMLUtil.SaveAttribute(oRoot, "MDReqRejReason", MDReqRejReason, False)
		XMLUtil.SaveAttribute(oRoot, "Text", Text, False)
		XMLUtil.SaveAttribute(oRoot, "Symbol", Symbol, False)
		XMLUtil.SaveAttribute(oRoot, "SecurityID", SecurityID, False)
		Return oRoot.OuterXml

	End Function
End Class

''' <summary>
''' A flat report message with one layout, shared by versions 9, 10 and 12.
''' </summary>
Public Class MsgFIXMarketDataReport
	Inherits MsgFIXBase


	''' <summary>
	''' The count is kept as text, both as it is parsed and as it is sent in tag 5468.
	''' </summary>
	Public MDCount As String  ' string [1]
	Public MDReportEvent As String ' char
	Public TransactTime As String ' UTCTimeStamp
	Public TotNoMarketSegments As String
	Public TotNoInstruments As String


	''' <summary>
	''' Create a new message of this type. 
	''' </summary>
	''' <remarks>Typically used to create an outgoing message.</remarks>
	Public Sub New()
		MyBase.New(MessageType.FIXMarketDataReport, MessageCategory.Depth)

	End Sub


	''' <summary>
	''' Create a new message instance based on the binary data received from the communication stream.
	''' </summary>
	''' <param name="piMessageVersion"></param>
	''' <param name="pbData"></param>
	''' <remarks></remarks>
	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
		MyBase.New(MessageType.FIXMarketDataReport, MessageCategory.Depth, piMessageVersion, pbData)

	End Sub

	''' <summary>
	''' Provide the message data fields with their default value.
	''' </summary>
	''' <remarks></remarks>
	Protected Overrides Sub InitMessageData()

		BaseInitMessageData()

		'If you add new variable types then make sure you initialize there here...
		MDCount = ""
		MDReportEvent = ""
		TransactTime = ""
		TotNoMarketSegments = ""
		TotNoInstruments = ""

	End Sub

	''' <summary>
	''' Build the message for the communication stream.
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim sMessage As New StringBuilder

		sMessage.Append(BaseBuildMessage())

		Select Case MessageVersion
			' Versions 9, 10 and 12 share the same six tags. Any other version sends only the base
			' part.
			Case 9, 10, 12
				AddTag(sMessage, "5468", MDCount, False)
				' LastMsgSeqNumProcessed is not declared in this class, but ParseTag writes tag
				' 369 into it, so a value received on 369 is sent back out on 369.
				AddTag(sMessage, "369", LastMsgSeqNumProcessed, False)
				AddTag(sMessage, "28827", MDReportEvent, False)
				AddTag(sMessage, "60", TransactTime, False)
				AddTag(sMessage, "28825", TotNoMarketSegments, False)
				AddTag(sMessage, "28826", TotNoInstruments, False)
		End Select

		Return System.Text.Encoding.ASCII.GetBytes(sMessage.ToString)

	End Function


	''' <summary>
	''' Unpack a message field from the communication stream.
	''' </summary>
	''' <param name="piTag"></param>
	''' <param name="psValue"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean

		' Handles the same six tags that BuildMessageBytes writes. Anything else returns False.
		Select Case piTag
			Case 5468
				MDCount = psValue
			Case 369
				LastMsgSeqNumProcessed = psValue
			Case 28827
				MDReportEvent = psValue
			Case 60
				TransactTime = psValue
			Case 28825
				TotNoMarketSegments = psValue
			Case 28826
				TotNoInstruments = psValue
			Case Else
				Return False
		End Select

		Return True

	End Function

	''' <summary>
	''' Saves the five fields declared in this class after the base attributes.
	''' LastMsgSeqNumProcessed is not among the attributes saved here.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String

		Dim oDoc As XmlDocument = New XmlDocument

		Dim oRoot As XmlNode = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
		oDoc.AppendChild(oRoot)
		SaveBaseAttributes(oRoot)

		XMLUtil.SaveAttribute(oRoot, "MDCount", MDCount, False)
		XMLUtil.SaveAttribute(oRoot, "MDReportEvent", MDReportEvent, False)
		XMLUtil.SaveAttribute(oRoot, "TransactTime", TransactTime, False)
		XMLUtil.SaveAttribute(oRoot, "TotNoMarketSegments", TotNoMarketSegments, False)
		XMLUtil.SaveAttribute(oRoot, "TotNoInstruments", TotNoInstruments, False)

		Return oRoot.OuterXml

	End Function
End Class
