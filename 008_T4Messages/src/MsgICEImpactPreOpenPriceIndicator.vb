' Holds a pre-open price indicator for one market: it encodes MarketID, PreOpenPrice and DateTime
' into a 20-byte payload, decodes them back, and writes them as XML attributes.
Imports System.IO
Imports System.Xml

Public Class MsgICEImpactPreOpenPriceIndicator
    Inherits MsgICEImpactMarketMessage

    ''' <summary>
    ''' MarketID is not declared here; it comes from the MsgICEImpactMarketMessage base.
    ''' </summary>
    Public PreOpenPrice As Long
    Public DateTime As Long

    Public Sub New()
        MyBase.New(MessageType.ICEImpactPreOpenPriceIndicator, MessageCategory.Misc)
    End Sub

    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.ICEImpactPreOpenPriceIndicator, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim MemStream = New MemoryStream
        Dim oBinaryWriter = New BinaryWriter(MemStream)

        EncodeIntegerValue(MarketID, oBinaryWriter)
        EncodeLongValue(PreOpenPrice, oBinaryWriter)
        EncodeLongValue(DateTime, oBinaryWriter)
        Return MemStream.ToArray
    End Function

    ''' <summary>
    ''' Offsets follow the build order: the 4-byte MarketID at 0, the 8-byte PreOpenPrice at 4 and
    ''' the 8-byte DateTime at 12.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
        MarketID = DecodeIntegerValue(pbData, 0)
        PreOpenPrice = DecodeLongValue(pbData, 4)
        DateTime = DecodeLongValue(pbData, 12)
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New XmlDocument
        Dim oMessageNode As XmlNode
        oMessageNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oMessageNode)
        XMLUtil.SaveAttribute(oMessageNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oMessageNode, "PreOpenPrice", PreOpenPrice)
        XMLUtil.SaveAttribute(oMessageNode, "DateTime", DateTime)
        Return oMessageNode.OuterXml
    End Function

End Class
