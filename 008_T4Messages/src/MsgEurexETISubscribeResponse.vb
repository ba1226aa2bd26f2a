' Handles the subscribe response, which is the response header followed by ApplSubID and a pad.
' ApplSubID is used here but not declared in this class. BuildMessageBytes, ParseMessageBytes and
' BuildMessageXML all touch the same members. Both byte paths use the identical layout for
' versions 1 and 2, and emit or consume no bytes for any other version.
Imports System.IO

<CLSCompliant(False)> _
Public Class MsgEurexETISubscribeResponse
    Inherits MsgEurexETIBase

    Public Sub New()
        MyBase.New(MessageType.EurexETISubscribeResponse, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETISubscribeResponse, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' ApplSubID is not reset here, so any clearing of it is left to the base InitMessageData.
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
                ETIWriteUInt32(oWriter, ApplSubID)
                ' A pad of 4 follows ApplSubID; ParseMessageBytes skips the same 4 so that build
                ' and parse agree on the length.
                ETIWritePad(oWriter, 4)

            Case 2
                WriteResponseHeader(oWriter)
                ETIWriteUInt32(oWriter, ApplSubID)
                ETIWritePad(oWriter, 4)

        End Select

        Return oMStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMStream As New MemoryStream(pbData)
        Dim oReader As New BinaryReader(oMStream, System.Text.Encoding.UTF8)

        ' Fixed length part
        Select Case MessageVersion
            Case 1
                ReadResponseHeader(oReader)
                ApplSubID = ETIReadUInt32(oReader)
                ETIReadPad(oReader, 4)

            Case 2
                ReadResponseHeader(oReader)
                ApplSubID = ETIReadUInt32(oReader)
                ETIReadPad(oReader, 4)

        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New Xml.XmlDocument
        Dim oBaseNode As Xml.XmlNode = oDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oBaseNode)

        TraceResponseHeader(oBaseNode)
        ' Only ApplSubID is added beyond the header attributes.
        XMLUtil.SaveAttribute(oBaseNode, "ApplSubID", ApplSubID)

        Return oBaseNode.OuterXml
    End Function

    ''' <summary>
    ''' Returns True unconditionally, matching the request and logout response classes.
    ''' </summary>
    Public Overrides ReadOnly Property UsesMsgSeqNum() As [Boolean]
        Get
            Return True
        End Get
    End Property

End Class
