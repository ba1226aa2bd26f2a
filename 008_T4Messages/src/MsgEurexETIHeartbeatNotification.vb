' Heartbeat notification whose binary form is only the notification header. Versions 1 and 2 write
' and read the same header, while any other version builds an empty array and parses nothing. The
' XML trace holds the header attributes on an element named after the message type.
Option Explicit On
Option Strict On
Imports System.IO
Imports System.Xml
Imports T4.Utility

<CLSCompliant(False)> _
Public Class MsgEurexETIHeartbeatNotification
    Inherits MsgEurexETIBase

    Public Sub New()
        MyBase.New(MessageType.EurexETIHeartbeatNotification, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETIHeartbeatNotification, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim objMemoryStream As New MemoryStream
        Dim objBW As New BinaryWriter(objMemoryStream, System.Text.Encoding.UTF8)

        ' With no Case Else, a version other than 1 or 2 returns an empty array rather than a
        ' header.
        Select Case MessageVersion
            Case 1
                Me.WriteNotifHeader(objBW)
            Case 2
                Me.WriteNotifHeader(objBW)
        End Select

        Return objMemoryStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim objMemoryStream As New MemoryStream(pbData)
        Dim objBR As New BinaryReader(objMemoryStream, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                Me.ReadNotifHeader(objBR)
            Case 2
                Me.ReadNotifHeader(objBR)
        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New XmlDocument
        Dim objXMLNode As XmlNode
        objXMLNode = objXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        objXMLDoc.AppendChild(objXMLNode)

        ' The trace holds only the header attributes, since the message has no body fields.
        Me.TraceNotifHeader(objXMLNode)
        Return objXMLNode.OuterXml
    End Function

End Class
