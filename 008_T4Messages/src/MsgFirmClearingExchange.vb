' Carries whether a firm is enabled for a given clearing exchange, as an Account-category message
' that can be rendered as bytes or as an XML element. The byte layout is FirmID and
' ClearingExchange through WriteShortString, then Enabled through WriteBoolean. ParseMessageBytes
' reads the same three fields in the same order with the matching Read helpers, so a change to one
' method needs the mirror change in the other.
Imports System.Xml
Imports System.IO

''' <summary>A firm's authorization status with a clearing firm</summary>
Public Class MsgFirmClearingExchange
    Inherits Message

    Private Const mciMessageVersion As Int16 = 1

    Public FirmID As String
    Public ClearingExchange As String
    Public Enabled As Boolean

    Public Sub New()
        MyBase.New(MessageType.FirmClearingExchange, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FirmClearingExchange, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' Initialize default values
        Me.FirmID = ""
        Me.ClearingExchange = ""
        Me.Enabled = False
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMemoryStream As MemoryStream
        Dim loBinaryWriter As BinaryWriter

        loMemoryStream = New MemoryStream
        loBinaryWriter = New BinaryWriter(loMemoryStream, System.Text.UTF8Encoding.UTF8)

        Message.WriteShortString(loBinaryWriter, Me.FirmID)
        Message.WriteShortString(loBinaryWriter, Me.ClearingExchange)
        Message.WriteBoolean(loBinaryWriter, Me.Enabled)

        Return loMemoryStream.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMemoryStream As MemoryStream
        Dim loBinaryReader As BinaryReader

        loMemoryStream = New MemoryStream(pbData)
        loBinaryReader = New BinaryReader(loMemoryStream, System.Text.UTF8Encoding.UTF8)

        ' FirmID is uppercased on read but written as given, so an ID sent as "ab1" comes back as
        ' "AB1"; ClearingExchange keeps its case.
        Me.FirmID = UCase(Message.ReadShortString(loBinaryReader))
        Me.ClearingExchange = Message.ReadShortString(loBinaryReader)
        Me.Enabled = Message.ReadBoolean(loBinaryReader)

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As System.Xml.XmlDocument
        Dim loXMLNode As System.Xml.XmlNode

        loXMLDoc = New XmlDocument
        loXMLNode = loXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        loXMLDoc.AppendChild(loXMLNode)

        XMLUtil.SaveAttribute(loXMLNode, "FirmID", Me.FirmID)
        XMLUtil.SaveAttribute(loXMLNode, "ClearingExchange", Me.ClearingExchange)
        ' Enabled is passed as a Boolean here, not converted with ToString as in the other firm
        ' messages.
        XMLUtil.SaveAttribute(loXMLNode, "Enabled", Me.Enabled)

        Return loXMLNode.OuterXml

    End Function

End Class
