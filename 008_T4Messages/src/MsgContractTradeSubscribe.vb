''' <summary>
''' Holds an exchange ID, a contract ID and a Subscribe flag, and serializes them in that order to a
''' binary payload and to XML attributes named after the fields.
''' </summary>
Public Class MsgContractTradeSubscribe
    Inherits Message

    'Persistent Message Data:
    Private Const mciMessageVersion As Short = 1
    Public ExchangeID As String
    Public ContractID As String
    Public Subscribe As Boolean

    Public Sub New()
        MyBase.New(MessageType.ContractTradeSubscribe, MessageCategory.Depth, MsgContractTradeSubscribe.mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ContractTradeSubscribe, MessageCategory.Depth, piMessageVersion, MsgContractTradeSubscribe.mciMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        ContractID = ""
        ' Subscribe defaults to False until a caller sets it or a payload is parsed.
        Subscribe = False
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loDataStream As New IO.MemoryStream
        Dim loDataWriter As New IO.BinaryWriter(loDataStream, System.Text.Encoding.UTF8)

        WriteShortString(loDataWriter, ExchangeID)
        WriteShortString(loDataWriter, ContractID)
        ' Subscribe is written last, after two short strings, so any new field must be appended
        ' after it to keep existing payloads readable.
        WriteBoolean(loDataWriter, Subscribe)

        Return loDataStream.ToArray
    End Function

    ''' <summary>
    ''' There is no version check, so every payload is read as exactly these three fields.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loDataStream As New IO.MemoryStream(pbData)
        Dim loDataReader As New IO.BinaryReader(loDataStream, System.Text.Encoding.UTF8)

        ExchangeID = ReadShortString(loDataReader)
        ContractID = ReadShortString(loDataReader)
        Subscribe = ReadBoolean(loDataReader)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDocument As New Xml.XmlDocument
        Dim oMsgNode As Xml.XmlNode

        oMsgNode = oDocument.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDocument.AppendChild(oMsgNode)

        XMLUtil.SaveAttribute(oMsgNode, NameOf(ExchangeID), ExchangeID)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(ContractID), ContractID)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(Subscribe), Subscribe)

        Return oMsgNode.OuterXml
    End Function

End Class
