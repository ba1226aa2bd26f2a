' Carries one ICE trade report as fixed-position binary fields and can also render it as XML.
' BuildMessageBytes writes a common block, MarketID through TransactionDateTime, and then a tail
' that depends on MessageVersion. ParseMessageBytes reads the same bytes back at fixed offsets, so
' the two methods must change together. Versions other than 1 or 2 carry only the common block.
' BuildMessageXML writes every field whatever the version.
Imports System.IO

' MsgICEImpactTrade
' ICE ImpactTrade (sends/receives)
Public Class MsgICEImpactTrade
    Inherits MsgICEImpactMarketMessage

    ' Message version  1:
#Region "Version 1"
    ''' <summary>Identifies unique orderID on the market.</summary>
    Public OrderID As Long
    Public IsSystemPricedLeg As Boolean
    Public Price As Long
    Public Quantity As Integer
    Public OffMarketTradeType As String
    Public TransactionDateTime As Long
    Public SentTime As Long
    Public SystemPricedLegType As String
    Public IsImpliedSpreadAtMarketOpen As String
    Public IsAdjustedTrade As String
#End Region

    ' Message version  2:
#Region "Version 2"
    Public AggressorSide As String
    ''' <summary>
    ''' Holds ExtraFlagsType bit values in one byte, and the values combine bitwise: 3 means both
    ''' IsRFCCrossing and IsLegDealOutsideIPL. The enum is Integer-based, so a value needs
    ''' converting before it is stored here.
    ''' </summary>
    Public ExtraFlags As Byte

    Public Enum ExtraFlagsType As Integer
        None = 0
        IsRFCCrossing = 1
        IsLegDealOutsideIPL = 2
    End Enum
#End Region

    ' Constructors:
#Region "Constructors"
    Public Sub New()
        MyBase.New(MessageType.ICEImpactTrade, MessageCategory.Depth)
    End Sub

    ''' <summary>
    ''' Takes a received version and the raw bytes and hands both to the base; that version is what
    ''' the Select Case blocks in BuildMessageBytes and ParseMessageBytes branch on.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ICEImpactTrade, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

#End Region

#Region "Overrides"
    ''' <summary>
    ''' Resets only the base's common fields. The trade fields declared in this class are not
    ''' touched here, so they start at .NET defaults (0, False, Nothing).
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' Initialize common fields.
        MyBase.BaseInitMessageData()
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Fields are appended in sequence to a growable stream, so their order and widths fix the
        ' offsets that ParseMessageBytes reads.
        Dim dataStream As New MemoryStream()
        Dim writer As New BinaryWriter(dataStream)

        ' Fields available in all versions of this message
        EncodeIntegerValue(MarketID, writer)
        EncodeLongValue(OrderID, writer)
        EncodeBooleanValue(IsSystemPricedLeg, writer)
        EncodeLongValue(Price, writer)
        EncodeIntegerValue(Quantity, writer)
        EncodeStringValue(OffMarketTradeType, 1, writer)
        EncodeLongValue(TransactionDateTime, writer)

        ' Fields that depend on the message version
        Select Case MessageVersion
            ' The version 1 tail is the 8-byte SentTime at offset 34, then three one-character
            ' fields at 42, 43 and 44, so the record is 45 bytes.
            Case 1
                EncodeLongValue(SentTime, writer)
                EncodeStringValue(SystemPricedLegType, 1, writer)
                ' IfNull turns Nothing into an empty string before it is encoded into the
                ' one-character slot.
                EncodeStringValue(IfNull(IsImpliedSpreadAtMarketOpen, ""), 1, writer)
                EncodeStringValue(IfNull(IsAdjustedTrade, ""), 1, writer)
            ' Version 2 has no SentTime, so its tail starts at offset 34. It adds AggressorSide at
            ' 37 and the ExtraFlags byte at 38, for 39 bytes in all.
            Case 2
                EncodeStringValue(SystemPricedLegType, 1, writer)
                EncodeStringValue(IfNull(IsImpliedSpreadAtMarketOpen, ""), 1, writer)
                EncodeStringValue(IfNull(IsAdjustedTrade, ""), 1, writer)
                EncodeStringValue(IfNull(AggressorSide, ""), 1, writer)
                EncodeByteValue(ExtraFlags, writer)
        End Select


        Return dataStream.ToArray
    End Function

    ''' <summary>
    ''' Offsets follow the widths BuildMessageBytes writes: MarketID 4 bytes at 0, OrderID 8 at 4,
    ''' the flag 1 at 12, Price 8 at 13, Quantity 4 at 21, one character at 25 and
    ''' TransactionDateTime 8 at 26. The common block therefore ends at 34.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        MarketID = DecodeIntegerValue(pbData, 0)
        OrderID = DecodeLongValue(pbData, 4)
        IsSystemPricedLeg = DecodeBooleanValue(pbData, 12)
        Price = DecodeLongValue(pbData, 13)
        Quantity = DecodeIntegerValue(pbData, 21)
        OffMarketTradeType = DecodeStringValue(pbData, 25, 1)
        TransactionDateTime = DecodeLongValue(pbData, 26)

        Select Case MessageVersion
            Case 1
                SentTime = DecodeLongValue(pbData, 34)
                SystemPricedLegType = DecodeStringValue(pbData, 42, 1)
                ' Trailing fields are read inside Try so that shorter records without these bytes
                ' still parse. Any exception is swallowed and the field keeps its earlier value.
                Try
                    IsImpliedSpreadAtMarketOpen = DecodeStringValue(pbData, 43, 1)
                    IsAdjustedTrade = DecodeStringValue(pbData, 44, 1)
                Catch ex As Exception
                    ' OK for old data
                End Try

            Case 2
                SystemPricedLegType = DecodeStringValue(pbData, 34, 1)
                Try
                    IsImpliedSpreadAtMarketOpen = DecodeStringValue(pbData, 35, 1)
                    IsAdjustedTrade = DecodeStringValue(pbData, 36, 1)
                Catch ex As Exception
                    ' OK for old data
                End Try
                ' Each later field has its own Try, so a record that ends early still yields every
                ' field before the missing byte.
                Try
                    AggressorSide = DecodeStringValue(pbData, 37, 1)
                Catch ex As Exception
                    ' OK for old data
                End Try
                Try
                    ExtraFlags = DecodeByteValue(pbData, 38)
                Catch ex As Exception
                    ' OK for old data
                End Try


        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New System.Xml.XmlDocument()
        Dim rootNode As System.Xml.XmlNode

        ' Create XML document with name of the root node.
        rootNode = xmlDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString(), "")
        xmlDoc.AppendChild(rootNode)

        ' Save out the fields for all versions here.

        XMLUtil.SaveAttribute(rootNode, "MarketID", MarketID.ToString())
        XMLUtil.SaveAttribute(rootNode, "OrderID", OrderID.ToString())
        XMLUtil.SaveAttribute(rootNode, "IsSystemPricedLeg", IsSystemPricedLeg.ToString())
        XMLUtil.SaveAttribute(rootNode, "Price", Price.ToString())
        XMLUtil.SaveAttribute(rootNode, "Quantity", Quantity.ToString())
        XMLUtil.SaveAttribute(rootNode, "OffMarketTradeType", OffMarketTradeType)
        XMLUtil.SaveAttribute(rootNode, "TransactionDateTime", TransactionDateTime.ToString())
        XMLUtil.SaveAttribute(rootNode, "SentTime", SentTime.ToString())
        XMLUtil.SaveAttribute(rootNode, "SystemPricedLegType", SystemPricedLegType)
        XMLUtil.SaveAttribute(rootNode, "IsImpliedSpreadAtMarketOpen", IsImpliedSpreadAtMarketOpen)
        XMLUtil.SaveAttribute(rootNode, "IsAdjustedTrade", IsAdjustedTrade)
        XMLUtil.SaveAttribute(rootNode, "AggressorSide", AggressorSide)
        ' ExtraFlags is written as its numeric byte value, for example "3". SentTime above is
        ' written for version 2 too, with whatever value it holds.
        XMLUtil.SaveAttribute(rootNode, "ExtraFlags", ExtraFlags.ToString)

        Return rootNode.OuterXml
    End Function

#End Region

End Class
