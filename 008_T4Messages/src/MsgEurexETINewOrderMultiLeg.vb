' Represents a multi-leg new-order request: a fixed set of order fields followed by a repeating
' group of leg entries, each holding an account and a position-effect character. BuildMessageBytes
' and ParseMessageBytes encode and decode the binary form for MessageVersion 1 or 2, and the two
' layouts differ. BuildMessageXML renders every field, plus one LegOrd child element per leg, for
' tracing. InitMessageData resets the fields and gives LegOrds a fresh empty list, which the build
' methods rely on when they count the legs and loop over them. The leg count is written as a
' single counter ahead of the legs, and on decode it drives the read loop.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Xml
Imports System.Text

Imports T4.EurexConst
Imports T4.EurexFuncs
Imports T4.Messages.EurexValues

<CLSCompliantAttribute(False)> Public Class MsgEurexETINewOrderMultiLeg
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Fields are Nullable or String so that unset values stay Nothing rather than zero. Strings
    ''' are written into fixed widths that are chosen per version.
    ''' </summary>
    Public ClOrdID As Nullable(Of UInt64)
    Public SecurityID As Nullable(Of Int64)
    ''' <summary>
    ''' Price is a Double handed to ETIWritePriceType, so any conversion to the wire price form
    ''' happens inside that helper.
    ''' </summary>
    Public Price As Nullable(Of Double)
    Public MarketSegmentID As Nullable(Of Int32)
    Public OrderQty As Nullable(Of Int32)
    ''' <summary>
    ''' ExpireDate is an unsigned integer passed to the local-market-date writer, not a DateTime.
    ''' </summary>
    Public ExpireDate As Nullable(Of UInt32)
    Public PartyIDTakeUpTradingFirm As String
    Public PartyIDOrderOriginationFirm As String
    Public PartyIDBeneficiary As String
    Public ApplSeqIndicator As Nullable(Of Byte)
    Public ProductComplex As Nullable(Of Byte)
    Public Side As Nullable(Of Byte)
    Public OrdType As Nullable(Of Byte)
    Public PriceValidityCheckType As Nullable(Of Byte)
    Public ExecInst As Nullable(Of Byte)
    Public TimeInForce As Nullable(Of Byte)
    Public TradingCapacity As Nullable(Of Byte)
    Public RegulatoryText As String
    Public FreeText1 As String
    Public FreeText2 As String
    Public FreeText3 As String
    ''' <summary>
    ''' This is the leg group; its Count is written as the counter that comes before the leg entries
    ''' on the wire.
    ''' </summary>
    Public LegOrds As List(Of ETILegOrd)
    ''' <summary>
    ''' RegulatoryID, PartyIDLocationID and CustOrderHandlingInst exist only in the version 2
    ''' layout; under version 1 they are neither written nor read.
    ''' </summary>
    Public RegulatoryID As Nullable(Of UInt32)
    Public PartyIDLocationID As String
    Public CustOrderHandlingInst As String

#Region " Constructors "

    ''' <summary>
    ''' Creates an empty request for outbound use, with the message type and the Order category
    ''' fixed.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETINewOrderMultiLeg, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Passes the version and the raw bytes, with the fixed type and category, to the base
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETINewOrderMultiLeg, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

#End Region

    ''' <summary>
    ''' Resets the base part and then the body. LegOrds becomes an empty list rather than Nothing,
    ''' so Count and For Each in the build methods work on a fresh instance.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        Me.ClOrdID = Nothing
        Me.SecurityID = Nothing
        Me.Price = Nothing
        Me.MarketSegmentID = Nothing
        Me.OrderQty = Nothing
        Me.ExpireDate = Nothing
        Me.PartyIDTakeUpTradingFirm = Nothing
        Me.PartyIDOrderOriginationFirm = Nothing
        Me.PartyIDBeneficiary = Nothing
        Me.ApplSeqIndicator = Nothing
        Me.ProductComplex = Nothing
        Me.Side = Nothing
        Me.OrdType = Nothing
        Me.PriceValidityCheckType = Nothing
        Me.ExecInst = Nothing
        Me.TimeInForce = Nothing
        Me.TradingCapacity = Nothing
        Me.RegulatoryText = Nothing
        Me.FreeText1 = Nothing
        Me.FreeText2 = Nothing
        Me.FreeText3 = Nothing
        Me.LegOrds = New List(Of ETILegOrd)
        Me.RegulatoryID = Nothing
        Me.PartyIDLocationID = Nothing
        Me.CustOrderHandlingInst = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim objStream As New MemoryStream
        Dim objWriter As New BinaryWriter(objStream, Encoding.UTF8)

        Dim objLegOrd As ETILegOrd

        ' Version 1 layout. The field order and string widths must match case 1 of
        ' ParseMessageBytes exactly, because the reader has no tags to resynchronize on.
        Select Case Me.MessageVersion
            Case 1
                WriteRequestHeader(objWriter)
                ETIWriteUInt64(objWriter, Me.ClOrdID)
                ETIWriteInt64(objWriter, Me.SecurityID)
                ETIWritePriceType(objWriter, Me.Price)
                ETIWriteInt32(objWriter, Me.MarketSegmentID)
                ETIWriteQty(objWriter, Me.OrderQty)
                ETIWriteLocalMktDate(objWriter, Me.ExpireDate)
                ' The party strings take fixed slots of width 5, 3 and 9 in version 1.
                ETIWriteString(objWriter, Me.PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(objWriter, Me.PartyIDOrderOriginationFirm, 3)
                ETIWriteString(objWriter, Me.PartyIDBeneficiary, 9)
                ETIWriteUInt8(objWriter, Me.ApplSeqIndicator)
                ETIWriteUInt8(objWriter, Me.ProductComplex)
                ETIWriteUInt8(objWriter, Me.Side)
                ETIWriteUInt8(objWriter, Me.OrdType)
                ETIWriteUInt8(objWriter, Me.PriceValidityCheckType)
                ETIWriteUInt8(objWriter, Me.ExecInst)
                ETIWriteUInt8(objWriter, Me.TimeInForce)
                ETIWriteUInt8(objWriter, Me.TradingCapacity)
                ETIWriteString(objWriter, Me.RegulatoryText, 20)
                ETIWriteString(objWriter, Me.FreeText1, 12)
                ETIWriteString(objWriter, Me.FreeText2, 12)
                ETIWriteString(objWriter, Me.FreeText3, 12)
                ' Convert.ToByte throws OverflowException when LegOrds holds more than 255
                ' entries, so the single-byte counter caps the group size. With an empty list the
                ' counter is 0 and no leg entries follow.
                ETIWriteCounter8(objWriter, Convert.ToByte(Me.LegOrds.Count))
                ETIWritePad(objWriter, 2)
                ' Each leg is written in list order as LegAccount in a width-2 slot, then the
                ' position-effect character, then a padding of 5.
                For Each objLegOrd In Me.LegOrds
                    ETIWriteString(objWriter, objLegOrd.LegAccount, 2)
                    ETIWriteChar(objWriter, objLegOrd.LegPositionEffect)
                    ETIWritePad(objWriter, 5)
                Next
            ' Version 2 differs from version 1 in four ways: RegulatoryID is inserted after
            ' ExpireDate, PartyIDOrderOriginationFirm widens from 3 to 7, PartyIDLocationID (width
            ' 2) and CustOrderHandlingInst (width 1) sit on either side of RegulatoryText, and the
            ' padding after the leg counter grows from 2 to 7.
            Case 2
                WriteRequestHeader(objWriter)
                ETIWriteUInt64(objWriter, Me.ClOrdID)
                ETIWriteInt64(objWriter, Me.SecurityID)
                ETIWritePriceType(objWriter, Me.Price)
                ETIWriteInt32(objWriter, Me.MarketSegmentID)
                ETIWriteQty(objWriter, Me.OrderQty)
                ETIWriteLocalMktDate(objWriter, Me.ExpireDate)
                ETIWriteUInt32(objWriter, Me.RegulatoryID)
                ETIWriteString(objWriter, Me.PartyIDTakeUpTradingFirm, 5)
                ETIWriteString(objWriter, Me.PartyIDOrderOriginationFirm, 7)
                ETIWriteString(objWriter, Me.PartyIDBeneficiary, 9)
                ETIWriteUInt8(objWriter, Me.ApplSeqIndicator)
                ETIWriteUInt8(objWriter, Me.ProductComplex)
                ETIWriteUInt8(objWriter, Me.Side)
                ETIWriteUInt8(objWriter, Me.OrdType)
                ETIWriteUInt8(objWriter, Me.PriceValidityCheckType)
                ETIWriteUInt8(objWriter, Me.ExecInst)
                ETIWriteUInt8(objWriter, Me.TimeInForce)
                ETIWriteUInt8(objWriter, Me.TradingCapacity)
                ETIWriteString(objWriter, Me.PartyIDLocationID, 2)
                ETIWriteString(objWriter, Me.RegulatoryText, 20)
                ETIWriteString(objWriter, Me.CustOrderHandlingInst, 1)
                ETIWriteString(objWriter, Me.FreeText1, 12)
                ETIWriteString(objWriter, Me.FreeText2, 12)
                ETIWriteString(objWriter, Me.FreeText3, 12)
                ' The same 255-entry limit on the counter applies as in version 1.
                ETIWriteCounter8(objWriter, Convert.ToByte(Me.LegOrds.Count))
                ETIWritePad(objWriter, 7)
                For Each objLegOrd In Me.LegOrds
                    ETIWriteString(objWriter, objLegOrd.LegAccount, 2)
                    ETIWriteChar(objWriter, objLegOrd.LegPositionEffect)
                    ETIWritePad(objWriter, 5)
                Next
        End Select

        ' An unhandled MessageVersion matches no case, which leaves the stream empty and returns a
        ' zero-length array.
        Return objStream.ToArray
    End Function

    ''' <summary>
    ''' Decodes the fields in the same order BuildMessageBytes uses for the matching version. A
    ''' version other than 1 or 2 leaves all fields as they were.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim objStream As New MemoryStream(pbData)
        Dim objReader As New BinaryReader(objStream, Encoding.UTF8)

        Dim cntLegOrd As Nullable(Of Byte)
        Dim ixLegOrd As Int32
        Dim objLegOrd As ETILegOrd

        Select Case Me.MessageVersion
            Case 1
                ReadRequestHeader(objReader)
                Me.ClOrdID = ETIReadUInt64(objReader)
                Me.SecurityID = ETIReadInt64(objReader)
                Me.Price = ETIReadPriceType(objReader)
                Me.MarketSegmentID = ETIReadInt32(objReader)
                Me.OrderQty = ETIReadQty(objReader)
                Me.ExpireDate = ETIReadLocalMktDate(objReader)
                Me.PartyIDTakeUpTradingFirm = ETIReadString(objReader, 5)
                Me.PartyIDOrderOriginationFirm = ETIReadString(objReader, 3)
                Me.PartyIDBeneficiary = ETIReadString(objReader, 9)
                Me.ApplSeqIndicator = ETIReadUInt8(objReader)
                Me.ProductComplex = ETIReadUInt8(objReader)
                Me.Side = ETIReadUInt8(objReader)
                Me.OrdType = ETIReadUInt8(objReader)
                Me.PriceValidityCheckType = ETIReadUInt8(objReader)
                Me.ExecInst = ETIReadUInt8(objReader)
                Me.TimeInForce = ETIReadUInt8(objReader)
                Me.TradingCapacity = ETIReadUInt8(objReader)
                Me.RegulatoryText = ETIReadString(objReader, 20)
                Me.FreeText1 = ETIReadString(objReader, 12)
                Me.FreeText2 = ETIReadString(objReader, 12)
                Me.FreeText3 = ETIReadString(objReader, 12)
                ' The counter is read before the padding and the leg entries, and it then bounds
                ' the loop below. For example, a counter of 3 runs ixLegOrd from 0 to 2 and reads
                ' three entries.
                cntLegOrd = ETIReadCounter8(objReader)
                ETIReadPad(objReader, 2)
                ' A new list replaces whatever LegOrds held, so parsing never appends to the legs
                ' of an earlier message.
                Me.LegOrds = New List(Of ETILegOrd)
                For ixLegOrd = 0 To Convert.ToInt32(cntLegOrd) - 1
                    ' Each leg object is added to the list and then filled from the width-2
                    ' LegAccount, the position-effect character and a padding of 5, matching the
                    ' build loop.
                    objLegOrd = New ETILegOrd
                    Me.LegOrds.Add(objLegOrd)
                    objLegOrd.LegAccount = ETIReadString(objReader, 2)
                    objLegOrd.LegPositionEffect = ETIReadChar(objReader)
                    ETIReadPad(objReader, 5)
                Next
            Case 2
                ReadRequestHeader(objReader)
                Me.ClOrdID = ETIReadUInt64(objReader)
                Me.SecurityID = ETIReadInt64(objReader)
                Me.Price = ETIReadPriceType(objReader)
                Me.MarketSegmentID = ETIReadInt32(objReader)
                Me.OrderQty = ETIReadQty(objReader)
                Me.ExpireDate = ETIReadLocalMktDate(objReader)
                Me.RegulatoryID = ETIReadUInt32(objReader)
                Me.PartyIDTakeUpTradingFirm = ETIReadString(objReader, 5)
                Me.PartyIDOrderOriginationFirm = ETIReadString(objReader, 7)
                Me.PartyIDBeneficiary = ETIReadString(objReader, 9)
                Me.ApplSeqIndicator = ETIReadUInt8(objReader)
                Me.ProductComplex = ETIReadUInt8(objReader)
                Me.Side = ETIReadUInt8(objReader)
                Me.OrdType = ETIReadUInt8(objReader)
                Me.PriceValidityCheckType = ETIReadUInt8(objReader)
                Me.ExecInst = ETIReadUInt8(objReader)
                Me.TimeInForce = ETIReadUInt8(objReader)
                Me.TradingCapacity = ETIReadUInt8(objReader)
                Me.PartyIDLocationID = ETIReadString(objReader, 2)
                Me.RegulatoryText = ETIReadString(objReader, 20)
                Me.CustOrderHandlingInst = ETIReadString(objReader, 1)
                Me.FreeText1 = ETIReadString(objReader, 12)
                Me.FreeText2 = ETIReadString(objReader, 12)
                Me.FreeText3 = ETIReadString(objReader, 12)
                ' Version 2 reads a padding of 7 after the counter instead of 2; reading the wrong
                ' width here would misalign every leg entry.
                cntLegOrd = ETIReadCounter8(objReader)
                ETIReadPad(objReader, 7)
                Me.LegOrds = New List(Of ETILegOrd)
                For ixLegOrd = 0 To Convert.ToInt32(cntLegOrd) - 1
                    objLegOrd = New ETILegOrd
                    Me.LegOrds.Add(objLegOrd)
                    objLegOrd.LegAccount = ETIReadString(objReader, 2)
                    objLegOrd.LegPositionEffect = ETIReadChar(objReader)
                    ETIReadPad(objReader, 5)
                Next
        End Select

    End Sub

    ''' <summary>
    ''' Emits every field as an attribute whatever the MessageVersion, so the version-2-only fields
    ''' appear here too. Parsing a version 1 message never sets them.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New XmlDocument
        Dim objNode As XmlNode
        Dim objNodeChild As XmlNode

        objNode = objXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        objXMLDoc.AppendChild(objNode)

        TraceRequestHeader(objNode)
        XMLUtil.SaveAttribute(objNode, "ClOrdID", Me.ClOrdID)
        XMLUtil.SaveAttribute(objNode, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(objNode, "Price", Me.Price)
        XMLUtil.SaveAttribute(objNode, "MarketSegmentID", Me.MarketSegmentID)
        XMLUtil.SaveAttribute(objNode, "OrderQty", Me.OrderQty)
        XMLUtil.SaveAttribute(objNode, "ExpireDate", Me.ExpireDate)
        XMLUtil.SaveAttribute(objNode, "RegulatoryID", Me.RegulatoryID)
        XMLUtil.SaveAttribute(objNode, "PartyIDTakeUpTradingFirm", Me.PartyIDTakeUpTradingFirm)
        XMLUtil.SaveAttribute(objNode, "PartyIDOrderOriginationFirm", Me.PartyIDOrderOriginationFirm)
        XMLUtil.SaveAttribute(objNode, "PartyIDBeneficiary", Me.PartyIDBeneficiary)
        XMLUtil.SaveAttribute(objNode, "ApplSeqIndicator", Me.ApplSeqIndicator)
        XMLUtil.SaveAttribute(objNode, "ProductComplex", Me.ProductComplex)
        XMLUtil.SaveAttribute(objNode, "Side", Me.Side)
        XMLUtil.SaveAttribute(objNode, "OrdType", Me.OrdType)
        XMLUtil.SaveAttribute(objNode, "PriceValidityCheckType", Me.PriceValidityCheckType)
        XMLUtil.SaveAttribute(objNode, "ExecInst", Me.ExecInst)
        XMLUtil.SaveAttribute(objNode, "TimeInForce", Me.TimeInForce)
        XMLUtil.SaveAttribute(objNode, "TradingCapacity", Me.TradingCapacity)
        XMLUtil.SaveAttribute(objNode, "PartyIDLocationID", Me.PartyIDLocationID)
        XMLUtil.SaveAttribute(objNode, "RegulatoryText", Me.RegulatoryText)
        XMLUtil.SaveAttribute(objNode, "CustOrderHandlingInst", Me.CustOrderHandlingInst)
        XMLUtil.SaveAttribute(objNode, "FreeText1", Me.FreeText1)
        XMLUtil.SaveAttribute(objNode, "FreeText2", Me.FreeText2)
        XMLUtil.SaveAttribute(objNode, "FreeText3", Me.FreeText3)

        ' Adds one LegOrd child element per leg under the message element, in list order.
        For Each objLegOrd As ETILegOrd In Me.LegOrds
            objNodeChild = objXMLDoc.CreateNode(XmlNodeType.Element, "LegOrd", "")
            objNode.AppendChild(objNodeChild)
            XMLUtil.SaveAttribute(objNodeChild, "LegAccount", objLegOrd.LegAccount)
            XMLUtil.SaveAttribute(objNodeChild, "LegPositionEffect", objLegOrd.LegPositionEffect)
        Next

        Return objNode.OuterXml
    End Function

    ''' <summary>
    ''' Marks this request as one that uses message sequence numbers; the value is constant for the
    ''' type.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
