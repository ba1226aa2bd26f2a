''' <summary>
''' Returns the outcome of a request identified by RequestID: a free-text status detail, a market
''' reference and, from version 2, a status code. These are serialized as three short strings
''' followed by one status byte.
''' </summary>
Public Class MsgCreateUDSResponse
    Inherits Message

    'Persistent Message Data 
    Private Const mciMessageVersion As Short = 2

    Public RequestID As String
    Public StatusDetail As String
    Public MarketRef As String
    Public Status As UDSStatus


#Region " Construction "

    Public Sub New()
        MyBase.New(MessageType.CreateUDSResponse, MessageCategory.Order, MsgCreateUDSResponse.mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CreateUDSResponse, MessageCategory.Order, piMessageVersion, MsgCreateUDSResponse.mciMessageVersion, pbData)
    End Sub

#End Region

    Protected Overrides Sub InitMessageData()
        RequestID = ""
        ' Sets Status to the enum's zero value.
        Status = 0
        StatusDetail = ""
        MarketRef = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loDataStream As New IO.MemoryStream
        Dim loDataWriter As New IO.BinaryWriter(loDataStream, System.Text.Encoding.UTF8)

        Message.WriteShortString(loDataWriter, RequestID)
        Message.WriteShortString(loDataWriter, StatusDetail)
        Message.WriteShortString(loDataWriter, MarketRef)
        ' Status is written last, as a single byte, so a version 1 payload is this same layout
        ' minus the final byte.
        WriteInt(loDataWriter, CInt(Status), Message.IntSize.Byte)

        Return loDataStream.ToArray
    End Function

    ''' <summary>
    ''' For version 1 payloads the data stops after MarketRef, and Status keeps whatever value it
    ''' held before parsing.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loDataStream As New IO.MemoryStream(pbData)
        Dim loDataReader As New IO.BinaryReader(loDataStream, System.Text.Encoding.UTF8)

        RequestID = Message.ReadShortString(loDataReader)
        StatusDetail = Message.ReadShortString(loDataReader)
        MarketRef = Message.ReadShortString(loDataReader)
        'added in version >1
        If MessageVersion > 1 Then Status = CType(ReadInt(loDataReader, Message.IntSize.Byte), UDSStatus)

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDocument As New Xml.XmlDocument
        Dim oMsgNode As Xml.XmlNode

        oMsgNode = oDocument.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDocument.AppendChild(oMsgNode)

        XMLUtil.SaveAttribute(oMsgNode, NameOf(RequestID), RequestID)
        ' Status is stored by enum name here, while the binary form stores its number.
        XMLUtil.SaveAttribute(oMsgNode, NameOf(Status), Status.ToString)
        XMLUtil.SaveAttribute(oMsgNode, "StatusDetail", StatusDetail)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(MarketRef), MarketRef)
        Return oMsgNode.OuterXml
    End Function

End Class
