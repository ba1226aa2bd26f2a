''' <summary>
''' Message of three strings identifying an exchange driver, a user ID and a user address.
''' BuildMessageBytes writes them length-prefixed in UTF-8 in a fixed order, and ParseMessageBytes
''' reads them back in that order. BuildMessageXML traces all three.
''' </summary>
Public Class MsgExchangeShutdown
    Inherits Message

    ' ExchangeShutdown
    ' #define TRAD_VER_EXCHANGE_SHUTDOWN 2012
    ' WORD 2012; //Message ID: TRAD_VER_EXCHANGE_SHUTDOWN
    ' STRING ExchangeDriverID;
    ' STRING UserID;
    ' STRING UserAddress;

    Private Const mciMessageVersion As Short = 1

    Public Sub New()
        MyBase.new(MessageType.ExchangeShutdown, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.new(MessageType.ExchangeShutdown, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub


    Public ExchangeDriverID As String
    Public UserID As String
    Public UserAddress As String

    Protected Overrides Sub InitMessageData()
        Me.ExchangeDriverID = ""
        Me.UserID = ""
        Me.UserAddress = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New IO.MemoryStream
        Dim oWrite As New IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)
        ' Null fields go out as empty strings, so a parsed message never holds Nothing.
        oWrite.Write(IfNull(Me.ExchangeDriverID, ""))
        oWrite.Write(IfNull(Me.UserID, ""))
        oWrite.Write(IfNull(Me.UserAddress, ""))
        Return oMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemory As New IO.MemoryStream(pbData)
        Dim oRead As New IO.BinaryReader(oMemory, System.Text.Encoding.UTF8)
        ' The driver and user IDs are upper-cased on read, so a UserID of "trader1" written here
        ' parses back as "TRADER1".
        Me.ExchangeDriverID = UCase$(oRead.ReadString)
        Me.UserID = UCase$(oRead.ReadString)
        ' The address is kept exactly as sent.
        Me.UserAddress = oRead.ReadString
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlMessage As Xml.XmlNode = Nothing

        oXmlMessage = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlMessage)
        XMLUtil.SaveAttribute(oXmlMessage, "ExchangeDriverID", Me.ExchangeDriverID)
        XMLUtil.SaveAttribute(oXmlMessage, "UserID", Me.UserID)
        XMLUtil.SaveAttribute(oXmlMessage, "UserAddress", Me.UserAddress)
        Return oXmlMessage.OuterXml
    End Function

End Class
