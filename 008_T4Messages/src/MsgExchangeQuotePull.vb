''' <summary>
''' Order-category message naming an exchange, contract, expiry and market, with a reason, a
''' PullGTCOrders flag and an exchange time. BuildMessageBytes writes these seven fields in
''' declaration order, with strings length-prefixed in UTF-8. ParseMessageBytes reads them back in
''' the same order, and BuildMessageXML traces each one as an attribute.
''' </summary>
Public Class MsgExchangeQuotePull
    Inherits Message

    ' MsgExchangeQuotePull
    ' #define EXCHANGE_QUOTE_PULL 2036
    ' WORD 2035; //Message ID: EXCHANGE_QUOTE_PULL
    ' STRING ExchangeID
    ' STRING ContractID
    ' INT ExpiryDate
    ' STRING MarketRef
    ' STRING Reason
    ' BOOLEAN PullGTCOrders
    ' UINT64 ExchangeTime

    Private Const mciMessageVersion As Short = 1

    Public Sub New()
        MyBase.new(MessageType.ExchangeQuotePull, MessageCategory.Order, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.new(MessageType.ExchangeQuotePull, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Public ExchangeID As String
    Public ContractID As String
    Public ExpiryDate As Integer
    Public MarketRef As String
    Public Reason As String
    Public PullGTCOrders As Boolean
    Public ExchangeTime As DateTime

    ''' <summary>
    ''' Only the strings are reset. On a new instance, ExpiryDate, PullGTCOrders and ExchangeTime
    ''' keep their type defaults of 0, False and DateTime.MinValue.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Me.ExchangeID = ""
        Me.ContractID = ""
        Me.MarketRef = ""
        Me.Reason = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New IO.MemoryStream
        Dim oWrite As New IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)
        oWrite.Write(IfNull(Me.ExchangeID, ""))
        oWrite.Write(IfNull(Me.ContractID, ""))
        ' Sent as a plain four-byte integer; no date conversion happens here.
        oWrite.Write(Me.ExpiryDate)
        oWrite.Write(IfNull(Me.MarketRef, ""))
        oWrite.Write(IfNull(Me.Reason, ""))
        oWrite.Write(Me.PullGTCOrders)
        ' The time is sent as its Ticks count in eight bytes, and DateTimeKind is not written.
        oWrite.Write(Me.ExchangeTime.Ticks)
        Return oMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemoryStream As New IO.MemoryStream(pbData)
        Dim oRead As New IO.BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)

        Me.ExchangeID = oRead.ReadString
        Me.ContractID = oRead.ReadString
        Me.ExpiryDate = oRead.ReadInt32
        Me.MarketRef = oRead.ReadString
        Me.Reason = oRead.ReadString
        Me.PullGTCOrders = oRead.ReadBoolean
        ' Rebuilt from ticks with Kind Unspecified. A UTC time comes back with the same clock
        ' value but without its UTC marker.
        Me.ExchangeTime = New DateTime(oRead.ReadInt64)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlMessage As Xml.XmlNode = Nothing

        oXmlMessage = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlMessage)
        XMLUtil.SaveAttribute(oXmlMessage, "ExchangeID", Me.ExchangeID)
        XMLUtil.SaveAttribute(oXmlMessage, "ContractID", Me.ContractID)
        XMLUtil.SaveAttribute(oXmlMessage, "ExpiryDate", Me.ExpiryDate.ToString)
        XMLUtil.SaveAttribute(oXmlMessage, "MarketRef", Me.MarketRef)
        XMLUtil.SaveAttribute(oXmlMessage, "Reason", Me.Reason)
        XMLUtil.SaveAttribute(oXmlMessage, "PullGTCOrders", Me.PullGTCOrders.ToString)
        ' DateTime.ToString formats with the current culture, so the trace text varies between
        ' machines.
        XMLUtil.SaveAttribute(oXmlMessage, "ExchangeTime", Me.ExchangeTime.ToString)
        Return oXmlMessage.OuterXml
    End Function

End Class
