''' <summary>
''' Carries one account's balance and cash figures as a versioned Message, with a binary form for
''' transport and an XML form built from the same three fields. The binary layout is a
''' length-prefixed AccountID string followed by Balance and Cash as 8-byte doubles, and
''' ParseMessageBytes must read them back in exactly that order.
''' </summary>
Public Class MsgAccountBalance : Inherits Message

	Const mciMessageVersion As Short = 1
	'Version	Date			Change
	'1			6-Nov-2007		Original Version

	Public AccountID As String
	Public Balance As Double	'in account currency. Assume we are using this for reporting across all markets
	Public Cash As Double		'in account currency

	Public Sub New()
		MyBase.New(MessageType.AccountBalance, MessageCategory.Account, mciMessageVersion)
	End Sub

	Public Sub New( _
	 ByVal piMessageVersion As Short, _
	 ByVal pbData() As Byte)

		MyBase.New(MessageType.AccountBalance, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()

		' Balance and Cash are not reset here, so they keep their earlier values or the Double
		' default of zero until set.
		AccountID = ""
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim loMemoryStream As New IO.MemoryStream
		Dim loWriter As New IO.BinaryWriter(loMemoryStream, Text.Encoding.UTF8)

		' AccountID goes through IfNull with an empty-string fallback, then BinaryWriter writes it
		' with a length prefix.
		loWriter.Write(IfNull(AccountID, ""))
		loWriter.Write(Balance)
		loWriter.Write(Cash)

		Return loMemoryStream.ToArray()
	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

		Dim loMemoryStream As New IO.MemoryStream(pbData)
		Dim loReader As New IO.BinaryReader(loMemoryStream, Text.Encoding.UTF8)

		' There is only one layout, so MessageVersion is not checked; the ID is upper-cased as it
		' is read.
		AccountID = UCase(loReader.ReadString)
		Balance = loReader.ReadDouble
		Cash = loReader.ReadDouble
	End Sub

	Protected Overrides Function BuildMessageXML() As String

		Dim loXmlDocument As New Xml.XmlDocument
		Dim loNode As Xml.XmlNode = loXmlDocument.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString(), "")
		loXmlDocument.AppendChild(loNode)
		XMLUtil.SaveAttribute(loNode, "AccountID", AccountID)
		XMLUtil.SaveAttribute(loNode, "Balance", Balance.ToString())
		XMLUtil.SaveAttribute(loNode, "Cash", Cash.ToString())

		Return loNode.OuterXml
	End Function

End Class
