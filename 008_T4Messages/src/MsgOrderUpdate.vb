' Holds one message's data as public fields plus two child collections of trade and trade-leg
' records, and turns it into a byte array or an XML element and back from bytes. InitMessageData
' resets the fields and creates empty lists. BuildMessageBytes writes every field in a fixed
' order, and ParseMessageBytes reads them back in exactly that order and width. TradeList and
' TradeLegList each write an Int32 count followed by one record per item, and that block sits
' between ActivationValue and PrimaryUser. The two builders and both lists' Add methods enter the
' parent's SyncCtl, each releasing it in a Finally block.
Option Explicit On
Public Class MsgOrderUpdate
	Inherits MsgOrderUpdateBase

	''' <summary>
	''' Both constructors hand this version number to the base. The byte-reading constructor passes
	''' it alongside the version supplied by its caller.
	''' </summary>
	Private Const mciMessageVersion As Int16 = 11

	''' <summary>
	''' There is one controller per message instance. BuildMessageBytes, BuildMessageXML,
	''' TradeList.Add and TradeLegList.Add all enter this same object, so the children reach it
	''' through their parent reference.
	''' </summary>
	Public ReadOnly SyncCtl As New SyncController("T4Messages.MsgOrderUpdate")

	''' <summary>
	''' All fields below are plain public fields with no locking of their own. Assigning them while
	''' a build is running is not covered by SyncCtl.
	''' </summary>
	Public ExchangeOrderID As String
	''' <summary>
	''' Both Date fields travel as Int64 tick counts. A value never set is Date.MinValue, which is
	''' written as 0 and read back as the same value.
	''' </summary>
	Public SubmitTime As Date
	Public TradeDate As Date
	Public ExchangeID As String
	Public ExchangeLoginID As String
	Public ExecutingLoginID As String
	Public ExchangeLocation As String
	Public UserID As String
	Public UserName As String
	Public UserAddress As String
	Public SessionID As String
	Public AppID As String
	Public AppName As String
	Public BuySell As BuySell
	Public PriceType As PriceType
	Public TimeType As TimeType
	''' <summary>
	''' The Current and New volume, limit and stop values are six separate Int32 fields, written one
	''' after another in the order shown in BuildMessageBytes.
	''' </summary>
	Public CurrentVolume As Int32
	Public CurrentLimitTicks As Int32
	Public CurrentStopTicks As Int32
	Public NewVolume As Int32
	Public NewLimitTicks As Int32
	Public NewStopTicks As Int32
	Public OpenClose As OpenClose
	Public AccountNumber As String
	Public CTI As CTI
	Public Origin As Origin
	Public AccountCode As AccountCode
	Public MemberAllocation As String
	Public TraderAllocation As String
	Public CustomerReference As String
	Public BillingFee As BillingFee
	Public OmnibusAccount As String
	Public ExecutingGroupID As String
	Public Tag As String
	Public TotalFillVolume As Int32
	Public WorkingVolume As Int32
	Public ExchangeTotalFillVolume As Int32
	Public TrailTicks As Int32
	Public TrailRevisionInterval As Int32
	Public TrailRevisionChange As Int32
	Public OrderLink As OrderLink
	Public OrdersLinked As String
	Public ActivationType As ActivationType
	Public ActivationValue As String
	Public PrimaryUser As PrimaryUserType
	Public CurrentMaxShow As Int32
	Public NewMaxShow As Int32
	Public RoutingUserID As String
	Public RoutingUserName As String
	Public OrderSource As OrderSource
	Public OrderSourceMethod As OrderSourceMethod
	Public AppType As ApplicationType
	Public MasterType as MasterType
	Public TagClOrdID As String
	Public TagOrigClOrdID As String
	Public TagRelationID as String
	Public SMPID As String
	Public SequenceOrder As Int32
	Public ATSRegulatoryID As String
	
	''' <summary>
	''' The backing field is replaced, not cleared, by InitMessageData and ParseMessageBytes. A
	''' reference obtained earlier through Trades keeps pointing at the old list.
	''' </summary>
	Private moTrades As TradeList
	Public ReadOnly Property Trades() As TradeList
		Get
			Return moTrades
		End Get
	End Property
	
	Private moTradeLegs As TradeLegList
	Public ReadOnly Property TradeLegs() As TradeLegList
		Get
			Return moTradeLegs
		End Get
	End Property
	
	''' <summary>
	''' This is the constructor for building an outgoing message. Only the message type and the
	''' current version reach the base.
	''' </summary>
	Public Sub New()
		Mybase.New(MessageType.OrderUpdate, mciMessageVersion)		
	End Sub

	''' <summary>
	''' This is the constructor for a received buffer. It forwards the raw bytes with both version
	''' values, and the fields come from ParseMessageBytes rather than from InitMessageData.
	''' </summary>
	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
		Mybase.New(MessageType.OrderUpdate, piMessageVersion, mciMessageVersion, pbData)		
	End Sub

	''' <summary>
	''' Only the strings and the two source enums get explicit values here. Every other numeric,
	''' enum and Date field keeps its type default, which is zero or Date.MinValue.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		Call Me.BaseInitMessageData()
		ExchangeOrderID = ""
		ExchangeID = ""
		ExchangeLoginID = ""
		ExecutingLoginID = ""
		ExchangeLocation = ""
		UserID = ""
		UserName = ""
		UserAddress = ""
		SessionID = ""
		AppID = ""
		AppName = ""
		AccountNumber = ""
		MemberAllocation = ""
		TraderAllocation = ""
		CustomerReference = ""
		OmnibusAccount = ""
		ExecutingGroupID = ""
		Tag = ""
		OrdersLinked = ""
		ActivationValue = ""
		RoutingUserID = ""
		RoutingUserName = ""
		OrderSource = OrderSource.Unknown
		OrderSourceMethod = OrderSourceMethod.Unknown
		
		' Creating the lists here means Trades and TradeLegs return a live, empty list to callers
		' before anything has been added. Each list is bound to Me so its Add can reach this
		' instance's SyncCtl.
		moTrades = New TradeList(Me)
		moTradeLegs = New TradeLegList(Me)
		
		TagClOrdID = ""
		TagOrigClOrdID = ""
		TagRelationID = ""
		SMPID = ""
		ATSRegulatoryID = ""
	End Sub
	
	''' <summary>
	''' This method produces the binary form. The base writes its part first, then this class's
	''' fields are appended in a fixed sequence that ParseMessageBytes mirrors item by item.
	''' Reordering, adding or resizing any write here without the matching read shifts every later
	''' field.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMemStream As New System.IO.MemoryStream
		' UTF-8 governs the length-prefixed strings. For example, "ABC" becomes one length byte 3
		' followed by three bytes, and "" becomes a single 0 byte.
		Dim loBinWriter As New System.IO.BinaryWriter(loMemStream, Text.Encoding.UTF8)

		' The lock is taken before any field is read, and the Finally releases it even if a write
		' throws. The stream itself is local, so ToArray runs after the lock is released.
		Call SyncCtl.EnterLock("MsgOrderUpdate::BuildMessageBytes")
		Try
			Call Me.BaseBuildMessageBytes(loBinWriter)
			' BinaryWriter.Write(String) throws on Nothing. Each string is therefore passed
			' through Message.IfNull with an empty-string fallback, so a Nothing field arrives at
			' the reader as "".
			loBinWriter.Write(Message.IfNull(ExchangeOrderID, ""))
			loBinWriter.Write(TradeDate.Ticks)
			loBinWriter.Write(Message.IfNull(ExchangeID, ""))
			loBinWriter.Write(Message.IfNull(ExchangeLoginID, ""))
			loBinWriter.Write(Message.IfNull(UserID, ""))
			loBinWriter.Write(Message.IfNull(UserName, ""))
			loBinWriter.Write(Message.IfNull(UserAddress, ""))
			' Enums go through Convert.ToInt32 so each takes exactly four bytes, whatever its
			' declared underlying type. The reader restores each one with ReadInt32 and CType.
			loBinWriter.Write(System.Convert.ToInt32(BuySell))
			loBinWriter.Write(System.Convert.ToInt32(PriceType))
			loBinWriter.Write(System.Convert.ToInt32(TimeType))
			loBinWriter.Write(CurrentVolume)
			loBinWriter.Write(CurrentLimitTicks)
			loBinWriter.Write(CurrentStopTicks)
			loBinWriter.Write(NewVolume)
			loBinWriter.Write(NewLimitTicks)
			loBinWriter.Write(NewStopTicks)
			loBinWriter.Write(System.Convert.ToInt32(OpenClose))
			loBinWriter.Write(Message.IfNull(AccountNumber, ""))
			loBinWriter.Write(System.Convert.ToInt32(CTI))
			loBinWriter.Write(System.Convert.ToInt32(Origin))
			loBinWriter.Write(System.Convert.ToInt32(AccountCode))
			loBinWriter.Write(Message.IfNull(MemberAllocation, ""))
			loBinWriter.Write(Message.IfNull(TraderAllocation, ""))
			loBinWriter.Write(Message.IfNull(CustomerReference, ""))
			loBinWriter.Write(Message.IfNull(Tag, ""))
			loBinWriter.Write(TotalFillVolume)
			loBinWriter.Write(WorkingVolume)
			loBinWriter.Write(Message.IfNull(ExecutingLoginID, ""))
			loBinWriter.Write(TrailTicks)
			loBinWriter.Write(TrailRevisionInterval)
			loBinWriter.Write(TrailRevisionChange)
			loBinWriter.Write(System.Convert.ToInt32(OrderLink))
			loBinWriter.Write(Message.IfNull(OrdersLinked, ""))
			' SubmitTime is written here, after OrdersLinked, not next to TradeDate. The reader
			' follows this position, not the field declaration order.
			loBinWriter.Write(SubmitTime.Ticks)
			loBinWriter.Write(System.Convert.ToInt32(BillingFee))
			loBinWriter.Write(Message.IfNull(OmnibusAccount, ""))
			loBinWriter.Write(Message.IfNull(ExecutingGroupID, ""))
			loBinWriter.Write(Message.IfNull(SessionID, ""))
			loBinWriter.Write(Message.IfNull(AppID, ""))
			loBinWriter.Write(Message.IfNull(AppName, ""))
			loBinWriter.Write(System.Convert.ToInt32(ActivationType))
			loBinWriter.Write(Message.IfNull(ActivationValue, ""))
			
			' Both child lists are embedded inline rather than appended at the end, so the
			' trailing fields from PrimaryUser onward can only be reached after both lists have
			' been read. Two empty lists add 8 bytes, one Int32 zero count each.
			moTrades.BuildMessageBytes(loBinWriter)
			moTradeLegs.BuildMessageBytes(loBinWriter)
			loBinWriter.Write(System.Convert.ToInt32(PrimaryUser))
			loBinWriter.Write(CurrentMaxShow)
			loBinWriter.Write(NewMaxShow)
			loBinWriter.Write(Message.IfNull(RoutingUserID, ""))
			loBinWriter.Write(Message.IfNull(RoutingUserName, ""))
			loBinWriter.Write(Message.IfNull(ExchangeLocation, ""))
			' From here on the enum values use Message.WriteInt with IntSize.Byte instead of a
			' four-byte Write. ParseMessageBytes reads them with the same width, one call per
			' field in the same order.
			Message.WriteInt(loBinWriter, System.Convert.ToInt32(OrderSource), Message.IntSize.Byte)
			Message.WriteInt(loBinWriter, AppType, Message.IntSize.Byte)
			Message.WriteInt(loBinWriter, MasterType, Message.IntSize.Byte)
			Message.WriteInt(loBinWriter, System.Convert.ToInt32(OrderSourceMethod), Message.IntSize.Byte)
			' These identifiers use Message.WriteShortString rather than BinaryWriter.Write, so
			' they must be read back with Message.ReadShortString. Mixing the two string forms
			' misaligns the stream.
			Message.WriteShortString(loBinWriter, TagClOrdID)
			Message.WriteShortString(loBinWriter, TagOrigClOrdID)
			Message.WriteShortString(loBinWriter, TagRelationID)
			Message.WriteShortString(loBinWriter, SMPID)
			' SequenceOrder is a plain four-byte Int32 placed between the short strings, and
			' ParseMessageBytes reads it at the same spot.
			loBinWriter.Write(SequenceOrder)
			Message.WriteShortString(loBinWriter, ATSRegulatoryID)
		Finally
			Call SyncCtl.ExitLock("MsgOrderUpdate::BuildMessageBytes")
		End Try

		' ToArray copies only the bytes written, not the stream's spare capacity.
		Return loMemStream.ToArray()
	End Function
	
	''' <summary>
	''' Reads the layout of BuildMessageBytes. This runs from the base constructor, before the
	''' SyncCtl initialiser, so it takes no lock and fills the new lists directly.
	''' </summary>
	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		' The buffer is wrapped as-is. Any bytes left after ATSRegulatoryID are ignored. A buffer
		' that ends early makes a read throw EndOfStreamException, and the fields assigned up to
		' that point keep their new values.
		Dim loMemStream As New System.IO.MemoryStream(pbData)
		Dim loBinReader As New System.IO.BinaryReader(loMemStream, Text.Encoding.UTF8)

		' The base fields are read first because BaseBuildMessageBytes wrote them first.
		Call Me.BaseParseMessageBytes(loBinReader)
		ExchangeOrderID = loBinReader.ReadString
		' New Date(ticks) restores the instant, but its Kind is always Unspecified, whatever Kind
		' the sender's value had.
		TradeDate = New Date(loBinReader.ReadInt64)
		ExchangeID = loBinReader.ReadString
		ExchangeLoginID = loBinReader.ReadString
		UserID = loBinReader.ReadString
		UserName = loBinReader.ReadString
		UserAddress = loBinReader.ReadString
		' CType from Int32 to an enum does no range check. A number with no matching member is
		' stored as-is and shows up as that number in ToString.
		BuySell = CType(loBinReader.ReadInt32, BuySell)
		PriceType = CType(loBinReader.ReadInt32, PriceType)
		TimeType = CType(loBinReader.ReadInt32, TimeType)
		CurrentVolume = loBinReader.ReadInt32
		CurrentLimitTicks = loBinReader.ReadInt32
		CurrentStopTicks = loBinReader.ReadInt32
		NewVolume = loBinReader.ReadInt32
		NewLimitTicks = loBinReader.ReadInt32
		NewStopTicks = loBinReader.ReadInt32
		OpenClose = CType(loBinReader.ReadInt32, OpenClose)
		AccountNumber = loBinReader.ReadString
		CTI = CType(loBinReader.ReadInt32, CTI)
		Origin = CType(loBinReader.ReadInt32, Origin)
		AccountCode = CType(loBinReader.ReadInt32, AccountCode)
		MemberAllocation = loBinReader.ReadString
		TraderAllocation = loBinReader.ReadString
		CustomerReference = loBinReader.ReadString
		Tag = loBinReader.ReadString
		TotalFillVolume = loBinReader.ReadInt32
		WorkingVolume = loBinReader.ReadInt32
		ExecutingLoginID = loBinReader.ReadString
		TrailTicks = loBinReader.ReadInt32
		TrailRevisionInterval = loBinReader.ReadInt32
		TrailRevisionChange = loBinReader.ReadInt32
		OrderLink = CType(loBinReader.ReadInt32, OrderLink)
		OrdersLinked = loBinReader.ReadString
		SubmitTime = New Date(loBinReader.ReadInt64)
		BillingFee = CType(loBinReader.ReadInt32, BillingFee)
		OmnibusAccount = loBinReader.ReadString
		ExecutingGroupID = loBinReader.ReadString
		SessionID = loBinReader.ReadString
		AppID = loBinReader.ReadString
		AppName = loBinReader.ReadString
		ActivationType = CType(loBinReader.ReadInt32, ActivationType)
		ActivationValue = loBinReader.ReadString
		' Fresh lists are created before parsing, so the parsed items are never appended to lists
		' left from an earlier initialisation.
		moTrades = New TradeList(Me)
		moTradeLegs = New TradeLegList(Me)
		moTrades.ParseMessageBytes(loBinReader)
		moTradeLegs.ParseMessageBytes(loBinReader)
		PrimaryUser = CType(loBinReader.ReadInt32, PrimaryUserType)
		CurrentMaxShow = loBinReader.ReadInt32
		NewMaxShow = loBinReader.ReadInt32
		RoutingUserID = loBinReader.ReadString
		RoutingUserName = loBinReader.ReadString
		ExchangeLocation = loBinReader.ReadString
		' Each call reads back one byte-sized value, matching the WriteInt calls in the same
		' order: OrderSource, AppType, MasterType and then OrderSourceMethod.
		OrderSource = CType(Message.ReadInt(loBinReader, Message.IntSize.Byte), OrderSource)
		AppType = CType(Message.ReadInt(loBinReader, Message.IntSize.Byte), ApplicationType)
		MasterType = CType(Message.ReadInt(loBinReader, Message.IntSize.Byte), MasterType)
		OrderSourceMethod = CType(Message.ReadInt(loBinReader, Message.IntSize.Byte), OrderSourceMethod)
		TagClOrdID = Message.ReadShortString(loBinReader)
		TagOrigClOrdID = Message.ReadShortString(loBinReader)
		TagRelationID = Message.ReadShortString(loBinReader)
		SMPID = Message.ReadShortString(loBinReader)
		SequenceOrder = loBinReader.ReadInt32
		ATSRegulatoryID = Message.ReadShortString(loBinReader)
	End Sub

	''' <summary>
	''' This method produces a single XML element named after the message type. Base attributes come
	''' first, then one attribute per field. After those, each trade and then each trade leg is
	''' appended as a child element.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		Dim loXmlDoc As New Xml.XmlDocument
		Dim loXmlNode As Xml.XmlNode

		' The node is attached to its own new XmlDocument, so the child writers can create
		' elements through poNode.OwnerDocument.
		loXmlNode = loXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
		loXmlDoc.AppendChild(loXmlNode)
		
		Call SyncCtl.EnterLock("MsgOrderUpdate::BuildMessageXML")
		Try
			Call Me.BaseToXML(loXmlNode)
			XMLUtil.SaveAttribute(loXmlNode, "ExchangeOrderID", ExchangeOrderID)
			' Dates and numbers are turned into text by ToString, so the XML follows the current
			' culture's formatting, unlike the culture-independent tick values in the binary form.
			XMLUtil.SaveAttribute(loXmlNode, "TradeDate", TradeDate.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "ExchangeID", ExchangeID)
			XMLUtil.SaveAttribute(loXmlNode, "ExchangeLoginID", ExchangeLoginID)
			XMLUtil.SaveAttribute(loXmlNode, "UserName", UserName)
			XMLUtil.SaveAttribute(loXmlNode, "UserAddress", UserAddress)
			XMLUtil.SaveAttribute(loXmlNode, "BuySell", BuySell.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "PriceType", PriceType.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "TimeType", TimeType.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "CurrentVolume", CurrentVolume.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "CurrentLimitTicks", CurrentLimitTicks.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "CurrentStopTicks", CurrentStopTicks.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "NewVolume", NewVolume.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "NewLimitTicks", NewLimitTicks.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "NewStopTicks", NewStopTicks.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "OpenClose", OpenClose.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "AccountNumber", AccountNumber)
			XMLUtil.SaveAttribute(loXmlNode, "CTI", CTI.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "Origin", Origin.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "AccountCode", AccountCode.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "MemberAllocation", MemberAllocation)
			XMLUtil.SaveAttribute(loXmlNode, "TraderAllocation", TraderAllocation)
			XMLUtil.SaveAttribute(loXmlNode, "CustomerReference", CustomerReference)
			XMLUtil.SaveAttribute(loXmlNode, "Tag", Tag)
			XMLUtil.SaveAttribute(loXmlNode, "TotalFillVolume", TotalFillVolume.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "WorkingVolume", WorkingVolume.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "ExecutingLoginID", ExecutingLoginID)
			XMLUtil.SaveAttribute(loXmlNode, "TrailTicks", TrailTicks.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "TrailRevisionInterval", TrailRevisionInterval.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "TrailRevisionChange", TrailRevisionChange.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "OrderLink", OrderLink.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "OrdersLinked", OrdersLinked)
			XMLUtil.SaveAttribute(loXmlNode, "SubmitTime", SubmitTime.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "BillingFee", BillingFee.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "OmnibusAccount", OmnibusAccount)
			XMLUtil.SaveAttribute(loXmlNode, "ExecutingGroupID", ExecutingGroupID)
			XMLUtil.SaveAttribute(loXmlNode, "SessionID", SessionID)
			XMLUtil.SaveAttribute(loXmlNode, "AppID", AppID)
			XMLUtil.SaveAttribute(loXmlNode, "AppName", AppName)
			XMLUtil.SaveAttribute(loXmlNode, "ActivationType", ActivationType.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "ActivationValue", ActivationValue)
			XMLUtil.SaveAttribute(loXmlNode, "PrimaryUser", PrimaryUser.ToString)
			XMLUtil.SaveAttribute(loXmlNode, "CurrentMaxShow", CurrentMaxShow.ToString)
			XMLUtil.SaveAttribute(loXmlNode, "NewMaxShow", NewMaxShow.ToString)
			XMLUtil.SaveAttribute(loXmlNode, "RoutingUserID", RoutingUserID)
			XMLUtil.SaveAttribute(loXmlNode, "RoutingUserName", RoutingUserName)
			XMLUtil.SaveAttribute(loXmlNode, "ExchangeLocation", ExchangeLocation)
			XMLUtil.SaveAttribute(loXmlNode, "OrderSource", OrderSource.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "OrderSourceMethod", OrderSourceMethod.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "AppType", AppType.ToString())
			XMLUtil.SaveAttribute(loXmlNode, "MasterType", MasterType.ToString)
			XMLUtil.SaveAttribute(loXmlNode, "TagClOrdID", TagClOrdID)
			XMLUtil.SaveAttribute(loXmlNode, "TagOrigClOrdID", TagOrigClOrdID)
			XMLUtil.SaveAttribute(loXmlNode, "TagRelationID", TagRelationID)
			XMLUtil.SaveAttribute(loXmlNode, "SMPID", SMPID)
			XMLUtil.SaveAttribute(loXmlNode, "SequenceOrder", SequenceOrder)
			XMLUtil.SaveAttribute(loXmlNode, "ATSRegulatoryID", ATSRegulatoryID)
			
			' Trades are added before legs, so every Trade element precedes every TradeLeg element
			' among the children.
			moTrades.BuildMessageXML(loXmlNode)
			moTradeLegs.BuildMessageXML(loXmlNode)
		Finally
			Call SyncCtl.ExitLock("MsgOrderUpdate::BuildMessageXML")
		End Try

		' OuterXml returns the element text itself, without an XML declaration.
		Return loXmlNode.OuterXml
	End Function
	
	''' <summary>
	''' A Trade is immutable once built: all of its fields are ReadOnly and set only through the
	''' Friend constructor. Outside code gets Trade instances from TradeList.Add or from parsing.
	''' </summary>
	Public Class Trade
		Public ReadOnly Volume As Int32
		Public ReadOnly Ticks As Int32
		Public ReadOnly ResidualVolume As Int32
		Public ReadOnly Time As Date
		Public ReadOnly ExchangeTradeID As String
		Public ReadOnly ExchangeTime As Date
		Public ReadOnly ContraTrader As String
		Public ReadOnly ContraBroker As String
		Public ReadOnly TradeDate As Date
		Public ReadOnly SequenceOrder As Int32
		
		''' <summary>
		''' The argument order here differs from the binary record order: SequenceOrder comes first
		''' in this list but is not part of the record.
		''' </summary>
		Friend Sub New(ByVal piSequenceOrder As Int32, ByVal piVolume As Int32, ByVal piTicks As Int32, ByVal piResidualVolume As Int32, _
				ByVal pdTime As Date, ByVal psExchangeTradeID As String, ByVal pdExchangeTime As Date, ByVal psContraTrader As String, _
				ByVal psContraBroker As String, ByVal pdTradeDate As Date)
			SequenceOrder = piSequenceOrder
			Volume = piVolume
			Ticks = piTicks
			ResidualVolume = piResidualVolume
			Time = pdTime
			ExchangeTradeID = psExchangeTradeID
			ExchangeTime = pdExchangeTime
			ContraTrader = psContraTrader
			ContraBroker = psContraBroker
			TradeDate = pdTradeDate
		End Sub
		
		''' <summary>
		''' Each call appends one Trade child element to poNode, so calling it twice yields two
		''' identical elements.
		''' </summary>
		Public Sub BuildMessageXML(ByVal poNode As Xml.XmlNode)
			Dim loXmlNode As Xml.XmlNode
			loXmlNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Trade", "")
			poNode.AppendChild(loXmlNode)

			XMLUtil.SaveAttribute(loXmlNode, "SequenceOrder", SequenceOrder)
			XMLUtil.SaveAttribute(loXmlNode, "Volume", Volume.ToString)
			XMLUtil.SaveAttribute(loXmlNode, "Ticks", Ticks.ToString)
			XMLUtil.SaveAttribute(loXmlNode, "ResidualVolume", ResidualVolume.ToString)
			XMLUtil.SaveAttribute(loXmlNode, "Time", Time.ToString)
			XMLUtil.SaveAttribute(loXmlNode, "ExchangeTradeID", ExchangeTradeID)
			XMLUtil.SaveAttribute(loXmlNode, "ExchangeTime", ExchangeTime.ToString)
			XMLUtil.SaveAttribute(loXmlNode, "ContraTrader", ContraTrader)
			XMLUtil.SaveAttribute(loXmlNode, "ContraBroker", ContraBroker)
			XMLUtil.SaveAttribute(loXmlNode, "TradeDate", TradeDate.ToString)
		End Sub
	End Class

	''' <summary>
	''' The list owns an ArrayList of Trade objects and keeps a back-reference to the message, used
	''' only to reach its SyncCtl.
	''' </summary>
	Public Class TradeList
		Private moCol As New ArrayList
		Private moParent As MsgOrderUpdate
		
		Friend Sub New(ByVal poParent As MsgOrderUpdate)
			moParent = poParent
		End Sub

		''' <summary>
		''' The Trade is built outside the lock, and only the ArrayList insertion is guarded. The
		''' same item is returned so the caller can read its fields.
		''' </summary>
		Public Function Add(ByVal piSequenceOrder As Int32, ByVal piVolume As Int32, ByVal piTicks As Int32, ByVal piResidualVolume As Int32, _
				ByVal pdTime As Date, ByVal psExchangeTradeID As String, ByVal pdExchangeTime As Date, ByVal psContraTrader As String, _
				ByVal psContraBroker As String, ByVal pdTradeDate As Date) As Trade
			Dim loItem As New Trade(piSequenceOrder, piVolume, piTicks, piResidualVolume, pdTime, psExchangeTradeID, pdExchangeTime, psContraTrader, psContraBroker, pdTradeDate)

			Call moParent.SyncCtl.EnterLock("MsgOrderUpdate::TradeList::Add")
			Try
				Call moCol.Add(loItem)
			Finally
				Call moParent.SyncCtl.ExitLock("MsgOrderUpdate::TradeList::Add")
			End Try
			Return loItem
		End Function

		''' <summary>
		''' The ArrayList index check applies here. An index below 0 or at least Count throws
		''' ArgumentOutOfRangeException.
		''' </summary>
		Default Public ReadOnly Property Item(ByVal index As Int32) As Trade
			Get
				Return moCol.Item(index)
			End Get
		End Property
		
		Public ReadOnly Property Count() As Int32
			Get
				Return moCol.Count
			End Get
		End Property

		Public Function GetEnumerator() As System.Collections.IEnumerator
			Return moCol.GetEnumerator
		End Function

		''' <summary>
		''' ArrayList.Clone is shallow: the new list holds the same Trade objects. Their ReadOnly
		''' fields mean the copy cannot be used to change them.
		''' </summary>
		Public Function Clone() As System.Collections.ArrayList
			Return moCol.Clone
		End Function

		''' <summary>
		''' Each record is written as Volume, Ticks, ResidualVolume, Time, ExchangeTradeID,
		''' ExchangeTime, ContraTrader, ContraBroker and TradeDate. With all strings empty, that is
		''' 12 bytes of Int32, 24 bytes of ticks and 3 length bytes, so 39 per trade. Two such
		''' trades plus the count take 82 bytes.
		''' </summary>
		Friend Sub BuildMessageBytes(ByVal poWriter As System.IO.BinaryWriter)
			Dim liId As Int32
			
			' The count goes first so the reader knows how many records follow. An empty list
			' writes just this four-byte zero.
			poWriter.Write(moCol.Count)
			For liId = 0 To moCol.Count() - 1
				With Me.Item(liId)
					poWriter.Write(.Volume)
					poWriter.Write(.Ticks)
					poWriter.Write(.ResidualVolume)
					poWriter.Write(.Time.Ticks)
					poWriter.Write(Message.IfNull(.ExchangeTradeID, ""))
					poWriter.Write(.ExchangeTime.Ticks)
					poWriter.Write(Message.IfNull(.ContraTrader, ""))
					poWriter.Write(Message.IfNull(.ContraBroker, ""))
					poWriter.Write(.TradeDate.Ticks)
				End With
			Next
		End Sub
		
		''' <summary>
		''' This reads the layout from BuildMessageBytes: an Int32 count, then that many records. A
		''' count of 0 or below skips the loop and leaves the list empty.
		''' </summary>
		Friend Sub ParseMessageBytes(ByVal poReader As System.IO.BinaryReader)
		    Dim liCount As Int32
			Dim liId As Int32

			Dim liVolume As Int32
			Dim liTicks As Int32
			Dim liResidualVolume As Int32
			Dim ldTime As Date
			Dim lsExchangeTradeID As String
			Dim ldExchangeTime As Date
			Dim lsContraTrader As String
			Dim lsContraBroker As String
			Dim ldTradeDate As Date
			
			liCount = poReader.ReadInt32

			For liId = 0 To liCount - 1
				liVolume = poReader.ReadInt32
				liTicks = poReader.ReadInt32
				liResidualVolume = poReader.ReadInt32
				ldTime = New Date(poReader.ReadInt64)
				lsExchangeTradeID = poReader.ReadString
				ldExchangeTime = New Date(poReader.ReadInt64)
				lsContraTrader = poReader.ReadString
				lsContraBroker = poReader.ReadString
				ldTradeDate = New Date(poReader.ReadInt64)
				' SequenceOrder is not in the stream, so each parsed Trade gets its position
				' instead: 0 for the first record, 1 for the second, and so on.
				Call moCol.Add(New Trade(liId, liVolume, liTicks, liResidualVolume, ldTime, lsExchangeTradeID, ldExchangeTime, lsContraTrader, lsContraBroker, ldTradeDate))
			Next
		End Sub
		
		''' <summary>
		''' This has the same field order as BuildMessageBytes, but the three strings use
		''' Message.WriteShortString. Its output can only be read by ParseMessageBytes2.
		''' </summary>
		Friend Sub BuildMessageBytes2(ByVal poWriter As System.IO.BinaryWriter)
			Dim liId As Int32
			
			poWriter.Write(moCol.Count)
			For liId = 0 To moCol.Count() - 1
				With Me.Item(liId)
					poWriter.Write(.Volume)
					poWriter.Write(.Ticks)
					poWriter.Write(.ResidualVolume)
					poWriter.Write(.Time.Ticks)
					Message.WriteShortString(poWriter, .ExchangeTradeID)
					poWriter.Write(.ExchangeTime.Ticks)
					Message.WriteShortString(poWriter, .ContraTrader)
					Message.WriteShortString(poWriter, .ContraBroker)
					poWriter.Write(.TradeDate.Ticks)
				End With
			Next
		End Sub
		
		''' <summary>
		''' This mirrors BuildMessageBytes2 field for field. As in ParseMessageBytes, SequenceOrder
		''' is taken from the record's position.
		''' </summary>
		Friend Sub ParseMessageBytes2(ByVal poReader As System.IO.BinaryReader)
		    Dim liCount As Int32
			Dim liId As Int32

			Dim liVolume As Int32
			Dim liTicks As Int32
			Dim liResidualVolume As Int32
			Dim ldTime As Date
			Dim lsExchangeTradeID As String
			Dim ldExchangeTime As Date
			Dim lsContraTrader As String
			Dim lsContraBroker As String
			Dim ldTradeDate As Date
			
			liCount = poReader.ReadInt32

			For liId = 0 To liCount - 1
				liVolume = poReader.ReadInt32
				liTicks = poReader.ReadInt32
				liResidualVolume = poReader.ReadInt32
				ldTime = New Date(poReader.ReadInt64)
				lsExchangeTradeID = Message.ReadShortString(poReader)
				ldExchangeTime = New Date(poReader.ReadInt64)
				lsContraTrader = Message.ReadShortString(poReader)
				lsContraBroker = Message.ReadShortString(poReader)
				ldTradeDate = New Date(poReader.ReadInt64)
				Call moCol.Add(New Trade(liId, liVolume, liTicks, liResidualVolume, ldTime, lsExchangeTradeID, ldExchangeTime, lsContraTrader, lsContraBroker, ldTradeDate))
			Next
		End Sub
		
		''' <summary>
		''' This appends one Trade child per item in stored order, directly under poNode with no
		''' wrapping element.
		''' </summary>
		Public Sub BuildMessageXML(ByVal poNode As Xml.XmlNode)
			Dim loChildWriter As Trade
			For Each loChildWriter In moCol
				loChildWriter.BuildMessageXML(poNode)
			Next
		End Sub
	End Class

	''' <summary>
	''' A TradeLeg has the same ReadOnly pattern as Trade, plus a LegIndex. Its binary record puts
	''' ResidualVolume after the two contra strings rather than third.
	''' </summary>
	Public Class TradeLeg
		Public ReadOnly LegIndex As Int32
		Public ReadOnly Volume As Int32
		Public ReadOnly Ticks As Int32
		Public ReadOnly Time As Date
		Public ReadOnly ExchangeTradeID As String
		Public ReadOnly ExchangeTime As Date
		Public ReadOnly ContraTrader As String
		Public ReadOnly ContraBroker As String
		Public ReadOnly ResidualVolume As Int32
		Public ReadOnly TradeDate As Date
		Public ReadOnly SequenceOrder As Int32

		''' <summary>
		''' This constructor takes ResidualVolume near the end, matching the binary record order
		''' used by the TradeLegList readers.
		''' </summary>
		Friend Sub New(ByVal piSequenceOrder As Int32, ByVal piLegIndex As Int32, ByVal piVolume As Int32, ByVal piTicks As Int32, _
				ByVal pdTime As Date, ByVal psExchangeTradeID As String, ByVal pdExchangeTime As Date, ByVal psContraTrader As String, _
				ByVal psContraBroker As String, ByVal piResidualVolume As Int32, ByVal pdTradeDate As Date)
			SequenceOrder = piSequenceOrder
			LegIndex = piLegIndex
			Volume = piVolume
			Ticks = piTicks
			Time = pdTime
			ExchangeTradeID = psExchangeTradeID
			ExchangeTime = pdExchangeTime
			ContraTrader = psContraTrader
			ContraBroker = psContraBroker
			ResidualVolume = piResidualVolume
			TradeDate = pdTradeDate
		End Sub
		
		''' <summary>
		''' The child element is named TradeLeg, so legs can be told apart from Trade elements
		''' written under the same parent node.
		''' </summary>
		Public Sub BuildMessageXML(ByVal poNode As Xml.XmlNode)
			Dim loXmlNode As Xml.XmlNode
			loXmlNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "TradeLeg", "")
			poNode.AppendChild(loXmlNode)

			XMLUtil.SaveAttribute(loXmlNode, "SequenceOrder", SequenceOrder)			
			XMLUtil.SaveAttribute(loXmlNode, "LegIndex", LegIndex.ToString)
			XMLUtil.SaveAttribute(loXmlNode, "Volume", Volume.ToString)
			XMLUtil.SaveAttribute(loXmlNode, "Ticks", Ticks.ToString)
			XMLUtil.SaveAttribute(loXmlNode, "ResidualVolume", ResidualVolume.ToString)
			XMLUtil.SaveAttribute(loXmlNode, "Time", Time.ToString)
			XMLUtil.SaveAttribute(loXmlNode, "ExchangeTradeID", ExchangeTradeID)
			XMLUtil.SaveAttribute(loXmlNode, "ExchangeTime", ExchangeTime.ToString)
			XMLUtil.SaveAttribute(loXmlNode, "ContraTrader", ContraTrader)
			XMLUtil.SaveAttribute(loXmlNode, "ContraBroker", ContraBroker)
			XMLUtil.SaveAttribute(loXmlNode, "TradeDate", TradeDate.ToString)
		End Sub
	End Class

	''' <summary>
	''' This has the same structure and locking as TradeList but holds TradeLeg items.
	''' </summary>
	Public Class TradeLegList
		Private moCol As New ArrayList
		Private moParent As MsgOrderUpdate
		
		Friend Sub New(ByVal poParent As MsgOrderUpdate)
			moParent = poParent
		End Sub

		''' <summary>
		''' As in TradeList.Add, only the ArrayList insertion runs under the parent's SyncCtl.
		''' </summary>
		Public Function Add(ByVal piSequenceOrder As Int32, ByVal piLegIndex As Int32, ByVal piVolume As Int32, ByVal piTicks As Int32, ByVal pdTime As Date, _
				ByVal psExchangeTradeID As String, ByVal pdExchangeTime As Date, ByVal psContraTrader As String, ByVal psContraBroker As String, _
				ByVal piResidualVolume As Int32, ByVal pdTradeDate As Date) As TradeLeg
			Dim loItem As New TradeLeg(piSequenceOrder, piLegIndex, piVolume, piTicks, pdTime, psExchangeTradeID, pdExchangeTime, psContraTrader, psContraBroker, _
																piResidualVolume, pdTradeDate)

			Call moParent.SyncCtl.EnterLock("MsgOrderUpdate::TradeLegList::Add")
			Try
				Call moCol.Add(loItem)
			Finally
				Call moParent.SyncCtl.ExitLock("MsgOrderUpdate::TradeLegList::Add")
			End Try
			Return loItem
		End Function

		Default Public ReadOnly Property Item(ByVal index As Int32) As TradeLeg
			Get
				Return moCol.Item(index)
			End Get
		End Property
		
		Public ReadOnly Property Count() As Int32
			Get
				Return moCol.Count
			End Get
		End Property

		Public Function GetEnumerator() As System.Collections.IEnumerator
			Return moCol.GetEnumerator
		End Function

		Public Function Clone() As System.Collections.ArrayList
			Return moCol.Clone
		End Function

		''' <summary>
		''' Each record is LegIndex, Volume, Ticks, Time, ExchangeTradeID, ExchangeTime,
		''' ContraTrader, ContraBroker, ResidualVolume and TradeDate. With empty strings that is 16
		''' + 24 + 3 = 43 bytes per leg.
		''' </summary>
		Friend Sub BuildMessageBytes(ByVal poWriter As System.IO.BinaryWriter)
			Dim liId As Int32
			
			poWriter.Write(moCol.Count)
			For liId = 0 To moCol.Count() - 1
				With Me.Item(liId)
					poWriter.Write(.LegIndex)
					poWriter.Write(.Volume)
					poWriter.Write(.Ticks)
					poWriter.Write(.Time.Ticks)
					poWriter.Write(Message.IfNull(.ExchangeTradeID, ""))
					poWriter.Write(.ExchangeTime.Ticks)
					poWriter.Write(Message.IfNull(.ContraTrader, ""))
					poWriter.Write(Message.IfNull(.ContraBroker, ""))
					poWriter.Write(.ResidualVolume)
					poWriter.Write(.TradeDate.Ticks)
				End With
			Next
		End Sub
		
		''' <summary>
		''' The reads follow the write order in BuildMessageBytes exactly, including LegIndex first
		''' and ResidualVolume after ContraBroker.
		''' </summary>
		Friend Sub ParseMessageBytes(ByVal poReader As System.IO.BinaryReader)
		    Dim liCount As Int32
			Dim liId As Int32

			Dim liLegIndex As Int32
			Dim liVolume As Int32
			Dim liTicks As Int32
			Dim ldTime As Date
			Dim lsExchangeTradeID As String
			Dim ldExchangeTime As Date
			Dim lsContraTrader As String
			Dim lsContraBroker As String
			Dim liResidualVolume As Int32
			Dim ldTradeDate as Date
			
			liCount = poReader.ReadInt32

			For liId = 0 To liCount - 1
				liLegIndex = poReader.ReadInt32
				liVolume = poReader.ReadInt32
				liTicks = poReader.ReadInt32
				ldTime = New Date(poReader.ReadInt64)
				lsExchangeTradeID = poReader.ReadString
				ldExchangeTime = New Date(poReader.ReadInt64)
				lsContraTrader = poReader.ReadString
				lsContraBroker = poReader.ReadString
				liResidualVolume = poReader.ReadInt32
				ldTradeDate = New Date(poReader.ReadInt64)
				' LegIndex comes from the stream, but SequenceOrder is set to the record's
				' position, starting at 0.
				Call moCol.Add(New TradeLeg(liId, liLegIndex, liVolume, liTicks, ldTime, lsExchangeTradeID, ldExchangeTime, lsContraTrader, lsContraBroker, _
																liResidualVolume, ldTradeDate))
			Next
		End Sub
		
		''' <summary>
		''' This uses the short-string form for the three strings and pairs only with
		''' ParseMessageBytes2.
		''' </summary>
		Friend Sub BuildMessageBytes2(ByVal poWriter As System.IO.BinaryWriter)
			Dim liId As Int32
			
			poWriter.Write(moCol.Count)
			For liId = 0 To moCol.Count() - 1
				With Me.Item(liId)
					poWriter.Write(.LegIndex)
					poWriter.Write(.Volume)
					poWriter.Write(.Ticks)
					poWriter.Write(.Time.Ticks)
					Message.WriteShortString(poWriter, .ExchangeTradeID)
					poWriter.Write(.ExchangeTime.Ticks)
					Message.WriteShortString(poWriter, .ContraTrader)
					Message.WriteShortString(poWriter, .ContraBroker)
					poWriter.Write(.ResidualVolume)
					poWriter.Write(.TradeDate.Ticks)
				End With
			Next
		End Sub
		
		''' <summary>
		''' This mirrors BuildMessageBytes2. The count is read first, and a count of 0 or below
		''' yields no legs.
		''' </summary>
		Friend Sub ParseMessageBytes2(ByVal poReader As System.IO.BinaryReader)
		    Dim liCount As Int32
			Dim liId As Int32

			Dim liLegIndex As Int32
			Dim liVolume As Int32
			Dim liTicks As Int32
			Dim ldTime As Date
			Dim lsExchangeTradeID As String
			Dim ldExchangeTime As Date
			Dim lsContraTrader As String
			Dim lsContraBroker As String
			Dim liResidualVolume As Int32
			Dim ldTradeDate As Date
			
			liCount = poReader.ReadInt32

			For liId = 0 To liCount - 1
				liLegIndex = poReader.ReadInt32
				liVolume = poReader.ReadInt32
				liTicks = poReader.ReadInt32
				ldTime = New Date(poReader.ReadInt64)
				lsExchangeTradeID = Message.ReadShortString(poReader)
				ldExchangeTime = New Date(poReader.ReadInt64)
				lsContraTrader = Message.ReadShortString(poReader)
				lsContraBroker = Message.ReadShortString(poReader)
				liResidualVolume = poReader.ReadInt32
				ldTradeDate = New Date(poReader.ReadInt64)
				Call moCol.Add(New TradeLeg(liId, liLegIndex, liVolume, liTicks, ldTime, lsExchangeTradeID, ldExchangeTime, lsContraTrader, lsContraBroker, _
																liResidualVolume, ldTradeDate))
			Next
		End Sub
		
		''' <summary>
		''' This writes one TradeLeg child per item, in insertion or parse order.
		''' </summary>
		Public Sub BuildMessageXML(ByVal poNode As Xml.XmlNode)
			Dim loChildWriter As TradeLeg
			For Each loChildWriter In moCol
				loChildWriter.BuildMessageXML(poNode)
			Next
		End Sub
	End Class

End Class
