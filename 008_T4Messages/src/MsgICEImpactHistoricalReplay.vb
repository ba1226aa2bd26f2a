Imports T4.Messages
Imports System.IO
Imports System.Xml
Imports System.Linq


    'Begin class definitions for MsgICEImpactHistoricalReplay

    Public Class MsgICEImpactHistoricalReplay
        Inherits MsgICEImpactRequestMessageBase

        ''' <summary>
        ''' Builds an empty replay request to fill in, and hands the message type and the Misc
        ''' category to the request base.
        ''' </summary>
        Public Sub New()
            MyBase.New(MessageType.ICEImpactHistoricalReplay, MessageCategory.Misc)
        End Sub

        ''' <summary>
        ''' Takes a message version and the raw body bytes, and passes them to the request base with
        ''' the same type and category.
        ''' </summary>
        Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
            MyBase.New(MessageType.ICEImpactHistoricalReplay, MessageCategory.Misc, piMessageVersion, pbData)
        End Sub

        Protected Overrides Sub InitMessageData()
            BaseInitMessageData()
            ' Only the address is given a value here; the numeric fields are not touched.
            Me.MulticastGroupAddr = String.Empty
        End Sub


        Public MulticastGroupAddr As String
        ''' <summary>
        ''' Signed 16-bit, so it holds -32768 to 32767.
        ''' </summary>
        Public MulticastGroupPort As Int16
        Public SessionID As Int16
        ''' <summary>
        ''' StartSequenceNumber is written at offset 23 and EndSequenceNumber at offset 27, and
        ''' neither the builder nor the parser compares the two.
        ''' </summary>
        Public StartSequenceNumber As Int32
        Public EndSequenceNumber As Int32


        ''' <summary>
        ''' RequestSeqID is inherited from MsgICEImpactRequestMessageBase. Layout: 4 + 15 + 2 + 2 +
        ''' 4 + 4 = 31 bytes.
        ''' </summary>
        Protected Overrides Function BuildMessageBytes() As Byte()

            Dim lMemoryStream As New MemoryStream()
            Dim lBinaryWriter As New BinaryWriter(lMemoryStream)


            ' The write order is the wire layout, and ParseMessageBytes reads at fixed offsets
            ' that assume it, so moving or resizing a field here means changing every later offset
            ' there.
            EncodeIntegerValue(Me.RequestSeqID, lBinaryWriter)
            ' The fixed width of 15 is what places the port at offset 19 on the reading side.
            EncodeStringValue(Me.MulticastGroupAddr, 15, lBinaryWriter)
            EncodeShortValue(Me.MulticastGroupPort, lBinaryWriter)
            EncodeShortValue(Me.SessionID, lBinaryWriter)
            EncodeIntegerValue(Me.StartSequenceNumber, lBinaryWriter)
            EncodeIntegerValue(Me.EndSequenceNumber, lBinaryWriter)

            Return lMemoryStream.ToArray()

        End Function

        ''' <summary>
        ''' Overwrites all six fields straight from the body without calling InitMessageData, so
        ''' nothing from an earlier parse survives.
        ''' </summary>
        Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

            ' Offsets follow the write order. The address spans 4 to 18, so the port starts at 19
            ' and EndSequenceNumber occupies 27 to 30.
            Me.RequestSeqID = DecodeIntegerValue(pbData, 0)
            Me.MulticastGroupAddr = DecodeStringValue(pbData, 4, 15)
            Me.MulticastGroupPort = DecodeShortValue(pbData, 19)
            Me.SessionID = DecodeShortValue(pbData, 21)
            Me.StartSequenceNumber = DecodeIntegerValue(pbData, 23)
            ' This read ends at byte 30, so a body shorter than 31 bytes does not hold the full
            ' message.
            Me.EndSequenceNumber = DecodeIntegerValue(pbData, 27)


        End Sub

        Protected Overrides Function BuildMessageXML() As String
            Dim lXMLDoc As New XmlDocument()
            Dim lXMLMsg As XmlNode = lXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
            lXMLDoc.AppendChild(lXMLMsg)

            ' Attributes follow the wire order, under an element named after MessageType.
            XMLUtil.SaveAttribute(lXMLMsg, "RequestSeqID", Me.RequestSeqID)
            XMLUtil.SaveAttribute(lXMLMsg, "MulticastGroupAddr", Me.MulticastGroupAddr)
            XMLUtil.SaveAttribute(lXMLMsg, "MulticastGroupPort", Me.MulticastGroupPort)
            XMLUtil.SaveAttribute(lXMLMsg, "SessionID", Me.SessionID)
            XMLUtil.SaveAttribute(lXMLMsg, "StartSequenceNumber", Me.StartSequenceNumber)
            XMLUtil.SaveAttribute(lXMLMsg, "EndSequenceNumber", Me.EndSequenceNumber)


            ' Only the message element's markup is returned, with no XML declaration.
            Return lXMLMsg.OuterXml()

        End Function

    End Class

    ' End of class MsgICEImpactHistoricalReplay

