' Carries a throttle update notification made of the notification header followed by a time
' interval, a message count and a disconnect limit, with no padding. InitMessageData clears the
' three nullable fields. ParseMessageBytes fills them from the raw bytes, BuildMessageBytes writes
' them in the same order, and BuildMessageXML lists them as attributes. Versions 1 and 2 share the
' layout, while any other version builds an empty array and leaves the fields untouched on parse.
' Unlike the other classes here, UsesMsgSeqNum is not overridden, so the base value applies.
Imports System.IO

<CLSCompliant(False)> _
Public Class MsgEurexETIThrottleUpdateNotification
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Declared as Long and written with ETIWriteInt64, unlike the two unsigned 32-bit fields that
    ''' follow.
    ''' </summary>
    Public ThrottleTimeInterval As Nullable(Of Long)
    Public ThrottleNoMsgs As Nullable(Of UInt32)
    Public ThrottleDisconnectLimit As Nullable(Of UInt32)

    Public Sub New()
        MyBase.New(MessageType.EurexETIThrottleUpdateNotification, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIThrottleUpdateNotification, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        ThrottleTimeInterval = Nothing
        ThrottleNoMsgs = Nothing
        ThrottleDisconnectLimit = Nothing

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oMStream, System.Text.Encoding.UTF8)

        ' Fixed length part
        Select Case MessageVersion
            Case 1
                WriteNotifHeader(oWriter)
                ' Field order must match ParseMessageBytes exactly, since reading is purely
                ' positional.
                ETIWriteInt64(oWriter, ThrottleTimeInterval)
                ETIWriteUInt32(oWriter, ThrottleNoMsgs)
                ETIWriteUInt32(oWriter, ThrottleDisconnectLimit)

            Case 2
                WriteNotifHeader(oWriter)
                ETIWriteInt64(oWriter, ThrottleTimeInterval)
                ETIWriteUInt32(oWriter, ThrottleNoMsgs)
                ETIWriteUInt32(oWriter, ThrottleDisconnectLimit)

        End Select

        Return oMStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMStream As New MemoryStream(pbData)
        Dim oReader As New BinaryReader(oMStream, System.Text.Encoding.UTF8)

        ' Fixed length part
        Select Case MessageVersion
            Case 1
                ReadNotifHeader(oReader)
                ThrottleTimeInterval = ETIReadInt64(oReader)
                ThrottleNoMsgs = ETIReadUInt32(oReader)
                ThrottleDisconnectLimit = ETIReadUInt32(oReader)

            Case 2
                ' Each read advances the stream, so swapping two reads would put the count and
                ' limit values in the wrong fields.
                ReadNotifHeader(oReader)
                ThrottleTimeInterval = ETIReadInt64(oReader)
                ThrottleNoMsgs = ETIReadUInt32(oReader)
                ThrottleDisconnectLimit = ETIReadUInt32(oReader)

        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New Xml.XmlDocument
        Dim oBaseNode As Xml.XmlNode = oDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oBaseNode)

        ' Header attributes come first, followed by the three fields in wire order.
        TraceNotifHeader(oBaseNode)
        XMLUtil.SaveAttribute(oBaseNode, "ThrottleTimeInterval", ThrottleTimeInterval)
        XMLUtil.SaveAttribute(oBaseNode, "ThrottleNoMsgs", ThrottleNoMsgs)
        XMLUtil.SaveAttribute(oBaseNode, "ThrottleDisconnectLimit", ThrottleDisconnectLimit)

        Return oBaseNode.OuterXml
    End Function

End Class
