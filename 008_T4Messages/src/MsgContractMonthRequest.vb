''' <summary>
''' Requests the contract months for one exchange ID and contract ID, marked Obsolete. The payload
''' is only the two strings, written and read in the same order as BinaryWriter length-prefixed
''' UTF-8 strings. The XML form puts both strings as attributes on one element named after the
''' message type.
''' </summary>
<Obsolete("This class not needed when 2.0.70 is minimum version.")> _
Public Class MsgContractMonthRequest
    Inherits Message

    Const mciMessageVersion As Short = 1

    Private msExchangeID As String
    Private msContractID As String

    Public Sub New()
        MyBase.New(MessageType.ContractMonthRequest, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ContractMonthRequest, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        msExchangeID = ""
        msContractID = ""
    End Sub

    Public Property ExchangeID() As String
        Get
            Return msExchangeID
        End Get
        Set(ByVal Value As String)
            ' Unlike the detail message, these setters store without comparing and keep no change
            ' flag; Nothing is stored as given and goes through IfNull only in BuildMessageBytes.
            msExchangeID = Value
        End Set
    End Property

    Public Property ContractID() As String
        Get
            Return msContractID
        End Get
        Set(ByVal Value As String)
            msContractID = Value
        End Set
    End Property


    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)
        oWriter.Write(IfNull(msExchangeID, ""))
        oWriter.Write(IfNull(msContractID, ""))
        Return oMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemoryStream As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)
        ' Data shorter than its length prefixes makes ReadString throw EndOfStreamException, and
        ' bytes after the second string are not read.
        msExchangeID = oReader.ReadString
        msContractID = oReader.ReadString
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
