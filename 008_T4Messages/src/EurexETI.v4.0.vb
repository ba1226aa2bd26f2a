' Converts a retransmit request between its fields, the bytes sent on the wire and an XML trace
' string. Building and parsing both switch on MessageVersion and then walk one fixed field order
' after the request header, so any change to one side must be mirrored in the other. Versions 1
' and 2 use the same layout. Fields start as Nothing after InitMessageData and stay so until
' parsed or assigned.
Imports T4.Serialization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports T4.Globalization

<CLSCompliant(False)> _
Public Class MsgEurexETIRetransmit
    Inherits MsgEurexETIBase

    Public Sub New()
        ' Creates an empty Misc-category request for the caller to fill in before the bytes are
        ' built.
        MyBase.New(MessageType.EurexETIRetransmit, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        ' Wraps received bytes, passing the version and data to the base constructor together with
        ' this message type and category.
        MyBase.New(MessageType.EurexETIRetransmit, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' The base fields are reset first, then each body field here goes back to Nothing.
        MyBase.InitMessageData()

        Me.ApplBegSeqNum = Nothing
        Me.ApplEndSeqNum = Nothing
        Me.SubscriptionScope = Nothing
        Me.RefApplID = Nothing

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim moMemoryStream As New MemoryStream
        Dim moBinaryWriter As New BinaryWriter(moMemoryStream, Encoding.UTF8)

        ' A MessageVersion other than 1 or 2 matches no case, so nothing is written, not even the
        ' header, and an empty array is returned.
        Select Case MessageVersion
            Case 1
                WriteRequestHeader(moBinaryWriter)
                ETIWriteSeqNum(moBinaryWriter, Me.ApplBegSeqNum)
                ETIWriteSeqNum(moBinaryWriter, Me.ApplEndSeqNum)
                ' Scope, partition and application ID take 4 + 2 + 1 = 7 bytes, so the one pad
                ' byte after them brings this run to 8.
                ETIWriteUInt32(moBinaryWriter, Me.SubscriptionScope)
                ETIWriteUInt16(moBinaryWriter, Me.PartitionID)
                ETIWriteUInt8(moBinaryWriter, Me.RefApplID)
                ETIWritePad(moBinaryWriter, 1)
            Case 2
                WriteRequestHeader(moBinaryWriter)
                ETIWriteSeqNum(moBinaryWriter, Me.ApplBegSeqNum)
                ETIWriteSeqNum(moBinaryWriter, Me.ApplEndSeqNum)
                ETIWriteUInt32(moBinaryWriter, Me.SubscriptionScope)
                ETIWriteUInt16(moBinaryWriter, Me.PartitionID)
                ETIWriteUInt8(moBinaryWriter, Me.RefApplID)
                ETIWritePad(moBinaryWriter, 1)
        End Select

        ' ToArray copies the whole stream whatever its current position, so the stream needs no
        ' rewinding first.
        Return moMemoryStream.ToArray

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim moMemoryStream As New MemoryStream(pbData)
        Dim moBinaryReader As New BinaryReader(moMemoryStream, Encoding.UTF8)

        ' Reads must follow the same order and widths as BuildMessageBytes, or every later field
        ' is taken from the wrong offset.
        Select Case MessageVersion
            Case 1
                ReadRequestHeader(moBinaryReader)
                Me.ApplBegSeqNum = ETIReadSeqNum(moBinaryReader)
                Me.ApplEndSeqNum = ETIReadSeqNum(moBinaryReader)
                Me.SubscriptionScope = ETIReadUInt32(moBinaryReader)
                Me.PartitionID = ETIReadUInt16(moBinaryReader)
                Me.RefApplID = ETIReadUInt8(moBinaryReader)
            Case 2
                ReadRequestHeader(moBinaryReader)
                Me.ApplBegSeqNum = ETIReadSeqNum(moBinaryReader)
                Me.ApplEndSeqNum = ETIReadSeqNum(moBinaryReader)
                Me.SubscriptionScope = ETIReadUInt32(moBinaryReader)
                Me.PartitionID = ETIReadUInt16(moBinaryReader)
                Me.RefApplID = ETIReadUInt8(moBinaryReader)
        End Select

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim moDoc As New XmlDocument
        Dim moNode As XmlNode

        ' The element takes the message type's name, and attributes follow wire order;
        ' MessageVersion is not consulted, so both versions trace alike.
        moNode = moDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        moDoc.AppendChild(moNode)
        TraceRequestHeader(moNode)
        XMLUtil.SaveAttribute(moNode, "ApplBegSeqNum", Me.ApplBegSeqNum)
        XMLUtil.SaveAttribute(moNode, "ApplEndSeqNum", Me.ApplEndSeqNum)
        XMLUtil.SaveAttribute(moNode, "SubscriptionScope", Me.SubscriptionScope)
        XMLUtil.SaveAttribute(moNode, "PartitionID", Me.PartitionID)
        XMLUtil.SaveAttribute(moNode, "RefApplID", Me.RefApplID)
        Return moNode.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            ' Fixed at True for every instance, whatever the version or field values.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' A field left as Nothing means it was neither parsed nor assigned since InitMessageData.
    ''' </summary>
    Public ApplBegSeqNum As Nullable(Of UInt64)
    Public ApplEndSeqNum As Nullable(Of UInt64)
    Public SubscriptionScope As Nullable(Of UInt32)
    Public RefApplID As Nullable(Of Byte)

End Class
