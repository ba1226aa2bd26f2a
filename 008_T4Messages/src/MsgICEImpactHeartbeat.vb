' Carries a single 64-bit DateTime value and converts it to and from an eight-byte binary body and
' an XML element named after the message type.
Imports T4.Messages
Imports System.IO
Imports System.Xml
Imports System.Linq


    'Begin class definitions for MsgICEImpactHeartbeat

    Public Class MsgICEImpactHeartbeat
        Inherits MsgICEImpactMessageBase

        Public Sub New()
            MyBase.New(MessageType.ICEImpactHeartbeat, MessageCategory.Misc)
        End Sub

        Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
            MyBase.New(MessageType.ICEImpactHeartbeat, MessageCategory.Misc, piMessageVersion, pbData)
        End Sub

        Protected Overrides Sub InitMessageData()
            BaseInitMessageData()
        End Sub


        ''' <summary>
        ''' Kept as a raw 64-bit number. No conversion to a date is done here, and the XML shows the
        ''' plain number.
        ''' </summary>
        Public DateTime As Int64


        Protected Overrides Function BuildMessageBytes() As Byte()

            Dim lMemoryStream As New MemoryStream()
            Dim lBinaryWriter As New BinaryWriter(lMemoryStream)


            EncodeLongValue(Me.DateTime, lBinaryWriter)

            Return lMemoryStream.ToArray()

        End Function

        Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

            ' The whole body is this one value at offset 0. InitMessageData is not called before
            ' it is read.
            Me.DateTime = DecodeLongValue(pbData, 0)

        End Sub

        Protected Overrides Function BuildMessageXML() As String
            Dim lXMLDoc As New XmlDocument()
            Dim lXMLMsg As XmlNode = lXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
            lXMLDoc.AppendChild(lXMLMsg)

            XMLUtil.SaveAttribute(lXMLMsg, "DateTime", Me.DateTime.ToString())

            Return lXMLMsg.OuterXml()

        End Function

    End Class

    ' End of class MsgICEImpactHeartbeat

