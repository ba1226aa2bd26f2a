' Builds, parses and traces a logout response that carries only the shared response header and no
' fields of its own. BuildMessageBytes and ParseMessageBytes both switch on MessageVersion.
' Versions 1 and 2 produce identical bytes. Any other version yields an empty array on build and
' reads nothing on parse.
Imports System.IO

<CLSCompliant(False)> _
Public Class MsgEurexETISessionLogoutResponse
    Inherits MsgEurexETIBase

    Public Sub New()
        MyBase.New(MessageType.EurexETISessionLogoutResponse, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETISessionLogoutResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' There are no fields of its own to reset, so only the base state is cleared.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMStream As New MemoryStream
        Dim oWriter As New BinaryWriter(oMStream, System.Text.Encoding.UTF8)

        ' Fixed length part
        Select Case MessageVersion
            Case 1
                WriteResponseHeader(oWriter)

            Case 2
                WriteResponseHeader(oWriter)

        End Select

        ' The returned array holds just the response header, since nothing else is written.
        Return oMStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMStream As New MemoryStream(pbData)
        Dim oReader As New BinaryReader(oMStream, System.Text.Encoding.UTF8)

        ' Fixed length part
        Select Case MessageVersion
            Case 1
                ReadResponseHeader(oReader)

            Case 2
                ReadResponseHeader(oReader)

        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New Xml.XmlDocument
        Dim oBaseNode As Xml.XmlNode = oDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oBaseNode)

        ' The XML holds only the header attributes, under an element named after the message type.
        TraceResponseHeader(oBaseNode)

        Return oBaseNode.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As [Boolean]
        Get
            Return True
        End Get
    End Property

End Class
