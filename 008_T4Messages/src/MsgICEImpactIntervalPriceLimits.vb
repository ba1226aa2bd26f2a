' Carries an interval price limit notice for one market: a hold type, a notification time, a
' direction flag, a hold duration, and upper and lower limits. MarketID comes from the
' MsgICEImpactMarketMessage base and is written first. The builder and parser share a 34-byte
' layout in which one-character strings sit between numeric fields, so the later fields land on
' odd offsets. BuildMessageXML writes the same fields as attributes of an element named after the
' message type.
Imports T4.Messages
Imports System.IO
Imports System.Xml
Imports System.Linq


    'Begin class definitions for MsgICEImpactIntervalPriceLimits

    Public Class MsgICEImpactIntervalPriceLimits
        Inherits MsgICEImpactMarketMessage

        Public Sub New()
            MyBase.New(MessageType.ICEImpactIntervalPriceLimits, MessageCategory.Depth)
        End Sub

        Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
            MyBase.New(MessageType.ICEImpactIntervalPriceLimits, MessageCategory.Depth, piMessageVersion, pbData)
        End Sub

        Protected Overrides Sub InitMessageData()
            ' The string fields are given no starting values, so they stay Nothing until they are
            ' set or parsed; BuildMessageXML puts empty strings in their place.
            BaseInitMessageData()
        End Sub


        Public IPLHoldType As String
        Public NotificationDateTime As Int64
        Public IsUp As String
        Public IPLHoldDuration As Int32
        ''' <summary>
        ''' These 64-bit limits are stored exactly as decoded, and no scaling is applied in this
        ''' code.
        ''' </summary>
        Public IPLUp As Int64
        Public IPLDown As Int64


        Protected Overrides Function BuildMessageBytes() As Byte()

            Dim lMemoryStream As New MemoryStream()
            Dim lBinaryWriter As New BinaryWriter(lMemoryStream)


            EncodeIntegerValue(Me.MarketID, lBinaryWriter)
            EncodeStringValue(Me.IPLHoldType, 1, lBinaryWriter)
            EncodeLongValue(Me.NotificationDateTime, lBinaryWriter)
            EncodeStringValue(Me.IsUp, 1, lBinaryWriter)
            EncodeIntegerValue(Me.IPLHoldDuration, lBinaryWriter)
            EncodeLongValue(Me.IPLUp, lBinaryWriter)
            EncodeLongValue(Me.IPLDown, lBinaryWriter)

            Return lMemoryStream.ToArray()

        End Function

        Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

            ' Layout: MarketID 0–3, IPLHoldType 4, NotificationDateTime 5–12, IsUp 13,
            ' IPLHoldDuration 14–17, IPLUp 18–25, IPLDown 26–33.
            Me.MarketID = DecodeIntegerValue(pbData, 0)
            Me.IPLHoldType = DecodeStringValue(pbData, 4, 1)
            Me.NotificationDateTime = DecodeLongValue(pbData, 5)
            Me.IsUp = DecodeStringValue(pbData, 13, 1)
            Me.IPLHoldDuration = DecodeIntegerValue(pbData, 14)
            Me.IPLUp = DecodeLongValue(pbData, 18)
            Me.IPLDown = DecodeLongValue(pbData, 26)


        End Sub

        Protected Overrides Function BuildMessageXML() As String
            Dim lXMLDoc As New XmlDocument()
            Dim lXMLMsg As XmlNode = lXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
            lXMLDoc.AppendChild(lXMLMsg)

            XMLUtil.SaveAttribute(lXMLMsg, "MarketID", Me.MarketID.ToString())
            ' If(x, String.Empty) turns a Nothing string into an empty attribute value, which
            ' matters for a message whose strings were never set.
            XMLUtil.SaveAttribute(lXMLMsg, "IPLHoldType", If(Me.IPLHoldType, String.Empty))
            XMLUtil.SaveAttribute(lXMLMsg, "NotificationDateTime", Me.NotificationDateTime.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "IsUp", If(Me.IsUp, String.Empty))
            XMLUtil.SaveAttribute(lXMLMsg, "IPLHoldDuration", Me.IPLHoldDuration.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "IPLUp", Me.IPLUp.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "IPLDown", Me.IPLDown.ToString())


            Return lXMLMsg.OuterXml()

        End Function

    End Class

    ' End of class MsgICEImpactIntervalPriceLimits

