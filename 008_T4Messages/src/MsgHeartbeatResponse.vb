' Carries a heartbeat reply of a 64-bit timestamp and a 32-bit CPU usage, packed as a fixed
' 12-byte binary body that BuildMessageBytes and ParseMessageBytes must keep in the same order,
' and also rendered as XML.
Imports System
Imports System.Text

Imports System.IO
Imports System.Xml

Public Class MsgHeartbeatResponse
    Inherits Message

    Private Const mciMessageVersion As Short = 1

    Public TimeStamp As Long
    Public CPUUsage As Integer

#Region "Public Methods"
    Public Sub New()
        MyBase.New(MessageType.HeartbeatResponse, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.HeartbeatResponse, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub
#End Region ' Public Methods

    ' Build and Parse the anatomy of the message
#Region "Message Handlers"
    ''' <summary>
    ''' Nothing is reset here, so TimeStamp and CPUUsage keep their current values.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' nothing
    End Sub

    ''' <summary>
    ''' BinaryWriter writes little-endian values, so TimeStamp takes bytes 0 to 7 and CPUUsage bytes
    ''' 8 to 11.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim mdStream As New MemoryStream
        Dim mdFormatter As New BinaryWriter(mdStream, System.Text.Encoding.UTF8)

        mdFormatter.Write(TimeStamp)
        mdFormatter.Write(CPUUsage)

        Return mdStream.ToArray()
    End Function

    ''' <summary>
    ''' Reads Int64 then Int32; fewer than 12 bytes makes BinaryReader throw EndOfStreamException,
    ''' and trailing bytes are left unread.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim mdStream As New MemoryStream(pbData)
        Dim mdFormatter As New BinaryReader(mdStream, System.Text.Encoding.UTF8)

        TimeStamp = mdFormatter.ReadInt64
        CPUUsage = mdFormatter.ReadInt32

    End Sub
#End Region ' Message Handlers

    ' XML Functions
#Region "XML Functions"
    ''' <summary>
    ''' Only the two values are written, as decimal text, with no base attributes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim docXML As New XmlDocument()
        Dim node As XmlNode = docXML.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        docXML.AppendChild(node)
        XMLUtil.SaveAttribute(node, "TimeStamp", TimeStamp.ToString())
        XMLUtil.SaveAttribute(node, "CPUUsage", CPUUsage.ToString())
        Return node.OuterXml
    End Function
#End Region

End Class ' MsgHeartbeatResponse
