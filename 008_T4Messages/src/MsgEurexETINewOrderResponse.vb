' Holds the response to a new order. Its fields are the order and client IDs, the security, three
' timestamps, status and execution codes, a restatement reason and the product complex.
' BuildMessageBytes writes them after the response header produced by WriteResponseHeaderME, in
' one fixed order. ParseMessageBytes reads them back in that same order, and BuildMessageXML
' traces the header and each field as attributes. Versions 1 and 2 use identical layouts, and
' InitMessageData resets every field to Nothing.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Xml
Imports System.Text

Imports T4.EurexConst
Imports T4.EurexFuncs
Imports T4.Messages.EurexValues

<CLSCompliantAttribute(False)> Public Class MsgEurexETINewOrderResponse
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' All body fields are Nullable so that an absent value stays distinct from zero or a default
    ''' timestamp.
    ''' </summary>
    Public OrderID As Nullable(Of UInt64)
    Public ClOrdID As Nullable(Of UInt64)
    Public SecurityID As Nullable(Of Int64)
    ''' <summary>
    ''' ExecID is typed and encoded as a UTC timestamp, like the two TrdRegTS fields that follow it.
    ''' </summary>
    Public ExecID As Nullable(Of DateTime)
    Public TrdRegTSEntryTime As Nullable(Of DateTime)
    Public TrdRegTSTimePriority As Nullable(Of DateTime)
    ''' <summary>
    ''' OrdStatus and ExecType are single characters rather than numeric codes, and they are written
    ''' and read with the Char helpers.
    ''' </summary>
    Public OrdStatus As Nullable(Of Char)
    Public ExecType As Nullable(Of Char)
    Public ExecRestatementReason As Nullable(Of UInt16)
    Public ProductComplex As Nullable(Of Byte)

#Region " Constructors "

    ''' <summary>
    ''' Creates an empty response to be filled in; the message type and the Order category are fixed
    ''' for this class.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETINewOrderResponse, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Passes the version and the raw bytes, with the fixed type and category, to the base
    ''' constructor.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETINewOrderResponse, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

#End Region

    ''' <summary>
    ''' Resets the base part first and then each body field, so a reused instance carries nothing
    ''' from a previous message.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        Me.OrderID = Nothing
        Me.ClOrdID = Nothing
        Me.SecurityID = Nothing
        Me.ExecID = Nothing
        Me.TrdRegTSEntryTime = Nothing
        Me.TrdRegTSTimePriority = Nothing
        Me.OrdStatus = Nothing
        Me.ExecType = Nothing
        Me.ExecRestatementReason = Nothing
        Me.ProductComplex = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim objStream As New MemoryStream
        Dim objWriter As New BinaryWriter(objStream, Encoding.UTF8)

        ' Both supported versions write the same sequence, ending with a padding of 3 after
        ' ProductComplex. Any other version writes nothing and yields a zero-length array.
        Select Case Me.MessageVersion
            Case 1
                WriteResponseHeaderME(objWriter)
                ETIWriteUInt64(objWriter, Me.OrderID)
                ETIWriteUInt64(objWriter, Me.ClOrdID)
                ETIWriteInt64(objWriter, Me.SecurityID)
                ETIWriteUTCTimestamp(objWriter, Me.ExecID)
                ETIWriteUTCTimestamp(objWriter, Me.TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(objWriter, Me.TrdRegTSTimePriority)
                ETIWriteChar(objWriter, Me.OrdStatus)
                ETIWriteChar(objWriter, Me.ExecType)
                ETIWriteUInt16(objWriter, Me.ExecRestatementReason)
                ETIWriteUInt8(objWriter, Me.ProductComplex)
                ETIWritePad(objWriter, 3)
            Case 2
                WriteResponseHeaderME(objWriter)
                ETIWriteUInt64(objWriter, Me.OrderID)
                ETIWriteUInt64(objWriter, Me.ClOrdID)
                ETIWriteInt64(objWriter, Me.SecurityID)
                ETIWriteUTCTimestamp(objWriter, Me.ExecID)
                ETIWriteUTCTimestamp(objWriter, Me.TrdRegTSEntryTime)
                ETIWriteUTCTimestamp(objWriter, Me.TrdRegTSTimePriority)
                ETIWriteChar(objWriter, Me.OrdStatus)
                ETIWriteChar(objWriter, Me.ExecType)
                ETIWriteUInt16(objWriter, Me.ExecRestatementReason)
                ETIWriteUInt8(objWriter, Me.ProductComplex)
                ETIWritePad(objWriter, 3)
        End Select

        Return objStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim objStream As New MemoryStream(pbData)
        Dim objReader As New BinaryReader(objStream, Encoding.UTF8)

        ' Mirrors BuildMessageBytes. Each read must stay in the same position as its write, or
        ' every later field decodes from the wrong offset. An unsupported version leaves the
        ' fields unchanged.
        Select Case Me.MessageVersion
            Case 1
                ReadResponseHeaderME(objReader)
                Me.OrderID = ETIReadUInt64(objReader)
                Me.ClOrdID = ETIReadUInt64(objReader)
                Me.SecurityID = ETIReadInt64(objReader)
                Me.ExecID = ETIReadUTCTimestamp(objReader)
                Me.TrdRegTSEntryTime = ETIReadUTCTimestamp(objReader)
                Me.TrdRegTSTimePriority = ETIReadUTCTimestamp(objReader)
                Me.OrdStatus = ETIReadChar(objReader)
                Me.ExecType = ETIReadChar(objReader)
                Me.ExecRestatementReason = ETIReadUInt16(objReader)
                Me.ProductComplex = ETIReadUInt8(objReader)
                ETIReadPad(objReader, 3)
            Case 2
                ReadResponseHeaderME(objReader)
                Me.OrderID = ETIReadUInt64(objReader)
                Me.ClOrdID = ETIReadUInt64(objReader)
                Me.SecurityID = ETIReadInt64(objReader)
                Me.ExecID = ETIReadUTCTimestamp(objReader)
                Me.TrdRegTSEntryTime = ETIReadUTCTimestamp(objReader)
                Me.TrdRegTSTimePriority = ETIReadUTCTimestamp(objReader)
                Me.OrdStatus = ETIReadChar(objReader)
                Me.ExecType = ETIReadChar(objReader)
                Me.ExecRestatementReason = ETIReadUInt16(objReader)
                Me.ProductComplex = ETIReadUInt8(objReader)
                ETIReadPad(objReader, 3)
        End Select

    End Sub

    ''' <summary>
    ''' Builds a standalone element named after MessageType, traces the response header into it and
    ''' then adds each body field as an attribute.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New XmlDocument
        Dim objNode As XmlNode

        objNode = objXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        objXMLDoc.AppendChild(objNode)

        TraceResponseHeaderME(objNode)
        XMLUtil.SaveAttribute(objNode, "OrderID", Me.OrderID)
        XMLUtil.SaveAttribute(objNode, "ClOrdID", Me.ClOrdID)
        XMLUtil.SaveAttribute(objNode, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(objNode, "ExecID", Me.ExecID)
        XMLUtil.SaveAttribute(objNode, "TrdRegTSEntryTime", Me.TrdRegTSEntryTime)
        XMLUtil.SaveAttribute(objNode, "TrdRegTSTimePriority", Me.TrdRegTSTimePriority)
        XMLUtil.SaveAttribute(objNode, "OrdStatus", Me.OrdStatus)
        XMLUtil.SaveAttribute(objNode, "ExecType", Me.ExecType)
        XMLUtil.SaveAttribute(objNode, "ExecRestatementReason", Me.ExecRestatementReason)
        XMLUtil.SaveAttribute(objNode, "ProductComplex", Me.ProductComplex)

        Return objNode.OuterXml
    End Function

    ''' <summary>
    ''' Marks this response as one that uses message sequence numbers; the value is constant for the
    ''' type.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
