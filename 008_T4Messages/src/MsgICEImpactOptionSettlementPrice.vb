Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' MsgICEImpactOptionSettlementPrice
''' </summary>
Public Class MsgICEImpactOptionSettlementPrice
    Inherits MsgICEImpactMarketMessage

    Public SettlementPrice As Int64
    Public [DateTime] As Int64
    Public IsOfficial As Boolean
    Public ValuationDateTime As Int64
    Public Volatility As Int64

    ''' <remarks>
    ''' Auto sets the Message Type and Category.
    ''' </remarks>
    Public Sub New()
        MyBase.New(MessageType.ICEImpactOptionSettlementPrice, MessageCategory.Misc)
    End Sub

    ''' <remarks>
    ''' Auto sets the Message Type and Category.
    ''' </remarks>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactOptionSettlementPrice, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Set Message Version specific defaults for the message fields.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Me.BaseInitMessageData()
        'START UserCode(InitMessageData)

        'END UserCode
    End Sub

    ''' <summary>
    ''' Builds the message in to a byte array to be sent from this class's public instance
    ''' variables. Overrides method in base class.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        'START UserCode(BuildMessageBytes)
        Dim oStream As New MemoryStream()
        Dim oWriter As New BinaryWriter(oStream)
        ' Packed big-endian in this order: MarketID 0, SettlementPrice 4, DateTime 12,
        ' IsOfficial 20, ValuationDateTime 21, Volatility 29, 37 bytes in all.
        Me.EncodeIntegerValue(Me.MarketID, oWriter)   'Base

        Me.EncodeLongValue(Me.SettlementPrice, oWriter)
        Me.EncodeLongValue(Me.DateTime, oWriter)
        ' IsOfficial takes a single 'Y' or 'N' byte, which is why the two longs after it sit
        ' at the odd offsets 21 and 29.
        Me.EncodeBooleanValue(Me.IsOfficial, oWriter)
        Me.EncodeLongValue(Me.ValuationDateTime, oWriter)
        Me.EncodeLongValue(Me.Volatility, oWriter)

        Return oStream.ToArray
        'END UserCode
    End Function

    ''' <summary>
    ''' Parse the message data in the specified byte array and load it into the
    ''' corresponding local public instance variables. Overrides base class.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        'START UserCode(ParseMessageBytes)
        Me.MarketID = Me.DecodeIntegerValue(pbData, 0)
        Me.SettlementPrice = Me.DecodeLongValue(pbData, 4)
        Me.DateTime = Me.DecodeLongValue(pbData, 12)
        ' Any byte other than 'Y' or 'y' parses as False, including a zero byte.
        Me.IsOfficial = Me.DecodeBooleanValue(pbData, 20)
        Me.ValuationDateTime = Me.DecodeLongValue(pbData, 21)
        ' Volatility ends at 29 + 8 = 37; a shorter payload makes this decode throw.
        Me.Volatility = Me.DecodeLongValue(pbData, 29)
        'END UserCode
    End Sub

    ''' <summary>
    ''' Parse the public instance variables of the message as XML.
    ''' Overrides base class.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        'START UserCode(BuildMessageXml)
        Dim XMLDoc As New XmlDocument
        Dim MsgNode As XmlNode = XMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        XMLDoc.AppendChild(MsgNode)
        XMLUtil.SaveAttribute(MsgNode, "MarketID", Me.MarketID)


        XMLUtil.SaveAttribute(MsgNode, "SettlementPrice", Me.SettlementPrice)
        XMLUtil.SaveAttribute(MsgNode, "DateTime", Me.DateTime)
        ' Rendered with Boolean.ToString, so the attribute reads "True" or "False", not the
        ' wire's 'Y' or 'N'.
        XMLUtil.SaveAttribute(MsgNode, "IsOfficial", Me.IsOfficial.ToString)
        XMLUtil.SaveAttribute(MsgNode, "ValuationDateTime", Me.ValuationDateTime)
        XMLUtil.SaveAttribute(MsgNode, "Volatility", Me.Volatility)
        Return MsgNode.OuterXml
        'END UserCode
    End Function

End Class
