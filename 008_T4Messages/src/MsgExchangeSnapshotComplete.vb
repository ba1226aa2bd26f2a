
''' <summary>
''' Message with no body beyond its type. Its bytes are always empty, parsing reads nothing, and its
''' XML is a bare element named after the message type.
''' </summary>
Public Class MsgExchangeSnapshotComplete
    Inherits Message

    ' ExchangeSnapshotComplete
    ' #define EXCHANGE_SNAPSHOT_COMPLETE 2024
    ' WORD 2024; //Message ID: EXCHANGE_SNAPSHOT_COMPLETE

    Private Const mciMessageVersion As Short = 1

    Public Sub New()
        MyBase.new(MessageType.ExchangeSnapshotComplete, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.new(MessageType.ExchangeSnapshotComplete, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' There are no fields, so there is nothing to reset.
    ''' </summary>
    Protected Overrides Sub InitMessageData()

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New IO.MemoryStream
        Dim oWrite As New IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)

        ' The writer is never used, so this returns a zero-length array.
        Return oMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemory As New IO.MemoryStream(pbData)
        ' Any bytes passed in are ignored; the reader is created but nothing is read.
        Dim oRead As New IO.BinaryReader(oMemory, System.Text.Encoding.UTF8)
    End Sub

    ''' <exclude />
    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlMessage As Xml.XmlNode = Nothing

        oXmlMessage = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlMessage)

        ' An element with no attributes or children, such as <ExchangeSnapshotComplete/>.
        Return oXmlMessage.OuterXml
    End Function

End Class
