
''' <summary>
''' Eurex ETI user logout request: a request header, the numeric user identifier and four pad bytes.
''' Versions 1 and 2 share this layout. BuildMessageBytes writes it and ParseMessageBytes reads it
''' back in the same order. BuildMessageXML traces the header and the user.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIUserLogout
    Inherits MsgEurexETIBase

    ''' <exclude />
    Public Sub New()
        MyBase.new(MessageType.EurexETIUserLogout, MessageCategory.Misc)
    End Sub

    ''' <exclude />
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.new(MessageType.EurexETIUserLogout, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <exclude />
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        ' Clears any user left from earlier use, so an unset logout carries no identifier.
        Me.Username = Nothing
    End Sub

    ''' <exclude />
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New IO.MemoryStream
        Dim oWrite As New IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)
        Select Case MessageVersion
            Case 1
                WriteRequestHeader(oWrite)
                ' The user is a 32-bit unsigned value, followed by a 4-byte pad that the parser
                ' skips.
                ETIWriteUInt32(oWrite, Me.Username)
                ETIWritePad(oWrite, 4)
            Case 2
                WriteRequestHeader(oWrite)
                ETIWriteUInt32(oWrite, Me.Username)
                ETIWritePad(oWrite, 4)
        End Select
        Return oMemoryStream.ToArray
    End Function

    ''' <exclude />
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemory As New IO.MemoryStream(pbData)
        Dim oRead As New IO.BinaryReader(oMemory, System.Text.Encoding.UTF8)
        Select Case MessageVersion
            Case 1
                ReadRequestHeader(oRead)
                ' Same order as the writer: header, user, then four discarded pad bytes.
                Me.Username = ETIReadUInt32(oRead)
                ETIReadPad(oRead, 4)
            Case 2
                ReadRequestHeader(oRead)
                Me.Username = ETIReadUInt32(oRead)
                ETIReadPad(oRead, 4)
        End Select
    End Sub

    ''' <exclude />
    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlMessage As Xml.XmlNode = Nothing

        oXmlMessage = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlMessage)

        TraceRequestHeader(oXmlMessage)
        ' Only the user is added beside the header trace; the pad bytes have no XML form.
        XMLUtil.SaveAttribute(oXmlMessage, "Username", Me.Username)
        Return oXmlMessage.OuterXml
    End Function

    ''' <exclude />
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Nullable, so a missing user is distinct from user 0.
    ''' </summary>
    Public Username As UInteger?

End Class 
