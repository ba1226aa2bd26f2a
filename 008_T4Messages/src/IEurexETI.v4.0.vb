' Converts a retransmit response between its fields, its wire bytes and an XML trace string.
' Unlike the request, each path here starts from the response header helpers, so reading, writing
' and tracing must all use the response forms together. Versions 1 and 2 share one layout: two
' sequence numbers, a message count and padding. InitMessageData clears the three body fields to
' Nothing before any are set.
Imports T4.Serialization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports T4.Globalization

<CLSCompliant(False)> _
Public Class MsgEurexETIRetransmitResponse
    Inherits MsgEurexETIBase

#Region " Message Data "

    Public Sub New()
        ' Creates an empty Misc-category response to be filled in before the bytes are built.
        MyBase.New(MessageType.EurexETIRetransmitResponse, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        ' Passes the received version and bytes to the base constructor along with this message
        ' type and category.
        MyBase.New(MessageType.EurexETIRetransmitResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' Base state is reset before the three body fields are set to Nothing.
        MyBase.InitMessageData()

        Me.ApplEndSeqNum = Nothing
        Me.RefApplLastSeqNum = Nothing
        Me.ApplTotalMessageCount = Nothing

    End Sub

#End Region ' Message Data

#Region " parse message data into variables "

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim moMemoryStream As New MemoryStream(pbData)
        Dim moBinaryReader As New BinaryReader(moMemoryStream, Encoding.UTF8)

        ' Only versions 1 and 2 are read; any other version leaves the body fields as
        ' InitMessageData set them.
        Select Case MessageVersion
            Case 1
                ReadResponseHeader(moBinaryReader)
                Me.ApplEndSeqNum = ETIReadSeqNum(moBinaryReader)
                Me.RefApplLastSeqNum = ETIReadSeqNum(moBinaryReader)
                ' The 2-byte count plus the 6 pad bytes that follow make an 8-byte run after the
                ' two sequence numbers.
                Me.ApplTotalMessageCount = ETIReadUInt16(moBinaryReader)
                ETIReadPad(moBinaryReader, 6)
            Case 2
                ReadResponseHeader(moBinaryReader)
                Me.ApplEndSeqNum = ETIReadSeqNum(moBinaryReader)
                Me.RefApplLastSeqNum = ETIReadSeqNum(moBinaryReader)
                Me.ApplTotalMessageCount = ETIReadUInt16(moBinaryReader)
                ETIReadPad(moBinaryReader, 6)
        End Select

    End Sub

#End Region ' parse message data into variables

#Region " build message from message data variables "

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As New MemoryStream
        Dim moBinaryWriter As New BinaryWriter(moMemoryStream, Encoding.UTF8)

        ' The write order end, last, count, pad must match ParseMessageBytes exactly, and an
        ' unknown version writes nothing at all.
        Select Case MessageVersion
            Case 1
                WriteResponseHeader(moBinaryWriter)
                ETIWriteSeqNum(moBinaryWriter, Me.ApplEndSeqNum)
                ETIWriteSeqNum(moBinaryWriter, Me.RefApplLastSeqNum)
                ETIWriteUInt16(moBinaryWriter, Me.ApplTotalMessageCount)
                ETIWritePad(moBinaryWriter, 6)
            Case 2
                WriteResponseHeader(moBinaryWriter)
                ETIWriteSeqNum(moBinaryWriter, Me.ApplEndSeqNum)
                ETIWriteSeqNum(moBinaryWriter, Me.RefApplLastSeqNum)
                ETIWriteUInt16(moBinaryWriter, Me.ApplTotalMessageCount)
                ETIWritePad(moBinaryWriter, 6)
        End Select

        ' The whole stream is returned regardless of position, so no rewind is needed.
        Return moMemoryStream.ToArray

    End Function

#End Region ' build message from message data variables


#Region " build xml from message data variables "

    Protected Overrides Function BuildMessageXML() As String
        Dim moDoc As New XmlDocument
        Dim moNode As XmlNode

        moNode = moDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        moDoc.AppendChild(moNode)
        ' The response header trace pairs with the response header read and write used above; a
        ' request header helper here would trace the wrong fields.
        TraceResponseHeader(moNode)
        XMLUtil.SaveAttribute(moNode, "ApplEndSeqNum", Me.ApplEndSeqNum)
        XMLUtil.SaveAttribute(moNode, "RefApplLastSeqNum", Me.RefApplLastSeqNum)
        XMLUtil.SaveAttribute(moNode, "ApplTotalMessageCount", Me.ApplTotalMessageCount)
        Return moNode.OuterXml
    End Function

#End Region ' build xml from message data variables


#Region " public properties "

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            ' Always True, regardless of version or contents.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Both sequence numbers are 64-bit and nullable; Nothing means the field was never parsed or
    ''' assigned.
    ''' </summary>
    Public ApplEndSeqNum As Nullable(Of UInt64)
    Public RefApplLastSeqNum As Nullable(Of UInt64)
    Public ApplTotalMessageCount As Nullable(Of UInt16)

#End Region ' public properties

End Class ' MsgEurexETIRetransmitResponse
