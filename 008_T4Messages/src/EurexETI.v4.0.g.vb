Imports T4.Serialization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports T4.Globalization

<CLSCompliant(False)> _
Public Class MsgEurexETIReplaceOrderSingle
    Inherits MsgEurexETIBase

    Public Sub New()
        MyBase.New(MessageType.EurexETIReplaceOrderSingle, MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETIReplaceOrderSingle, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        Me.OrderID = Nothing
        Me.ClOrdID = Nothing
        Me.OrigClOrdID = Nothing
        Me.Price = Nothing
        Me.StopPx = Nothing
        Me.OrderQty = Nothing
        Me.ExpireDate = Nothing
        Me.MarketSegmentID = Nothing
        Me.SimpleSecurityID = Nothing
        Me.TargetPartyIDSessionID = Nothing
        Me.PartyIDTakeUpTradingFirm = Nothing
        Me.PartyIDOrderOriginationFirm = Nothing
        Me.PartyIDBeneficiary = Nothing
        Me.ApplSeqIndicator = Nothing
        Me.Side = Nothing
        Me.OrdType = Nothing
        Me.PriceValidityCheckType = Nothing
        Me.TimeInForce = Nothing
        Me.ExecInst = Nothing
        Me.TradingSessionSubID = Nothing
        Me.TradingCapacity = Nothing
        Me.Account = Nothing
        Me.PositionEffect = Nothing
        Me.PartyIDLocationID = Nothing
        Me.CustOrderHandlingInst = Nothing
        Me.RegulatoryText = Nothing
        Me.FreeText1 = Nothing
        Me.FreeText2 = Nothing
        Me.FreeText3 = Nothing
        Me.RegulatoryID = Nothing

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As New MemoryStream
        Dim moBinaryWriter As New BinaryWriter(moMemoryStream, Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteRequestHeader(moBinaryWriter)
                ETIWriteUInt64(moBinaryWriter, Me.OrderID)
                ETIWriteUInt64(moBinaryWriter, Me.ClOrdID)
                ETIWriteUInt64(moBinaryWriter, Me.OrigClOrdID)
                ETIWritePriceType(moBinaryWriter, Me.Price)
                ETIWritePriceType(moBinaryWriter, Me.StopPx)
                ETIWriteQty(moBinaryWriter, Me.OrderQty)
                ETIWriteLocalMktDate(moBinaryWriter, Me.ExpireDate)
                ETIWriteInt32(moBinaryWriter, Me.MarketSegmentID)
                ETIWriteUInt32(moBinaryWriter, Me.SimpleSecurityID)
                ETIWriteUInt32(moBinaryWriter, Me.TargetPartyIDSessionID)
                ETIWriteString(moBinaryWriter, Me.PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(moBinaryWriter, Me.PartyIDOrderOriginationFirm, 3)
                ETIWriteString(moBinaryWriter, Me.PartyIDBeneficiary, 9)
                ETIWriteUInt8(moBinaryWriter, Me.ApplSeqIndicator)
                ETIWriteUInt8(moBinaryWriter, Me.Side)
                ETIWriteUInt8(moBinaryWriter, Me.OrdType)
                ETIWriteUInt8(moBinaryWriter, Me.PriceValidityCheckType)
                ETIWriteUInt8(moBinaryWriter, Me.TimeInForce)
                ETIWriteUInt8(moBinaryWriter, Me.ExecInst)
                ETIWriteUInt8(moBinaryWriter, Me.TradingSessionSubID)
                ETIWriteUInt8(moBinaryWriter, Me.TradingCapacity)
                ETIWriteString(moBinaryWriter, Me.Account, 2)
                ETIWriteChar(moBinaryWriter, Me.PositionEffect)
                ETIWriteString(moBinaryWriter, Me.RegulatoryText, 20)
                ETIWriteString(moBinaryWriter, Me.FreeText1, 12)
                ETIWriteString(moBinaryWriter, Me.FreeText2, 12)
                ETIWriteString(moBinaryWriter, Me.FreeText3, 12)
            Case 2
                WriteRequestHeader(moBinaryWriter)
                ETIWriteUInt64(moBinaryWriter, Me.OrderID)
                ETIWriteUInt64(moBinaryWriter, Me.ClOrdID)
                ETIWriteUInt64(moBinaryWriter, Me.OrigClOrdID)
                ETIWritePriceType(moBinaryWriter, Me.Price)
                ETIWritePriceType(moBinaryWriter, Me.StopPx)
                ETIWriteQty(moBinaryWriter, Me.OrderQty)
                ETIWriteLocalMktDate(moBinaryWriter, Me.ExpireDate)
                ETIWriteInt32(moBinaryWriter, Me.MarketSegmentID)
                ETIWriteUInt32(moBinaryWriter, Me.SimpleSecurityID)
                ETIWriteUInt32(moBinaryWriter, Me.TargetPartyIDSessionID)
                ETIWriteUInt32(moBinaryWriter, Me.RegulatoryID)
                ETIWriteString(moBinaryWriter, Me.PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(moBinaryWriter, Me.PartyIDOrderOriginationFirm, 7)
                ETIWriteString(moBinaryWriter, Me.PartyIDBeneficiary, 9)
                ETIWriteUInt8(moBinaryWriter, Me.ApplSeqIndicator)
                ETIWriteUInt8(moBinaryWriter, Me.Side)
                ETIWriteUInt8(moBinaryWriter, Me.OrdType)
                ETIWriteUInt8(moBinaryWriter, Me.PriceValidityCheckType)
                ETIWriteUInt8(moBinaryWriter, Me.TimeInForce)
                ETIWriteUInt8(moBinaryWriter, Me.ExecInst)
                ETIWriteUInt8(moBinaryWriter, Me.TradingSessionSubID)
                ETIWriteUInt8(moBinaryWriter, Me.TradingCapacity)
                ETIWriteString(moBinaryWriter, Me.Account, 2)
                ETIWriteChar(moBinaryWriter, Me.PositionEffect)
                ETIWriteString(moBinaryWriter, Me.PartyIDLocationID, 2)
                ETIWriteString(moBinaryWriter, Me.CustOrderHandlingInst, 1)
                ETIWriteString(moBinaryWriter, Me.RegulatoryText, 20)
                ETIWriteString(moBinaryWriter, Me.FreeText1, 12)
                ETIWriteString(moBinaryWriter, Me.FreeText2, 12)
                ETIWriteString(moBinaryWriter, Me.FreeText3, 12)
                ETIWritePad(moBinaryWriter, 5)
        End Select

        Return moMemoryStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim moMemoryStream As New MemoryStream(pbData)
        Dim moBinaryReader As New BinaryReader(moMemoryStream, Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                ReadRequestHeader(moBinaryReader)
                Me.OrderID = ETIReadUInt64(moBinaryReader)
                Me.ClOrdID = ETIReadUInt64(moBinaryReader)
                Me.OrigClOrdID = ETIReadUInt64(moBinaryReader)
                Me.Price = ETIReadPriceType(moBinaryReader)
                Me.StopPx = ETIReadPriceType(moBinaryReader)
                Me.OrderQty = ETIReadQty(moBinaryReader)
                Me.ExpireDate = ETIReadLocalMktDate(moBinaryReader)
                Me.MarketSegmentID = ETIReadInt32(moBinaryReader)
                Me.SimpleSecurityID = ETIReadUInt32(moBinaryReader)
                Me.TargetPartyIDSessionID = ETIReadUInt32(moBinaryReader)
                Me.PartyIDTakeUpTradingFirm = ETIReadString(moBinaryReader, 5)
                Me.PartyIDOrderOriginationFirm = ETIReadString(moBinaryReader, 3)
                Me.PartyIDBeneficiary = ETIReadString(moBinaryReader, 9)
                Me.ApplSeqIndicator = ETIReadUInt8(moBinaryReader)
                Me.Side = ETIReadUInt8(moBinaryReader)
                Me.OrdType = ETIReadUInt8(moBinaryReader)
                Me.PriceValidityCheckType = ETIReadUInt8(moBinaryReader)
                Me.TimeInForce = ETIReadUInt8(moBinaryReader)
                Me.ExecInst = ETIReadUInt8(moBinaryReader)
                Me.TradingSessionSubID = ETIReadUInt8(moBinaryReader)
                Me.TradingCapacity = ETIReadUInt8(moBinaryReader)
                Me.Account = ETIReadString(moBinaryReader, 2)
                Me.PositionEffect = ETIReadChar(moBinaryReader)
                Me.RegulatoryText = ETIReadString(moBinaryReader, 20)
                Me.FreeText1 = ETIReadString(moBinaryReader, 12)
                Me.FreeText2 = ETIReadString(moBinaryReader, 12)
                Me.FreeText3 = ETIReadString(moBinaryReader, 12)
            Case 2
                ReadRequestHeader(moBinaryReader)
                Me.OrderID = ETIReadUInt64(moBinaryReader)
                Me.ClOrdID = ETIReadUInt64(moBinaryReader)
                Me.OrigClOrdID = ETIReadUInt64(moBinaryReader)
                Me.Price = ETIReadPriceType(moBinaryReader)
                Me.StopPx = ETIReadPriceType(moBinaryReader)
                Me.OrderQty = ETIReadQty(moBinaryReader)
                Me.ExpireDate = ETIReadLocalMktDate(moBinaryReader)
                Me.MarketSegmentID = ETIReadInt32(moBinaryReader)
                Me.SimpleSecurityID = ETIReadUInt32(moBinaryReader)
                Me.TargetPartyIDSessionID = ETIReadUInt32(moBinaryReader)
                Me.RegulatoryID = ETIReadUInt32(moBinaryReader)
                Me.PartyIDTakeUpTradingFirm = ETIReadString(moBinaryReader, 5)
                Me.PartyIDOrderOriginationFirm = ETIReadString(moBinaryReader, 7)
                Me.PartyIDBeneficiary = ETIReadString(moBinaryReader, 9)
                Me.ApplSeqIndicator = ETIReadUInt8(moBinaryReader)
                Me.Side = ETIReadUInt8(moBinaryReader)
                Me.OrdType = ETIReadUInt8(moBinaryReader)
                Me.PriceValidityCheckType = ETIReadUInt8(moBinaryReader)
                Me.TimeInForce = ETIReadUInt8(moBinaryReader)
                Me.ExecInst = ETIReadUInt8(moBinaryReader)
                Me.TradingSessionSubID = ETIReadUInt8(moBinaryReader)
                Me.TradingCapacity = ETIReadUInt8(moBinaryReader)
                Me.Account = ETIReadString(moBinaryReader, 2)
                Me.PositionEffect = ETIReadChar(moBinaryReader)
                Me.PartyIDLocationID = ETIReadString(moBinaryReader, 2)
                Me.CustOrderHandlingInst = ETIReadString(moBinaryReader, 1)
                Me.RegulatoryText = ETIReadString(moBinaryReader, 20)
                Me.FreeText1 = ETIReadString(moBinaryReader, 12)
                Me.FreeText2 = ETIReadString(moBinaryReader, 12)
                Me.FreeText3 = ETIReadString(moBinaryReader, 12)
                ETIReadPad(moBinaryReader, 5)
        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim moDoc As New XmlDocument
        Dim moNode As XmlNode

        moNode = moDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        moDoc.AppendChild(moNode)
        TraceRequestHeader(moNode)
        XMLUtil.SaveAttribute(moNode, "OrderID", Me.OrderID)
        XMLUtil.SaveAttribute(moNode, "ClOrdID", Me.ClOrdID)
        XMLUtil.SaveAttribute(moNode, "OrigClOrdID", Me.OrigClOrdID)
        XMLUtil.SaveAttribute(moNode, "Price", Me.Price)
        XMLUtil.SaveAttribute(moNode, "StopPx", Me.StopPx)
        XMLUtil.SaveAttribute(moNode, "OrderQty", Me.OrderQty)
        XMLUtil.SaveAttribute(moNode, "ExpireDate", Me.ExpireDate)
        XMLUtil.SaveAttribute(moNode, "MarketSegmentID", Me.MarketSegmentID)
        XMLUtil.SaveAttribute(moNode, "SimpleSecurityID", Me.SimpleSecurityID)
        XMLUtil.SaveAttribute(moNode, "TargetPartyIDSessionID", Me.TargetPartyIDSessionID)
        XMLUtil.SaveAttribute(moNode, "RegulatoryID", Me.RegulatoryID)
        XMLUtil.SaveAttribute(moNode, "PartyIDTakeUpTradingFirm", Me.PartyIDTakeUpTradingFirm)
        XMLUtil.SaveAttribute(moNode, "PartyIDOrderOriginationFirm", Me.PartyIDOrderOriginationFirm)
        XMLUtil.SaveAttribute(moNode, "PartyIDBeneficiary", Me.PartyIDBeneficiary)
        XMLUtil.SaveAttribute(moNode, "ApplSeqIndicator", Me.ApplSeqIndicator)
        XMLUtil.SaveAttribute(moNode, "Side", Me.Side)
        XMLUtil.SaveAttribute(moNode, "OrdType", Me.OrdType)
        XMLUtil.SaveAttribute(moNode, "PriceValidityCheckType", Me.PriceValidityCheckType)
        XMLUtil.SaveAttribute(moNode, "TimeInForce", Me.TimeInForce)
        XMLUtil.SaveAttribute(moNode, "ExecInst", Me.ExecInst)
        XMLUtil.SaveAttribute(moNode, "TradingSessionSubID", Me.TradingSessionSubID)
        XMLUtil.SaveAttribute(moNode, "TradingCapacity", Me.TradingCapacity)
        XMLUtil.SaveAttribute(moNode, "Account", Me.Account)
        XMLUtil.SaveAttribute(moNode, "PositionEffect", Me.PositionEffect)
        XMLUtil.SaveAttribute(moNode, "PartyIDLocationID", Me.PartyIDLocationID)
        XMLUtil.SaveAttribute(moNode, "CustOrderHandlingInst", Me.CustOrderHandlingInst)
        XMLUtil.SaveAttribute(moNode, "RegulatoryText", Me.RegulatoryText)
        XMLUtil.SaveAttribute(moNode, "FreeText1", Me.FreeText1)
        XMLUtil.SaveAttribute(moNode, "FreeText2", Me.FreeText2)
        XMLUtil.SaveAttribute(moNode, "FreeText3", Me.FreeText3)
        Return moNode.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

    Public OrderID As Nullable(Of UInt64)
    Public ClOrdID As Nullable(Of UInt64)
    Public OrigClOrdID As Nullable(Of UInt64)
    Public Price As Nullable(Of Double)
    Public StopPx As Nullable(Of Double)
    Public OrderQty As Nullable(Of Int32)
    Public ExpireDate As Nullable(Of UInt32)
    Public MarketSegmentID As Nullable(Of Int32)
    Public SimpleSecurityID As Nullable(Of UInt32)
    Public TargetPartyIDSessionID As Nullable(Of UInt32)
    Public PartyIDTakeUpTradingFirm As String
    Public PartyIDOrderOriginationFirm As String
    Public PartyIDBeneficiary As String
    Public ApplSeqIndicator As Nullable(Of Byte)
    Public Side As Nullable(Of Byte)
    Public OrdType As Nullable(Of Byte)
    Public PriceValidityCheckType As Nullable(Of Byte)
    Public TimeInForce As Nullable(Of Byte)
    Public ExecInst As Nullable(Of Byte)
    Public TradingSessionSubID As Nullable(Of Byte)
    Public TradingCapacity As Nullable(Of Byte)
    Public Account As String
    Public PositionEffect As Nullable(Of Char)
    Public PartyIDLocationID As String
    Public CustOrderHandlingInst As String
    Public RegulatoryText As String
    Public FreeText1 As String
    Public FreeText2 As String
    Public FreeText3 As String
    Public RegulatoryID As Nullable(Of UInt32)

End Class
