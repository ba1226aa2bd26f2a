
''' <summary>
''' Eurex ETI user logout response consisting of the response header alone. Versions 1 and 2 write
''' and read that header through the base helpers, and the XML trace lists its fields under an
''' element named after the message type.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIUserLogoutResponse
    Inherits MsgEurexETIBase

    ''' <exclude />
    Public Sub New()
        MyBase.new(MessageType.EurexETIUserLogoutResponse, MessageCategory.Misc)
    End Sub

    ''' <exclude />
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.new(MessageType.EurexETIUserLogoutResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <exclude />
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        
    End Sub

    ''' <exclude />
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New IO.MemoryStream
        Dim oWrite As New IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)
        ' No body beyond the header. A version outside 1 and 2 yields an empty array.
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
        ' Consumes only the header. Trailing bytes in pbData are left unread.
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

        oXmlMessage = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlMessage)

        ' Header fields are the only attributes, since this response has no fields of its own.
        TraceResponseHeader(oXmlMessage)

        Return oXmlMessage.OuterXml
    End Function

    ''' <exclude />
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class 
