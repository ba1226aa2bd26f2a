' Carries one mass-cancellation event message. Its five body fields are written to and read from a
' fixed-order binary layout, and are also rendered as one XML element for tracing. The methods are
' overrides of MsgEurexETIBase. InitMessageData clears the fields, BuildMessageBytes and
' ParseMessageBytes handle the wire form for the current MessageVersion, and BuildMessageXML emits
' the same fields as attributes after the header. Versions 1 and 2 share one identical layout.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Xml
Imports System.Text

Imports T4.EurexConst
Imports T4.EurexFuncs
Imports T4.Messages.EurexValues

<CLSCompliantAttribute(False)> Public Class MsgEurexETIMassCancellationEvent
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Every body field is Nullable so an unset value can be told apart from zero, and
    ''' InitMessageData resets all of them to Nothing.
    ''' </summary>
    Public MassActionReportID As Nullable(Of DateTime)
    Public SecurityID As Nullable(Of Int64)
    Public MarketSegmentID As Nullable(Of Int32)
    Public MassActionReason As Nullable(Of Byte)
    Public ExecInst As Nullable(Of Byte)

#Region " Constructors "

    ''' <summary>
    ''' Creates an empty event to be filled in and serialized; the message type and the Order
    ''' category are fixed for this class.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.EurexETIMassCancellationEvent, MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Takes a message version and the raw bytes, and hands both to the base constructor together
    ''' with the fixed type and category.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIMassCancellationEvent, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

#End Region

    ''' <summary>
    ''' Resets the base part first and then the body fields, so a reused instance keeps no values
    ''' from an earlier message.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        Me.MassActionReportID = Nothing
        Me.SecurityID = Nothing
        Me.MarketSegmentID = Nothing
        Me.MassActionReason = Nothing
        Me.ExecInst = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim objStream As New MemoryStream
        Dim objWriter As New BinaryWriter(objStream, Encoding.UTF8)

        ' Only versions 1 and 2 are handled, and both write the same sequence: the header, a
        ' timestamp, a 64-bit and a 32-bit ID, two single-byte codes, then a padding of 2. Any
        ' other version matches no case, and the method returns a zero-length array.
        Select Case Me.MessageVersion
            Case 1
                WriteRBCHeaderME(objWriter)
                ETIWriteUTCTimestamp(objWriter, Me.MassActionReportID)
                ETIWriteInt64(objWriter, Me.SecurityID)
                ETIWriteInt32(objWriter, Me.MarketSegmentID)
                ETIWriteUInt8(objWriter, Me.MassActionReason)
                ETIWriteUInt8(objWriter, Me.ExecInst)
                ETIWritePad(objWriter, 2)
            Case 2
                WriteRBCHeaderME(objWriter)
                ETIWriteUTCTimestamp(objWriter, Me.MassActionReportID)
                ETIWriteInt64(objWriter, Me.SecurityID)
                ETIWriteInt32(objWriter, Me.MarketSegmentID)
                ETIWriteUInt8(objWriter, Me.MassActionReason)
                ETIWriteUInt8(objWriter, Me.ExecInst)
                ETIWritePad(objWriter, 2)
        End Select

        Return objStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim objStream As New MemoryStream(pbData)
        Dim objReader As New BinaryReader(objStream, Encoding.UTF8)

        ' Reads the fields in exactly the order BuildMessageBytes writes them. The reader is
        ' positional, so moving one read shifts every later field. A version other than 1 or 2
        ' leaves the fields as they were.
        Select Case Me.MessageVersion
            Case 1
                ReadRBCHeaderME(objReader)
                Me.MassActionReportID = ETIReadUTCTimestamp(objReader)
                Me.SecurityID = ETIReadInt64(objReader)
                Me.MarketSegmentID = ETIReadInt32(objReader)
                Me.MassActionReason = ETIReadUInt8(objReader)
                Me.ExecInst = ETIReadUInt8(objReader)
                ETIReadPad(objReader, 2)
            Case 2
                ReadRBCHeaderME(objReader)
                Me.MassActionReportID = ETIReadUTCTimestamp(objReader)
                Me.SecurityID = ETIReadInt64(objReader)
                Me.MarketSegmentID = ETIReadInt32(objReader)
                Me.MassActionReason = ETIReadUInt8(objReader)
                Me.ExecInst = ETIReadUInt8(objReader)
                ETIReadPad(objReader, 2)
        End Select

    End Sub

    ''' <summary>
    ''' Builds a standalone element named after MessageType, traces the header first and adds each
    ''' body field as an attribute, then returns only that element's markup.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New XmlDocument
        Dim objNode As XmlNode

        objNode = objXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        objXMLDoc.AppendChild(objNode)

        TraceRBCHeaderME(objNode)
        XMLUtil.SaveAttribute(objNode, "MassActionReportID", Me.MassActionReportID)
        XMLUtil.SaveAttribute(objNode, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(objNode, "MarketSegmentID", Me.MarketSegmentID)
        XMLUtil.SaveAttribute(objNode, "MassActionReason", Me.MassActionReason)
        XMLUtil.SaveAttribute(objNode, "ExecInst", Me.ExecInst)

        Return objNode.OuterXml
    End Function

End Class
