
''' <summary>
''' Eurex ETI user logon request: a request header followed by a numeric user identifier, a password
''' field and padding. Versions 1 and 2 share one body layout. BuildMessageBytes writes it and
''' ParseMessageBytes reads it back field for field, so the two must keep the same order and sizes.
''' BuildMessageXML traces the header and the user and masks any non-empty password.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIUserLogon
    Inherits MsgEurexETIBase

    ''' <exclude />
    Public Sub New()
        MyBase.new(MessageType.EurexETIUserLogon, MessageCategory.Misc)
    End Sub

    ''' <exclude />
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.new(MessageType.EurexETIUserLogon, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <exclude />
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        ' Both fields start unset, so a fresh logon carries no user or password until the caller
        ' fills them.
        Me.Username = Nothing
        Me.Password = Nothing
    End Sub

    ''' <exclude />
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New IO.MemoryStream
        Dim oWrite As New IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)
        Select Case MessageVersion
            Case 1
                WriteRequestHeader(oWrite)
                ' The user identifier sits directly after the header as a 32-bit unsigned value.
                ' The nullable field is passed to the base helper unchanged.
                ETIWriteUInt32(oWrite, Me.Username)
                ' The password goes into a terminable string field with 32 as its size. Four pad
                ' bytes follow, and the parser skips exactly those.
                ETIWriteTerminableString(oWrite, Me.Password, 32)
                ETIWritePad(oWrite, 4)
            Case 2
                WriteRequestHeader(oWrite)
                ETIWriteUInt32(oWrite, Me.Username)
                ETIWriteTerminableString(oWrite, Me.Password, 32)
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
                Me.Username = ETIReadUInt32(oRead)
                ' Reads the 32-size password field and then discards the 4 pad bytes, matching the
                ' writer step for step.
                Me.Password = ETIReadTerminableString(oRead, 32)
                ETIReadPad(oRead, 4)
            Case 2
                ReadRequestHeader(oRead)
                Me.Username = ETIReadUInt32(oRead)
                Me.Password = ETIReadTerminableString(oRead, 32)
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
        XMLUtil.SaveAttribute(oXmlMessage, "Username", Me.Username)
        ' Null or empty passwords are traced as they are. Any other value becomes eight asterisks,
        ' so Password = "secret" appears as ********.
        XMLUtil.SaveAttribute(oXmlMessage, "Password", If(String.IsNullOrEmpty(Me.Password), Me.Password, "********"))
        Return oXmlMessage.OuterXml
    End Function

    ''' <exclude />
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Nullable, so an unset user can be told apart from user 0.
    ''' </summary>
    Public Username As UInteger?

    ''' <summary>
    ''' Held as plain text in the object; only the XML trace hides it.
    ''' </summary>
    Public Password As String

End Class 
