' Carries one position-history record as seven text fields and renders it as a delimited UTF-16
' byte string or a single XML element. The parameterless constructor blanks the fields through
' InitMessageData, while the field constructor sets them directly. Both build methods read the
' fields in the same order.
Imports System.Text

Imports System.Xml


Public Class MsgWTPositionHistoryReport
	Inherits WTMessage


	Public AccountLookup As String
	Public MarketLookup As String
	Public RPL As String
	Public Overnight As String
	Public Pit As String
	Public Buys As String
	Public Sells As String

	Private Const mciMessageVersion As Int16 = 2

	Public Sub New()
		MyBase.New(MessageType.WTPositionHistoryReport, mciMessageVersion)

		InitMessageData()
	End Sub

	''' <summary>
	''' Arguments are stored as given, in the same order the byte form emits them.
	''' </summary>
	Public Sub New(ByVal sAccountLookup As String, ByVal sMarketLookup As String, ByVal sRPL As String, ByVal sOvernight As String, ByVal sPit As String, ByVal sBuys As String, ByVal sSells As String)
		MyBase.New(MessageType.WTPositionHistoryReport, mciMessageVersion)

		AccountLookup = sAccountLookup
		MarketLookup = sMarketLookup
		RPL = sRPL
		Overnight = sOvernight
		Pit = sPit
		Buys = sBuys
		Sells = sSells
	End Sub

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
		MyBase.New(MessageType.WTPositionHistoryReport, piMessageVersion, mciMessageVersion, pbData)

	End Sub

	Protected Overrides Sub InitMessageData()

		AccountLookup = ""
		MarketLookup = ""
		RPL = ""
		Overnight = ""
		Pit = ""
		Buys = ""
		Sells = ""
	End Sub

	''' <summary>
	''' Seven values are joined by six © separators and closed with CRLF. For example, AccountLookup
	''' "7", MarketLookup "9" and RPL "-12.5" with the rest empty gives "7©9©-12.5©©©©" plus CRLF:
	''' 15 characters, or 30 bytes in UTF-16. Because nothing is escaped, no value may contain © or
	''' CRLF.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim tsbBase As New StringBuilder

		tsbBase.Append(AccountLookup)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(MarketLookup)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(RPL)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(Overnight)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(Pit)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(Buys)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(Sells)
		tsbBase.Append(m_sTerminator)

		Return System.Text.Encoding.Unicode.GetBytes(tsbBase.ToString)

	End Function
	''' <summary>
	''' Returns one element named after the message type with an attribute per field; the
	''' XmlDocument is used only to create the node.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String

		Dim txml As New XmlDocument
		Dim tXmlBase As XmlNode

		tXmlBase = txml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
		txml.AppendChild(tXmlBase)

		XMLUtil.SaveAttribute(tXmlBase, "AccountLookup", AccountLookup)
		XMLUtil.SaveAttribute(tXmlBase, "MarketLookup", MarketLookup)
		XMLUtil.SaveAttribute(tXmlBase, "RPL", RPL)
		XMLUtil.SaveAttribute(tXmlBase, "Overnight", Overnight)
		XMLUtil.SaveAttribute(tXmlBase, "Pit", Pit)
		XMLUtil.SaveAttribute(tXmlBase, "Buys", Buys)
		XMLUtil.SaveAttribute(tXmlBase, "Sells", Sells)

		Return tXmlBase.OuterXml

	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

		Throw New Exception("Not implemented")
	End Sub
End Class
