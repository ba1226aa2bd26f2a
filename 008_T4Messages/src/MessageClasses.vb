' Defines order-related messages that turn their public fields into bytes for transport, read
' those bytes back into fields, and render an XML element for display. Each class pairs a send
' constructor, which stamps its own format version, with a receive constructor that hands the
' incoming version and raw bytes to its base. BuildMessageBytes and ParseMessageBytes in each
' class must write and read the same fields in the same order, and InitMessageData, where present,
' sets the starting values. The exchange-update classes place the base's fields ahead of their
' own, while MsgOrderHistory2 writes its header strings before the base array's items.
' MsgOrderHistory wraps a MsgOrderHistory2 and flattens its header and every item into one inline
' layout.
Imports System.IO
Imports System.Text
Imports System.Xml
Imports T4.Interfaces
Imports T4.Utility

''' <summary>
''' Exchange order update that carries a success flag and reason, followed by order details. Its
''' bytes come after whatever BaseBuildMessageBytes writes.
''' </summary>
Public Class MsgExOrderUpdateSubmission2
	Inherits MsgExOrderUpdateBase
	''' <summary>
	''' Format version stamped on outgoing messages. When parsing, it is passed to the base along
	''' with the sender's version.
	''' </summary>
	Const mciMessageVersion As Short = 1

	Public Success As Boolean
	Public Reason As String

	Public Volume As Integer
	Public LimitTicks As Integer
	Public StopTicks As Integer
	Public TimeType As TimeType
	Public PriceType As PriceType
	Public ExchangeOrderID As String
	Public WorkingVolume As Integer
	Public TotalFillVolume As Integer
	Public MaxShow As Integer
	Public Duration As Integer

	Public Sub New() 'Send
		MyBase.New(MessageType.ExOrderUpdateSubmission2, mciMessageVersion)
	End Sub

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte) 'Receive
		MyBase.New(MessageType.ExOrderUpdateSubmission2, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	''' <summary>
	''' Volume, WorkingVolume, TotalFillVolume and MaxShow start at -1, and that value goes onto the
	''' wire unchanged as four 0xFF bytes. Success, the tick fields, Duration and both enums keep
	''' their type defaults of False and 0.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		Me.BaseInitMessageData()

		Me.Reason = ""
		Me.Volume = -1
		Me.ExchangeOrderID = ""
		Me.WorkingVolume = -1
		Me.TotalFillVolume = -1
		Me.MaxShow = -1
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oStream As New MemoryStream
		' The UTF-8 encoding only affects string fields. Each string is written as a 7-bit-encoded
		' byte length followed by its UTF-8 bytes, so a Reason of "OK" takes three bytes.
		Dim oWriter As New BinaryWriter(oStream, System.Text.Encoding.UTF8)

		' Base fields come first, and ParseMessageBytes also reads them first, so both sides must
		' call the base at the same point.
		Me.BaseBuildMessageBytes(oWriter)

		oWriter.Write(Me.Success)
		' The empty-string fallback keeps a Nothing Reason away from BinaryWriter.Write(String),
		' which rejects Nothing. The receiver then reads back "".
		oWriter.Write(IfNull(Me.Reason, ""))

		' After the reason, Volume through PriceType are five 4-byte little-endian integers, 20
		' bytes in all. The enums are cast to Int32, so their numeric value goes onto the wire
		' rather than their name.
		oWriter.Write(Me.Volume)
		oWriter.Write(Me.LimitTicks)
		oWriter.Write(Me.StopTicks)
		oWriter.Write(CType(Me.TimeType, Int32))
		oWriter.Write(CType(Me.PriceType, Int32))
		oWriter.Write(IfNull(Me.ExchangeOrderID, ""))
		' Duration is written before the working, filled and shown volumes even though it is
		' declared last. ParseMessageBytes must mirror this wire order, not the field order.
		oWriter.Write(Me.Duration)
		oWriter.Write(Me.WorkingVolume)
		oWriter.Write(Me.TotalFillVolume)
		oWriter.Write(Me.MaxShow)

		' ToArray returns only the bytes actually written, not the stream's spare buffer capacity.
		Return oStream.ToArray
	End Function

	''' <summary>
	''' Reads exactly the sequence that BuildMessageBytes wrote. A buffer that ends early makes
	''' BinaryReader throw EndOfStreamException, and any extra trailing bytes are ignored.
	''' </summary>
	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim oStream As New MemoryStream(pbData)
		Dim oReader As New BinaryReader(oStream, System.Text.Encoding.UTF8)

		Me.BaseParseMessageBytes(oReader)

		Me.Success = oReader.ReadBoolean
		Me.Reason = oReader.ReadString

		Me.Volume = oReader.ReadInt32
		Me.LimitTicks = oReader.ReadInt32
		Me.StopTicks = oReader.ReadInt32
		' CType accepts any integer, so an enum value this build does not define arrives as an
		' undefined TimeType or PriceType instead of failing.
		Me.TimeType = CType(oReader.ReadInt32, TimeType)
		Me.PriceType = CType(oReader.ReadInt32, PriceType)
		Me.ExchangeOrderID = oReader.ReadString
		Me.Duration = oReader.ReadInt32
		Me.WorkingVolume = oReader.ReadInt32
		Me.TotalFillVolume = oReader.ReadInt32
		Me.MaxShow = oReader.ReadInt32
	End Sub

	Protected Overrides Function BuildMessageXML() As String

		Dim oXMLDocument As New XmlDocument
		Dim oXMLParentNode As XmlNode
		' The element is named after the message type's text and has no namespace. OuterXml then
		' returns just this element, without an XML declaration.
		oXMLParentNode = oXMLDocument.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
		oXMLDocument.AppendChild(oXMLParentNode)

		Me.BaseToXML(oXMLParentNode)
		' All values are stored as text: Booleans as "True" or "False", and integers in their
		' default ToString form.
		XMLUtil.SaveAttribute(oXMLParentNode, "Success", Me.Success.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "Reason", Me.Reason)
		XMLUtil.SaveAttribute(oXMLParentNode, "Volume", Me.Volume.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "LimitTicks", Me.LimitTicks.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "StopTicks", Me.StopTicks.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "TimeType", Me.TimeType.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "PriceType", Me.PriceType.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "ExchangeOrderID", Me.ExchangeOrderID)
		XMLUtil.SaveAttribute(oXMLParentNode, "Duration", Me.Duration.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "WorkingVolume", Me.WorkingVolume.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "TotalFillVolume", Me.TotalFillVolume.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "MaxShow", Me.MaxShow.ToString)

		Return oXMLParentNode.OuterXml
	End Function

End Class

''' <summary>
''' Trade report built on the exchange order update base. It carries volume and price in ticks,
''' residual volume, the trade id, both contra parties, the trade date and a possible-duplicate
''' flag.
''' </summary>
Public Class MsgExOrderUpdateTrade
	Inherits MsgExOrderUpdateBase
	Const mciMessageVersion As Short = 1

	Public Volume As Integer
	Public Ticks As Integer
	Public ResidualVolume As Integer
	Public ExchangeTradeID As String
	Public ContraTrader As String
	Public ContraBroker As String
	Public TradeDate As Date
	Public PossibleDuplicate As Boolean

	Public Sub New() 'Send
		MyBase.New(MessageType.ExOrderUpdateTrade, mciMessageVersion)
	End Sub

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte) 'Receive
		MyBase.New(MessageType.ExOrderUpdateTrade, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	''' <summary>
	''' Ticks, ResidualVolume and TradeDate keep their type defaults of 0 and the minimum Date.
	''' Unlike the submission message, Volume starts at 0 rather than -1.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		BaseInitMessageData()
		Me.Volume = 0
		Me.ExchangeTradeID = ""
		Me.ContraTrader = ""
		Me.ContraBroker = ""
		Me.PossibleDuplicate = False
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oStream As New MemoryStream
		Dim oWriter As New BinaryWriter(oStream, System.Text.Encoding.UTF8)

		Me.BaseBuildMessageBytes(oWriter)

		oWriter.Write(Me.Volume)
		oWriter.Write(Me.Ticks)
		oWriter.Write(Me.ResidualVolume)
		oWriter.Write(IfNull(Me.ExchangeTradeID, ""))
		oWriter.Write(IfNull(Me.ContraTrader, ""))
		oWriter.Write(IfNull(Me.ContraBroker, ""))
		' The date travels as its Int64 tick count in 100-nanosecond units. Parsing rebuilds it
		' with New Date(ticks), which preserves the value, but its Kind comes back Unspecified.
		oWriter.Write(Me.TradeDate.Ticks)
		oWriter.Write(Me.PossibleDuplicate)

		Return oStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim oStream As New MemoryStream(pbData)
		Dim oReader As New BinaryReader(oStream, System.Text.Encoding.UTF8)

		Me.BaseParseMessageBytes(oReader)

		Me.Volume = oReader.ReadInt32
		Me.Ticks = oReader.ReadInt32
		Me.ResidualVolume = oReader.ReadInt32
		Me.ExchangeTradeID = oReader.ReadString
		Me.ContraTrader = oReader.ReadString
		Me.ContraBroker = oReader.ReadString
		' Eight bytes become a Date again; a TradeDate left at its default round-trips as tick
		' count 0.
		Me.TradeDate = New Date(oReader.ReadInt64)
		Me.PossibleDuplicate = oReader.ReadBoolean
	End Sub

	Protected Overrides Function BuildMessageXML() As String

		Dim oXMLDocument As New XmlDocument
		Dim oXMLParentNode As XmlNode
		oXMLParentNode = oXMLDocument.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
		oXMLDocument.AppendChild(oXMLParentNode)

		Me.BaseToXML(oXMLParentNode)
		XMLUtil.SaveAttribute(oXMLParentNode, "Volume", Me.Volume.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "Ticks", Me.Ticks.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "ResidualVolume", Me.ResidualVolume.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "ExchangeTradeID", Me.ExchangeTradeID)
		XMLUtil.SaveAttribute(oXMLParentNode, "ContraTrader", Me.ContraTrader)
		XMLUtil.SaveAttribute(oXMLParentNode, "ContraBroker", Me.ContraBroker)
		' Date.ToString uses the current culture, so the same TradeDate can render differently on
		' different machines. Only the binary form is culture-independent.
		XMLUtil.SaveAttribute(oXMLParentNode, "TradeDate", Me.TradeDate.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "PossibleDuplicate", Me.PossibleDuplicate.ToString)

		Return oXMLParentNode.OuterXml
	End Function

End Class

''' <summary>
''' Per-leg trade report that adds LegIndex and ImplyTradeDetails. Its binary order differs from
''' MsgExOrderUpdateTrade, with ResidualVolume and TradeDate placed after the two flags, so the two
''' layouts cannot be swapped for each other.
''' </summary>
Public Class MsgExOrderUpdateTradeLeg
	Inherits MsgExOrderUpdateBase
	Const mciMessageVersion As Short = 1

	Public LegIndex As Integer
	Public Volume As Integer
	Public Ticks As Integer
	Public ExchangeTradeID As String
	Public ContraTrader As String
	Public ContraBroker As String
	Public PossibleDuplicate As Boolean
	Public ImplyTradeDetails As Boolean
	Public ResidualVolume As Integer
	Public TradeDate As Date

	Public Sub New() 'Send
		MyBase.New(MessageType.ExOrderUpdateTradeLeg, mciMessageVersion)
	End Sub

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte) 'Receive
		MyBase.New(MessageType.ExOrderUpdateTradeLeg, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()
		BaseInitMessageData()
		Me.ExchangeTradeID = ""
		Me.ContraTrader = ""
		Me.ContraBroker = ""
		Me.PossibleDuplicate = False
		Me.ImplyTradeDetails = False
		' ResidualVolume defaults to -1 here, whereas MsgExOrderUpdateTrade defaults it to 0.
		' LegIndex, Volume and Ticks stay at 0.
		Me.ResidualVolume = -1
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oStream As New MemoryStream
		Dim oWriter As New BinaryWriter(oStream, System.Text.Encoding.UTF8)

		Me.BaseBuildMessageBytes(oWriter)

		' Layout after the base: three Int32s (12 bytes), three length-prefixed strings, two
		' one-byte Booleans, one Int32, then the 8-byte date tick count.
		oWriter.Write(Me.LegIndex)
		oWriter.Write(Me.Volume)
		oWriter.Write(Me.Ticks)
		oWriter.Write(IfNull(Me.ExchangeTradeID, ""))
		oWriter.Write(IfNull(Me.ContraTrader, ""))
		oWriter.Write(IfNull(Me.ContraBroker, ""))
		oWriter.Write(Me.PossibleDuplicate)
		oWriter.Write(Me.ImplyTradeDetails)
		oWriter.Write(Me.ResidualVolume)
		oWriter.Write(Me.TradeDate.Ticks)

		Return oStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim oStream As New MemoryStream(pbData)
		Dim oReader As New BinaryReader(oStream, System.Text.Encoding.UTF8)

		Me.BaseParseMessageBytes(oReader)

		Me.LegIndex = oReader.ReadInt32
		Me.Volume = oReader.ReadInt32
		Me.Ticks = oReader.ReadInt32
		Me.ExchangeTradeID = oReader.ReadString
		Me.ContraTrader = oReader.ReadString
		Me.ContraBroker = oReader.ReadString
		Me.PossibleDuplicate = oReader.ReadBoolean
		Me.ImplyTradeDetails = oReader.ReadBoolean
		Me.ResidualVolume = oReader.ReadInt32
		Me.TradeDate = New Date(oReader.ReadInt64)
	End Sub

	Protected Overrides Function BuildMessageXML() As String

		Dim oXMLDocument As New XmlDocument
		Dim oXMLParentNode As XmlNode
		oXMLParentNode = oXMLDocument.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
		oXMLDocument.AppendChild(oXMLParentNode)

		Me.BaseToXML(oXMLParentNode)
		XMLUtil.SaveAttribute(oXMLParentNode, "LegIndex", Me.LegIndex.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "Volume", Me.Volume.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "Ticks", Me.Ticks.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "ResidualVolume", Me.ResidualVolume.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "ExchangeTradeID", Me.ExchangeTradeID)
		XMLUtil.SaveAttribute(oXMLParentNode, "ContraTrader", Me.ContraTrader)
		XMLUtil.SaveAttribute(oXMLParentNode, "ContraBroker", Me.ContraBroker)
		XMLUtil.SaveAttribute(oXMLParentNode, "TradeDate", Me.TradeDate.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "PossibleDuplicate", Me.PossibleDuplicate.ToString)
		' The XML lists ResidualVolume and TradeDate earlier than the binary form does. Only the
		' binary order has to match between writer and reader.
		XMLUtil.SaveAttribute(oXMLParentNode, "ImplyTradeDetails", Me.ImplyTradeDetails.ToString)

		Return oXMLParentNode.OuterXml
	End Function

End Class

''' <summary>
''' Pit trade record with account, exchange and market ids, the user, session, application and
''' server that entered it, a unique id, and the price in ticks, volume, exchange trade id and time.
''' It derives directly from Message, and its byte methods call no base serializer.
''' </summary>
Public Class MsgOrderAddPitTrade
	Inherits Message
	Const mciMessageVersion As Short = 1

	Public Sub New() 'Send
		MyBase.New(MessageType.OrderAddPitTrade, MessageCategory.Order, mciMessageVersion)

	End Sub

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte) 'Receive
		MyBase.New(MessageType.OrderAddPitTrade, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData,
		 True, False)
	End Sub

	Public AccountID As String
	Public ExchangeID As String
	Public MarketID As String
	Public UserID As String
	Public UserName As String
	Public UserAddress As String
	Public SessionID As String
	Public AppID As String
	Public AppName As String
	Public UserRoles As String
	Public UserSvr As String
	Public UniqueID As String
	Public Ticks As Integer
	Public Volume As Integer
	Public ExchangeTradeID As String
	Public Time As Date


	''' <summary>
	''' Only the strings are reset here; Ticks and Volume stay at 0, and Time stays at the minimum
	''' Date.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		Me.AccountID = ""
		Me.ExchangeID = ""
		Me.MarketID = ""
		Me.UserID = ""
		Me.UserName = ""
		Me.UserAddress = ""
		Me.SessionID = ""
		Me.AppID = ""
		Me.AppName = ""
		Me.UserRoles = ""
		Me.UserSvr = ""
		Me.UniqueID = ""
		Me.ExchangeTradeID = ""
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oStream As New MemoryStream
		Dim oWriter As New BinaryWriter(oStream, System.Text.Encoding.UTF8)

		' Each string written with WriteShortString is read back with ReadShortString at the same
		' position in ParseMessageBytes. That pairing and order must be kept field by field.
		WriteShortString(oWriter, Me.AccountID)
		WriteShortString(oWriter, Me.ExchangeID)
		WriteShortString(oWriter, Me.MarketID)
		WriteShortString(oWriter, Me.UserID)
		WriteShortString(oWriter, Me.UserName)
		WriteShortString(oWriter, Me.UserAddress)
		WriteShortString(oWriter, Me.SessionID)
		WriteShortString(oWriter, Me.AppID)
		WriteShortString(oWriter, Me.AppName)
		' UserRoles is the only field that uses BinaryWriter's own length-prefixed string format
		' instead of WriteShortString, and ParseMessageBytes reads it with ReadString to match.
		' Changing one side without the other would misalign every later field.
		oWriter.Write(Me.UserRoles)
		WriteShortString(oWriter, Me.UserSvr)
		WriteShortString(oWriter, Me.UniqueID)
		' These write this instance's Ticks and Volume fields as 4-byte integers.
		oWriter.Write(Ticks)
		oWriter.Write(Volume)
		WriteShortString(oWriter, Me.ExchangeTradeID)
		oWriter.Write(Me.Time.Ticks)

		Return oStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim oStream As New MemoryStream(pbData)
		Dim oReader As New BinaryReader(oStream, System.Text.Encoding.UTF8)

		Me.AccountID = ReadShortString(oReader)
		Me.ExchangeID = ReadShortString(oReader)
		Me.MarketID = ReadShortString(oReader)
		Me.UserID = ReadShortString(oReader)
		Me.UserName = ReadShortString(oReader)
		Me.UserAddress = ReadShortString(oReader)
		Me.SessionID = ReadShortString(oReader)
		Me.AppID = ReadShortString(oReader)
		Me.AppName = ReadShortString(oReader)
		Me.UserRoles = oReader.ReadString
		Me.UserSvr = ReadShortString(oReader)
		Me.UniqueID = ReadShortString(oReader)
		Me.Ticks = oReader.ReadInt32
		Me.Volume = oReader.ReadInt32
		Me.ExchangeTradeID = ReadShortString(oReader)
		Me.Time = New Date(oReader.ReadInt64)
	End Sub

	Protected Overrides Function BuildMessageXML() As String

		Dim oXMLDocument As New XmlDocument
		Dim oXMLParentNode As XmlNode
		oXMLParentNode = oXMLDocument.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
		oXMLDocument.AppendChild(oXMLParentNode)

		' MarketID is emitted before ExchangeID here, the reverse of the binary order. This only
		' changes the attribute order in the XML text.
		XMLUtil.SaveAttribute(oXMLParentNode, "AccountID", Me.AccountID)
		XMLUtil.SaveAttribute(oXMLParentNode, "MarketID", Me.MarketID)
		XMLUtil.SaveAttribute(oXMLParentNode, "ExchangeID", Me.ExchangeID)
		XMLUtil.SaveAttribute(oXMLParentNode, "UserID", Me.UserID)
		XMLUtil.SaveAttribute(oXMLParentNode, "UserName", Me.UserName)
		XMLUtil.SaveAttribute(oXMLParentNode, "UserAddress", Me.UserAddress)
		XMLUtil.SaveAttribute(oXMLParentNode, "SessionID", Me.SessionID)
		XMLUtil.SaveAttribute(oXMLParentNode, "AppID", Me.AppID)
		XMLUtil.SaveAttribute(oXMLParentNode, "AppName", Me.AppName)
		XMLUtil.SaveAttribute(oXMLParentNode, "UserRoles", Me.UserRoles)
		XMLUtil.SaveAttribute(oXMLParentNode, "UserSvr", Me.UserSvr)
		XMLUtil.SaveAttribute(oXMLParentNode, "UniqueID", Me.UniqueID)
		XMLUtil.SaveAttribute(oXMLParentNode, "Ticks", Me.Ticks.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "Volume", Me.Volume.ToString)
		XMLUtil.SaveAttribute(oXMLParentNode, "ExchangeTradeID", Me.ExchangeTradeID)
		XMLUtil.SaveAttribute(oXMLParentNode, "Time", Me.Time.ToString)


		Return oXMLParentNode.OuterXml
	End Function

End Class

''' <summary>
''' Sends a wrapped MsgOrderHistory2 under the OrderHistory type as a single flat record: three
''' header strings, an item count, then each item's fields inline. BuildMessageXML defers entirely
''' to the wrapped object.
''' </summary>
<Obsolete("This class not needed when 4.0.10 is minimum version.")>
Public Class MsgOrderHistory
	Inherits Message

	Const mciMessageVersion As Short = 1
	''' <summary>
	''' Both BuildMessageBytes and BuildMessageXML dereference this field. It must therefore be set,
	''' through the poHistory constructor or by ParseMessageBytes, before either of them runs.
	''' </summary>
	Public History As MsgOrderHistory2

	Public Sub New() 'Send
		MyBase.New(MessageType.OrderHistory, MessageCategory.Order, mciMessageVersion)
	End Sub

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte) 'Receive
		MyBase.New(MessageType.OrderHistory, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData,
		 True, False)
	End Sub

	''' <summary>
	''' The history is stored by reference, so any changes made to poHistory after construction
	''' appear when the bytes are built.
	''' </summary>
	Public Sub New(ByVal poHistory As MsgOrderHistory2) 'Send
		MyBase.New(MessageType.OrderHistory, MessageCategory.Order, mciMessageVersion)
		Me.History = poHistory
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oStream As New MemoryStream
		Dim oWriter As New BinaryWriter(oStream, System.Text.Encoding.UTF8)

		oWriter.Write(IfNull(Me.History.UniqueID, ""))
		oWriter.Write(IfNull(Me.History.MarketID, ""))
		oWriter.Write(IfNull(Me.History.AccountID, ""))

		' The item count comes before the items so ParseMessageBytes knows how many records to
		' read. With zero items, only the three header strings and the count are written.
		oWriter.Write(Me.History.Count)
		For liIndex As Integer = 0 To Me.History.Count - 1
			' Each element is cast to MsgOrderHistoryItem2, and an element of any other type
			' throws InvalidCastException, which stops the build.
			Dim oItem As MsgOrderHistoryItem2 = CType(Me.History(liIndex), MsgOrderHistoryItem2)
			' Within each item, dates are 8-byte tick counts, enums are Int32 and strings are
			' length-prefixed. This order is the record layout and must match the reads in
			' ParseMessageBytes field for field.
			oWriter.Write(oItem.Time.Ticks)
			oWriter.Write(oItem.ExchangeTime.Ticks)
			oWriter.Write(CType(oItem.Change, Int32))
			oWriter.Write(CType(oItem.Status, Int32))
			oWriter.Write(IfNull(oItem.StatusDetail, ""))
			oWriter.Write(CType(oItem.ResponsePending, Int32))
			oWriter.Write(IfNull(oItem.ExchangeOrderID, ""))
			oWriter.Write(oItem.TradeDate.Ticks)
			oWriter.Write(IfNull(oItem.ExchangeID, ""))
			oWriter.Write(IfNull(oItem.ExchangeLoginID, ""))
			oWriter.Write(IfNull(oItem.UserID, ""))
			oWriter.Write(IfNull(oItem.Username, ""))
			oWriter.Write(IfNull(oItem.UserAddress, ""))
			oWriter.Write(CType(oItem.PriceType, Int32))
			oWriter.Write(CType(oItem.TimeType, Int32))
			oWriter.Write(oItem.CurrentVolume)
			oWriter.Write(oItem.CurrentLimitTicks)
			oWriter.Write(oItem.CurrentStopTicks)
			oWriter.Write(oItem.NewVolume)
			oWriter.Write(oItem.NewLimitTicks)
			oWriter.Write(oItem.NewStopTicks)
			oWriter.Write(IfNull(oItem.Tag, ""))
			oWriter.Write(oItem.TotalFillVolume)
			oWriter.Write(oItem.WorkingVolume)
			oWriter.Write(oItem.SequenceOrder)
			oWriter.Write(IfNull(oItem.SessionID, ""))
			oWriter.Write(IfNull(oItem.AppID, ""))
			oWriter.Write(IfNull(oItem.AppName, ""))
			oWriter.Write(IfNull(oItem.ExecutingLoginID, ""))
			oWriter.Write(IfNull(oItem.ExchangeSvr, ""))
			oWriter.Write(IfNull(oItem.AccountSvr, ""))
			oWriter.Write(IfNull(oItem.UserSvr, ""))
			' Convert.ToInt32 on the enum yields the same underlying value as the CType casts used
			' for the other enums, and the reader decodes it the same way.
			oWriter.Write(Convert.ToInt32(oItem.ActivationType))
			oWriter.Write(IfNull(oItem.ActivationValue, ""))
			oWriter.Write(oItem.TrailTicks)
			oWriter.Write(oItem.CurrentMaxShow)
			oWriter.Write(oItem.NewMaxShow)
		Next

		Return oStream.ToArray
	End Function

	''' <summary>
	''' Reads this layout into a new wrapped MsgOrderHistory2, one MsgOrderHistoryItem2 per entry.
	''' </summary>
	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim oStream As New MemoryStream(pbData)
		Dim oReader As New BinaryReader(oStream, System.Text.Encoding.UTF8)
		Dim iCount As Integer

		' A fresh MsgOrderHistory2 replaces any previous one, so parsing never appends to an
		' existing history.
		Me.History = New MsgOrderHistory2
		' These header strings are read with ReadString, matching the plain Write calls in
		' BuildMessageBytes, not the ReadShortString used by MsgOrderHistory2 for its own bytes.
		' No uppercasing happens on this path.
		Me.History.UniqueID = oReader.ReadString
		Me.History.MarketID = oReader.ReadString
		Me.History.AccountID = oReader.ReadString

		' The loop runs iCount times, so a count of 0 or any negative value reads no items.
		iCount = oReader.ReadInt32
		For liIndex As Integer = 0 To iCount - 1
			Dim oItem As New MsgOrderHistoryItem2
			oItem.Time = New Date(oReader.ReadInt64)
			oItem.ExchangeTime = New Date(oReader.ReadInt64)
			oItem.Change = CType(oReader.ReadInt32, OrderChange)
			oItem.Status = CType(oReader.ReadInt32, OrderStatus)
			oItem.StatusDetail = oReader.ReadString
			oItem.ResponsePending = CType(oReader.ReadInt32, ResponsePending)
			oItem.ExchangeOrderID = oReader.ReadString
			oItem.TradeDate = New Date(oReader.ReadInt64)
			oItem.ExchangeID = oReader.ReadString
			oItem.ExchangeLoginID = oReader.ReadString
			oItem.UserID = oReader.ReadString
			oItem.Username = oReader.ReadString
			oItem.UserAddress = oReader.ReadString
			oItem.PriceType = CType(oReader.ReadInt32, PriceType)
			oItem.TimeType = CType(oReader.ReadInt32, TimeType)
			oItem.CurrentVolume = oReader.ReadInt32
			oItem.CurrentLimitTicks = oReader.ReadInt32
			oItem.CurrentStopTicks = oReader.ReadInt32
			oItem.NewVolume = oReader.ReadInt32
			oItem.NewLimitTicks = oReader.ReadInt32
			oItem.NewStopTicks = oReader.ReadInt32
			oItem.Tag = oReader.ReadString
			oItem.TotalFillVolume = oReader.ReadInt32
			oItem.WorkingVolume = oReader.ReadInt32
			oItem.SequenceOrder = oReader.ReadInt32
			oItem.SessionID = oReader.ReadString
			oItem.AppID = oReader.ReadString
			oItem.AppName = oReader.ReadString
			oItem.ExecutingLoginID = oReader.ReadString
			oItem.ExchangeSvr = oReader.ReadString
			oItem.AccountSvr = oReader.ReadString
			oItem.UserSvr = oReader.ReadString
			oItem.ActivationType = CType(oReader.ReadInt32, ActivationType)
			oItem.ActivationValue = oReader.ReadString
			oItem.TrailTicks = oReader.ReadInt32
			oItem.CurrentMaxShow = oReader.ReadInt32
			oItem.NewMaxShow = oReader.ReadInt32
			' Items are appended in wire order, so the history keeps the sender's sequence.
			Me.History.Add(oItem)
		Next
	End Sub

	Protected Overrides Function BuildMessageXML() As String

		' The XML comes entirely from the wrapped history's ToXML, with nothing added by this
		' wrapper.
		Return Me.History.ToXML

	End Function



End Class

''' <summary>
''' Order history held as a MessageArray of items plus three header ids. The header is written first
''' and the base then writes the items; parsing reads them in that same order.
''' </summary>
Public Class MsgOrderHistory2
	Inherits MessageArray

	Public MarketID As String
	Public AccountID As String
	Public UniqueID As String

	Public Sub New() 'Send
		MyBase.New(MessageType.OrderHistory2, MessageCategory.Order)
	End Sub

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte) 'Receive
		MyBase.New(MessageType.OrderHistory2, MessageCategory.Order, piMessageVersion, pbData)
	End Sub

	''' <summary>
	''' Resets the base array state first, then blanks the header ids.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		Me.BaseInitMessageData()

		Me.MarketID = ""
		Me.AccountID = ""
		Me.UniqueID = ""
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oStream As New MemoryStream
		Dim oWriter As New BinaryWriter(oStream, System.Text.Encoding.UTF8)

		' The header strings come before the base's item bytes. If this order were reversed
		' relative to ParseMessageBytes, the reader would take item data as header text.
		WriteShortString(oWriter, Me.UniqueID)
		WriteShortString(oWriter, Me.MarketID)
		WriteShortString(oWriter, Me.AccountID)

		Me.BaseBuildMessageBytes(oWriter)

		Return oStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim oStream As New MemoryStream(pbData)
		Dim oReader As New BinaryReader(oStream, System.Text.Encoding.UTF8)

		' UniqueID and AccountID are uppercased on receipt, but MarketID is kept as sent. For
		' example, an account id "ab12" is read back as "AB12", while a market id keeps its case.
		Me.UniqueID = UCase(ReadShortString(oReader))
		Me.MarketID = ReadShortString(oReader)
		Me.AccountID = UCase(ReadShortString(oReader))
		Me.BaseParseMessageBytes(oReader)
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim oXMLDocument As New XmlDocument
		Dim oXMLParentNode As XmlNode
		oXMLParentNode = oXMLDocument.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
		oXMLDocument.AppendChild(oXMLParentNode)

		XMLUtil.SaveAttribute(oXMLParentNode, "UniqueID", Me.UniqueID)
		XMLUtil.SaveAttribute(oXMLParentNode, "MarketID", Me.MarketID)
		XMLUtil.SaveAttribute(oXMLParentNode, "AccountID", Me.AccountID)

		' ListToXML adds the items under the same element, after the three header attributes.
		Me.ListToXML(oXMLParentNode)

		Return oXMLParentNode.OuterXml
	End Function


End Class
