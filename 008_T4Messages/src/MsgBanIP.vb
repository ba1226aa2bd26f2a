' Carries an IP address with two flags, NetworkMonitor and Allow, as a Misc-category BanIP
' message. The parameterless constructor builds an outgoing message at the current version, while
' the second hands received bytes and their version to the base class Message. BuildMessageBytes
' and ParseMessageBytes mirror each other: the address as a short string, then NetworkMonitor,
' then Allow. A change to one must be made to the other, because the stream carries no field
' names. BuildMessageXML renders the same three values as attributes of one element.
Imports System.IO
Imports System.Xml
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' MsgBanIP
''' Initiator:	client
''' Security Token:	required
''' </summary>
''' <remarks>
''' </remarks>
Public Class MsgBanIP : Inherits Message

#Region " Private Constants "

    Private Const mciMessageVersion As Short = 1

#End Region

#Region " Private Members "

    Public IPAddress As String
    Public NetworkMonitor As Boolean
    Public Allow As Boolean

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New(MessageType.BanIP, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, _
     ByVal pbData() As Byte)
        MyBase.New(MessageType.BanIP, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, _
         False)
    End Sub

#End Region

#Region " Public Methods "
#End Region

#Region " Overridable Methods "

    Protected Overrides Sub InitMessageData()

        ' Only the address needs a start value; both flags already default to False, so a fresh
        ' message has them off until set.
        IPAddress = ""

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemoryStream As New MemoryStream
        Dim loBinaryWriter As New BinaryWriter(loMemoryStream, System.Text.Encoding.UTF8)

        WriteShortString(loBinaryWriter, IPAddress)
        WriteBoolean(loBinaryWriter, NetworkMonitor)
        WriteBoolean(loBinaryWriter, Allow)
        Return loMemoryStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loMemoryStream As New MemoryStream(pbData)
        Dim loBinaryReader As New BinaryReader(loMemoryStream, System.Text.Encoding.UTF8)
        IPAddress = ReadShortString(loBinaryReader)
        NetworkMonitor = ReadBoolean(loBinaryReader)
        Allow = ReadBoolean(loBinaryReader)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDocument As New XmlDocument
        Dim loXmlNode As XmlNode = _
         loXmlDocument.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        loXmlDocument.AppendChild(loXmlNode)

        XMLUtil.SaveAttribute(loXmlNode, "IPAddress", IPAddress)
        ' Boolean.ToString gives "True" or "False", so the attribute text is capitalised that way
        ' for both flags.
        XMLUtil.SaveAttribute(loXmlNode, "NetworkMonitor", NetworkMonitor.ToString)
        XMLUtil.SaveAttribute(loXmlNode, "Allow", Allow.ToString)

        Return loXmlNode.OuterXml

    End Function

#End Region

End Class
