' Defines six message classes that each map one message between a binary wire layout, named fields
' and an XML trace: a risk limit change notice, a service availability notice, a session logon
' request and its response, a logout request and a logout notification. Each class hands its
' message type and category to the shared base, then overrides the same hooks. InitMessageData
' clears the fields, BuildMessageBytes writes a header and then the body fields at fixed widths
' with trailing padding, ParseMessageBytes reads that layout back in the same order, and
' BuildMessageXML turns header and fields into attributes of one element. MessageVersion picks the
' layout branch, so the write and read branches for a version must stay in step, because moving or
' resizing one field shifts every field after it. A version other than 1 or 2 builds an empty byte
' array and parses nothing.
Imports System.IO

'ETI

''' <summary>
''' This message can be used to inform a user via its risk
''' logic server that a specific (sub-) limit has been reached. A potential error may be 
''' included.
''' This message is sent by the Eurex Market Integration (EMI) service as "unsolicited"
''' message to the account owner triggering the consumption of risk (i.e. as consequence of
''' an order entry, execution, order deletion or a mass deletion of orders). Therefore, this
''' message should be entitled "Risk Limit Change" rather than "Risk Limit Notification".
''' Since the information of this message includes a lot more information than solely the
''' "reaching a thresholds" (eg. delta limits), its naming does not reflect their meaning
''' properly.
''' The risk notification message is applicable to all risk limit types besides the Minimum
''' Guarantee Fund limits, which are not populated at Eurex.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIRiskNotification
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Creates an empty outgoing message. The message type passed to the base is what
    ''' BuildMessageXML later reads back through MessageType to name its root element.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETIRiskNotification, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Wraps a received payload. The version and raw bytes go to the base together, and
    ''' ParseMessageBytes picks its field layout from MessageVersion, so the bytes must follow the
    ''' layout of the version passed here.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIRiskNotification, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' The base reset runs first so the header fields are cleared too. Every body field then goes
    ''' back to Nothing, so an unset value stays apart from a real zero or empty string.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        Me.TransactTime = Nothing
        Me.TradeDate = Nothing
        Me.PartyDetailIDExecutingUnit = Nothing
        Me.RequestingPartyIDExecutingSystem = Nothing
        Me.MarketID = Nothing
        Me.ListUpdateAction = Nothing
        Me.RiskLimitAction = Nothing
        Me.RequestingPartyEnteringFirm = Nothing
        Me.RequestingPartyClearingFirm = Nothing
    End Sub

    ''' <summary>
    ''' Versions 1 and 2 write the same layout for this message. Each branch writes the header, a
    ''' timestamp and a date, two UInt32 values, a UInt16, one char, one byte, two strings of fixed
    ''' width 9 and 6 pad bytes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMS As New MemoryStream()
        Dim oBW As New BinaryWriter(oMS, System.Text.Encoding.UTF8)

        ' Case Is = 1 is an equality test on MessageVersion. Any other version falls through both
        ' branches without writing anything.
        Select Case MessageVersion
            Case Is = 1
                ' The header goes out before any body field, and this class uses the RBC header
                ' form. ParseMessageBytes must read the same form with ReadRBCHeader, or every
                ' body field would be read at the wrong offset.
                WriteRBCHeader(oBW)
                    ETIWriteUTCTimestamp(oBW, Me.TransactTime)
                    ETIWriteLocalMktDate(oBW, Me.TradeDate)
                    ETIWriteUInt32(oBW, Me.PartyDetailIDExecutingUnit)
                    ETIWriteUInt32(oBW, Me.RequestingPartyIDExecutingSystem)
                    ETIWriteUInt16(oBW, Me.MarketID)
                    ETIWriteChar(oBW, Me.ListUpdateAction)
                    ETIWriteUInt8(oBW, Me.RiskLimitAction)
                    ' The width of 9 is passed on both the write and read side. Changing it in one
                    ' place only would throw off the 6-byte pad and anything after it.
                    ETIWriteString(oBW, Me.RequestingPartyEnteringFirm, 9)
                    ETIWriteString(oBW, Me.RequestingPartyClearingFirm, 9)
                ' The trailing pad closes the block, and ParseMessageBytes skips the same 6 bytes
                ' so the whole payload is consumed.
                ETIWritePad(oBW, 6)

            ' This branch repeats version 1 field for field. A change made to one version's branch
            ' also needs the matching change in the parse branch of that same version.
            Case Is = 2
                WriteRBCHeader(oBW)
                    ETIWriteUTCTimestamp(oBW, Me.TransactTime)
                    ETIWriteLocalMktDate(oBW, Me.TradeDate)
                    ETIWriteUInt32(oBW, Me.PartyDetailIDExecutingUnit)
                    ETIWriteUInt32(oBW, Me.RequestingPartyIDExecutingSystem)
                    ETIWriteUInt16(oBW, Me.MarketID)
                    ETIWriteChar(oBW, Me.ListUpdateAction)
                    ETIWriteUInt8(oBW, Me.RiskLimitAction)
                    ETIWriteString(oBW, Me.RequestingPartyEnteringFirm, 9)
                    ETIWriteString(oBW, Me.RequestingPartyClearingFirm, 9)
                ETIWritePad(oBW, 6)

        End Select

        ' ToArray returns everything written to the stream, whatever the current position. If no
        ' case matched, it returns an empty array.
        Return oMS.ToArray()
    End Function

    ''' <summary>
    ''' Reads the fields in exactly the order BuildMessageBytes writes them, so a round trip at the
    ''' same version gives back the same field values.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' The stream reads from the first byte of pbData, so the array must begin with the header
        ' and not with any framing ahead of it.
        Dim oMS As New MemoryStream(pbData)
        Dim oBR As New BinaryReader(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case Is = 1
                ReadRBCHeader(oBR)
                    Me.TransactTime = ETIReadUTCTimestamp(oBR)
                    Me.TradeDate = ETIReadLocalMktDate(oBR)
                    Me.PartyDetailIDExecutingUnit = ETIReadUInt32(oBR)
                    Me.RequestingPartyIDExecutingSystem = ETIReadUInt32(oBR)
                    Me.MarketID = ETIReadUInt16(oBR)
                    Me.ListUpdateAction = ETIReadChar(oBR)
                    Me.RiskLimitAction = ETIReadUInt8(oBR)
                    Me.RequestingPartyEnteringFirm = ETIReadString(oBR, 9)
                    Me.RequestingPartyClearingFirm = ETIReadString(oBR, 9)
                ' Skips the 6 pad bytes written at the end of the block.
                ETIReadPad(oBR, 6)

            Case Is = 2
                ReadRBCHeader(oBR)
                    Me.TransactTime = ETIReadUTCTimestamp(oBR)
                    Me.TradeDate = ETIReadLocalMktDate(oBR)
                    Me.PartyDetailIDExecutingUnit = ETIReadUInt32(oBR)
                    Me.RequestingPartyIDExecutingSystem = ETIReadUInt32(oBR)
                    Me.MarketID = ETIReadUInt16(oBR)
                    Me.ListUpdateAction = ETIReadChar(oBR)
                    Me.RiskLimitAction = ETIReadUInt8(oBR)
                    Me.RequestingPartyEnteringFirm = ETIReadString(oBR, 9)
                    Me.RequestingPartyClearingFirm = ETIReadString(oBR, 9)
                ETIReadPad(oBR, 6)

        End Select
    End Sub

    ''' <summary>
    ''' Builds a new document holding one element named after the message type. The header
    ''' attributes come first, then one attribute per body field, and OuterXml returns only that
    ''' element's markup.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New Xml.XmlDocument()
        Dim xmlNode As Xml.XmlNode = oXMLDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        oXMLDoc.AppendChild(xmlNode)

        ' Uses the RBC header tracer, which matches the header form used in the binary layout.
        TraceRBCHeader(xmlNode)
        XMLUtil.SaveAttribute(xmlNode, "TransactTime", Me.TransactTime)
        XMLUtil.SaveAttribute(xmlNode, "TradeDate", Me.TradeDate)
        XMLUtil.SaveAttribute(xmlNode, "PartyDetailIDExecutingUnit", Me.PartyDetailIDExecutingUnit)
        XMLUtil.SaveAttribute(xmlNode, "RequestingPartyIDExecutingSystem", Me.RequestingPartyIDExecutingSystem)
        XMLUtil.SaveAttribute(xmlNode, "MarketID", Me.MarketID)
        XMLUtil.SaveAttribute(xmlNode, "ListUpdateAction", Me.ListUpdateAction)
        XMLUtil.SaveAttribute(xmlNode, "RiskLimitAction", Me.RiskLimitAction)
        XMLUtil.SaveAttribute(xmlNode, "RequestingPartyEnteringFirm", Me.RequestingPartyEnteringFirm)
        XMLUtil.SaveAttribute(xmlNode, "RequestingPartyClearingFirm", Me.RequestingPartyClearingFirm)

        Return xmlNode.OuterXml
    End Function

    ' Header fields
    ' Inherited from MsgEurexETIBase

    ' Message fields
    Public TransactTime As System.Nullable(Of DateTime)
    ''' <summary>
    ''' Holds the date as the UInt32 that ETIReadLocalMktDate returns, not as a DateTime like
    ''' TransactTime. It is Nothing until it is parsed or set.
    ''' </summary>
    Public TradeDate As System.Nullable(Of UInt32)
    Public PartyDetailIDExecutingUnit As System.Nullable(Of UInt32)
    Public RequestingPartyIDExecutingSystem As System.Nullable(Of UInt32)
    Public MarketID As System.Nullable(Of UInt16)
    ''' <summary>
    ''' A single character on the wire, written with ETIWriteChar.
    ''' </summary>
    Public ListUpdateAction As System.Nullable(Of Char)
    Public RiskLimitAction As System.Nullable(Of Byte)
    ''' <summary>
    ''' Both firm strings are written and read at a fixed width of 9.
    ''' </summary>
    Public RequestingPartyEnteringFirm As String
    Public RequestingPartyClearingFirm As String

End Class

''' <summary>
''' This message indicates the availability of the various Eurex system components that are
''' relevant for participants. Availability states are determined by the operator status of
''' the respective system components for participants. Participants are kept informed by
''' means of notification messages on transaction platform level about whether the
''' availability of a transaction platform changes. (e.g. Partial Outage of X-System means,
''' the Bookbuilding Platform is not available, while trading / price discovery via the Matching
''' Engine Component of X-System is still possible)
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIServiceAvailability
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Creates an empty outgoing availability message under its own message type.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETIServiceAvailability, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Wraps a received payload. Its version decides whether the three trade dates are present.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIServiceAvailability, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Clears the three status bytes and the three trade dates. PartitionID is not declared in this
    ''' class, and its reset is left to the base.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        Me.MatchingEngineStatus = Nothing
        Me.TradeManagerStatus = Nothing
        Me.ApplSeqStatus = Nothing
        Me.MatchingEngineTradeDate = Nothing
        Me.TradeManagerTradeDate = Nothing
        Me.ApplSeqTradeDate = Nothing
    End Sub

    ''' <summary>
    ''' Uses the NRBC header form. In version 1 the body after the header is PartitionID (2) plus
    ''' three status bytes (3) plus 3 pad, which is 8 bytes. Version 2 puts three dates ahead of
    ''' PartitionID and grows the pad to 7, so a version 1 and a version 2 payload cannot be read
    ''' with each other's branch.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMS As New MemoryStream()
        Dim oBW As New BinaryWriter(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case Is = 1
                WriteNRBCHeader(oBW)
                ETIWriteUInt16(oBW, Me.PartitionID)
                ETIWriteUInt8(oBW, Me.MatchingEngineStatus)
                ETIWriteUInt8(oBW, Me.TradeManagerStatus)
                ETIWriteUInt8(oBW, Me.ApplSeqStatus)
                ETIWritePad(oBW, 3)

            Case Is = 2
                WriteNRBCHeader(oBW)
                ' The date fields exist only in version 2. If version 2 bytes were read with the
                ' version 1 branch, the first date's leading bytes would land in PartitionID.
                ETIWriteLocalMktDate(oBW, Me.MatchingEngineTradeDate)
                ETIWriteLocalMktDate(oBW, Me.TradeManagerTradeDate)
                ETIWriteLocalMktDate(oBW, Me.ApplSeqTradeDate)
                ETIWriteUInt16(oBW, Me.PartitionID)
                ETIWriteUInt8(oBW, Me.MatchingEngineStatus)
                ETIWriteUInt8(oBW, Me.TradeManagerStatus)
                ETIWriteUInt8(oBW, Me.ApplSeqStatus)
                ' The pad is 7 here against 3 in version 1. The read branch skips the same 7
                ' bytes.
                ETIWritePad(oBW, 7)

        End Select

        Return oMS.ToArray()
    End Function

    ''' <summary>
    ''' Mirrors BuildMessageBytes branch by branch. Under version 1 the three trade dates are never
    ''' read, so they keep whatever value they held before, which is Nothing after InitMessageData.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMS As New MemoryStream(pbData)
        Dim oBR As New BinaryReader(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case Is = 1
                ' The header must use the NRBC reader to match WriteNRBCHeader. Otherwise
                ' PartitionID and everything after it would be misaligned.
                ReadNRBCHeader(oBR)
                Me.PartitionID = ETIReadUInt16(oBR)
                Me.MatchingEngineStatus = ETIReadUInt8(oBR)
                Me.TradeManagerStatus = ETIReadUInt8(oBR)
                Me.ApplSeqStatus = ETIReadUInt8(oBR)
                ETIReadPad(oBR, 3)

            Case Is = 2
                ReadNRBCHeader(oBR)
                Me.MatchingEngineTradeDate = ETIReadLocalMktDate(oBR)
                Me.TradeManagerTradeDate = ETIReadLocalMktDate(oBR)
                Me.ApplSeqTradeDate = ETIReadLocalMktDate(oBR)
                Me.PartitionID = ETIReadUInt16(oBR)
                Me.MatchingEngineStatus = ETIReadUInt8(oBR)
                Me.TradeManagerStatus = ETIReadUInt8(oBR)
                Me.ApplSeqStatus = ETIReadUInt8(oBR)
                ETIReadPad(oBR, 7)

        End Select
    End Sub

    ''' <summary>
    ''' Traces every field, including the dates that only version 2 carries. Under version 1 those
    ''' attributes get whatever the dates hold at that moment.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New Xml.XmlDocument()
        Dim xmlNode As Xml.XmlNode = oXMLDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        oXMLDoc.AppendChild(xmlNode)

        TraceNRBCHeader(xmlNode)
        XMLUtil.SaveAttribute(xmlNode, "MatchingEngineTradeDate", Me.MatchingEngineTradeDate)
        XMLUtil.SaveAttribute(xmlNode, "TradeManagerTradeDate", Me.TradeManagerTradeDate)
        XMLUtil.SaveAttribute(xmlNode, "ApplSeqTradeDate", Me.ApplSeqTradeDate)
        XMLUtil.SaveAttribute(xmlNode, "PartitionID", Me.PartitionID)
        XMLUtil.SaveAttribute(xmlNode, "MatchingEngineStatus", Me.MatchingEngineStatus)
        XMLUtil.SaveAttribute(xmlNode, "TradeManagerStatus", Me.TradeManagerStatus)
        XMLUtil.SaveAttribute(xmlNode, "ApplSeqStatus", Me.ApplSeqStatus)

        Return xmlNode.OuterXml
    End Function

    ' Header fields
    ' Inherited from MsgEurexETIBase

    ' Message fields
    Public MatchingEngineStatus As System.Nullable(Of Byte)
    ''' <summary>
    ''' The three status fields are single bytes, each written with ETIWriteUInt8.
    ''' </summary>
    Public TradeManagerStatus As System.Nullable(Of Byte)
    Public ApplSeqStatus As System.Nullable(Of Byte)
    ''' <summary>
    ''' The trade dates are UInt32 values, read and written with the LocalMktDate helpers.
    ''' </summary>
    Public MatchingEngineTradeDate As System.Nullable(Of UInt32)
    Public TradeManagerTradeDate As System.Nullable(Of UInt32)
    Public ApplSeqTradeDate As System.Nullable(Of UInt32)

End Class

''' <summary>
''' The session logon request initiates a new ETI session.
''' Users can influence the throttle limits via FIX tag 8013 which is allowed at logon on request. 
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETISessionLogon
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Creates an empty logon request to fill and serialize.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETISessionLogon, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Wraps a received logon payload at the given version.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETISessionLogon, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Clears all thirteen body fields to Nothing after the base reset.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        Me.HeartBtInt = Nothing
        Me.PartyIDSessionID = Nothing
        Me.DefaultCstmApplVerID = Nothing
        Me.Password = Nothing
        Me.ApplUsageOrders = Nothing
        Me.ApplUsageQuotes = Nothing
        Me.OrderRoutingIndicator = Nothing
        Me.FIXEngineName = Nothing
        Me.FIXEngineVersion = Nothing
        Me.FIXEngineVendor = Nothing
        Me.ApplicationSystemName = Nothing
        Me.ApplicationSystemVersion = Nothing
        Me.ApplicationSystemVendor = Nothing
    End Sub

    ''' <summary>
    ''' Uses the request header form, and both versions share one layout. Strings go through
    ''' ETIWriteTerminableString with a maximum width: 30 for the application version ID, the engine
    ''' and application descriptors, and 32 for Password. If each char flag takes one byte, the body
    ''' after the header is 4+4+30+32+3+6×30+3 = 256 bytes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMS As New MemoryStream()
        Dim oBW As New BinaryWriter(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case Is = 1
                WriteRequestHeader(oBW)
                    ETIWriteUInt32(oBW, Me.HeartBtInt)
                    ETIWriteUInt32(oBW, Me.PartyIDSessionID)
                    ETIWriteTerminableString(oBW, Me.DefaultCstmApplVerID, 30)
                    ETIWriteTerminableString(oBW, Me.Password, 32)
                    ' Three single-character flags sit between the fixed-width strings. Their
                    ' order must match the reads in ParseMessageBytes.
                    ETIWriteChar(oBW, Me.ApplUsageOrders)
                    ETIWriteChar(oBW, Me.ApplUsageQuotes)
                    ETIWriteChar(oBW, Me.OrderRoutingIndicator)
                    ETIWriteTerminableString(oBW, Me.FIXEngineName, 30)
                    ETIWriteTerminableString(oBW, Me.FIXEngineVersion, 30)
                    ETIWriteTerminableString(oBW, Me.FIXEngineVendor, 30)
                    ETIWriteTerminableString(oBW, Me.ApplicationSystemName, 30)
                    ETIWriteTerminableString(oBW, Me.ApplicationSystemVersion, 30)
                    ETIWriteTerminableString(oBW, Me.ApplicationSystemVendor, 30)
                ' Three pad bytes end the block and are skipped again when parsing.
                ETIWritePad(oBW, 3)

            Case Is = 2
                WriteRequestHeader(oBW)
                    ETIWriteUInt32(oBW, Me.HeartBtInt)
                    ETIWriteUInt32(oBW, Me.PartyIDSessionID)
                    ETIWriteTerminableString(oBW, Me.DefaultCstmApplVerID, 30)
                    ETIWriteTerminableString(oBW, Me.Password, 32)
                    ETIWriteChar(oBW, Me.ApplUsageOrders)
                    ETIWriteChar(oBW, Me.ApplUsageQuotes)
                    ETIWriteChar(oBW, Me.OrderRoutingIndicator)
                    ETIWriteTerminableString(oBW, Me.FIXEngineName, 30)
                    ETIWriteTerminableString(oBW, Me.FIXEngineVersion, 30)
                    ETIWriteTerminableString(oBW, Me.FIXEngineVendor, 30)
                    ETIWriteTerminableString(oBW, Me.ApplicationSystemName, 30)
                    ETIWriteTerminableString(oBW, Me.ApplicationSystemVersion, 30)
                    ETIWriteTerminableString(oBW, Me.ApplicationSystemVendor, 30)
                ETIWritePad(oBW, 3)

        End Select

        Return oMS.ToArray()
    End Function

    ''' <summary>
    ''' Reads the request header and then each field in write order, with the same widths of 30 and
    ''' 32 for the terminable strings.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMS As New MemoryStream(pbData)
        Dim oBR As New BinaryReader(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case Is = 1
                ' ReadRequestHeader pairs with WriteRequestHeader. Reading any other header form
                ' here would shift every field offset that follows.
                ReadRequestHeader(oBR)
                    Me.HeartBtInt = ETIReadUInt32(oBR)
                    Me.PartyIDSessionID = ETIReadUInt32(oBR)
                    Me.DefaultCstmApplVerID = ETIReadTerminableString(oBR, 30)
                    Me.Password = ETIReadTerminableString(oBR, 32)
                    Me.ApplUsageOrders = ETIReadChar(oBR)
                    Me.ApplUsageQuotes = ETIReadChar(oBR)
                    Me.OrderRoutingIndicator = ETIReadChar(oBR)
                    Me.FIXEngineName = ETIReadTerminableString(oBR, 30)
                    Me.FIXEngineVersion = ETIReadTerminableString(oBR, 30)
                    Me.FIXEngineVendor = ETIReadTerminableString(oBR, 30)
                    Me.ApplicationSystemName = ETIReadTerminableString(oBR, 30)
                    Me.ApplicationSystemVersion = ETIReadTerminableString(oBR, 30)
                    Me.ApplicationSystemVendor = ETIReadTerminableString(oBR, 30)
                ETIReadPad(oBR, 3)

            Case Is = 2
                ReadRequestHeader(oBR)
                    Me.HeartBtInt = ETIReadUInt32(oBR)
                    Me.PartyIDSessionID = ETIReadUInt32(oBR)
                    Me.DefaultCstmApplVerID = ETIReadTerminableString(oBR, 30)
                    Me.Password = ETIReadTerminableString(oBR, 32)
                    Me.ApplUsageOrders = ETIReadChar(oBR)
                    Me.ApplUsageQuotes = ETIReadChar(oBR)
                    Me.OrderRoutingIndicator = ETIReadChar(oBR)
                    Me.FIXEngineName = ETIReadTerminableString(oBR, 30)
                    Me.FIXEngineVersion = ETIReadTerminableString(oBR, 30)
                    Me.FIXEngineVendor = ETIReadTerminableString(oBR, 30)
                    Me.ApplicationSystemName = ETIReadTerminableString(oBR, 30)
                    Me.ApplicationSystemVersion = ETIReadTerminableString(oBR, 30)
                    Me.ApplicationSystemVendor = ETIReadTerminableString(oBR, 30)
                ETIReadPad(oBR, 3)

        End Select
    End Sub

    ''' <summary>
    ''' Emits the request header attributes, then one attribute for each of the thirteen body
    ''' fields, in wire order.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New Xml.XmlDocument()
        Dim xmlNode As Xml.XmlNode = oXMLDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        oXMLDoc.AppendChild(xmlNode)

        TraceRequestHeader(xmlNode)
        XMLUtil.SaveAttribute(xmlNode, "HeartBtInt", Me.HeartBtInt)
        XMLUtil.SaveAttribute(xmlNode, "PartyIDSessionID", Me.PartyIDSessionID)
        XMLUtil.SaveAttribute(xmlNode, "DefaultCstmApplVerID", Me.DefaultCstmApplVerID)
        XMLUtil.SaveAttribute(xmlNode, "Password", Me.Password)
        XMLUtil.SaveAttribute(xmlNode, "ApplUsageOrders", Me.ApplUsageOrders)
        XMLUtil.SaveAttribute(xmlNode, "ApplUsageQuotes", Me.ApplUsageQuotes)
        XMLUtil.SaveAttribute(xmlNode, "OrderRoutingIndicator", Me.OrderRoutingIndicator)
        XMLUtil.SaveAttribute(xmlNode, "FIXEngineName", Me.FIXEngineName)
        XMLUtil.SaveAttribute(xmlNode, "FIXEngineVersion", Me.FIXEngineVersion)
        XMLUtil.SaveAttribute(xmlNode, "FIXEngineVendor", Me.FIXEngineVendor)
        XMLUtil.SaveAttribute(xmlNode, "ApplicationSystemName", Me.ApplicationSystemName)
        XMLUtil.SaveAttribute(xmlNode, "ApplicationSystemVersion", Me.ApplicationSystemVersion)
        XMLUtil.SaveAttribute(xmlNode, "ApplicationSystemVendor", Me.ApplicationSystemVendor)

        Return xmlNode.OuterXml
    End Function

    ' Header fields
    ' Inherited from MsgEurexETIBase

    ' Message fields
    Public HeartBtInt As System.Nullable(Of UInt32)
    ''' <summary>
    ''' HeartBtInt and PartyIDSessionID are unsigned 32-bit values on the wire.
    ''' </summary>
    Public PartyIDSessionID As System.Nullable(Of UInt32)
    ''' <summary>
    ''' The string fields are limited to the widths given to the terminable write and read helpers.
    ''' </summary>
    Public DefaultCstmApplVerID As String
    Public Password As String
    Public ApplUsageOrders As System.Nullable(Of Char)
    Public ApplUsageQuotes As System.Nullable(Of Char)
    Public OrderRoutingIndicator As System.Nullable(Of Char)
    Public FIXEngineName As String
    Public FIXEngineVersion As String
    Public FIXEngineVendor As String
    Public ApplicationSystemName As String
    Public ApplicationSystemVersion As String
    Public ApplicationSystemVendor As String

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            ' Overrides the base answer with a constant True. The risk, availability and logout
            ' notification classes here don't override it and keep the base answer.
            Return True
        End Get
    End Property

End Class

''' <summary>
''' The session logon response is used to define parameters used in the new ETI session
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETISessionLogonResponse
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Creates an empty logon response to fill and serialize.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETISessionLogonResponse, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Wraps a received logon response at the given version.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETISessionLogonResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets the seven response fields after the base header reset.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        Me.ThrottleTimeInterval = Nothing
        Me.ThrottleNoMsgs = Nothing
        Me.ThrottleDisconnectLimit = Nothing
        Me.HeartBtInt = Nothing
        Me.SessionInstanceID = Nothing
        Me.TradSesMode = Nothing
        Me.DefaultCstmApplVerID = Nothing
    End Sub

    ''' <summary>
    ''' Uses the response header form. After the header come an Int64 (8), four UInt32 (16), one
    ''' byte, a terminable string of width 30 and 1 pad, which is 56 bytes of body in either
    ''' version.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMS As New MemoryStream()
        Dim oBW As New BinaryWriter(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case Is = 1
                WriteResponseHeader(oBW)
                    ' ThrottleTimeInterval is the only signed 64-bit field in the file. Its reader
                    ' is ETIReadInt64, so the type and width must stay paired on both sides.
                    ETIWriteInt64(oBW, Me.ThrottleTimeInterval)
                    ETIWriteUInt32(oBW, Me.ThrottleNoMsgs)
                    ETIWriteUInt32(oBW, Me.ThrottleDisconnectLimit)
                    ETIWriteUInt32(oBW, Me.HeartBtInt)
                    ETIWriteUInt32(oBW, Me.SessionInstanceID)
                    ETIWriteUInt8(oBW, Me.TradSesMode)
                    ETIWriteTerminableString(oBW, Me.DefaultCstmApplVerID, 30)
                ' A single pad byte closes the block.
                ETIWritePad(oBW, 1)

            Case Is = 2
                WriteResponseHeader(oBW)
                    ETIWriteInt64(oBW, Me.ThrottleTimeInterval)
                    ETIWriteUInt32(oBW, Me.ThrottleNoMsgs)
                    ETIWriteUInt32(oBW, Me.ThrottleDisconnectLimit)
                    ETIWriteUInt32(oBW, Me.HeartBtInt)
                    ETIWriteUInt32(oBW, Me.SessionInstanceID)
                    ETIWriteUInt8(oBW, Me.TradSesMode)
                    ETIWriteTerminableString(oBW, Me.DefaultCstmApplVerID, 30)
                ETIWritePad(oBW, 1)

        End Select

        Return oMS.ToArray()
    End Function

    ''' <summary>
    ''' Reads the response header and then the seven fields in the same order and widths used when
    ''' building.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMS As New MemoryStream(pbData)
        Dim oBR As New BinaryReader(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case Is = 1
                ReadResponseHeader(oBR)
                    Me.ThrottleTimeInterval = ETIReadInt64(oBR)
                    Me.ThrottleNoMsgs = ETIReadUInt32(oBR)
                    Me.ThrottleDisconnectLimit = ETIReadUInt32(oBR)
                    Me.HeartBtInt = ETIReadUInt32(oBR)
                    Me.SessionInstanceID = ETIReadUInt32(oBR)
                    Me.TradSesMode = ETIReadUInt8(oBR)
                    Me.DefaultCstmApplVerID = ETIReadTerminableString(oBR, 30)
                ETIReadPad(oBR, 1)

            Case Is = 2
                ReadResponseHeader(oBR)
                    Me.ThrottleTimeInterval = ETIReadInt64(oBR)
                    Me.ThrottleNoMsgs = ETIReadUInt32(oBR)
                    Me.ThrottleDisconnectLimit = ETIReadUInt32(oBR)
                    Me.HeartBtInt = ETIReadUInt32(oBR)
                    Me.SessionInstanceID = ETIReadUInt32(oBR)
                    Me.TradSesMode = ETIReadUInt8(oBR)
                    Me.DefaultCstmApplVerID = ETIReadTerminableString(oBR, 30)
                ETIReadPad(oBR, 1)

        End Select
    End Sub

    ''' <summary>
    ''' Traces the response header and then the seven body fields as attributes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New Xml.XmlDocument()
        Dim xmlNode As Xml.XmlNode = oXMLDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        oXMLDoc.AppendChild(xmlNode)

        TraceResponseHeader(xmlNode)
        XMLUtil.SaveAttribute(xmlNode, "ThrottleTimeInterval", Me.ThrottleTimeInterval)
        XMLUtil.SaveAttribute(xmlNode, "ThrottleNoMsgs", Me.ThrottleNoMsgs)
        XMLUtil.SaveAttribute(xmlNode, "ThrottleDisconnectLimit", Me.ThrottleDisconnectLimit)
        XMLUtil.SaveAttribute(xmlNode, "HeartBtInt", Me.HeartBtInt)
        XMLUtil.SaveAttribute(xmlNode, "SessionInstanceID", Me.SessionInstanceID)
        XMLUtil.SaveAttribute(xmlNode, "TradSesMode", Me.TradSesMode)
        XMLUtil.SaveAttribute(xmlNode, "DefaultCstmApplVerID", Me.DefaultCstmApplVerID)

        Return xmlNode.OuterXml
    End Function

    ' Header fields
    ' Inherited from MsgEurexETIBase

    ' Message fields
    Public ThrottleTimeInterval As System.Nullable(Of Int64)
    ''' <summary>
    ''' The throttle count, disconnect limit, heartbeat interval and session instance are all
    ''' UInt32.
    ''' </summary>
    Public ThrottleNoMsgs As System.Nullable(Of UInt32)
    Public ThrottleDisconnectLimit As System.Nullable(Of UInt32)
    Public HeartBtInt As System.Nullable(Of UInt32)
    Public SessionInstanceID As System.Nullable(Of UInt32)
    ''' <summary>
    ''' TradSesMode is a single byte on the wire.
    ''' </summary>
    Public TradSesMode As System.Nullable(Of Byte)
    Public DefaultCstmApplVerID As String

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            ' Also fixed to True, like the logon request and logout request.
            Return True
        End Get
    End Property

End Class

''' <summary>
''' A logout request made of a request header only. Neither version adds body bytes.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETISessionLogout
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Creates an empty logout request.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETISessionLogout, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Wraps a received logout payload. Only its header is read.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETISessionLogout, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Has no body fields of its own, so only the base reset runs.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
    End Sub

    ''' <summary>
    ''' Writes just the request header for version 1 or 2. Any other version yields an empty array.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMS As New MemoryStream()
        Dim oBW As New BinaryWriter(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case Is = 1
                WriteRequestHeader(oBW)
            Case Is = 2
                WriteRequestHeader(oBW)

        End Select

        Return oMS.ToArray()
    End Function

    ''' <summary>
    ''' Reads the request header and nothing more. Bytes after the header are left unread.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMS As New MemoryStream(pbData)
        Dim oBR As New BinaryReader(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case Is = 1
                ReadRequestHeader(oBR)
            Case Is = 2
                ReadRequestHeader(oBR)

        End Select
    End Sub

    ''' <summary>
    ''' Produces an element that carries only the request header attributes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New Xml.XmlDocument()
        Dim xmlNode As Xml.XmlNode = oXMLDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        oXMLDoc.AppendChild(xmlNode)

        TraceRequestHeader(xmlNode)

        Return xmlNode.OuterXml
    End Function

    ' Header fields
    ' Inherited from MsgEurexETIBase

    ' Message fields
    ' No additional fields

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            ' Constant True, the same as the logon messages.
            Return True
        End Get
    End Property

End Class

''' <summary>
''' A logout notification made of a notification header and one variable-length text. Its length is
''' written ahead of the text so the reader knows how many bytes to take.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETISessionLogoutNotification
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Creates an empty logout notification.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETISessionLogoutNotification, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Wraps a received notification payload. The text length is read from the payload itself.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETISessionLogoutNotification, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Clears VarText, the only body field, after the base reset.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        Me.VarText = Nothing
    End Sub

    ''' <summary>
    ''' Both versions share the same layout: the header, a 16-bit length, 6 pad bytes and then the
    ''' text written at that length.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMS As New MemoryStream()
        Dim oBW As New BinaryWriter(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case Is = 1
                WriteNotifHeader(oBW)
                ' Stays 0 when VarText is Nothing, so the counter then announces no text.
                Dim varTextLen As UInt16 = 0
                If (Not Me.VarText Is Nothing) Then
                    varTextLen = Convert.ToUInt16(Me.VarText.Length)
                    ' Rounds the character count up to the next multiple of 8. For a length of 13,
                    ' 13 Mod 8 = 5, 8 − 5 = 3 and 3 Mod 8 = 3, giving 16. For 16, the outer Mod
                    ' turns 8 into 0, so 16 is kept. Under Visual Basic's default overflow checks,
                    ' a length above 65528 overflows the UInt16 sum and throws.
                    varTextLen = varTextLen + Convert.ToUInt16((8 - varTextLen Mod 8) Mod 8)
                    ' Caps the length at 2000 after rounding. For a length of 2001, rounding gives
                    ' 2008 and the cap brings it back to 2000.
                    varTextLen = Math.Min(varTextLen, Convert.ToUInt16(2000))
                End If
                ' The counter goes out before the pad and the text. ParseMessageBytes depends on
                ' this order to know how many text bytes to read.
                ETIWriteCounter16(oBW, varTextLen)
                ETIWritePad(oBw, 6)
                ' The text is written at the rounded, capped length rather than its raw character
                ' count.
                ETIWriteString(oBW, Me.VarText, varTextLen)

            Case Is = 2
                WriteNotifHeader(oBW)
                Dim varTextLen As UInt16 = 0
                If (Not Me.VarText Is Nothing) Then
                    varTextLen = Convert.ToUInt16(Me.VarText.Length)
                    varTextLen = varTextLen + Convert.ToUInt16((8 - varTextLen Mod 8) Mod 8)
                    varTextLen = Math.Min(varTextLen, Convert.ToUInt16(2000))
                End If
                ETIWriteCounter16(oBW, varTextLen)
                ETIWritePad(oBw, 6)
                ETIWriteString(oBW, Me.VarText, varTextLen)

        End Select

        Return oMS.ToArray()
    End Function

    ''' <summary>
    ''' Reads the counter, skips the 6 pad bytes and then reads that many bytes as text. A counter
    ''' of 0, or a Nothing counter, makes the comparison false and sets VarText to Nothing. An empty
    ''' string written out therefore comes back as Nothing, not as an empty string.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMS As New MemoryStream(pbData)
        Dim oBR As New BinaryReader(oMS, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case Is = 1
                ReadNotifHeader(oBR)
                ' Stored as a nullable UInt16. A Nothing here makes the test below evaluate to
                ' Nothing, which If treats as false.
                Dim varTextLen As UInt16? = ETIReadCounter16(oBr)
                ETIReadPad(oBr, 6)
                If ((varTextLen > 0)) Then
                    Me.VarText = ETIReadString(oBr, varTextLen)
                Else
                    Me.VarText = Nothing
                End If

            Case Is = 2
                ReadNotifHeader(oBR)
                Dim varTextLen As UInt16? = ETIReadCounter16(oBr)
                ETIReadPad(oBr, 6)
                If ((varTextLen > 0)) Then
                    Me.VarText = ETIReadString(oBr, varTextLen)
                Else
                    Me.VarText = Nothing
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Traces the notification header and then VarText as a single attribute.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLDoc As New Xml.XmlDocument()
        Dim xmlNode As Xml.XmlNode = oXMLDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString(), "")
        oXMLDoc.AppendChild(xmlNode)

        TraceNotifHeader(xmlNode)
        XMLUtil.SaveAttribute(xmlNode, "VarText", Me.VarText)

        Return xmlNode.OuterXml
    End Function

    ' Header fields
    ' Inherited from MsgEurexETIBase

    ' Message fields
    Public VarText As String

End Class
