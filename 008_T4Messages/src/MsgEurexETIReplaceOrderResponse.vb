' Encodes, decodes and traces the response to an order replace: order and client order
' identifiers, the previous client order identifier, the security, two timestamps, leaves,
' cumulative and cancelled quantities, status and execution type codes, a restatement reason and a
' product complex byte. Versions 1 and 2 share one layout after the ME response header, ending in
' 7 pad bytes. ParseMessageBytes must consume the fields in exactly the order BuildMessageBytes
' writes them, since only values are written and no field tags. BuildMessageXML writes each field
' as an attribute of an element named after the message type.
Imports System.Xml
Imports System.IO

<CLSCompliant(False)> Public Class MsgEurexETIReplaceOrderResponse
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Every body field is nullable and starts as Nothing through InitMessageData; how Nothing is
    ''' put on the wire is left to the ETI write helpers.
    ''' </summary>
    Public OrderID As Nullable(Of UInt64)
    Public ClOrdID As Nullable(Of UInt64)
    Public OrigClOrdID As Nullable(Of UInt64)
    ''' <summary>
    ''' SecurityID is signed while the three identifiers above are unsigned, and each write and read
    ''' pair uses the matching signedness.
    ''' </summary>
    Public SecurityID As Nullable(Of Int64)
    ''' <summary>
    ''' ExecID holds a DateTime, not a number, and goes through the UTC timestamp helpers just as
    ''' TrdRegTSTimePriority does.
    ''' </summary>
    Public ExecID As Nullable(Of DateTime)
    Public TrdRegTSTimePriority As Nullable(Of DateTime)
    ''' <summary>
    ''' The three quantities are Int32 values passed through the quantity helpers rather than the
    ''' plain integer ones.
    ''' </summary>
    Public LeavesQty As Nullable(Of Int32)
    Public CumQty As Nullable(Of Int32)
    Public CxlQty As Nullable(Of Int32)
    Public OrdStatus As Nullable(Of Char)
    Public ExecType As Nullable(Of Char)
    Public ExecRestatementReason As Nullable(Of UInt16)
    Public ProductComplex As Nullable(Of Byte)

    Public Sub New()
        MyBase.New(MessageType.EurexETIReplaceOrderResponse, MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIReplaceOrderResponse, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Runs the base initialisation before clearing all 13 body fields to Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        OrderID = Nothing
        ClOrdID = Nothing
        OrigClOrdID = Nothing
        SecurityID = Nothing
        ExecID = Nothing
        TrdRegTSTimePriority = Nothing
        LeavesQty = Nothing
        CumQty = Nothing
        CxlQty = Nothing
        OrdStatus = Nothing
        ExecType = Nothing
        ExecRestatementReason = Nothing
        ProductComplex = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim m As New IO.MemoryStream
        Dim w As New IO.BinaryWriter(m, Text.Encoding.UTF8)

        ' Both version branches write the same sequence. Editing one layout means editing the
        ' matching branch in ParseMessageBytes too, or the reader falls out of step for every
        ' field after the change. A version other than 1 or 2 yields an empty array.
        Select Case Me.MessageVersion
            Case 1
                Me.WriteResponseHeaderME(w)

                ETIWriteUInt64(w, OrderID)
                ETIWriteUInt64(w, ClOrdID)
                ETIWriteUInt64(w, OrigClOrdID)
                ETIWriteInt64(w, SecurityID)
                ETIWriteUTCTimestamp(w, ExecID)
                ETIWriteUTCTimestamp(w, TrdRegTSTimePriority)
                ETIWriteQty(w, LeavesQty)
                ETIWriteQty(w, CumQty)
                ETIWriteQty(w, CxlQty)
                ETIWriteChar(w, OrdStatus)
                ETIWriteChar(w, ExecType)
                ETIWriteUInt16(w, ExecRestatementReason)
                ETIWriteUInt8(w, ProductComplex)
                ' The 7 pad bytes close the body and are mirrored by ETIReadPad in the parser.
                ETIWritePad(w, 7)

            Case 2
                Me.WriteResponseHeaderME(w)

                ETIWriteUInt64(w, OrderID)
                ETIWriteUInt64(w, ClOrdID)
                ETIWriteUInt64(w, OrigClOrdID)
                ETIWriteInt64(w, SecurityID)
                ETIWriteUTCTimestamp(w, ExecID)
                ETIWriteUTCTimestamp(w, TrdRegTSTimePriority)
                ETIWriteQty(w, LeavesQty)
                ETIWriteQty(w, CumQty)
                ETIWriteQty(w, CxlQty)
                ETIWriteChar(w, OrdStatus)
                ETIWriteChar(w, ExecType)
                ETIWriteUInt16(w, ExecRestatementReason)
                ETIWriteUInt8(w, ProductComplex)
                ETIWritePad(w, 7)

        End Select

        Return m.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim m As New IO.MemoryStream(pbData)
        Dim r As New IO.BinaryReader(m, Text.Encoding.UTF8)

        ' Reads in build order; an unrecognised version reads nothing and leaves the fields as
        ' they were.
        Select Case Me.MessageVersion
            Case 1
                Me.ReadResponseHeaderME(r)

                OrderID = ETIReadUInt64(r)
                ClOrdID = ETIReadUInt64(r)
                OrigClOrdID = ETIReadUInt64(r)
                SecurityID = ETIReadInt64(r)
                ExecID = ETIReadUTCTimestamp(r)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(r)
                LeavesQty = ETIReadQty(r)
                CumQty = ETIReadQty(r)
                CxlQty = ETIReadQty(r)
                OrdStatus = ETIReadChar(r)
                ExecType = ETIReadChar(r)
                ExecRestatementReason = ETIReadUInt16(r)
                ProductComplex = ETIReadUInt8(r)
                ETIReadPad(r, 7)

            Case 2
                Me.ReadResponseHeaderME(r)

                OrderID = ETIReadUInt64(r)
                ClOrdID = ETIReadUInt64(r)
                OrigClOrdID = ETIReadUInt64(r)
                SecurityID = ETIReadInt64(r)
                ExecID = ETIReadUTCTimestamp(r)
                TrdRegTSTimePriority = ETIReadUTCTimestamp(r)
                LeavesQty = ETIReadQty(r)
                CumQty = ETIReadQty(r)
                CxlQty = ETIReadQty(r)
                OrdStatus = ETIReadChar(r)
                ExecType = ETIReadChar(r)
                ExecRestatementReason = ETIReadUInt16(r)
                ProductComplex = ETIReadUInt8(r)
                ETIReadPad(r, 7)

        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New XmlDocument
        Dim oMsg As XmlNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oMsg)

        ' The XML trace has no version switch: it always traces the ME response header, which is
        ' the header both wire versions use.
        Me.TraceResponseHeaderME(oMsg)

        XMLUtil.SaveAttribute(oMsg, "OrderID", OrderID)
        XMLUtil.SaveAttribute(oMsg, "ClOrdID", ClOrdID)
        XMLUtil.SaveAttribute(oMsg, "OrigClOrdID", OrigClOrdID)
        XMLUtil.SaveAttribute(oMsg, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(oMsg, "ExecID", ExecID)
        XMLUtil.SaveAttribute(oMsg, "TrdRegTSTimePriority", TrdRegTSTimePriority)
        XMLUtil.SaveAttribute(oMsg, "LeavesQty", LeavesQty)
        XMLUtil.SaveAttribute(oMsg, "CumQty", CumQty)
        XMLUtil.SaveAttribute(oMsg, "CxlQty", CxlQty)
        XMLUtil.SaveAttribute(oMsg, "OrdStatus", OrdStatus)
        XMLUtil.SaveAttribute(oMsg, "ExecType", ExecType)
        XMLUtil.SaveAttribute(oMsg, "ExecRestatementReason", ExecRestatementReason)
        XMLUtil.SaveAttribute(oMsg, "ProductComplex", ProductComplex)

        Return oMsg.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
