''' <summary>
''' Carries an account's list of positions, each a market, side, volume and tick count, as a
''' versioned Message. Callers fill the list with either Add overload and read it through the
''' default Item property, Count or GetEnumerator. BuildMessageBytes and ParseMessageBytes share one
''' field order: AccountID, a 32-bit count, then MarketID, side, volume and ticks for each position.
''' BuildMessageXML renders the same data as one element with a Position child per entry.
''' </summary>
Public Class MsgAccountBOPosition : Inherits Message

	Const mciMessageVersion As Short = 1
	' Version	Date
	'   1		20080727


	Public AccountID As String
	''' <summary>
	''' Holds only Position objects, since both Add overloads accept nothing else; Item and the For
	''' Each loops cast each entry back to Position. InitMessageData creates it and
	''' ParseMessageBytes replaces it.
	''' </summary>
	Private moPositions As ArrayList

	Public Sub New()
		MyBase.New(MessageType.AccountBOPosition, MessageCategory.Account, mciMessageVersion)
	End Sub

	''' <summary>
	''' Used when rebuilding a received message: the sender's version and raw payload go to Message
	''' along with this class's current version.
	''' </summary>
	Public Sub New( _
	 ByVal piMessageVersion As Short, _
	 ByVal pbData() As Byte)

		MyBase.New(MessageType.AccountBOPosition, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()

		AccountID = ""
		moPositions = New ArrayList
	End Sub

	Public Sub Add(ByVal poPosition As Position)

		moPositions.Add(poPosition)
	End Sub

	Public Sub Add(ByVal psMarketID As String, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal piTicks As Integer)

		moPositions.Add(New MsgAccountBOPosition.Position(psMarketID, penBuySell, piVolume, piTicks))
	End Sub

	''' <summary>
	''' An index outside 0 to Count-1 makes ArrayList throw, unlike Remove, which ignores such an
	''' index.
	''' </summary>
	Default Public ReadOnly Property Item(ByVal index As Integer) As Position
		Get
			Return CType(moPositions.Item(index), Position)
		End Get
	End Property

	Public ReadOnly Property Count() As Integer
		Get
			Return moPositions.Count()
		End Get
	End Property

	Public Function GetEnumerator() As System.Collections.IEnumerator
		Return moPositions.GetEnumerator()
	End Function

	Public Sub Remove(ByVal index As Integer)

		' Negative or too-large indexes, including any index on an empty list, are skipped without
		' raising an error.
		If index >= 0 AndAlso index < moPositions.Count Then
			moPositions.RemoveAt(index)
		End If
	End Sub

	Public Sub Clear()

		moPositions.Clear()
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loPosition As Position
		Dim loMemoryStream As New IO.MemoryStream
		Dim loWriter As New IO.BinaryWriter(loMemoryStream, Text.Encoding.UTF8)

		WriteShortString(loWriter, AccountID)
		' The count is written as a fixed 4-byte integer, matched by ReadInt32 on the read side,
		' and must come before the entries so the reader knows how many to loop over.
		loWriter.Write(moPositions.Count)

		For Each loPosition In moPositions
			WriteShortString(loWriter, loPosition.MarketID)
			' The side is written at IntSize.Byte and read back at the same size in
			' ParseMessageBytes, so both sides must keep this width.
			WriteInt(loWriter, Convert.ToInt32(loPosition.BuySell), IntSize.Byte)
			loWriter.Write(loPosition.Volume)
			loWriter.Write(loPosition.Ticks)
		Next

		Return loMemoryStream.ToArray()
	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

		Dim loMemoryStream As New IO.MemoryStream(pbData)
		Dim loReader As New IO.BinaryReader(loMemoryStream, Text.Encoding.UTF8)
		Dim liCount As Integer
		Dim liLoop As Integer
		Dim loPosition As Position

		' Replaces the list instead of appending, so any positions added before parsing are
		' dropped.
		moPositions = New ArrayList

		' Account IDs are upper-cased on read, so 'abc1' is held as 'ABC1'.
		AccountID = UCase(ReadShortString(loReader))
		liCount = loReader.ReadInt32

		' A count of 0 leaves the list empty; a count of 2 reads two MarketID, side, volume and
		' ticks groups in turn.
		For liLoop = 0 To liCount - 1
			loPosition = New Position
			loPosition.MarketID = ReadShortString(loReader)
			loPosition.BuySell = CType(ReadInt(loReader, IntSize.Byte), BuySell)
			loPosition.Volume = loReader.ReadInt32
			loPosition.Ticks = loReader.ReadInt32

			moPositions.Add(loPosition)
		Next
	End Sub

	Protected Overrides Function BuildMessageXML() As String

		Dim loXmlDocument As New Xml.XmlDocument
		Dim loNode As Xml.XmlNode = loXmlDocument.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString(), "")
		Dim loChildNode As Xml.XmlNode
		Dim loPosition As Position

		loXmlDocument.AppendChild(loNode)
		XMLUtil.SaveAttribute(loNode, "AccountID", AccountID)
		XMLUtil.SaveAttribute(loNode, "Count", moPositions.Count.ToString)

		For Each loPosition In moPositions
			loChildNode = loXmlDocument.CreateNode(Xml.XmlNodeType.Element, "Position", "")
			loNode.AppendChild(loChildNode)
			XMLUtil.SaveAttribute(loChildNode, "MarketID", loPosition.MarketID)
			XMLUtil.SaveAttribute(loChildNode, "BuySell", loPosition.BuySell.ToString)
			XMLUtil.SaveAttribute(loChildNode, "Volume", loPosition.Volume.ToString)
			XMLUtil.SaveAttribute(loChildNode, "Ticks", loPosition.Ticks.ToString)
		Next

		Return loNode.OuterXml
	End Function

	Public Class Position

		Public MarketID As String
		Public BuySell As BuySell
		Public Volume As Integer
		Public Ticks As Integer

		Public Sub New()
		End Sub

		Public Sub New(ByVal psMarketID As String, ByVal penBuySell As BuySell, ByVal piVolume As Integer, ByVal piTicks As Integer)

			MarketID = psMarketID
			Me.BuySell = penBuySell
			Me.Volume = piVolume
			Me.Ticks = piTicks
		End Sub
	End Class

End Class
