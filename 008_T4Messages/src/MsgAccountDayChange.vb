''' <summary>
''' Carries an account ID, a market ID and a trade date as a versioned Message. The binary form is
''' two length-prefixed strings followed by TradeDate as its 64-bit tick count. ParseMessageBytes
''' turns the ticks back into a Date only for version 2 and later payloads. BuildMessageXML writes
''' all three values as attributes.
''' </summary>
Public Class MsgAccountDayChange : Inherits Message

	Const mciMessageVersion As Short = 2
	'Version	Date		Change
	'1			11 Mar 2009	Started
	'2			21 Sep 2010	Added TradeDate

	Public AccountID As String
	Public MarketID As String
	Public TradeDate As Date

	Public Sub New()
		MyBase.New(MessageType.AccountDayChange, MessageCategory.Account, mciMessageVersion)
	End Sub

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)

		MyBase.New(MessageType.AccountDayChange, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	Protected Overrides Sub InitMessageData()

		' TradeDate is not reset here, so it keeps its earlier value or the Date default.
		AccountID = ""
		MarketID = ""
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim loMemoryStream As New IO.MemoryStream
		Dim loWriter As New IO.BinaryWriter(loMemoryStream, Text.Encoding.UTF8)

		loWriter.Write(IfNull(AccountID, ""))
		loWriter.Write(IfNull(MarketID, ""))
		' Ticks keep full precision but not the Date's Kind, so New Date(ticks) on the read side
		' yields an unspecified kind.
		loWriter.Write(TradeDate.Ticks)

		Return loMemoryStream.ToArray()
	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

		Dim loMemoryStream As New IO.MemoryStream(pbData)
		Dim loReader As New IO.BinaryReader(loMemoryStream, Text.Encoding.UTF8)

		' Unlike the other account messages here, AccountID is kept exactly as sent, with no
		' upper-casing.
		AccountID = loReader.ReadString
		MarketID = loReader.ReadString
		' Version 1 payloads end before TradeDate.
		If MessageVersion > 1 Then
			' For version 1 payloads, TradeDate is not assigned by this method.
			TradeDate = New Date(loReader.ReadInt64)
		End If
	End Sub

	Protected Overrides Function BuildMessageXML() As String

		Dim loXmlDocument As New Xml.XmlDocument
		Dim loNode As Xml.XmlNode = loXmlDocument.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString(), "")
		loXmlDocument.AppendChild(loNode)
		XMLUtil.SaveAttribute(loNode, "AccountID", AccountID)
		XMLUtil.SaveAttribute(loNode, "MarketID", MarketID)
		' Date.ToString formats according to the current culture, so this text can differ between
		' machines.
		XMLUtil.SaveAttribute(loNode, "TradeDate", TradeDate.ToString())

		Return loNode.OuterXml
	End Function

End Class
