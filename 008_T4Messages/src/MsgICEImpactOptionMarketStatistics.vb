Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Xml

''' <summary>
''' MsgICEImpactOptionMarketStatistics
''' </summary>
Public Class MsgICEImpactOptionMarketStatistics
    Inherits MsgICEImpactMessageBase

    ''' <summary>
    ''' Declared here because this class derives from MsgICEImpactMessageBase; the first 52
    ''' bytes use the same layout as MsgICEImpactMarketStatistics.
    ''' </summary>
    Public MarketID As Int32
    Public Volume As Int32
    Public BlockVolume As Int32
    Public EFSVolume As Int32
    Public EFPVolume As Int32
    Public High As Int64
    Public Low As Int64
    Public VWAP As Int64
    Public [DateTime] As Int64
    ''' <summary>
    ''' One character on the wire, written straight after DateTime at offset 52.
    ''' </summary>
    Public OptionType As String
    Public StrikePrice As Int64
    ''' <summary>
    ''' 35 characters here, against 70 in MsgICEImpactOptionMarketDefinition, so longer symbols
    ''' are cut when this message is built.
    ''' </summary>
    Public ContractSymbol As String

    ''' <remarks>
    ''' Auto sets the Message Type and Category.
    ''' </remarks>
    Public Sub New()
        MyBase.New(MessageType.ICEImpactOptionMarketStatistics, MessageCategory.Depth)
    End Sub

    ''' <remarks>
    ''' Auto sets the Message Type and Category.
    ''' </remarks>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactOptionMarketStatistics, MessageCategory.Depth, piMessageVersion, pbData)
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

        ' Write order fixes the parse offsets: the shared statistics block fills 0 to 51,
        ' OptionType 52, StrikePrice 53 to 60, ContractSymbol 61 to 95, 96 bytes in all.
        Me.EncodeIntegerValue(MarketID, oWriter)   'Base
        Me.EncodeIntegerValue(Volume, oWriter)
        Me.EncodeIntegerValue(BlockVolume, oWriter)
        Me.EncodeIntegerValue(EFSVolume, oWriter)
        Me.EncodeIntegerValue(EFPVolume, oWriter)
        Me.EncodeLongValue(High, oWriter)
        Me.EncodeLongValue(Low, oWriter)
        Me.EncodeLongValue(VWAP, oWriter)
        Me.EncodeLongValue([DateTime], oWriter)
        Me.EncodeStringValue(OptionType, 1, oWriter)
        Me.EncodeLongValue(StrikePrice, oWriter)
        Me.EncodeStringValue(ContractSymbol, 35, oWriter)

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
        Me.Volume = Me.DecodeIntegerValue(pbData, 4)
        Me.BlockVolume = Me.DecodeIntegerValue(pbData, 8)
        Me.EFSVolume = Me.DecodeIntegerValue(pbData, 12)
        Me.EFPVolume = Me.DecodeIntegerValue(pbData, 16)
        Me.High = Me.DecodeLongValue(pbData, 20)
        Me.Low = Me.DecodeLongValue(pbData, 28)
        Me.VWAP = Me.DecodeLongValue(pbData, 36)
        Me.DateTime = Me.DecodeLongValue(pbData, 44)
        Me.OptionType = Me.DecodeStringValue(pbData, 52, 1)
        ' StrikePrice starts at 52 + 1 = 53, straight after the one-byte OptionType, with no
        ' padding.
        Me.StrikePrice = Me.DecodeLongValue(pbData, 53)
        ' A symbol shorter than 35 characters stops at its first zero byte; a full-width one
        ' is returned whole.
        Me.ContractSymbol = Me.DecodeStringValue(pbData, 61, 35)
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
        XMLUtil.SaveAttribute(MsgNode, "Volume", Me.Volume.ToString)
        XMLUtil.SaveAttribute(MsgNode, "BlockVolume", Me.BlockVolume.ToString)
        XMLUtil.SaveAttribute(MsgNode, "EFSVolume", Me.EFSVolume.ToString)
        XMLUtil.SaveAttribute(MsgNode, "EFPVolume", Me.EFPVolume.ToString)
        XMLUtil.SaveAttribute(MsgNode, "High", Me.High.ToString)
        XMLUtil.SaveAttribute(MsgNode, "Low", Me.Low.ToString)
        XMLUtil.SaveAttribute(MsgNode, "VWAP", Me.VWAP.ToString)
        XMLUtil.SaveAttribute(MsgNode, "DateTime", Me.DateTime.ToString)
        XMLUtil.SaveAttribute(MsgNode, "OptionType", Me.OptionType)
        XMLUtil.SaveAttribute(MsgNode, "StrikePrice", Me.StrikePrice.ToString)
        XMLUtil.SaveAttribute(MsgNode, "ContractSymbol", Me.ContractSymbol)
        Return MsgNode.OuterXml
        'END UserCode
    End Function

End Class
