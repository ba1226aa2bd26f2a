Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' MsgICEImpactMarketStatistics
''' </summary>
Public Class MsgICEImpactMarketStatistics
    Inherits MsgICEImpactMarketMessage

    ''' <summary>
    ''' Field order here is the wire order: four 4-byte counts follow the 4-byte MarketID, then
    ''' four 8-byte values.
    ''' </summary>
    Public Volume As Integer
    Public BlockVolume As Integer
    Public EFSVolume As Integer
    Public EFPVolume As Integer
    Public High As Int64
    Public Low As Int64
    Public VWAP As Int64
    ''' <summary>
    ''' Kept as the raw Int64 from the payload; nothing here turns it into a System.DateTime,
    ''' and the brackets only let the name match that type.
    ''' </summary>
    Public [DateTime] As Int64

    ''' <remarks>
    ''' Auto sets the Message Type and Category.
    ''' </remarks>
    Public Sub New()
        MyBase.New(MessageType.ICEImpactMarketStatistics, MessageCategory.Depth)
    End Sub

    ''' <remarks>
    ''' Auto sets the Message Type and Category.
    ''' </remarks>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactMarketStatistics, MessageCategory.Depth, piMessageVersion, pbData)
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

        ' Each value is written big-endian with no padding, so the order of these calls fixes
        ' the offsets ParseMessageBytes reads: MarketID 0, Volume 4, BlockVolume 8, EFSVolume
        ' 12, EFPVolume 16, High 20, Low 28, VWAP 36, DateTime 44, 52 bytes in all.
        Me.EncodeIntegerValue(MarketID, oWriter)   'Base
        Me.EncodeIntegerValue(Volume, oWriter)
        Me.EncodeIntegerValue(BlockVolume, oWriter)
        Me.EncodeIntegerValue(EFSVolume, oWriter)
        Me.EncodeIntegerValue(EFPVolume, oWriter)
        Me.EncodeLongValue(High, oWriter)
        Me.EncodeLongValue(Low, oWriter)
        Me.EncodeLongValue(VWAP, oWriter)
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
        ' These offsets must move together with the write order in BuildMessageBytes; a
        ' payload shorter than 52 bytes makes a decode throw instead of leaving fields at
        ' zero.
        Me.Volume = Me.DecodeIntegerValue(pbData, 4)
        Me.BlockVolume = Me.DecodeIntegerValue(pbData, 8)
        Me.EFSVolume = Me.DecodeIntegerValue(pbData, 12)
        Me.EFPVolume = Me.DecodeIntegerValue(pbData, 16)
        Me.High = Me.DecodeLongValue(pbData, 20)
        Me.Low = Me.DecodeLongValue(pbData, 28)
        Me.VWAP = Me.DecodeLongValue(pbData, 36)
        Me.DateTime = Me.DecodeLongValue(pbData, 44)
        'END UserCode
    End Sub

    ''' <summary>
    ''' Parse the public instance variables of the message as XML.
    ''' Overrides base class.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        'START UserCode(BuildMessageXml)
        Dim XMLDoc As New XmlDocument
        ' The element is named after the MessageType enum member, so renaming that member
        ' changes the XML element name.
        Dim MsgNode As XmlNode = XMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        XMLDoc.AppendChild(MsgNode)

        XMLUtil.SaveAttribute(MsgNode, "MarketID", Me.MarketID.ToString)
        XMLUtil.SaveAttribute(MsgNode, "Volume", Me.Volume.ToString)
        XMLUtil.SaveAttribute(MsgNode, "BlockVolume", Me.BlockVolume.ToString)
        XMLUtil.SaveAttribute(MsgNode, "EFSVolume", Me.EFSVolume.ToString)
        XMLUtil.SaveAttribute(MsgNode, "EFPVolume", Me.EFPVolume.ToString)
        XMLUtil.SaveAttribute(MsgNode, "High", Me.High.ToString)
        XMLUtil.SaveAttribute(MsgNode, "Low", Me.Low.ToString)
        XMLUtil.SaveAttribute(MsgNode, "VWAP", Me.VWAP.ToString)
        XMLUtil.SaveAttribute(MsgNode, "DateTime", Me.DateTime.ToString)
        Return MsgNode.OuterXml
        'END UserCode
    End Function

End Class
