''' <summary>
''' Sends an exchange ID and a contract ID, followed by a list whose storage, serialization and XML
''' belong to the MessageArray base, marked Obsolete. Each override handles the two header strings
''' first and then passes the same writer, reader or XML node to the matching Base call. The header
''' must therefore stay ahead of the list in both directions.
''' </summary>
<Obsolete("This class not needed when 2.0.70 is minimum version.")> _
Public Class MsgContractMonthDetailsMulti
    Inherits MessageArray

    Public ExchangeID As String
    Public ContractID As String


    Public Sub New()
        MyBase.New(MessageType.ContractMonthDetailsMulti, MessageCategory.Depth)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ContractMonthDetailsMulti, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' Base list state is reset before the header fields are given their empty defaults.
        BaseInitMessageData()
        ExchangeID = ""
        ContractID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)

        ' BinaryWriter.Write(String) rejects Nothing, so each header string goes through IfNull
        ' with an empty fallback.
        oWriter.Write(IfNull(ExchangeID, ""))
        oWriter.Write(IfNull(ContractID, ""))
        BaseBuildMessageBytes(oWriter)

        Return oMemoryStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemoryStream As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)

        ExchangeID = oReader.ReadString
        ContractID = oReader.ReadString
        ' The reader is already past both header strings here, so the base starts exactly at the
        ' list data.
        BaseParseMessageBytes(oReader)

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLdoc As New System.Xml.XmlDocument
        Dim oMainNode As System.Xml.XmlNode
        oMainNode = oXMLdoc.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXMLdoc.AppendChild(oMainNode)
        XMLUtil.SaveAttribute(oMainNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oMainNode, "ContractID", ContractID)

        ListToXML(oMainNode)

        Return XMLUtil.FormatXML(oMainNode.OuterXml)

    End Function

End Class
