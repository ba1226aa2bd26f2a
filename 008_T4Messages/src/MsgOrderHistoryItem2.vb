' Carries one snapshot of an order's history as flat public fields and converts it to a compact
' binary layout, back from that layout, and to an XML element. BuildMessageBytes writes every
' field in a fixed sequence, and ParseMessageBytes reads them back in that same sequence. No field
' names or tags sit between the values, so the two methods form one contract that must change
' together. Strings go through WriteShortString/ReadShortString, enums through WriteInt/ReadInt at
' IntSize.Byte, DateTimes as their Int64 tick count, and plain integers through BinaryWriter.
' BuildMessageXML only renders text; nothing here parses that XML back.
Imports System.Xml

Public Class MsgOrderHistoryItem2
	Inherits Message

	''' <summary>
	''' Current layout version. The parameterless constructor stamps outgoing messages with it, and
	''' the byte constructor passes it to the base class alongside the version the bytes were
	''' written with.
	''' </summary>
	Private Const mciMessageVersion As Int16 = 2

	''' <summary>
	''' The fields are declared in the same order in which BuildMessageBytes writes them and
	''' ParseMessageBytes reads them. Only those two methods fix the wire order; this declaration
	''' list does not.
	''' </summary>
	Public UniqueID As String
	Public AccountID As String
	Public MarketID As String
	''' <summary>
	''' Time, ExchangeTime, TradeDate and SubmitTime travel as raw ticks, so their DateTimeKind is
	''' not carried and they come back as Unspecified.
	''' </summary>
	Public Time As DateTime
	Public ExchangeTime As DateTime
	Public Change As OrderChange
	Public Status As OrderStatus
	Public StatusDetail As String
	Public ResponsePending As ResponsePending
	Public ExchangeOrderID As String
	Public TradeDate As DateTime
	Public ExchangeID As String
	Public ExchangeLoginID As String
	Public UserID As String
	Public Username As String
	Public UserAddress As String
	Public BuySell As BuySell
	Public PriceType As PriceType
	Public TimeType As TimeType
	''' <summary>
	''' Volume, tick and show counts are written as full four-byte Int32 values, whereas each enum
	''' field goes through WriteInt at IntSize.Byte.
	''' </summary>
	Public CurrentVolume As Int32
	Public CurrentLimitTicks As Int32
	Public CurrentStopTicks As Int32
	Public NewVolume As Int32
	Public NewLimitTicks As Int32
	Public NewStopTicks As Int32
	Public OpenClose As OpenClose
	Public AccountNumber As String
	Public [CTI] As CTI
	Public [Origin] As Origin
	Public AccountCode As AccountCode
	Public MemberAllocation As String
	Public TraderAllocation As String
	Public CustomerReference As String
	Public Tag As String
	Public TotalFillVolume As Integer
	Public WorkingVolume As Integer
	Public ExecutingLoginID As String
	Public TrailTicks As Integer
	Public TrailRevisionInterval As Integer
	Public TrailRevisionChange As Integer
	Public OrderLink As OrderLink
	Public OrdersLinked As String
	Public SubmitTime As DateTime
	Public [BillingFee] As BillingFee
	Public OmnibusAccount As String
	Public FirstExchangeTag As Int64
	Public LastExchangeTag As Int64
	Public ExecutingGroupID As String
	Public SequenceOrder As Int32
	Public SessionID As String
	Public AppID As String
	Public AppName As String
	Public AccountSvr As String
	Public UserSvr As String
	Public ActivationType As ActivationType
	Public ActivationValue As String
	Public PrimaryUser As PrimaryUserType
	Public ExchangeSvr As String
	Public CurrentMaxShow As Int32
	Public NewMaxShow As Int32
	Public RoutingUserID As String
	Public RoutingUsername As String
	Public ExchangeLocation As String
	Public OrderSource As OrderSource
	Public OrderSourceMethod As OrderSourceMethod
	Public AppType As ApplicationType
	Public MasterType As MasterType
	Public TagClOrdID As String
	Public TagOrigClOrdID As String
	Public TagRelationID As String
	Public SMPID As String
	Public ATSRegulatoryID As String


	''' <summary>
	''' Builds an empty message for sending, stamped with the current layout version.
	''' </summary>
	Public Sub New()
		MyBase.New(MessageType.OrderHistoryItem2, MessageCategory.Order, mciMessageVersion)
	End Sub
	''' <summary>
	''' Builds a message from received bytes. The base class receives the sender's version,
	''' mciMessageVersion and the raw data together, and ParseMessageBytes is this class's override
	''' for decoding such data.
	''' </summary>
	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
		MyBase.New(MessageType.OrderHistoryItem2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	''' <summary>
	''' Sets each of the string fields to an empty string so none starts as Nothing. Numeric, enum
	''' and DateTime fields keep their language defaults: zero, the zero enum value, and
	''' DateTime.MinValue, which is 0 ticks.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		UniqueID = ""
		AccountID = ""
		MarketID = ""
		StatusDetail = ""
		ExchangeOrderID = ""
		ExchangeID = ""
		ExchangeLoginID = ""
		UserID = ""
		Username = ""
		UserAddress = ""
		AccountNumber = ""
		MemberAllocation = ""
		TraderAllocation = ""
		CustomerReference = ""
		Tag = ""
		ExecutingLoginID = ""
		OrdersLinked = ""
		OmnibusAccount = ""
		ExecutingGroupID = ""
		SessionID = ""
		AppID = ""
		AppName = ""
		AccountSvr = ""
		UserSvr = ""
		ActivationValue = ""
		ExchangeSvr = ""
		RoutingUserID = ""
		RoutingUsername = ""
		ExchangeLocation = ""
		TagClOrdID = ""
		TagOrigClOrdID = ""
		TagRelationID = ""
		SMPID = ""
		ATSRegulatoryID = ""
	End Sub

	''' <summary>
	''' Serializes all fields into one byte array in a fixed order. The layout carries no field
	''' markers, so a reader locates each field only by counting the bytes that came before it.
	''' Adding, removing, reordering or resizing a field here without the identical change in
	''' ParseMessageBytes shifts every later field. Appending at the end on both sides leaves the
	''' offsets of earlier fields unchanged.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream()
		' The UTF8 encoding here matches the reader in ParseMessageBytes; changing it on one side
		' only would decode strings with a different encoding from the one that wrote them.
		Dim bw As System.IO.BinaryWriter = New System.IO.BinaryWriter(ms, System.Text.Encoding.UTF8)

		WriteShortString(bw, Me.UniqueID)
		WriteShortString(bw, Me.AccountID)
		WriteShortString(bw, Me.MarketID)
		' A DateTime is stored as its Int64 Ticks, taking 8 bytes. For example, a default DateTime
		' writes 0 and reads back as DateTime.MinValue.
		bw.Write(Time.Ticks)
		bw.Write(ExchangeTime.Ticks)
		' Each enum is cast to Integer and written at IntSize.Byte. ReadInt in ParseMessageBytes
		' must use the same IntSize for the same field, or every later field is read from the
		' wrong offset.
		WriteInt(bw, CInt(Me.Change), IntSize.Byte)
		WriteInt(bw, CInt(Me.Status), IntSize.Byte)
		WriteShortString(bw, Me.StatusDetail)
		WriteInt(bw, CInt(Me.ResponsePending), IntSize.Byte)
		WriteShortString(bw, Me.ExchangeOrderID)
		bw.Write(Me.TradeDate.Ticks)
		WriteShortString(bw, Me.ExchangeID)
		WriteShortString(bw, Me.ExchangeLoginID)
		WriteShortString(bw, Me.UserID)
		WriteShortString(bw, Me.Username)
		WriteShortString(bw, Me.UserAddress)
		WriteInt(bw, CInt(Me.BuySell), IntSize.Byte)
		WriteInt(bw, CInt(Me.PriceType), IntSize.Byte)
		WriteInt(bw, CInt(Me.TimeType), IntSize.Byte)
		' BinaryWriter.Write(Int32) emits four little-endian bytes, so these six volume and tick
		' values occupy 24 consecutive bytes.
		bw.Write(CurrentVolume)
		bw.Write(CurrentLimitTicks)
		bw.Write(CurrentStopTicks)
		bw.Write(NewVolume)
		bw.Write(NewLimitTicks)
		bw.Write(NewStopTicks)
		WriteInt(bw, CInt(Me.OpenClose), IntSize.Byte)
		WriteShortString(bw, Me.AccountNumber)
		WriteInt(bw, CInt(Me.CTI), IntSize.Byte)
		WriteInt(bw, CInt(Me.[Origin]), IntSize.Byte)
		WriteInt(bw, CInt(Me.AccountCode), IntSize.Byte)
		WriteShortString(bw, Me.MemberAllocation)
		WriteShortString(bw, Me.TraderAllocation)
		WriteShortString(bw, Me.CustomerReference)
		WriteShortString(bw, Me.Tag)
		bw.Write(Me.TotalFillVolume)
		bw.Write(Me.WorkingVolume)
		WriteShortString(bw, Me.ExecutingLoginID)
		bw.Write(Me.TrailTicks)
		bw.Write(Me.TrailRevisionInterval)
		bw.Write(Me.TrailRevisionChange)
		WriteInt(bw, CInt([OrderLink]), IntSize.Byte)
		WriteShortString(bw, Me.OrdersLinked)
		bw.Write(Me.SubmitTime.Ticks)
		WriteInt(bw, CInt(Me.[BillingFee]), IntSize.Byte)
		WriteShortString(bw, Me.OmnibusAccount)
		' FirstExchangeTag and LastExchangeTag are Int64 values and take eight bytes each.
		bw.Write(Me.FirstExchangeTag)
		bw.Write(Me.LastExchangeTag)
		WriteShortString(bw, Me.ExecutingGroupID)
		bw.Write(Me.SequenceOrder)
		WriteShortString(bw, Me.SessionID)
		WriteShortString(bw, Me.AppID)
		WriteShortString(bw, Me.AppName)
		WriteShortString(bw, Me.AccountSvr)
		WriteShortString(bw, Me.UserSvr)
		WriteInt(bw, CInt(ActivationType), IntSize.Byte)
		WriteShortString(bw, Me.ActivationValue)
		WriteInt(bw, CInt(PrimaryUser), IntSize.Byte)
		WriteShortString(bw, Me.ExchangeSvr)
		bw.Write(CurrentMaxShow)
		bw.Write(NewMaxShow)
		WriteShortString(bw, RoutingUserID)
		WriteShortString(bw, RoutingUsername)
		WriteShortString(bw, Me.ExchangeLocation)
		WriteInt(bw, CInt(Me.OrderSource), IntSize.Byte)
		WriteInt(bw, CInt(Me.OrderSourceMethod), IntSize.Byte)
		WriteInt(bw, CInt(AppType), IntSize.Byte)
		WriteInt(bw, CInt(Me.MasterType), IntSize.Byte)
		WriteShortString(bw, Me.TagClOrdID)
		WriteShortString(bw, Me.TagOrigClOrdID)
		WriteShortString(bw, Me.TagRelationID)
		WriteShortString(bw, Me.SMPID)
		' ATSRegulatoryID is the last field written; the stream ends right after it.
		WriteShortString(bw, Me.ATSRegulatoryID)


		' ToArray copies out only the bytes actually written, not the stream's spare capacity.
		Return ms.ToArray
	End Function

	''' <summary>
	''' Reads the fields back in exactly the order BuildMessageBytes wrote them, each read consuming
	''' the bytes its matching write produced. If pbData is too short, the first BinaryReader read
	''' past the end throws EndOfStreamException. Any fields assigned before that point keep their
	''' new values. Extra trailing bytes are never examined.
	''' </summary>
	Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
		Dim ms As System.IO.MemoryStream = New System.IO.MemoryStream(pbData)
		Dim br As System.IO.BinaryReader = New System.IO.BinaryReader(ms, System.Text.Encoding.UTF8)

		Me.UniqueID = ReadShortString(br)
		Me.AccountID = ReadShortString(br)
		Me.MarketID = ReadShortString(br)
		' New DateTime(ticks) rebuilds the value with DateTimeKind.Unspecified whatever kind it
		' had when written. It throws ArgumentOutOfRangeException for ticks below zero or above
		' DateTime.MaxValue.
		Time = New DateTime(br.ReadInt64)
		ExchangeTime = New DateTime(br.ReadInt64)
		' CType does not check that the number read is a defined OrderChange member. An unknown
		' value is kept as that bare number, and the same holds for every enum read below.
		Me.Change = CType(ReadInt(br, IntSize.Byte), OrderChange)
		Me.Status = CType(ReadInt(br, IntSize.Byte), OrderStatus)
		Me.StatusDetail = ReadShortString(br)
		Me.ResponsePending = CType(ReadInt(br, IntSize.Byte), ResponsePending)
		Me.ExchangeOrderID = ReadShortString(br)
		Me.TradeDate = New DateTime(br.ReadInt64)
		Me.ExchangeID = ReadShortString(br)
		Me.ExchangeLoginID = ReadShortString(br)
		Me.UserID = ReadShortString(br)
		Me.Username = ReadShortString(br)
		Me.UserAddress = ReadShortString(br)
		Me.BuySell = CType(ReadInt(br, IntSize.Byte), BuySell)
		Me.PriceType = CType(ReadInt(br, IntSize.Byte), PriceType)
		Me.TimeType = CType(ReadInt(br, IntSize.Byte), TimeType)
		CurrentVolume = br.ReadInt32
		CurrentLimitTicks = br.ReadInt32
		CurrentStopTicks = br.ReadInt32
		NewVolume = br.ReadInt32
		NewLimitTicks = br.ReadInt32
		NewStopTicks = br.ReadInt32
		Me.OpenClose = CType(ReadInt(br, IntSize.Byte), OpenClose)
		Me.AccountNumber = ReadShortString(br)
		Me.CTI = CType(ReadInt(br, IntSize.Byte), CTI)
		Me.[Origin] = CType(ReadInt(br, IntSize.Byte), Origin)
		Me.AccountCode = CType(ReadInt(br, IntSize.Byte), AccountCode)
		Me.MemberAllocation = ReadShortString(br)
		Me.TraderAllocation = ReadShortString(br)
		Me.CustomerReference = ReadShortString(br)
		Me.Tag = ReadShortString(br)
		Me.TotalFillVolume = br.ReadInt32
		Me.WorkingVolume = br.ReadInt32
		Me.ExecutingLoginID = ReadShortString(br)
		Me.TrailTicks = br.ReadInt32
		Me.TrailRevisionInterval = br.ReadInt32
		Me.TrailRevisionChange = br.ReadInt32
		[OrderLink] = CType(ReadInt(br, IntSize.Byte), OrderLink)
		Me.OrdersLinked = ReadShortString(br)
		Me.SubmitTime = New DateTime(br.ReadInt64)
		Me.[BillingFee] = CType(ReadInt(br, IntSize.Byte), BillingFee)
		Me.OmnibusAccount = ReadShortString(br)
		Me.FirstExchangeTag = br.ReadInt64
		Me.LastExchangeTag = br.ReadInt64
		Me.ExecutingGroupID = ReadShortString(br)
		Me.SequenceOrder = br.ReadInt32
		Me.SessionID = ReadShortString(br)
		Me.AppID = ReadShortString(br)
		Me.AppName = ReadShortString(br)
		Me.AccountSvr = ReadShortString(br)
		Me.UserSvr = ReadShortString(br)
		ActivationType = CType(ReadInt(br, IntSize.Byte), ActivationType)
		Me.ActivationValue = ReadShortString(br)
		PrimaryUser = CType(ReadInt(br, IntSize.Byte), PrimaryUserType)
		Me.ExchangeSvr = ReadShortString(br)
		CurrentMaxShow = br.ReadInt32
		NewMaxShow = br.ReadInt32
		RoutingUserID = ReadShortString(br)
		RoutingUsername = ReadShortString(br)
		Me.ExchangeLocation = ReadShortString(br)
		Me.OrderSource = CType(ReadInt(br, IntSize.Byte), OrderSource)
		Me.OrderSourceMethod = CType(ReadInt(br, IntSize.Byte), OrderSourceMethod)
		AppType = CType(ReadInt(br, IntSize.Byte), ApplicationType)
		Me.MasterType = CType(ReadInt(br, IntSize.Byte), MasterType)
		Me.TagClOrdID = ReadShortString(br)
		Me.TagOrigClOrdID = ReadShortString(br)
		Me.TagRelationID = ReadShortString(br)
		Me.SMPID = ReadShortString(br)
		Me.ATSRegulatoryID = ReadShortString(br)
	End Sub

	''' <summary>
	''' Renders the message as a single XML element named after MessageType, with one attribute per
	''' field in the binary layout's order. Enums use ToString, so a value with no named member
	''' appears as its number. DateTimes use the parameterless ToString, which follows the current
	''' culture and shows whole seconds only. That text therefore varies between machines and is not
	''' a tick-exact copy of the value.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		Dim oDoc As XmlDocument = New XmlDocument()
		' The element is appended as the root of a fresh XmlDocument, and only its OuterXml string
		' leaves this method.
		Dim oNode As XmlNode = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
		oDoc.AppendChild(oNode)

		XMLUtil.SaveAttribute(oNode, "UniqueID", Me.UniqueID)
		XMLUtil.SaveAttribute(oNode, "AccountID", Me.AccountID)
		XMLUtil.SaveAttribute(oNode, "MarketID", Me.MarketID)
		XMLUtil.SaveAttribute(oNode, "Time", Time.ToString)
		XMLUtil.SaveAttribute(oNode, "ExchangeTime", ExchangeTime.ToString)
		XMLUtil.SaveAttribute(oNode, "Change", Me.Change.ToString)
		XMLUtil.SaveAttribute(oNode, "Status", Me.Status.ToString)
		XMLUtil.SaveAttribute(oNode, "StatusDetail", Me.StatusDetail)
		XMLUtil.SaveAttribute(oNode, "ResponsePending", Me.ResponsePending.ToString)
		XMLUtil.SaveAttribute(oNode, "ExchangeOrderID", Me.ExchangeOrderID)
		XMLUtil.SaveAttribute(oNode, "TradeDate", Me.TradeDate.ToString)
		XMLUtil.SaveAttribute(oNode, "ExchangeID", Me.ExchangeID)
		XMLUtil.SaveAttribute(oNode, "ExchangeLoginID", Me.ExchangeLoginID)
		XMLUtil.SaveAttribute(oNode, "UserID", Me.UserID)
		XMLUtil.SaveAttribute(oNode, "Username", Me.Username)
		XMLUtil.SaveAttribute(oNode, "UserAddress", Me.UserAddress)
		XMLUtil.SaveAttribute(oNode, "BuySell", Me.BuySell.ToString)
		XMLUtil.SaveAttribute(oNode, "PriceType", Me.PriceType.ToString)
		XMLUtil.SaveAttribute(oNode, "TimeType", Me.TimeType.ToString)
		XMLUtil.SaveAttribute(oNode, "CurrentVolume", CurrentVolume.ToString)
		XMLUtil.SaveAttribute(oNode, "CurrentLimitTicks", CurrentLimitTicks.ToString)
		XMLUtil.SaveAttribute(oNode, "CurrentStopTicks", CurrentStopTicks.ToString)
		XMLUtil.SaveAttribute(oNode, "NewVolume", NewVolume.ToString)
		XMLUtil.SaveAttribute(oNode, "NewLimitTicks", NewLimitTicks.ToString)
		XMLUtil.SaveAttribute(oNode, "NewStopTicks", NewStopTicks.ToString)
		XMLUtil.SaveAttribute(oNode, "OpenClose", Me.OpenClose.ToString)
		XMLUtil.SaveAttribute(oNode, "AccountNumber", Me.AccountNumber)
		XMLUtil.SaveAttribute(oNode, "CTI", Me.CTI.ToString)
		XMLUtil.SaveAttribute(oNode, "Origin", Me.[Origin].ToString)
		XMLUtil.SaveAttribute(oNode, "AccountCode", Me.AccountCode.ToString)
		XMLUtil.SaveAttribute(oNode, "MemberAllocation", Me.MemberAllocation)
		XMLUtil.SaveAttribute(oNode, "TraderAllocation", Me.TraderAllocation)
		XMLUtil.SaveAttribute(oNode, "CustomerReference", Me.CustomerReference)
		XMLUtil.SaveAttribute(oNode, "Tag", Me.Tag)
		XMLUtil.SaveAttribute(oNode, "TotalFillVolume", Me.TotalFillVolume.ToString)
		XMLUtil.SaveAttribute(oNode, "WorkingVolume", Me.WorkingVolume.ToString)
		XMLUtil.SaveAttribute(oNode, "ExecutingLoginID", Me.ExecutingLoginID)
		XMLUtil.SaveAttribute(oNode, "TrailTicks", Me.TrailTicks.ToString)
		XMLUtil.SaveAttribute(oNode, "TrailRevisionInterval", Me.TrailRevisionInterval.ToString)
		XMLUtil.SaveAttribute(oNode, "TrailRevisionChange", Me.TrailRevisionChange.ToString)
		XMLUtil.SaveAttribute(oNode, "OrderLink", Me.OrderLink.ToString)
		XMLUtil.SaveAttribute(oNode, "OrdersLinked", Me.OrdersLinked)
		XMLUtil.SaveAttribute(oNode, "SubmitTime", Me.SubmitTime.ToString)
		XMLUtil.SaveAttribute(oNode, "BillingFee", Me.[BillingFee].ToString)
		XMLUtil.SaveAttribute(oNode, "OmnibusAccount", Me.OmnibusAccount)
		XMLUtil.SaveAttribute(oNode, "FirstExchangeTag", Me.FirstExchangeTag.ToString)
		XMLUtil.SaveAttribute(oNode, "LastExchangeTag", Me.LastExchangeTag.ToString)
		XMLUtil.SaveAttribute(oNode, "ExecutingGroupID", Me.ExecutingGroupID)
		XMLUtil.SaveAttribute(oNode, "SequenceOrder", SequenceOrder.ToString)
		XMLUtil.SaveAttribute(oNode, "SessionID", SessionID)
		XMLUtil.SaveAttribute(oNode, "AppID", AppID)
		XMLUtil.SaveAttribute(oNode, "AppName", AppName)
		XMLUtil.SaveAttribute(oNode, "AccountSvr", AccountSvr)
		XMLUtil.SaveAttribute(oNode, "UserSvr", UserSvr)
		XMLUtil.SaveAttribute(oNode, "ActivationType", Me.ActivationType.ToString)
		XMLUtil.SaveAttribute(oNode, "ActivationValue", ActivationValue)
		XMLUtil.SaveAttribute(oNode, "PrimaryUser", PrimaryUser.ToString)
		XMLUtil.SaveAttribute(oNode, "ExchangeSvr", ExchangeSvr)
		XMLUtil.SaveAttribute(oNode, "CurrentMaxShow", CurrentMaxShow.ToString)
		XMLUtil.SaveAttribute(oNode, "NewMaxShow", NewMaxShow.ToString)
		XMLUtil.SaveAttribute(oNode, "RoutingUserID", RoutingUserID)
		XMLUtil.SaveAttribute(oNode, "RoutingUsername", RoutingUsername)
		XMLUtil.SaveAttribute(oNode, "ExchangeLocation", ExchangeLocation)
		XMLUtil.SaveAttribute(oNode, "OrderSource", Me.OrderSource.ToString)
		XMLUtil.SaveAttribute(oNode, "OrderSourceMethod", Me.OrderSourceMethod.ToString)
		XMLUtil.SaveAttribute(oNode, "AppType", AppType.ToString)
		XMLUtil.SaveAttribute(oNode, "MasterType", Me.MasterType.ToString)
		XMLUtil.SaveAttribute(oNode, "TagClOrdID", Me.TagClOrdID)
		XMLUtil.SaveAttribute(oNode, "TagOrigClOrdID", TagOrigClOrdID)
		XMLUtil.SaveAttribute(oNode, "TagRelationID", TagRelationID)
		XMLUtil.SaveAttribute(oNode, "SMPID", SMPID)
		XMLUtil.SaveAttribute(oNode, "ATSRegulatoryID", ATSRegulatoryID)

		Return oNode.OuterXml
	End Function

End Class
