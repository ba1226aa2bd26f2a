''' <summary>
''' Carries one market identifier string: BuildMessageBytes writes MarketID and ParseMessageBytes
''' reads it straight back.
''' </summary>
Public Class MsgMarketDepthRequest
    Inherits MsgMarketBase

    Private Const mciMessageVersion As Short = 1

#Region " Public members "
#End Region

#Region " Private members "
#End Region

    Public Sub New()
        MyBase.New(MessageType.MarketDepthRequest, MessageCategory.Depth, mciMessageVersion)

    End Sub
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.MarketDepthRequest, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)

    End Sub

    Protected Overrides Sub InitMessageData()
        ' Nothing to do
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMS As New System.IO.MemoryStream
        Dim oBW As New System.IO.BinaryWriter(oMS, System.Text.Encoding.UTF8)

        ' BinaryWriter.Write(String) rejects Nothing, so MarketID passes through Message.IfNull
        ' with an empty-string default. It is written as a length-prefixed UTF-8 string, which
        ' ReadString below reverses.
        oBW.Write(Message.IfNull(MarketID, ""))

        Return oMS.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        Dim oMS As New System.IO.MemoryStream(pbData)
        Dim oBR As New System.IO.BinaryReader(oMS, System.Text.Encoding.UTF8)

        MarketID = oBR.ReadString

    End Sub

    ''' <summary>
    ''' The XML holds only MarketID, under an element named after the message type.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim xmlParent As System.Xml.XmlNode = xmlDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")

        xmlDoc.AppendChild(xmlParent)

        XMLUtil.SaveAttribute(xmlParent, "MarketID", MarketID)

        Return xmlParent.OuterXml
    End Function

End Class
