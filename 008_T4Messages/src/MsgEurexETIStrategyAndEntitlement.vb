' Defines two ETI message classes that each move the same public nullable fields between a
' fixed-order binary layout and an XML trace. Each class passes its message type and category to
' MsgEurexETIBase and overrides four steps: InitMessageData resets every field, BuildMessageBytes
' writes a header and then the fields, ParseMessageBytes reads them back in the same order, and
' BuildMessageXML renders them as attributes. The strategy response also carries a repeating group
' of instrument legs, written as an 8-bit count followed by fixed-size entries. The binary form
' has no field tags, so the write and read order must match exactly.
Option Explicit On
Option Strict On

Imports System
Imports System.Collections.Generic
Imports System.Text
Imports System.xml
Imports System.IO


''' <summary>
''' Response that carries a created strategy's price limits, identifiers and legs. Both constructors
''' fix the message type and category, and the second also hands a message version and raw bytes to
''' the base.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETICreateStrategyResponse
    Inherits MsgEurexETIBase
    ' Supported since (minimum-default Version): 1

    ' Fields
    Public LowLimitPrice As Nullable(Of Double)
    Public HighLimitPrice As Nullable(Of Double)
    Public SecurityID As Nullable(Of Int64)
    Public LastUpdateTime As Nullable(Of DateTime)
    ''' <summary>
    ''' SecurityResponseID is held as a DateTime and is written and read as a UTC timestamp, the
    ''' same encoding as LastUpdateTime.
    ''' </summary>
    Public SecurityResponseID As Nullable(Of DateTime)
    Public MarketSegmentID As Nullable(Of Int32)
    Public NumberOfSecurities As Nullable(Of Int32)
    Public SecuritySubType As Nullable(Of Int32)
    ''' <summary>
    ''' These three fields are written and read as unsigned 8-bit values, so each holds 0 to 255.
    ''' </summary>
    Public MultilegModel As Nullable(Of Byte)
    Public ImpliedMarketIndicator As Nullable(Of Byte)
    Public ProductComplex As Nullable(Of Byte)

    ' Legs
    Public InstrumentLegs As List(Of ETIInstrumentLeg)

    ' Constructors
    ' ************
    Public Sub New()
        MyBase.New(MessageType.EurexETICreateStrategyResponse, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' The layout read by ParseMessageBytes is the same whatever version is passed here.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETICreateStrategyResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ' initialize Message variables
    ' ****************************
    Protected Overrides Sub InitMessageData()
        ' The base state is reset first, and then every field declared here goes back to Nothing.
        MyBase.InitMessageData()

        LowLimitPrice = Nothing
        HighLimitPrice = Nothing
        SecurityID = Nothing
        LastUpdateTime = Nothing
        SecurityResponseID = Nothing
        MarketSegmentID = Nothing
        NumberOfSecurities = Nothing
        SecuritySubType = Nothing
        MultilegModel = Nothing
        ImpliedMarketIndicator = Nothing
        ProductComplex = Nothing
        ' A fresh empty list, not Nothing, lets BuildMessageBytes and BuildMessageXML count and
        ' iterate legs without a null check. An empty list writes a count of 0 and no leg entries.
        InstrumentLegs = New List(Of ETIInstrumentLeg)
    End Sub

    ' build message bytes from message data fields
    ' ********************************************
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oOutStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oOutStream, System.Text.Encoding.UTF8)

        ' Versions 1 and 2 produce identical bytes. Any other version matches no case, so nothing
        ' is written and an empty array is returned.
        Select Case MessageVersion
            Case 1
                ' write fields
                WriteNRResponseHeaderME(oWriter)
                ETIWritePriceType(oWriter, LowLimitPrice)
                ETIWritePriceType(oWriter, HighLimitPrice)
                ETIWriteInt64(oWriter, SecurityID)
                ETIWriteUTCTimestamp(oWriter, LastUpdateTime)
                ETIWriteUTCTimestamp(oWriter, SecurityResponseID)
                ETIWriteInt32(oWriter, MarketSegmentID)
                ETIWriteInt32(oWriter, NumberOfSecurities)
                ETIWriteInt32(oWriter, SecuritySubType)
                ETIWriteUInt8(oWriter, MultilegModel)
                ETIWriteUInt8(oWriter, ImpliedMarketIndicator)
                ETIWriteUInt8(oWriter, ProductComplex)

                ' write group
                ETIWriteCounter8(oWriter, Convert.ToByte(InstrumentLegs.Count))
                ' The count above goes through Convert.ToByte, which throws an OverflowException
                ' above 255 legs, so the group holds at most 255 entries. The entries then follow
                ' in list order.
                For Each oInstrumentLeg As ETIInstrumentLeg In InstrumentLegs
                    ETIWriteInt64(oWriter, oInstrumentLeg.LegSecurityID)
                    ETIWritePriceType(oWriter, oInstrumentLeg.LegPrice)
                    ETIWriteInt32(oWriter, oInstrumentLeg.LegSymbol)
                    ETIWriteQty(oWriter, oInstrumentLeg.LegRatioQty)
                    ETIWriteUInt8(oWriter, oInstrumentLeg.LegSide)
                    ETIWriteUInt8(oWriter, oInstrumentLeg.LegSecurityType)
                    ' Six pad bytes close each leg so every entry has the same fixed size.
                    ' ParseMessageBytes skips the same six bytes, and changing only one side would
                    ' shift every following leg.
                    ETIWritePad(oWriter, 6)
                Next

            ' Version 2 repeats version 1 field for field, so a layout change meant for one
            ' version must be made only in its own case.
            Case 2
                ' write fields
                WriteNRResponseHeaderME(oWriter)
                ETIWritePriceType(oWriter, LowLimitPrice)
                ETIWritePriceType(oWriter, HighLimitPrice)
                ETIWriteInt64(oWriter, SecurityID)
                ETIWriteUTCTimestamp(oWriter, LastUpdateTime)
                ETIWriteUTCTimestamp(oWriter, SecurityResponseID)
                ETIWriteInt32(oWriter, MarketSegmentID)
                ETIWriteInt32(oWriter, NumberOfSecurities)
                ETIWriteInt32(oWriter, SecuritySubType)
                ETIWriteUInt8(oWriter, MultilegModel)
                ETIWriteUInt8(oWriter, ImpliedMarketIndicator)
                ETIWriteUInt8(oWriter, ProductComplex)

                ' write group
                ETIWriteCounter8(oWriter, Convert.ToByte(InstrumentLegs.Count))
                For Each oInstrumentLeg As ETIInstrumentLeg In InstrumentLegs
                    ETIWriteInt64(oWriter, oInstrumentLeg.LegSecurityID)
                    ETIWritePriceType(oWriter, oInstrumentLeg.LegPrice)
                    ETIWriteInt32(oWriter, oInstrumentLeg.LegSymbol)
                    ETIWriteQty(oWriter, oInstrumentLeg.LegRatioQty)
                    ETIWriteUInt8(oWriter, oInstrumentLeg.LegSide)
                    ETIWriteUInt8(oWriter, oInstrumentLeg.LegSecurityType)
                    ETIWritePad(oWriter, 6)
                Next

        End Select

        ' The array holds everything written since the stream was created, header included.
        Return oOutStream.ToArray
    End Function

    ' parse message into message data fields
    ' **************************************
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        ' Fields are read in exactly the order BuildMessageBytes writes them, and MessageVersion
        ' is never checked, so one layout serves both versions.
        Dim oInStream As New MemoryStream(pbData)
        Dim oReader As New BinaryReader(oInStream, System.Text.Encoding.UTF8)

        ' read fields
        ReadNRResponseHeaderME(oReader)
        LowLimitPrice = ETIReadPriceType(oReader)
        HighLimitPrice = ETIReadPriceType(oReader)
        SecurityID = ETIReadInt64(oReader)
        LastUpdateTime = ETIReadUTCTimestamp(oReader)
        SecurityResponseID = ETIReadUTCTimestamp(oReader)
        MarketSegmentID = ETIReadInt32(oReader)
        NumberOfSecurities = ETIReadInt32(oReader)
        SecuritySubType = ETIReadInt32(oReader)
        MultilegModel = ETIReadUInt8(oReader)
        ImpliedMarketIndicator = ETIReadUInt8(oReader)
        ProductComplex = ETIReadUInt8(oReader)

        ' read group
        Dim piInstrumentLegsCount As Nullable(Of Byte) = ETIReadCounter8(oReader)
        ' A new list replaces whatever InitMessageData or an earlier parse left, so legs never
        ' build up across parses.
        InstrumentLegs = New List(Of ETIInstrumentLeg)
        ' With a count of 3 the loop runs for iIndex 0, 1 and 2. With a count of 0 the upper bound
        ' is -1, so the body never runs and the list stays empty.
        For iIndex As Integer = 0 To Convert.ToInt32(piInstrumentLegsCount) - 1
            Dim oInstrumentLeg As New ETIInstrumentLeg
            ' The leg is added before its fields are read, and its fields are then filled in
            ' through the same reference.
            InstrumentLegs.Add(oInstrumentLeg)
            oInstrumentLeg.LegSecurityID = ETIReadInt64(oReader)
            oInstrumentLeg.LegPrice = ETIReadPriceType(oReader)
            oInstrumentLeg.LegSymbol = ETIReadInt32(oReader)
            oInstrumentLeg.LegRatioQty = ETIReadQty(oReader)
            oInstrumentLeg.LegSide = ETIReadUInt8(oReader)
            oInstrumentLeg.LegSecurityType = ETIReadUInt8(oReader)
            ETIReadPad(oReader, 6)
        Next
    End Sub
            
    ' build XML document from message data fields
    ' ************************************
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument
        Dim oRootNode As XmlNode
        Dim oNode As XmlNode

        ' The root element is named after the MessageType value, and the header and fields below
        ' become its attributes.
        oRootNode = oXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oXMLDoc.AppendChild(oRootNode)

        ' write fields
        TraceNRResponseHeaderME(oRootNode)
        XMLUtil.SaveAttribute(oRootNode, "LowLimitPrice", LowLimitPrice)
        XMLUtil.SaveAttribute(oRootNode, "HighLimitPrice", HighLimitPrice)
        XMLUtil.SaveAttribute(oRootNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(oRootNode, "LastUpdateTime", LastUpdateTime)
        XMLUtil.SaveAttribute(oRootNode, "SecurityResponseID", SecurityResponseID)
        XMLUtil.SaveAttribute(oRootNode, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(oRootNode, "NumberOfSecurities", NumberOfSecurities)
        XMLUtil.SaveAttribute(oRootNode, "SecuritySubType", SecuritySubType)
        XMLUtil.SaveAttribute(oRootNode, "MultilegModel", MultilegModel)
        XMLUtil.SaveAttribute(oRootNode, "ImpliedMarketIndicator", ImpliedMarketIndicator)
        XMLUtil.SaveAttribute(oRootNode, "ProductComplex", ProductComplex)

        ' write group
        For Each oInstrumentLeg As ETIInstrumentLeg In InstrumentLegs
            ' Each leg becomes its own InstrumentLeg child element. No count attribute is written,
            ' so the leg count is the number of these children.
            oNode = oXMLDoc.CreateNode(XmlNodeType.Element, "InstrumentLeg", "")
            oRootNode.AppendChild(oNode)
            XMLUtil.SaveAttribute(oNode, "LegSecurityID", oInstrumentLeg.LegSecurityID)
            XMLUtil.SaveAttribute(oNode, "LegPrice", oInstrumentLeg.LegPrice)
            XMLUtil.SaveAttribute(oNode, "LegSymbol", oInstrumentLeg.LegSymbol)
            XMLUtil.SaveAttribute(oNode, "LegRatioQty", oInstrumentLeg.LegRatioQty)
            XMLUtil.SaveAttribute(oNode, "LegSide", oInstrumentLeg.LegSide)
            XMLUtil.SaveAttribute(oNode, "LegSecurityType", oInstrumentLeg.LegSecurityType)
        Next

        ' Only the root element's markup is returned, with no XML declaration.
        Return oRootNode.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            ' Always True for this message type. MsgEurexETIEntitlementNotification does not
            ' override this property and keeps the base behaviour.
            Return True
        End Get
    End Property
End Class

''' <summary>
''' Notification with no repeating group. It carries a fixed set of timestamp, date, identifier,
''' action, firm-string and status fields after a different header from the strategy response's.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIEntitlementNotification
    Inherits MsgEurexETIBase
    ' Supported since (minimum-default Version): 1

    ' Fields
    Public TransactTime As Nullable(Of DateTime)
    ''' <summary>
    ''' TradeDate is a UInt32, not a DateTime, and it goes through the local-market-date writer and
    ''' reader.
    ''' </summary>
    Public TradeDate As Nullable(Of UInt32)
    Public PartyDetailIDExecutingUnit As Nullable(Of UInt32)
    Public RequestingPartyIDExecutingSystem As Nullable(Of UInt32)
    Public MarketID As Nullable(Of UInt16)
    ''' <summary>
    ''' ListUpdateAction is a single character written with ETIWriteChar.
    ''' </summary>
    Public ListUpdateAction As Nullable(Of Char)
    ''' <summary>
    ''' Both firm strings are written and read with a fixed width of 9, so they take the same room
    ''' in the layout whatever their length.
    ''' </summary>
    Public RequestingPartyEnteringFirm As String
    Public RequestingPartyClearingFirm As String
    Public PartyDetailStatus As Nullable(Of Byte)

    ' Constructors
    ' ************
    Public Sub New()
        MyBase.New(MessageType.EurexETIEntitlementNotification, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETIEntitlementNotification, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ' initialize Message variables
    ' ****************************
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        TransactTime = Nothing
        TradeDate = Nothing
        PartyDetailIDExecutingUnit = Nothing
        RequestingPartyIDExecutingSystem = Nothing
        MarketID = Nothing
        ListUpdateAction = Nothing
        ' The strings are reset to Nothing rather than to an empty string, the same as the
        ' nullable fields.
        RequestingPartyEnteringFirm = Nothing
        RequestingPartyClearingFirm = Nothing
        PartyDetailStatus = Nothing
    End Sub

    ' build message bytes from message data fields
    ' ********************************************
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oOutStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oOutStream, System.Text.Encoding.UTF8)

        ' As in the strategy response, versions 1 and 2 write the same bytes, and any other
        ' version yields an empty array.
        Select Case MessageVersion
            Case 1
                ' write fields
                WriteRBCHeader(oWriter)
                ETIWriteUTCTimestamp(oWriter, TransactTime)
                ETIWriteLocalMktDate(oWriter, TradeDate)
                ETIWriteUInt32(oWriter, PartyDetailIDExecutingUnit)
                ETIWriteUInt32(oWriter, RequestingPartyIDExecutingSystem)
                ETIWriteUInt16(oWriter, MarketID)
                ETIWriteChar(oWriter, ListUpdateAction)
                ETIWriteString(oWriter, RequestingPartyEnteringFirm, 9)
                ETIWriteString(oWriter, RequestingPartyClearingFirm, 9)
                ETIWriteUInt8(oWriter, PartyDetailStatus)
                ' Six trailing pad bytes end the layout. ParseMessageBytes skips them with
                ' ETIReadPad, so both sides finish at the same offset.
                ETIWritePad(oWriter, 6)
            Case 2
                ' write fields
                WriteRBCHeader(oWriter)
                ETIWriteUTCTimestamp(oWriter, TransactTime)
                ETIWriteLocalMktDate(oWriter, TradeDate)
                ETIWriteUInt32(oWriter, PartyDetailIDExecutingUnit)
                ETIWriteUInt32(oWriter, RequestingPartyIDExecutingSystem)
                ETIWriteUInt16(oWriter, MarketID)
                ETIWriteChar(oWriter, ListUpdateAction)
                ETIWriteString(oWriter, RequestingPartyEnteringFirm, 9)
                ETIWriteString(oWriter, RequestingPartyClearingFirm, 9)
                ETIWriteUInt8(oWriter, PartyDetailStatus)
                ETIWritePad(oWriter, 6)
        End Select

        Return oOutStream.ToArray
    End Function

    ' parse message into message data fields
    ' **************************************
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        ' One layout is read for any version, in the same order as the version 1 and 2 cases write
        ' it.
        Dim oInStream As New MemoryStream(pbData)
        Dim oReader As New BinaryReader(oInStream, System.Text.Encoding.UTF8)

        ' read fields
        ReadRBCHeader(oReader)
        TransactTime = ETIReadUTCTimestamp(oReader)
        TradeDate = ETIReadLocalMktDate(oReader)
        PartyDetailIDExecutingUnit = ETIReadUInt32(oReader)
        RequestingPartyIDExecutingSystem = ETIReadUInt32(oReader)
        MarketID = ETIReadUInt16(oReader)
        ListUpdateAction = ETIReadChar(oReader)
        ' The width of 9 must match ETIWriteString's width, or every field after these strings is
        ' read from the wrong offset.
        RequestingPartyEnteringFirm = ETIReadString(oReader, 9)
        RequestingPartyClearingFirm = ETIReadString(oReader, 9)
        PartyDetailStatus = ETIReadUInt8(oReader)
        ETIReadPad(oReader, 6)
    End Sub

    ' build XML document from message data fields
    ' ************************************
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New XmlDocument
        Dim oRootNode As XmlNode

        ' The root element is named after the message type, and the header trace and each field
        ' become its attributes.
        oRootNode = oXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oXMLDoc.AppendChild(oRootNode)

        ' write fields
        TraceRBCHeader(oRootNode)
        XMLUtil.SaveAttribute(oRootNode, "TransactTime", TransactTime)
        XMLUtil.SaveAttribute(oRootNode, "TradeDate", TradeDate)
        XMLUtil.SaveAttribute(oRootNode, "PartyDetailIDExecutingUnit", PartyDetailIDExecutingUnit)
        XMLUtil.SaveAttribute(oRootNode, "RequestingPartyIDExecutingSystem", RequestingPartyIDExecutingSystem)
        XMLUtil.SaveAttribute(oRootNode, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oRootNode, "ListUpdateAction", ListUpdateAction)
        XMLUtil.SaveAttribute(oRootNode, "RequestingPartyEnteringFirm", RequestingPartyEnteringFirm)
        XMLUtil.SaveAttribute(oRootNode, "RequestingPartyClearingFirm", RequestingPartyClearingFirm)
        XMLUtil.SaveAttribute(oRootNode, "PartyDetailStatus", PartyDetailStatus)

        ' Only the root element's markup is returned, with no XML declaration.
        Return oRootNode.OuterXml
    End Function

End Class
