Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' MsgICEImpactOpenPrice
''' </summary>
Public Class MsgICEImpactOpenPrice
    Inherits MsgICEImpactMarketMessage

    Public OpenPrice As Int64
    ''' <summary>
    ''' Raw Int64 as carried in the payload; nothing here converts it to a date.
    ''' </summary>
    Public [DateTime] As Int64

    ''' <remarks>
    ''' Auto sets the Message Type and Category.
    ''' </remarks>
    Public Sub New()
        MyBase.New(MessageType.ICEImpactOpenPrice, MessageCategory.Depth)
    End Sub

    ''' <remarks>
    ''' Auto sets the Message Type and Category.
    ''' </remarks>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactOpenPrice, MessageCategory.Depth, piMessageVersion, pbData)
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

        ' Packed big-endian with no padding: MarketID at 0, OpenPrice at 4, DateTime at 12, 20
        ' bytes in all, the same offsets ParseMessageBytes reads.
        Me.EncodeIntegerValue(MarketID, oWriter)   'Base
        Me.EncodeLongValue(OpenPrice, oWriter)
        Me.EncodeLongValue([DateTime], oWriter)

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
        ' OpenPrice is 8 bytes wide, so DateTime starts at 4 + 8 = 12; a payload under 20
        ' bytes makes a decode throw.
        Me.OpenPrice = Me.DecodeLongValue(pbData, 4)
        Me.DateTime = Me.DecodeLongValue(pbData, 12)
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

        XMLUtil.SaveAttribute(MsgNode, "MarketID", Me.MarketID.ToString)
        XMLUtil.SaveAttribute(MsgNode, "OpenPrice", Me.OpenPrice.ToString)
        XMLUtil.SaveAttribute(MsgNode, "DateTime", Me.DateTime.ToString)
        Return MsgNode.OuterXml
        'END UserCode
    End Function

End Class
