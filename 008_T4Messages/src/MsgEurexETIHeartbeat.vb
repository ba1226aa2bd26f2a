' Heartbeat message with no body. BuildMessageBytes returns an empty array for every version and
' writes not even a header. ParseMessageBytes reads nothing from the data it is given, and the XML
' trace is a bare element named after the message type.
Option Explicit On
Option Strict On
Imports System.IO
Imports System.Xml
Imports T4.Utility

<CLSCompliant(False)> _
Public Class MsgEurexETIHeartbeat
    Inherits MsgEurexETIBase

    Public Sub New()
        MyBase.New(MessageType.EurexETIHeartbeat, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETIHeartbeat, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

    End Sub

    ''' <summary>
    ''' Nothing is written to the writer, so the returned array is always empty.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim objMemoryStream As New MemoryStream
        Dim objBW As New BinaryWriter(objMemoryStream, System.Text.Encoding.UTF8)

        Return objMemoryStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim objMemoryStream As New MemoryStream(pbData)
        Dim objBR As New BinaryReader(objMemoryStream, System.Text.Encoding.UTF8)

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New XmlDocument
        Dim objXMLNode As XmlNode
        objXMLNode = objXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        objXMLDoc.AppendChild(objXMLNode)

        Return objXMLNode.OuterXml
    End Function

End Class
