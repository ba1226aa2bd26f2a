Imports T4.Serialization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports T4.Globalization

<CLSCompliant(False)> _
Public Class MsgEurexETIRetransmitOrderQuote
    Inherits MsgEurexETIBase

#Region " Message Data "

    Public Sub New()
        MyBase.New(MessageType.EurexETIRetransmitOrderQuote, MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETIRetransmitOrderQuote, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        Me.SubscriptionScope = Nothing
        Me.RefApplID = Nothing
        Me.ApplBegMsgID = Nothing
        Me.ApplEndMsgID = Nothing

    End Sub

#End Region ' Message Data

#Region " parse message data into variables "

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim moMemoryStream As New MemoryStream(pbData)
        Dim moBinaryReader As New BinaryReader(moMemoryStream, Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                ReadRequestHeader(moBinaryReader)
                Me.SubscriptionScope = ETIReadUInt32(moBinaryReader)
                Me.PartitionID = ETIReadUInt16(moBinaryReader)
                Me.RefApplID = ETIReadUInt8(moBinaryReader)
                Me.ApplBegMsgID = ETIReadData(moBinaryReader, 16)
                Me.ApplEndMsgID = ETIReadData(moBinaryReader, 16)
                ETIReadPad(moBinaryReader, 1)
            Case 2
                ReadRequestHeader(moBinaryReader)
                Me.SubscriptionScope = ETIReadUInt32(moBinaryReader)
                Me.PartitionID = ETIReadUInt16(moBinaryReader)
                Me.RefApplID = ETIReadUInt8(moBinaryReader)
                Me.ApplBegMsgID = ETIReadData(moBinaryReader, 16)
                Me.ApplEndMsgID = ETIReadData(moBinaryReader, 16)
                ETIReadPad(moBinaryReader, 1)
        End Select

    End Sub

#End Region ' parse message data into variables

#Region " build message from message data variables "

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As New MemoryStream
        Dim moBinaryWriter As New BinaryWriter(moMemoryStream, Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteRequestHeader(moBinaryWriter)
                ETIWriteUInt32(moBinaryWriter, Me.SubscriptionScope)
                ETIWriteUInt16(moBinaryWriter, Me.PartitionID)
                ETIWriteUInt8(moBinaryWriter, Me.RefApplID)
                ETIWriteData(moBinaryWriter, Me.ApplBegMsgID, 16)
                ETIWriteData(moBinaryWriter, Me.ApplEndMsgID, 16)
                ETIWritePad(moBinaryWriter, 1)
            Case 2
                WriteRequestHeader(moBinaryWriter)
                ETIWriteUInt32(moBinaryWriter, Me.SubscriptionScope)
                ETIWriteUInt16(moBinaryWriter, Me.PartitionID)
                ETIWriteUInt8(moBinaryWriter, Me.RefApplID)
                ETIWriteData(moBinaryWriter, Me.ApplBegMsgID, 16)
                ETIWriteData(moBinaryWriter, Me.ApplEndMsgID, 16)
                ETIWritePad(moBinaryWriter, 1)
        End Select

        Return moMemoryStream.ToArray

    End Function

#End Region ' build message from message data variables


#Region " build xml from message data variables "

    Protected Overrides Function BuildMessageXML() As String
        Dim moDoc As New XmlDocument
        Dim moNode As XmlNode

        moNode = moDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        moDoc.AppendChild(moNode)
        TraceRequestHeader(moNode)
        XMLUtil.SaveAttribute(moNode, "SubscriptionScope", Me.SubscriptionScope)
        XMLUtil.SaveAttribute(moNode, "PartitionID", Me.PartitionID)
        XMLUtil.SaveAttribute(moNode, "RefApplID", Me.RefApplID)
        XMLUtil.SaveAttribute(moNode, "ApplBegMsgID", Me.ApplBegMsgID)
        XMLUtil.SaveAttribute(moNode, "ApplEndMsgID", Me.ApplEndMsgID)
        Return moNode.OuterXml
    End Function

#End Region ' build xml from message data variables


#Region " public properties "

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

    Public SubscriptionScope As Nullable(Of UInt32)
    Public RefApplID As Nullable(Of Byte)
    Public ApplBegMsgID() As Byte
    Public ApplEndMsgID() As Byte

#End Region ' public properties

End Class ' MsgEurexETIRetransmitOrderQuote

<CLSCompliant(False)> _
Public Class MsgEurexETIRetransmitOrderQuoteResponse
    Inherits MsgEurexETIBase

#Region " Message Data "

    Public Sub New()
        MyBase.New(MessageType.EurexETIRetransmitOrderQuoteResponse, MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETIRetransmitOrderQuoteResponse, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        Me.ApplTotalMessageCount = Nothing
        Me.ApplEndMsgID = Nothing
        Me.RefApplLastMsgID = Nothing

    End Sub

#End Region ' Message Data

#Region " parse message data into variables "

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim moMemoryStream As New MemoryStream(pbData)
        Dim moBinaryReader As New BinaryReader(moMemoryStream, Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                ReadResponseHeader(moBinaryReader)
                Me.ApplTotalMessageCount = ETIReadUInt16(moBinaryReader)
                Me.ApplEndMsgID = ETIReadData(moBinaryReader, 16)
                Me.RefApplLastMsgID = ETIReadData(moBinaryReader, 16)
                ETIReadPad(moBinaryReader, 6)
            Case 2
                ReadResponseHeader(moBinaryReader)
                Me.ApplTotalMessageCount = ETIReadUInt16(moBinaryReader)
                Me.ApplEndMsgID = ETIReadData(moBinaryReader, 16)
                Me.RefApplLastMsgID = ETIReadData(moBinaryReader, 16)
                ETIReadPad(moBinaryReader, 6)
        End Select

    End Sub

#End Region ' parse message data into variables

#Region " build message from message data variables "

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As New MemoryStream
        Dim moBinaryWriter As New BinaryWriter(moMemoryStream, Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                WriteResponseHeader(moBinaryWriter)
                ETIWriteUInt16(moBinaryWriter, Me.ApplTotalMessageCount)
                ETIWriteData(moBinaryWriter, Me.ApplEndMsgID, 16)
                ETIWriteData(moBinaryWriter, Me.RefApplLastMsgID, 16)
                ETIWritePad(moBinaryWriter, 6)
            Case 2
                WriteResponseHeader(moBinaryWriter)
                ETIWriteUInt16(moBinaryWriter, Me.ApplTotalMessageCount)
                ETIWriteData(moBinaryWriter, Me.ApplEndMsgID, 16)
                ETIWriteData(moBinaryWriter, Me.RefApplLastMsgID, 16)
                ETIWritePad(moBinaryWriter, 6)
        End Select

        Return moMemoryStream.ToArray

    End Function

#End Region ' build message from message data variables


#Region " build xml from message data variables "

    Protected Overrides Function BuildMessageXML() As String
        Dim moDoc As New XmlDocument
        Dim moNode As XmlNode

        moNode = moDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        moDoc.AppendChild(moNode)
        TraceResponseHeader(moNode)
        XMLUtil.SaveAttribute(moNode, "ApplTotalMessageCount", Me.ApplTotalMessageCount)
        XMLUtil.SaveAttribute(moNode, "ApplEndMsgID", Me.ApplEndMsgID)
        XMLUtil.SaveAttribute(moNode, "RefApplLastMsgID", Me.RefApplLastMsgID)
        Return moNode.OuterXml
    End Function

#End Region ' build xml from message data variables


#Region " public properties "

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

    Public ApplTotalMessageCount As Nullable(Of UInt16)
    Public ApplEndMsgID() As Byte
    Public RefApplLastMsgID() As Byte

#End Region ' public properties

End Class ' MsgEurexETIRetransmitOrderQuoteResponse
