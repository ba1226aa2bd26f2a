' Carries one order-fill record as twelve text fields and renders it two ways: a delimited UTF-16
' byte string and a single XML element. The parameterless constructor blanks every field through
' InitMessageData, while the field constructor assigns them directly. BuildMessageBytes and
' BuildMessageXML then read the fields in the same fixed order.
Imports System.Text

Imports System.Xml


Public Class MsgWTOrderFillReport
	Inherits WTMessage


	Private Const mciMessageVersion As Int16 = 2

	Public SubmitTime As String
	Public Account As String
	Public Market As String
	Public BuySell As String
	Public Volume As String
	Public Price As String
	Public PriceType As String
	Public ExchangeTime As String
	Public ExchangeTradeID As String
	Public Username As String
	Public AccountID As String
	Public UniqueID As String


	Public Sub New()
		MyBase.New(MessageType.WTOrderFillReport, mciMessageVersion)

		' Without this call the fields would stay Nothing; after it, an unset field just leaves an
		' empty slot between delimiters.
		InitMessageData()
	End Sub

	''' <summary>
	''' Values are stored as given and are not checked; a Nothing argument appends no text, so its
	''' slot in the byte form is empty.
	''' </summary>
	Public Sub New(ByVal sSubmitTime As String, ByVal sAccount As String, ByVal sMarket As String, ByVal sBuySell As String, _
								 ByVal sVolume As String, ByVal sPrice As String, ByVal sPriceType As String, ByVal sExchangeTime As String, _
								 ByVal sExchangeTradeID As String, ByVal sUsername As String, ByVal sAccountID As String, ByVal sUniqueID As String)

		MyBase.New(MessageType.WTOrderFillReport, mciMessageVersion)


		SubmitTime = sSubmitTime
		Account = sAccount
		Market = sMarket
		BuySell = sBuySell
		Volume = sVolume
		Price = sPrice
		PriceType = sPriceType
		ExchangeTime = sExchangeTime
		ExchangeTradeID = sExchangeTradeID
		Username = sUsername
		AccountID = sAccountID
		UniqueID = sUniqueID

	End Sub

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
		MyBase.New(MessageType.WTOrderFillReport, piMessageVersion, mciMessageVersion, pbData)

	End Sub

	Protected Overrides Sub InitMessageData()

		SubmitTime = ""
		Account = ""
		Market = ""
		BuySell = ""
		Volume = ""
		Price = ""
		PriceType = ""
		ExchangeTime = ""
		ExchangeTradeID = ""
		Username = ""
		AccountID = ""
		UniqueID = ""
	End Sub

	''' <summary>
	''' The field order here is the wire layout. Twelve fields give eleven © separators plus a
	''' closing CRLF; for example, SubmitTime "9:30" with everything else empty gives 4+11+2 = 17
	''' characters, which is 34 bytes in UTF-16. Nothing is escaped, so a value containing © or CRLF
	''' would shift the fields a reader sees.
	''' </summary>
	Protected Overrides Function BuildMessageBytes() As Byte()

		Dim tsbBase As New StringBuilder

		tsbBase.Append(SubmitTime)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(Account)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(Market)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(BuySell)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(Volume)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(Price)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(PriceType)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(ExchangeTime)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(ExchangeTradeID)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(Username)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(AccountID)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(UniqueID)
		tsbBase.Append(m_sTerminator)

		Return System.Text.Encoding.Unicode.GetBytes(tsbBase.ToString)

	End Function
	''' <summary>
	''' The XmlDocument exists only to create the element. The element is named after the message
	''' type, each field becomes an attribute of the same name, and only the element's markup is
	''' returned.
	''' </summary>
	Protected Overrides Function BuildMessageXML() As String

		Dim txml As New XmlDocument
		Dim tXmlBase As XmlNode

		tXmlBase = txml.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
		txml.AppendChild(tXmlBase)

		XMLUtil.SaveAttribute(tXmlBase, "SubmitTime", SubmitTime)
		XMLUtil.SaveAttribute(tXmlBase, "Account", Account)
		XMLUtil.SaveAttribute(tXmlBase, "Market", Market)
		XMLUtil.SaveAttribute(tXmlBase, "BuySell", BuySell)
		XMLUtil.SaveAttribute(tXmlBase, "Volume", Volume)
		XMLUtil.SaveAttribute(tXmlBase, "Price", Price)
		XMLUtil.SaveAttribute(tXmlBase, "PriceType", PriceType)
		XMLUtil.SaveAttribute(tXmlBase, "ExchangeTime", ExchangeTime)
		XMLUtil.SaveAttribute(tXmlBase, "ExchangeTradeID", ExchangeTradeID)
		XMLUtil.SaveAttribute(tXmlBase, "Username", Username)
		XMLUtil.SaveAttribute(tXmlBase, "AccountID", AccountID)
		XMLUtil.SaveAttribute(tXmlBase, "UniqueID", UniqueID)

		Return tXmlBase.OuterXml

	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

		Throw New Exception("Not implemented")
	End Sub
End Class
