
''' <summary>
''' Eurex ETI unsubscribe response whose body is only the response header handled by the base class.
''' Versions 1 and 2 share one layout. BuildMessageBytes writes the header through
''' WriteResponseHeader, and ParseMessageBytes reads it back with ReadResponseHeader.
''' BuildMessageXML traces the same header as attributes of an element named after the message type.
''' </summary>
<CLSCompliant(False)> _
Public Class MsgEurexETIUnsubscribeResponse
    Inherits MsgEurexETIBase

    ''' <exclude />
    Public Sub New()
        MyBase.new(MessageType.EurexETIUnsubscribeResponse, MessageCategory.Misc)
    End Sub

    ''' <exclude />
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.new(MessageType.EurexETIUnsubscribeResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <exclude />
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()
        
    End Sub

    ''' <exclude />
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New IO.MemoryStream
        Dim oWrite As New IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)
        ' Versions 1 and 2 produce identical bytes. There is no Case Else, so any other version
        ' writes nothing and the method returns a zero-length array.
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
        ' Mirrors BuildMessageBytes, so the header fields are consumed in the order they were
        ' written. A version other than 1 or 2 reads nothing and leaves the header unset.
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

        ' The root element takes the enum name of MessageType and is attached to the document
        ' before the header attributes are written onto it.
        oXmlMessage = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlMessage)

        TraceResponseHeader(oXmlMessage)

        Return oXmlMessage.OuterXml
    End Function

    ''' <exclude />
    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            ' Fixed at True for every instance of this type, whatever the version.
            Return True
        End Get
    End Property


End Class 
