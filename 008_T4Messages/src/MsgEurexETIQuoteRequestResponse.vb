' Encodes, decodes and traces a quote request response whose body is a single timestamp after a
' response header. BuildMessageBytes and ParseMessageBytes pick the layout from MessageVersion.
' Versions 1 and 2 are identical, so the parser must read the header and then the timestamp in the
' same order the builder writes them. BuildMessageXML emits the same header and field as
' attributes of one element named after the message type.
Imports System.Xml
Imports System.IO

<CLSCompliant(False)> Public Class MsgEurexETIQuoteRequestResponse
    Inherits MsgEurexETIBase

    Public ExecID As Nullable(Of DateTime)

    Public Sub New()
        MyBase.New(MessageType.EurexETIQuoteRequestResponse, MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIQuoteRequestResponse, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        ExecID = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim m As New IO.MemoryStream
        Dim w As New IO.BinaryWriter(m, Text.Encoding.UTF8)

        ' Any version other than 1 or 2 writes nothing, so the method returns an empty array.
        Select Case Me.MessageVersion
            Case 1
                Me.WriteNRResponseHeaderME(w)

                ETIWriteUTCTimestamp(w, ExecID)

            Case 2
                Me.WriteNRResponseHeaderME(w)

                ETIWriteUTCTimestamp(w, ExecID)

        End Select

        Return m.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim m As New IO.MemoryStream(pbData)
        Dim r As New IO.BinaryReader(m, Text.Encoding.UTF8)

        ' An unrecognised version reads nothing and leaves ExecID as it was.
        Select Case Me.MessageVersion
            Case 1
                Me.ReadNRResponseHeaderME(r)

                ExecID = ETIReadUTCTimestamp(r)

            Case 2
                Me.ReadNRResponseHeaderME(r)

                ExecID = ETIReadUTCTimestamp(r)

        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New XmlDocument
        Dim oMsg As XmlNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oMsg)

        Me.TraceNRResponseHeaderME(oMsg)

        XMLUtil.SaveAttribute(oMsg, "ExecID", ExecID)

        Return oMsg.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
