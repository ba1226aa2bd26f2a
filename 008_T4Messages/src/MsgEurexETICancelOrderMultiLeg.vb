' Holds a multi-leg order cancel request and converts it between public nullable fields, a
' versioned binary layout and an XML trace. It starts with the request header rather than the
' header used by the execution and notification messages. Version 2 differs from version 1 only by
' a RegulatoryID value placed just before the final four pad bytes. BuildMessageBytes and
' ParseMessageBytes must keep the same field order for each version.
Imports System.IO
Imports System.Xml

''' <summary>
''' Not CLS compliant because the public fields use unsigned types.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETICancelOrderMultiLeg
    Inherits MsgEurexETIBase

    '//////////////////////////////////////////////////////////////////////////////////////
    '// Interface
    '//////////////////////////////////////////////////////////////////////////////////////
    Public Sub New()
        MyBase.New(MessageType.EurexETICancelOrderMultiLeg, MessageCategory.Order)
    End Sub

    Public Sub New( _
            ByVal piMessageVersion As Short, _
            ByVal pbData As Byte())
        ' The version passed here selects the byte layout used by both the writer and the reader.
        MyBase.New(MessageType.EurexETICancelOrderMultiLeg, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    '//////////////////////////////////////////////////////////////////////////////////////
    '// Table Events
    '//////////////////////////////////////////////////////////////////////////////////////
    Protected Overrides Sub InitMessageData()
        ' Each field starts as Nothing; this message has no repeating groups to allocate.
        MyBase.InitMessageData()

        OrderID = Nothing
        ClOrdID = Nothing
        OrigClOrdID = Nothing
        SecurityID = Nothing
        MarketSegmentID = Nothing
        TargetPartyIDSessionID = Nothing
        RegulatoryID = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim msStream As New MemoryStream
        Dim uStream As New BinaryWriter(msStream, System.Text.Encoding.UTF8)

        ' Only versions 1 and 2 produce bytes; any other version returns an empty array.
        Select Case MessageVersion
            Case 1
                WriteRequestHeader(uStream)
                ETIWriteUInt64(uStream, OrderID)
                ETIWriteUInt64(uStream, ClOrdID)
                ETIWriteUInt64(uStream, OrigClOrdID)
                ETIWriteInt64(uStream, SecurityID)
                ETIWriteInt32(uStream, MarketSegmentID)
                ETIWriteUInt32(uStream, TargetPartyIDSessionID)
                ETIWritePad(uStream, 4)
            Case 2
                WriteRequestHeader(uStream)
                ETIWriteUInt64(uStream, OrderID)
                ETIWriteUInt64(uStream, ClOrdID)
                ETIWriteUInt64(uStream, OrigClOrdID)
                ETIWriteInt64(uStream, SecurityID)
                ETIWriteInt32(uStream, MarketSegmentID)
                ETIWriteUInt32(uStream, TargetPartyIDSessionID)
                ' Version 2 inserts RegulatoryID after the session ID, which moves the four
                ' trailing pad bytes back by its width.
                ETIWriteUInt32(uStream, RegulatoryID)
                ETIWritePad(uStream, 4)
        End Select

        Return msStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes( _
            ByVal pbData As Byte())
        Dim msStream As New MemoryStream(pbData)
        Dim uStream As New BinaryReader(msStream, System.Text.Encoding.UTF8)

        ' The read order mirrors the writer branch for the same version; reading a version 1
        ' buffer as version 2 would take the pad bytes as RegulatoryID.
        Select Case MessageVersion
            Case 1
                ReadRequestHeader(uStream)
                OrderID = ETIReadUInt64(uStream)
                ClOrdID = ETIReadUInt64(uStream)
                OrigClOrdID = ETIReadUInt64(uStream)
                SecurityID = ETIReadInt64(uStream)
                MarketSegmentID = ETIReadInt32(uStream)
                TargetPartyIDSessionID = ETIReadUInt32(uStream)
                ' Version 1 leaves RegulatoryID as it was before parsing.
                ETIReadPad(uStream, 4)
            Case 2
                ReadRequestHeader(uStream)
                OrderID = ETIReadUInt64(uStream)
                ClOrdID = ETIReadUInt64(uStream)
                OrigClOrdID = ETIReadUInt64(uStream)
                SecurityID = ETIReadInt64(uStream)
                MarketSegmentID = ETIReadInt32(uStream)
                TargetPartyIDSessionID = ETIReadUInt32(uStream)
                RegulatoryID = ETIReadUInt32(uStream)
                ETIReadPad(uStream, 4)
        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim doc As New XmlDocument()
        Dim tXmlNode As Xml.XmlNode = doc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        doc.AppendChild(tXmlNode)

        ' The attributes cover the fields of both versions, so RegulatoryID appears in the trace
        ' for either version.
        TraceRequestHeader(tXmlNode)
        XMLUtil.SaveAttribute(tXmlNode, "OrderID", OrderID)
        XMLUtil.SaveAttribute(tXmlNode, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(tXmlNode, "OrigClOrdID", OrigClOrdID)
        XMLUtil.SaveAttribute(tXmlNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(tXmlNode, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(tXmlNode, "TargetPartyIDSessionID", TargetPartyIDSessionID)
        XMLUtil.SaveAttribute(tXmlNode, "RegulatoryID", RegulatoryID)
        Return tXmlNode.OuterXml
    End Function

    Public OrderID As System.Nullable(Of ULong)
    Public ClOrdID As System.Nullable(Of ULong)
    Public OrigClOrdID As System.Nullable(Of ULong)
    Public SecurityID As System.Nullable(Of Long)
    Public MarketSegmentID As System.Nullable(Of Integer)
    Public TargetPartyIDSessionID As System.Nullable(Of UInteger)
    Public RegulatoryID As System.Nullable(Of UInteger)

    ''' <summary>
    ''' Overrides the base property to report True for every instance of this message.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
