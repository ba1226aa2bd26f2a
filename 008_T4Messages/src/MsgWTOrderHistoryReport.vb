' Carries one order-history record as fourteen text fields and renders it as a delimited UTF-16
' byte string or a single XML element. Besides account, market, side and volume, it holds order
' type, status, activation, two login IDs and a user address. InitMessageData, called by the
' parameterless constructor, blanks all fields, while the field constructor sets them without it.
' Both build methods walk the fields in the same fixed order.
Imports System.Text

Imports System.Xml


Public Class MsgWTOrderHistoryReport
	Inherits WTMessage


	''' <summary>
	''' Version 2 is sent with new messages, and the byte constructor passes it to the base as the
	''' latest version.
	''' </summary>
	Private Const mciMessageVersion As Int16 = 2

	Public SubmitTime As String
	Public Account As String
	Public Market As String
	Public BuySell As String
	Public Volume As String
	Public OrderType As String
	Public Status As String
	Public Activation As String
	Public ExecutingLoginID As String
	Public ExchangeLoginID As String
	Public Username As String
	Public UserAddress As String
	Public AccountID As String
	Public UniqueID As String


	Public Sub New()
		MyBase.New(MessageType.WTOrderHistoryReport, mciMessageVersion)

		InitMessageData()
	End Sub

	''' <summary>
	''' All fourteen parameters are positional strings in wire order, so swapping two arguments
	''' still compiles but puts the values in the wrong fields.
	''' </summary>
	Public Sub New(ByVal sSubmitTime As String, ByVal sAccount As String, ByVal sMarket As String, ByVal sBuySell As String, _
								 ByVal sVolume As String, ByVal sOrderType As String, ByVal sStatus As String, ByVal sActivation As String, _
								 ByVal sExecutingLoginID As String, ByVal sExchangeLoginID As String, ByVal sUsername As String, ByVal sUserAddress As String, _
								 ByVal sAccountID As String, ByVal sUniqueID As String)

		MyBase.New(MessageType.WTOrderHistoryReport, mciMessageVersion)


		SubmitTime = sSubmitTime
		Account = sAccount
		Market = sMarket
		BuySell = sBuySell
		Volume = sVolume
		OrderType = sOrderType
		Status = sStatus
		Activation = sActivation
		ExecutingLoginID = sExecutingLoginID
		ExchangeLoginID = sExchangeLoginID
		Username = sUsername
		UserAddress = sUserAddress
		AccountID = sAccountID
		UniqueID = sUniqueID

	End Sub

	Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
		MyBase.New(MessageType.WTOrderHistoryReport, piMessageVersion, mciMessageVersion, pbData)

	End Sub

	''' <summary>
	''' Every field becomes "" rather than Nothing, so a message from the empty constructor produces
	''' thirteen © with nothing between them, followed by CRLF.
	''' </summary>
	Protected Overrides Sub InitMessageData()

		SubmitTime = ""
		Account = ""
		Market = ""
		BuySell = ""
		Volume = ""
		OrderType = ""
		Status = ""
		Activation = ""
		ExecutingLoginID = ""
		ExchangeLoginID = ""
		Username = ""
		UserAddress = ""
		AccountID = ""
		UniqueID = ""
	End Sub

	''' <summary>
	''' This sequence defines the wire layout: fourteen values, thirteen © separators and one CRLF.
	''' With Account "A1", Market "M1" and the rest empty, the text is "©A1©M1" plus eleven more ©
	''' and then CRLF, which is 6+11+2 = 19 characters, or 38 bytes in UTF-16. Values are not
	''' escaped, so a © or CRLF inside one would break the field boundaries.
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
		tsbBase.Append(OrderType)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(Status)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(Activation)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(ExecutingLoginID)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(ExchangeLoginID)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(Username)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(UserAddress)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(AccountID)
		tsbBase.Append(m_sDeliminator)
		tsbBase.Append(UniqueID)
		tsbBase.Append(m_sTerminator)

		Return System.Text.Encoding.Unicode.GetBytes(tsbBase.ToString)

	End Function
	''' <summary>
	''' Produces one element named after the message type, with one same-named attribute per field;
	''' the temporary XmlDocument only serves to create that node.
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
		XMLUtil.SaveAttribute(tXmlBase, "OrderType", OrderType)
		XMLUtil.SaveAttribute(tXmlBase, "Status", Status)
		XMLUtil.SaveAttribute(tXmlBase, "Activation", Activation)
		XMLUtil.SaveAttribute(tXmlBase, "ExecutingLoginID", ExecutingLoginID)
		XMLUtil.SaveAttribute(tXmlBase, "ExchangeLoginID", ExchangeLoginID)
		XMLUtil.SaveAttribute(tXmlBase, "Username", Username)
		XMLUtil.SaveAttribute(tXmlBase, "UserAddress", UserAddress)
		XMLUtil.SaveAttribute(tXmlBase, "AccountID", AccountID)
		XMLUtil.SaveAttribute(tXmlBase, "UniqueID", UniqueID)

		Return tXmlBase.OuterXml

	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

		Throw New Exception("Not implemented")
	End Sub
End Class
