' Represents a subscribe request made of the request header and two nullable fields. It can be
' written to bytes, read back from bytes and traced to XML. InitMessageData clears both fields to
' Nothing. The build and parse methods keep the same field order and padding, so a built message
' parses back to the same values. Versions 1 and 2 share one layout, and any other version builds
' an empty array and parses nothing.
Imports System.IO

<CLSCompliant(False)> _
Public Class MsgEurexETISubscribe
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' The field is nullable so an unset value can be told apart from zero; how Nothing is written
    ''' is left to ETIWriteUInt32.
    ''' </summary>
    Public SubscriptionScope As Nullable(Of UInt32)
    Public RefApplID As Nullable(Of Byte)

    Public Sub New()
        MyBase.New(MessageType.EurexETISubscribe, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETISubscribe, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        SubscriptionScope = Nothing
        RefApplID = Nothing

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oMStream, System.Text.Encoding.UTF8)

        ' Fixed length part
        Select Case MessageVersion
            Case 1
                WriteRequestHeader(oWriter)
                ETIWriteUInt32(oWriter, SubscriptionScope)
                ETIWriteUInt8(oWriter, RefApplID)
                ' The pad count of 3 must equal the one skipped by ETIReadPad in
                ' ParseMessageBytes, or the two sides disagree on the message length.
                ETIWritePad(oWriter, 3)

            Case 2
                WriteRequestHeader(oWriter)
                ETIWriteUInt32(oWriter, SubscriptionScope)
                ETIWriteUInt8(oWriter, RefApplID)
                ETIWritePad(oWriter, 3)

        End Select

        Return oMStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMStream As New MemoryStream(pbData)
        Dim oReader As New BinaryReader(oMStream, System.Text.Encoding.UTF8)

        ' Fixed length part
        Select Case MessageVersion
            Case 1
                ReadRequestHeader(oReader)
                SubscriptionScope = ETIReadUInt32(oReader)
                RefApplID = ETIReadUInt8(oReader)
                ETIReadPad(oReader, 3)

            Case 2
                ReadRequestHeader(oReader)
                SubscriptionScope = ETIReadUInt32(oReader)
                RefApplID = ETIReadUInt8(oReader)
                ETIReadPad(oReader, 3)

        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New Xml.XmlDocument
        Dim oBaseNode As Xml.XmlNode = oDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oBaseNode)

        TraceRequestHeader(oBaseNode)
        ' Attributes follow wire order after the header; the pad is not traced.
        XMLUtil.SaveAttribute(oBaseNode, "SubscriptionScope", SubscriptionScope)
        XMLUtil.SaveAttribute(oBaseNode, "RefApplID", RefApplID)

        Return oBaseNode.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As [Boolean]
        Get
            Return True
        End Get
    End Property

End Class
