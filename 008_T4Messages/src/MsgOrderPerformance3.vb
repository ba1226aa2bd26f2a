''' <summary>
''' Reports timing figures for a batch of orders in one account and market. The message is a header
''' of AccountID, MarketID and Historical followed by an ArrayList of nested Order records, each
''' holding a UniqueID and four Int32 durations. Add appends records, while Item, Count and
''' GetEnumerator expose them. BuildMessageBytes writes the header, the record count and then each
''' record; ParseMessageBytes reads the count first to learn how many records follow.
''' BuildMessageXML nests one Order element per record under the message element.
''' </summary>
Public Class MsgOrderPerformance3
	Inherits Message

	Private Const mciMessageVersion As Int16 = 1

	Public AccountID As String
	Public MarketID As String
	Public Historical As Boolean
	''' <summary>
	''' Holds the Order objects created by Add; Item casts each entry back to Order.
	''' </summary>
	Private moCol As ArrayList

	Public Sub New()
		MyBase.New(MessageType.OrderPerformance3, MessageCategory.Order, mciMessageVersion)
	End Sub
	Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
		MyBase.New(MessageType.OrderPerformance3, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()
		AccountID = ""
		MarketID = ""
		Historical = False
		moCol = New ArrayList()
	End Sub
	''' <summary>
	''' Wraps the five values in a new Order and appends it, so records keep their insertion order,
	''' which is also their order on the wire.
	''' </summary>
	Public Sub Add(ByVal psUniqueID As String, ByVal piAPIDuration As Int32, ByVal piUHDuration As Int32, ByVal piAHDuration As Int32, ByVal piEHDuration As Int32)
		moCol.Add(New Order(psUniqueID, piAPIDuration, piUHDuration, piAHDuration, piEHDuration))
	End Sub
	''' <summary>
	''' Default property, so msg(i) works. The index is zero-based, and an out-of-range index throws
	''' ArgumentOutOfRangeException from the ArrayList.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal index As Integer) As Order
		Get
			Return CType(moCol(index), Order)
		End Get
	End Property
	Public ReadOnly Property Count() As Integer
		Get
			Return moCol.Count
		End Get
	End Property
	''' <summary>
	''' Returns the ArrayList's own enumerator, which throws InvalidOperationException if the list
	''' is changed during enumeration.
	''' </summary>
	Public Function GetEnumerator() As System.Collections.IEnumerator
		Return moCol.GetEnumerator()
	End Function
	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim ms As IO.MemoryStream = New IO.MemoryStream()
		Dim bw As System.IO.BinaryWriter = New System.IO.BinaryWriter(ms, System.Text.Encoding.UTF8)
		Dim oOrder As Order


		WriteShortString(bw, AccountID)
		WriteShortString(bw, MarketID)
		WriteBoolean(bw, Historical)
		' The Int32 count precedes the records. For example, two orders produce a count of 2
		' followed by two records, each a short string plus 16 bytes of durations.
		bw.Write(moCol.Count)
		For Each oOrder In moCol
			WriteShortString(bw, oOrder.UniqueID)
			bw.Write(oOrder.APIDuration)
			bw.Write(oOrder.UHDuration)
			bw.Write(oOrder.AHDuration)
			bw.Write(oOrder.EHDuration)
		Next

		Return ms.ToArray

	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim ms As System.IO.MemoryStream = New IO.MemoryStream(pbData)
		Dim br As System.IO.BinaryReader = New System.IO.BinaryReader(ms, System.Text.Encoding.UTF8)
		Dim lsUniqueID As String
		Dim liAPIDuration As Int32
		Dim liUHDuration As Int32
		Dim liAHDuration As Int32
		Dim liEHDuration As Int32
		Dim liIndex As Int32
		Dim liCount As Int32

		' Starts a fresh list so parsing replaces any records already held rather than appending
		' to them.
		moCol = New ArrayList

		AccountID = ReadShortString(br)
		MarketID = ReadShortString(br)
		Historical = ReadBoolean(br)
		liCount = br.ReadInt32()
		' A count of zero or less runs no iterations and leaves the list empty.
		For liIndex = 0 To liCount - 1
			lsUniqueID = ReadShortString(br)
			liAPIDuration = br.ReadInt32()
			liUHDuration = br.ReadInt32()
			liAHDuration = br.ReadInt32()
			liEHDuration = br.ReadInt32()
			Add(lsUniqueID, liAPIDuration, liUHDuration, liAHDuration, liEHDuration)
		Next
	End Sub
	Protected Overrides Function BuildMessageXML() As String
		Dim oDoc As Xml.XmlDocument = New Xml.XmlDocument()
		Dim oNode As Xml.XmlNode = oDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
		Dim oSubNode As Xml.XmlNode
		Dim oOrder As Order

		oDoc.AppendChild(oNode)

		XMLUtil.SaveAttribute(oNode, "AccountID", AccountID)
		XMLUtil.SaveAttribute(oNode, "MarketID", MarketID)
		XMLUtil.SaveAttribute(oNode, "Historical", Historical.ToString)
		' Each record becomes its own child element, so the XML holds as many Order elements as
		' Count.
		For Each oOrder In moCol
			oSubNode = oDoc.CreateNode(Xml.XmlNodeType.Element, "Order", "")
			oNode.AppendChild(oSubNode)
			XMLUtil.SaveAttribute(oSubNode, "UniqueID", oOrder.UniqueID)
			XMLUtil.SaveAttribute(oSubNode, "APIDuration", oOrder.APIDuration.ToString)
			XMLUtil.SaveAttribute(oSubNode, "UHDuration", oOrder.UHDuration.ToString)
			XMLUtil.SaveAttribute(oSubNode, "AHDuration", oOrder.AHDuration.ToString)
			XMLUtil.SaveAttribute(oSubNode, "EHDuration", oOrder.EHDuration.ToString)
		Next

		Return oNode.OuterXml
	End Function
	''' <summary>
	''' Plain record for one order's timing entry; the constructor copies its five arguments into
	''' the public fields.
	''' </summary>
	Public Class Order
		Public UniqueID As String
		Public APIDuration As Int32
		Public UHDuration As Int32
		Public AHDuration As Int32
		Public EHDuration As Int32
		Public Sub New(ByVal psUniqueID As String, ByVal piAPIDuration As Int32, ByVal piUHDuration As Int32, ByVal piAHDuration As Int32, ByVal piEHDuration As Int32)
			Me.UniqueID = psUniqueID
			Me.APIDuration = piAPIDuration
			UHDuration = piUHDuration
			AHDuration = piAHDuration
			EHDuration = piEHDuration
		End Sub
	End Class
End Class
