''' <summary>
''' Carries a list of account IDs as a versioned Message, built up with Add and read back through
''' the default Item property, Count or GetEnumerator. The binary form is a 4-byte count followed by
''' one length-prefixed string per ID. ParseMessageBytes rebuilds the list from that layout and
''' upper-cases each ID. BuildMessageXML emits the count and one Account element per ID.
''' </summary>
Public Class MsgAccountComplete : Inherits Message

	Const mciMessageVersion As Short = 1
	'Version	Date
	'1

	Private moCol As ArrayList

	Public Sub New()
		MyBase.New(MessageType.AccountComplete, MessageCategory.Account, mciMessageVersion)
	End Sub

	Public Sub New( _
	 ByVal piMessageVersion As Short, _
	 ByVal pbData() As Byte)

		MyBase.New(MessageType.AccountComplete, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	Public Sub Add(ByVal psAccountID As String)

		moCol.Add((psAccountID))
	End Sub

	Default Public ReadOnly Property Item(ByVal index As Integer) As String
		Get
			' CStr converts the stored entry; an index outside 0 to Count-1 makes ArrayList throw.
			Return CStr(moCol.Item(index))
		End Get
	End Property

	Public ReadOnly Property Count() As Integer
		Get
			Return moCol.Count()
		End Get
	End Property

	Public Function GetEnumerator() As System.Collections.IEnumerator
		Return moCol.GetEnumerator()
	End Function

	Protected Overrides Sub InitMessageData()
		moCol = New ArrayList
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim lsAccountID As String
		Dim loMemoryStream As New IO.MemoryStream
		Dim loWriter As New IO.BinaryWriter(loMemoryStream, Text.Encoding.UTF8)

		loWriter.Write(moCol.Count)

		For Each lsAccountID In moCol
			' Null entries go out as empty strings, so a receiver sees them the same as IDs that
			' were empty.
			loWriter.Write(IfNull(lsAccountID, ""))
		Next

		Return loMemoryStream.ToArray()
	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim liCount As Integer
		Dim liLoop As Integer
		Dim loMemoryStream As New IO.MemoryStream(pbData)
		Dim loReader As New IO.BinaryReader(loMemoryStream, Text.Encoding.UTF8)

		' Replaces the list instead of appending, so any IDs added before parsing are dropped.
		moCol = New ArrayList

		liCount = loReader.ReadInt32

		' A count of 0 leaves the list empty; a count of 3 reads three strings in order, each
		' upper-cased.
		For liLoop = 0 To liCount - 1
			moCol.Add(UCase(loReader.ReadString))
		Next
	End Sub

	Protected Overrides Function BuildMessageXML() As String

		Dim loXmlDocument As New Xml.XmlDocument
		Dim loNode As Xml.XmlNode = loXmlDocument.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString(), "")
		Dim loChildNode As Xml.XmlNode
		Dim lsAccountID As String

		loXmlDocument.AppendChild(loNode)
		XMLUtil.SaveAttribute(loNode, "Count", moCol.Count.ToString)

		For Each lsAccountID In moCol
			loChildNode = loXmlDocument.CreateNode(Xml.XmlNodeType.Element, "Account", "")
			loNode.AppendChild(loChildNode)
			XMLUtil.SaveAttribute(loChildNode, "AccountID", lsAccountID)
		Next

		Return loNode.OuterXml
	End Function

End Class
