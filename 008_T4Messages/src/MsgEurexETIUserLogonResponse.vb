
''' <summary>
''' Eurex ETI user logon response whose body is just the response header. For versions 1 and 2,
''' BuildMessageBytes and ParseMessageBytes write and read that header through the base helpers.
''' BuildMessageXML traces it under an element named after the message type.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIUserLogonResponse
    Inherits MsgEurexETIBase

    ''' <exclude />
    Public Sub New()
        MyBase.new(MessageType.EurexETIUserLogonResponse, MessageCategory.Misc)
    End Sub

    ''' <exclude />
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.new(MessageType.EurexETIUserLogonResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <exclude />
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        
    End Sub

    ''' <exclude />
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New IO.MemoryStream
        Dim oWrite As New IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)
        ' Both known versions emit only the response header. Any other version leaves the stream
        ' empty and the result is a zero-length array.
        Select Case MessageVersion
            Case 1
                WriteResponseHeader(oWrite)
            Case 2
                WriteResponseHeader(oWrite)
        End Select
        Return oMemoryStream.ToArray
    End Function

    ''' <exclude />
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemory As New IO.MemoryStream(pbData)
        Dim oRead As New IO.BinaryReader(oMemory, System.Text.Encoding.UTF8)
        ' Reads the header in the same order the writer produced it. Unknown versions read
        ' nothing, so the header keeps whatever InitMessageData set.
        Select Case MessageVersion
            Case 1
                ReadResponseHeader(oRead)
            Case 2
                ReadResponseHeader(oRead)
        End Select
    End Sub

    ''' <exclude />
    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlMessage As Xml.XmlNode = Nothing

        ' The element name comes from the MessageType enum name, so the trace identifies its own
        ' message kind.
        oXmlMessage = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlMessage)

        TraceResponseHeader(oXmlMessage)

        Return oXmlMessage.OuterXml
    End Function

    ''' <exclude />
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            ' Returns True regardless of version or content.
            Return True
        End Get
    End Property


End Class 
