''' <summary>
''' Requests the relations of one exchange ID and contract ID, marked Obsolete. Both strings are
''' written with WriteShortString and read with ReadShortString in the same order. The XML form puts
''' them as attributes on one element named after the message type.
''' </summary>
<Obsolete("This class not needed when 2.0.70 is minimum version.")> _
Public Class MsgContractRelationRequest
    Inherits Message

    Const mciMessageVersion As Short = 1

    Public ExchangeID As String
    Public ContractID As String

    Public Sub New()
        MyBase.New(MessageType.ContractRelationRequest, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ContractRelationRequest, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Both public fields default to empty strings, and callers may overwrite them directly because
    ''' they are plain fields.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        ContractID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)

        WriteShortString(oWriter, ExchangeID)
        WriteShortString(oWriter, ContractID)

        Return oMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemoryStream As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)

        ' Must match the order in BuildMessageBytes: exchange ID first, then contract ID.
        ExchangeID = ReadShortString(oReader)
        ContractID = ReadShortString(oReader)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLdoc As New System.Xml.XmlDocument
        Dim oMainNode As System.Xml.XmlNode

        oMainNode = oXMLdoc.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXMLdoc.AppendChild(oMainNode)

        XMLUtil.SaveAttribute(oMainNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oMainNode, "ContractID", ContractID)

        Return XMLUtil.FormatXML(oMainNode.OuterXml)
    End Function

End Class
