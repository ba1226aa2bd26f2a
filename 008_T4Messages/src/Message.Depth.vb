' Defines the binary and XML forms of market depth, order, settlement, market update, fill, pull
' and revise messages, each a subclass of Message. Every class has a parameterless constructor for
' building an outgoing message at its latest version and a constructor taking a version and a byte
' payload for received data, and overrides InitMessageData, BuildMessageBytes, ParseMessageBytes
' and BuildMessageXML. BuildMessageBytes writes fields with a UTF-8 BinaryWriter, and
' ParseMessageBytes must read them back in exactly the same order and types. BuildMessageXML
' returns a single element named after MessageType, with the fields as attributes.
Option Explicit On
Option Strict On

'''<summary>
''' Provides the current market depth at the point in time.
''' Includes both Bids and Offers.
''' </summary>
Public Class MsgDUMMYMarketDepth
	Inherits Message

	''' <summary>
	''' The version sent with locally built messages; the payload constructor passes it alongside
	''' the caller's version. Any change to the byte layout below needs a new value here and a
	''' matching version check in ParseMessageBytes.
	''' </summary>
	Private Const mciMessageVersion As Int16 = 1 ' This is the latest version

	Public MarketID As String
	''' <summary>
	''' Local DateTime ticks (100-nanosecond units) taken from Now in InitMessageData and carried on
	''' the wire as Int64.
	''' </summary>
	Public Time As Long

	Public Sub New()
		MyBase.New(MessageType.DUMMYMarketDepth, MessageCategory.Depth, mciMessageVersion)
	End Sub

	''' <summary>
	''' Used for received data: the caller supplies the version and raw payload, and the class adds
	''' its own latest version.
	''' </summary>
	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
		MyBase.New(MessageType.DUMMYMarketDepth, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub

	Private moBids As DepthList
	''' <summary>
	''' Bids sort highest tick first and Offers lowest tick first, so index 0 of each list is the
	''' best price on that side.
	''' </summary>
	Public ReadOnly Property Bids() As DepthList
		Get
			Return moBids
		End Get
	End Property

	Private moOffers As DepthList
	Public ReadOnly Property Offers() As DepthList
		Get
			Return moOffers
		End Get
	End Property

	''' <summary>
	''' Both sides start empty, and Time is stamped with the creation time.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		MarketID = ""
		moBids = New DepthList(Me, BuySell.Buy)
		moOffers = New DepthList(Me, BuySell.Sell)
		Time = Now.Ticks
	End Sub

	''' <summary>
	''' Payload layout: MarketID as a length-prefixed UTF-8 string, then the bid count and a (ticks,
	''' volume) Int32 pair for each bid, then the same for offers, then Time as Int64.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMemoryStream As New System.IO.MemoryStream
		Dim loWriter As New System.IO.BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8)

		' BinaryWriter.Write(String) throws on Nothing, so a missing MarketID is sent as an empty
		' string.
		loWriter.Write(Message.IfNull(MarketID, ""))
		moBids.BuildMessageBytes(loWriter)
		moOffers.BuildMessageBytes(loWriter)
		loWriter.Write(Me.Time)
		Return loMemoryStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim loMemoryStream As New System.IO.MemoryStream(pbData)
		Dim loReader As New System.IO.BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)

		' Fresh lists mean parsed levels replace any existing ones; re-adding a tick already in a
		' list would throw.
		moBids = New DepthList(Me, BuySell.Buy)
		moOffers = New DepthList(Me, BuySell.Sell)
		'	Market
		MarketID = loReader.ReadString
		moBids.ParseMessageBytes(loReader)
		moOffers.ParseMessageBytes(loReader)
		Time = loReader.ReadInt64
	End Sub

	''' <summary>
	''' Both sides become child elements named DepthList with no side marker, so readers can tell
	''' bids from offers only by their order: bids come first.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As New System.Xml.XmlDocument
		Dim loRoot As System.Xml.XmlNode

		loRoot = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
		loDoc.AppendChild(loRoot)
		XMLUtil.SaveAttribute(loRoot, "MarketID", MarketID)
		XMLUtil.SaveAttribute(loRoot, "Time", Time.ToString)
		moBids.BuildMessageXML(loRoot)
		moOffers.BuildMessageXML(loRoot)
		Return loRoot.OuterXml
	End Function

	''' <summary>
	''' One immutable price level; only code in this assembly can create one.
	''' </summary>
	Public Class DepthItem
		Public ReadOnly Ticks As Int32
		Public ReadOnly Volume As Int32
		Friend Sub New(ByVal piTicks As Int32, ByVal piVolume As Int32)
			Me.Ticks = piTicks
			Me.Volume = piVolume
		End Sub
	End Class

	''' <summary>
	''' Wraps a SortedList keyed by the Int32 tick price, so each price appears at most once per
	''' side and iteration always follows the side's sort order.
	''' </summary>
	Public Class DepthList
		Private moSL As SortedList
		Private moMessage As Message

		Friend Sub New(ByVal poMessage As Message, ByVal penBuySell As BuySell)
			moMessage = poMessage
			If penBuySell = BuySell.Buy Then
				' Bids use the reversing comparer; offers use the default ascending order of the
				' Int32 keys.
				moSL = New SortedList(New CompareBids)
			Else
				moSL = New SortedList
			End If
		End Sub

		Private Class CompareBids
			Implements System.Collections.IComparer

			''' <summary>
			''' Returns y minus x, which reverses the natural order: Compare(100, 101) gives 1, so
			''' 101 sorts before 100 and the bid list reads 101, 100, 99.
			''' </summary>
			Public Function Compare(x As Object, y As Object) As Int32 Implements IComparer.Compare
				Return Convert.ToInt32(y) - Convert.ToInt32(x)
			End Function

		End Class

		''' <summary>
		''' A price that is already present makes SortedList throw ArgumentException; volumes at the
		''' same tick are neither replaced nor summed.
		''' </summary>
		Public Sub Add(ByVal piTicks As Int32, ByVal piVolume As Int32)
			moSL.Add(piTicks, New DepthItem(piTicks, piVolume))
		End Sub

		''' <summary>
		''' Index 0 is the best price. Any index outside 0 to Count minus 1 returns Nothing instead
		''' of throwing.
		''' </summary>
		Public Function GetByIndex(ByVal index As Integer) As DepthItem
			Try
				Return DirectCast(moSL.GetByIndex(index), DepthItem)
			Catch ex As Exception
				Return Nothing
			End Try
		End Function

		''' <summary>
		''' The non-generic SortedList indexer yields Nothing for an absent key, so an unknown tick
		''' returns Nothing.
		''' </summary>
		Public Function GetByTicks(ByVal piTicks As Int32) As DepthItem
			Return DirectCast(moSL.Item(piTicks), DepthItem)
		End Function

		Public ReadOnly Property Count() As Int32
			Get
				Return moSL.Count
			End Get
		End Property

		Public Function GetEnumerator() As System.Collections.IEnumerator
			' Yields DepthItem values in sort order rather than the tick keys.
			Return moSL.Values.GetEnumerator
		End Function

		''' <summary>
		''' Writes the count, then one (ticks, volume) pair per level in sort order, so bids go out
		''' descending and offers ascending.
		''' </summary>
		Friend Sub BuildMessageBytes(ByVal poWriter As System.IO.BinaryWriter)
			Dim loDepth As DepthItem

			poWriter.Write(moSL.Count)
			For Each loDepth In moSL.Values
				poWriter.Write(loDepth.Ticks)
				poWriter.Write(loDepth.Volume)
			Next
		End Sub

		Friend Sub ParseMessageBytes(ByVal poReader As System.IO.BinaryReader)
			Dim liCount As Int32
			Dim liIndex As Int32
			Dim liTicks As Int32
			Dim liVolume As Int32

			liCount = poReader.ReadInt32
			' A count of zero or less runs no iterations and leaves the list empty. Levels go back
			' through SortedList.Add, so order is rebuilt from the keys whatever the order on the
			' wire, and a repeated tick throws.
			For liIndex = 0 To liCount - 1
				liTicks = poReader.ReadInt32
				liVolume = poReader.ReadInt32
				moSL.Add(liTicks, New DepthItem(liTicks, liVolume))
			Next
		End Sub

		''' <summary>
		''' Adds one DepthList element with a Count attribute under the given node, and one Item
		''' element per level in sort order.
		''' </summary>
		Friend Sub BuildMessageXML(ByVal poNode As System.Xml.XmlNode)
			Dim loNode As System.Xml.XmlNode
			Dim loDepthNode As System.Xml.XmlNode
			Dim loDepthItem As DepthItem

			loDepthNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "DepthList", "")
			poNode.AppendChild(loDepthNode)
			XMLUtil.SaveAttribute(loDepthNode, "Count", moSL.Count.ToString)
			For Each loDepthItem In moSL.Values
				loNode = poNode.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Item", "")
				loDepthNode.AppendChild(loNode)
				XMLUtil.SaveAttribute(loNode, "Ticks", loDepthItem.Ticks.ToString)
				XMLUtil.SaveAttribute(loNode, "Volume", loDepthItem.Volume.ToString)
			Next
		End Sub

	End Class

End Class


''' <summary>
'''  Provides the latest order info, received from the Market Makers.
''' </summary>
Public Class MsgDUMMYMarketOrder
	Inherits Message

	Private Const mciMessageVersion As Int16 = 1 ' This is the latest version

	Public MarketID As String
	''' <summary>
	''' Held and sent as a plain Int32, so the XML shows the number rather than a side name.
	''' </summary>
	Public BuySell As Int32
	Public Ticks As Int32				' price
	Public Volume As Int32
	Public Time As Long

	Public Sub New()
		MyBase.New(MessageType.DUMMYMarketOrder, MessageCategory.Depth, mciMessageVersion)
	End Sub

	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
		MyBase.New(MessageType.DUMMYMarketOrder, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub

	''' <summary>
	''' Only MarketID and Time get defaults; BuySell, Ticks and Volume stay 0 until the caller sets
	''' them.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		MarketID = ""
		Me.Time = Now.Ticks
	End Sub

	''' <summary>
	''' Payload layout: MarketID string, then BuySell, Ticks and Volume as Int32, then Time as
	''' Int64.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMemoryStream As New System.IO.MemoryStream
		Dim loWriter As New System.IO.BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8)

		loWriter.Write(Message.IfNull(MarketID, ""))
		loWriter.Write(Me.BuySell)
		loWriter.Write(Me.Ticks)
		loWriter.Write(Me.Volume)
		loWriter.Write(Me.Time)
		Return loMemoryStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim loMemoryStream As New System.IO.MemoryStream(pbData)
		Dim loReader As New System.IO.BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)

		MarketID = loReader.ReadString
		Me.BuySell = loReader.ReadInt32
		Me.Ticks = loReader.ReadInt32
		Me.Volume = loReader.ReadInt32
		Me.Time = loReader.ReadInt64
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As New System.Xml.XmlDocument
		Dim loRoot As System.Xml.XmlNode

		loRoot = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
		loDoc.AppendChild(loRoot)
		XMLUtil.SaveAttribute(loRoot, "MarketID", MarketID)
		XMLUtil.SaveAttribute(loRoot, "BuySell", Me.BuySell.ToString)
		XMLUtil.SaveAttribute(loRoot, "Ticks", Me.Ticks.ToString)
		XMLUtil.SaveAttribute(loRoot, "Volume", Me.Volume.ToString)
		XMLUtil.SaveAttribute(loRoot, "Time", Me.Time.ToString)
		Return loRoot.OuterXml
	End Function
End Class


''' <summary>
''' This message is sent when the system calculates a theoretical
''' opening price. It should be shown in the various screens to
''' help the traders in understanding where the market will open.
''' </summary>
''' <remarks>
''' Generated each time we change Market State to Pre-Open or
''' when the Price goes outside the auction band.
''' </remarks>
Public Class MsgDUMMYMarketSettlement
	Inherits Message

	''' <summary>
	''' Version 2 appends HighLimit and LowLimit after Time; ParseMessageBytes uses MessageVersion
	''' to decide whether to read them.
	''' </summary>
	Private Const mciMessageVersion As Int16 = 2 ' This is the latest version

	Public MarketID As String
	Public Ticks As Int32				' price
	Public Time As Long
	''' <summary>
	''' Both limits are 0 when the payload came from a version 1 sender.
	''' </summary>
	Public HighLimit As Int32
	Public LowLimit As Int32

	Public Sub New()
		MyBase.New(MessageType.DUMMYMarketSettlement, MessageCategory.Depth, mciMessageVersion)
	End Sub

	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
		MyBase.New(MessageType.DUMMYMarketSettlement, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub

	Protected Overrides Sub InitMessageData()
		MarketID = ""
		Time = Now.Ticks
	End Sub

	''' <summary>
	''' Always writes the version 2 layout: MarketID, Ticks, Time, then HighLimit and LowLimit. New
	''' fields must follow LowLimit and be read under a new version check, or older payloads would
	''' be misread.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMemoryStream As New System.IO.MemoryStream
		Dim loWriter As New System.IO.BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8)

		loWriter.Write(Message.IfNull(MarketID, ""))
		loWriter.Write(Me.Ticks)
		loWriter.Write(Me.Time)
		loWriter.Write(Me.HighLimit)
		loWriter.Write(Me.LowLimit)
		Return loMemoryStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim loMemoryStream As New System.IO.MemoryStream(pbData)
		Dim loReader As New System.IO.BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)

		MarketID = loReader.ReadString
		Me.Ticks = loReader.ReadInt32
		Me.Time = loReader.ReadInt64
		' Version 1 payloads end after Time, and reading further would run past the end of the
		' stream. For MessageVersion 1 both limits become 0; for 2 the next two Int32 values are
		' read as HighLimit then LowLimit.
		If MessageVersion > 1 Then
			Me.HighLimit = loReader.ReadInt32
			Me.LowLimit = loReader.ReadInt32
		Else
			Me.HighLimit = 0
			Me.LowLimit = 0
		End If
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As New System.Xml.XmlDocument
		Dim loRoot As System.Xml.XmlNode

		loRoot = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
		loDoc.AppendChild(loRoot)
		XMLUtil.SaveAttribute(loRoot, "MarketID", MarketID)
		XMLUtil.SaveAttribute(loRoot, "Ticks", Me.Ticks.ToString)
		XMLUtil.SaveAttribute(loRoot, "Time", Me.Time.ToString)
		XMLUtil.SaveAttribute(loRoot, "HighLimit", Me.HighLimit.ToString)
		XMLUtil.SaveAttribute(loRoot, "LowLimit", Me.LowLimit.ToString)
		Return loRoot.OuterXml
	End Function
End Class


''' <summary>
''' Provides the latest market info, including the price and volume
''' of the last trade.
''' </summary>
Public Class MsgDUMMYMarketUpdate
	Inherits Message

	Private Const mciMessageVersion As Int16 = 1 ' This is the latest version

	Public MarketID As String
	Public LastTradeTicks As Int32
	Public LastTradeVolume As Int32
	''' <summary>
	''' Sent as its Ticks value; New Date(ticks) on the receiving side gives a Date of Kind
	''' Unspecified, so a UTC or local marking does not carry over.
	''' </summary>
	Public LastTradeTime As Date
	Public TotalTradedVolume As Int32
	Public Time As Long

	Public Sub New()
		MyBase.New(MessageType.DUMMYMarketUpdate, MessageCategory.Depth, mciMessageVersion)
	End Sub

	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
		MyBase.New(MessageType.DUMMYMarketUpdate, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub

	Protected Overrides Sub InitMessageData()
		Me.MarketID = ""
		Me.Time = Now.Ticks
	End Sub

	''' <summary>
	''' Payload layout: MarketID string, LastTradeTicks and LastTradeVolume as Int32, LastTradeTime
	''' ticks as Int64, TotalTradedVolume as Int32, then Time as Int64.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMemoryStream As New System.IO.MemoryStream
		Dim loWriter As New System.IO.BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8)

		loWriter.Write(Message.IfNull(Me.MarketID, ""))
		loWriter.Write(Me.LastTradeTicks)
		loWriter.Write(Me.LastTradeVolume)
		loWriter.Write(Me.LastTradeTime.Ticks)
		loWriter.Write(Me.TotalTradedVolume)
		loWriter.Write(Me.Time)
		Return loMemoryStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim loMemoryStream As New System.IO.MemoryStream(pbData)
		Dim loReader As New System.IO.BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)

		Me.MarketID = loReader.ReadString
		Me.LastTradeTicks = loReader.ReadInt32
		Me.LastTradeVolume = loReader.ReadInt32
		' Rebuilds the Date from the tick count written by BuildMessageBytes.
		Me.LastTradeTime = New Date(loReader.ReadInt64)
		Me.TotalTradedVolume = loReader.ReadInt32
		Me.Time = loReader.ReadInt64
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As New System.Xml.XmlDocument
		Dim loRoot As System.Xml.XmlNode

		loRoot = loDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		loDoc.AppendChild(loRoot)
		XMLUtil.SaveAttribute(loRoot, "MarketID", Me.MarketID)
		XMLUtil.SaveAttribute(loRoot, "LastTradeTicks", Me.LastTradeTicks.ToString)
		XMLUtil.SaveAttribute(loRoot, "LastTradeVolume", Me.LastTradeVolume.ToString)
		' Date.ToString follows the current culture's format, unlike the exact tick count in the
		' binary form.
		XMLUtil.SaveAttribute(loRoot, "LastTradeTime", Me.LastTradeTime.ToString)
		XMLUtil.SaveAttribute(loRoot, "TotalTradedVolume", Me.TotalTradedVolume.ToString)
		XMLUtil.SaveAttribute(loRoot, "Time", Me.Time.ToString)
		Return loRoot.OuterXml
	End Function
End Class


''' <summary>
''' Provides details regarding a single fill of an order.
''' </summary>
Public Class MsgDUMMYOrderFill
	Inherits Message

	Private Const mciMessageVersion As Int16 = 1 ' This is the latest version

	Public OrderID As Int64
	Public Ticks As Int32
	Public Volume As Int32
	Public ResidualVolume As Int32
	Public TradeID As String
	Public Time As Long

	Public Sub New()
		MyBase.New(MessageType.DUMMYOrderFill, MessageCategory.Order, mciMessageVersion)
	End Sub

	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
		MyBase.New(MessageType.DUMMYOrderFill, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub

	Protected Overrides Sub InitMessageData()
		TradeID = ""
		Time = Now.Ticks
	End Sub

	''' <summary>
	''' Payload layout: OrderID as Int64 first (no MarketID in this message), then Ticks, Volume and
	''' ResidualVolume as Int32, TradeID as a string, then Time as Int64.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMemoryStream As New System.IO.MemoryStream
		Dim loWriter As New System.IO.BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8)

		loWriter.Write(Me.OrderID)
		loWriter.Write(Me.Ticks)
		loWriter.Write(Me.Volume)
		loWriter.Write(Me.ResidualVolume)
		loWriter.Write(Message.IfNull(Me.TradeID, ""))
		loWriter.Write(Me.Time)
		Return loMemoryStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim loMemoryStream As New System.IO.MemoryStream(pbData)
		Dim loReader As New System.IO.BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)

		Me.OrderID = loReader.ReadInt64
		Me.Ticks = loReader.ReadInt32
		Me.Volume = loReader.ReadInt32
		Me.ResidualVolume = loReader.ReadInt32
		Me.TradeID = loReader.ReadString
		Me.Time = loReader.ReadInt64
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As New System.Xml.XmlDocument
		Dim loRoot As System.Xml.XmlNode

		loRoot = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
		loDoc.AppendChild(loRoot)
		XMLUtil.SaveAttribute(loRoot, "OrderID", Me.OrderID.ToString)
		XMLUtil.SaveAttribute(loRoot, "Ticks", Me.Ticks.ToString)
		XMLUtil.SaveAttribute(loRoot, "Volume", Me.Volume.ToString)
		XMLUtil.SaveAttribute(loRoot, "ResidualVolume", Me.ResidualVolume.ToString)
		XMLUtil.SaveAttribute(loRoot, "TradeID", Me.TradeID.ToString)
		XMLUtil.SaveAttribute(loRoot, "Time", Me.Time.ToString)
		Return loRoot.OuterXml
	End Function
End Class

''' <summary>
''' Pull one or more orders from the markets.
''' Synchronous request.
''' </summary>
Public Class MsgDUMMYOrderPull
	Inherits Message

	Private Const mciMessageVersion As Int16 = 1 ' This is the latest version

	Public Tag As String						' The "cookie" for the response message
	Public MarketID As String
	''' <summary>
	''' Order objects in insertion order; the ArrayList allows the same OrderID more than once.
	''' </summary>
	Private moCol As ArrayList
	Public Time As Long

	Public Sub New()
		MyBase.New(MessageType.DUMMYOrderPull, MessageCategory.Order, mciMessageVersion)
	End Sub

	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
		MyBase.New(MessageType.DUMMYOrderPull, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub

	''' <summary>
	''' The list is created here, so Add, Item and Count need this to have run first.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		Tag = ""
		MarketID = ""
		moCol = New ArrayList
		Time = Now.Ticks
	End Sub

	''' <summary>
	''' Payload layout: Tag and MarketID strings, the order count as Int32, one Int64 OrderID per
	''' order, then Time as Int64.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMemoryStream As New System.IO.MemoryStream
		Dim loWriter As New System.IO.BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8)
		Dim loOrder As Order
		Dim liIndex As Int32

		loWriter.Write(Message.IfNull(Me.Tag, ""))
		loWriter.Write(Message.IfNull(Me.MarketID, ""))
		loWriter.Write(moCol.Count)
		For liIndex = 0 To (moCol.Count - 1)
			loOrder = Me.Item(liIndex)
			loWriter.Write(loOrder.OrderID)
		Next
		loWriter.Write(Me.Time)
		Return loMemoryStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim lMemoryStream As New System.IO.MemoryStream(pbData)
		Dim loReader As New System.IO.BinaryReader(lMemoryStream, System.Text.Encoding.UTF8)
		Dim liCount As Int32
		Dim liIndex As Int32
		Dim llOrderID As Int64

		Me.Tag = loReader.ReadString
		Me.MarketID = loReader.ReadString
		' A new list keeps parsed orders from being appended to ones already held.
		moCol = New ArrayList
		liCount = loReader.ReadInt32
		' A count of zero or less reads no IDs, so Time is read right after the count.
		For liIndex = 0 To (liCount - 1)
			llOrderID = loReader.ReadInt64
			moCol.Add(New Order(llOrderID))
		Next
		Time = loReader.ReadInt64
	End Sub

	''' <summary>
	''' Root attributes hold Tag, MarketID, Time and Count, and each order becomes a child Order
	''' element with its OrderID.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As New System.Xml.XmlDocument
		Dim loOrder As Order
		Dim loRoot As System.Xml.XmlNode
		Dim loNode As System.Xml.XmlNode
		Dim liIndex As Int32

		loRoot = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
		loDoc.AppendChild(loRoot)
		XMLUtil.SaveAttribute(loRoot, "Tag", Me.Tag)
		XMLUtil.SaveAttribute(loRoot, "MarketID", Me.MarketID)
		XMLUtil.SaveAttribute(loRoot, "Time", Me.Time.ToString)
		XMLUtil.SaveAttribute(loRoot, "Count", moCol.Count.ToString)
		For liIndex = 0 To (moCol.Count - 1)
			loOrder = Me.Item(liIndex)
			loNode = loDoc.CreateNode(Xml.XmlNodeType.Element, "Order", "")
			loRoot.AppendChild(loNode)
			XMLUtil.SaveAttribute(loNode, "OrderID", loOrder.OrderID.ToString)
		Next
		Return loRoot.OuterXml
	End Function

	''' <summary>
	''' Wraps the ID in an Order; nothing is checked for duplicates.
	''' </summary>
	Public Sub Add(ByVal plOrderID As Int64)
		moCol.Add(New Order(plOrderID))
	End Sub

	''' <summary>
	''' Out-of-range indexes throw ArgumentOutOfRangeException from the ArrayList.
	''' </summary>
	Default Public ReadOnly Property Item( _
			ByVal index As Int32) As Order
		Get
			Return CType(moCol(index), Order)
		End Get
	End Property

	Public ReadOnly Property Count() As Int32
		Get
			Return moCol.Count
		End Get
	End Property

	Public Function GetEnumerator() As System.Collections.IEnumerator
		' Enumerates Order objects in insertion order.
		Return moCol.GetEnumerator
	End Function

	Public Class Order
		Public ReadOnly OrderID As Int64
		Public Sub New( _
				ByVal plOrderID As Int64)

			Me.OrderID = plOrderID
		End Sub
	End Class
End Class


''' <summary>
''' Pull all orders from the markets.
''' Synchronous request.
''' </summary>
Public Class MsgDUMMYOrderPullAll
	Inherits Message

	''' <summary>
	''' Carries no fields, so only the message type itself has meaning.
	''' </summary>
	Private Const mciMessageVersion As Int16 = 1 ' This is the latest version

	Public Sub New()
		MyBase.New(MessageType.DUMMYOrderPullAll, MessageCategory.Order, mciMessageVersion)
	End Sub

	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
		MyBase.New(MessageType.DUMMYOrderPullAll, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub

	Protected Overrides Sub InitMessageData()
	End Sub

	''' <summary>
	''' The payload is always an empty byte array.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMemoryStream As New System.IO.MemoryStream
		Dim loWriter As New System.IO.BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8)

		Return loMemoryStream.ToArray
	End Function

	''' <summary>
	''' Nothing is read because the payload holds no fields.
	''' </summary>
	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim loMemoryStream As New System.IO.MemoryStream(pbData)
		Dim loReader As New System.IO.BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)
	End Sub

	''' <summary>
	''' Returns an empty element named after the message type.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As New System.Xml.XmlDocument
		Dim loRoot As System.Xml.XmlNode

		loRoot = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
		loDoc.AppendChild(loRoot)
		Return loRoot.OuterXml
	End Function
End Class


''' <summary>
''' Amend one or more orders in the markets.
''' Synchronous request.
''' </summary>
Public Class MsgDUMMYOrderRevise
	Inherits Message

	Private Const mciMessageVersion As Int16 = 1 ' This is the latest version

	''' <summary>
	''' Tag travels first on the wire, ahead of MarketID.
	''' </summary>
	Public Tag As String						' The "cookie" for the response message
	Public MarketID As String
	Private moCol As ArrayList
	Public Time As Long

	Public Sub New()
		MyBase.New(MessageType.DUMMYOrderRevise, MessageCategory.Order, mciMessageVersion)
	End Sub

	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
		MyBase.New(MessageType.DUMMYOrderRevise, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub

	Protected Overrides Sub InitMessageData()
		Tag = ""
		MarketID = ""
		moCol = New ArrayList
		Time = Now.Ticks
	End Sub

	''' <summary>
	''' Payload layout: Tag and MarketID strings, the order count as Int32, then per order OrderID
	''' as Int64, Volume as Int32 and Ticks as Int32, then Time as Int64. Volume comes before Ticks
	''' here.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMemoryStream As New System.IO.MemoryStream
		Dim loWriter As New System.IO.BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8)
		Dim loOrder As Order
		Dim liIndex As Int32

		loWriter.Write(Message.IfNull(Me.Tag, ""))
		loWriter.Write(Message.IfNull(Me.MarketID, ""))
		loWriter.Write(moCol.Count)
		For liIndex = 0 To (moCol.Count - 1)
			loOrder = Me.Item(liIndex)
			loWriter.Write(loOrder.OrderID)
			loWriter.Write(loOrder.Volume)
			loWriter.Write(loOrder.Ticks)
		Next
		loWriter.Write(Me.Time)
		Return loMemoryStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim lMemoryStream As New System.IO.MemoryStream(pbData)
		Dim loReader As New System.IO.BinaryReader(lMemoryStream, System.Text.Encoding.UTF8)
		Dim liCount As Int32
		Dim liIndex As Int32
		Dim llOrderID As Int64
		Dim liTicks As Int32
		Dim liVolume As Int32

		Me.Tag = loReader.ReadString
		Me.MarketID = loReader.ReadString
		moCol = New ArrayList
		liCount = loReader.ReadInt32
		' Volume and Ticks are both Int32, so reading them in the wrong order would swap the
		' values without any error.
		For liIndex = 0 To (liCount - 1)
			llOrderID = loReader.ReadInt64
			liVolume = loReader.ReadInt32
			liTicks = loReader.ReadInt32
			' The Order constructor also takes volume before ticks.
			moCol.Add(New Order(llOrderID, liVolume, liTicks))
		Next
		Me.Time = loReader.ReadInt64
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim loDoc As New System.Xml.XmlDocument
		Dim loOrder As Order
		Dim loRoot As System.Xml.XmlNode
		Dim loNode As System.Xml.XmlNode
		Dim liIndex As Int32

		loRoot = loDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
		loDoc.AppendChild(loRoot)
		XMLUtil.SaveAttribute(loRoot, "Tag", Me.Tag)
		XMLUtil.SaveAttribute(loRoot, "MarketID", Me.MarketID)
		XMLUtil.SaveAttribute(loRoot, "Time", Me.Time.ToString)
		XMLUtil.SaveAttribute(loRoot, "Count", moCol.Count.ToString)
		For liIndex = 0 To (moCol.Count - 1)
			loOrder = Me.Item(liIndex)
			loNode = loDoc.CreateNode(Xml.XmlNodeType.Element, "Order", "")
			loRoot.AppendChild(loNode)
			XMLUtil.SaveAttribute(loNode, "OrderID", loOrder.OrderID.ToString)
			XMLUtil.SaveAttribute(loNode, "Volume", loOrder.Volume.ToString)
			XMLUtil.SaveAttribute(loNode, "Ticks", loOrder.Ticks.ToString)
		Next
		Return loRoot.OuterXml
	End Function

	''' <summary>
	''' Arguments follow the same order as the wire: ID, volume, ticks.
	''' </summary>
	Public Sub Add(ByVal plOrderID As Int64, ByVal piVolume As Int32, ByVal piTicks As Int32)
		moCol.Add(New Order(plOrderID, piVolume, piTicks))
	End Sub

	Default Public ReadOnly Property Item( _
			ByVal index As Int32) As Order
		Get
			' Out-of-range indexes throw ArgumentOutOfRangeException from the ArrayList.
			Return CType(moCol(index), Order)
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
	''' An immutable amendment: the order's ID with its new volume and tick price.
	''' </summary>
	Public Class Order
		Public ReadOnly OrderID As Int64
		Public ReadOnly Volume As Int32
		Public ReadOnly Ticks As Int32
		Public Sub New( _
				ByVal plOrderID As Int64, _
				ByVal piVolume As Int32, _
				ByVal piTicks As Int32)

			Me.OrderID = plOrderID
			Me.Volume = piVolume
			Me.Ticks = piTicks
		End Sub
	End Class
End Class
