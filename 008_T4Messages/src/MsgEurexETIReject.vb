' Encodes, decodes and traces a session reject carrying a reject reason, a session status and an
' optional free text. Version 1 starts with the plain response header and version 2 with the NR ME
' header; the body after it is the same in both. The text length is rounded up to a multiple of 8
' and capped at 2000. It is sent as a 16-bit counter ahead of the status byte and one pad byte,
' with the text itself last, so the parser has the counter before it reaches the text.
Imports System.Xml
Imports System.IO

<CLSCompliant(False)> Public Class MsgEurexETIReject
    Inherits MsgEurexETIBase

    Public SessionRejectReason As Nullable(Of UInt32)
    Public SessionStatus As Nullable(Of Byte)
    Public VarText As String

    Public Sub New()
        MyBase.New(MessageType.EurexETIReject, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.EurexETIReject, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        SessionRejectReason = Nothing
        SessionStatus = Nothing
        VarText = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim m As New IO.MemoryStream
        Dim w As New IO.BinaryWriter(m, Text.Encoding.UTF8)
        Dim iVarTextLen As UInt16

        Select Case Me.MessageVersion
            Case 1
                Me.WriteResponseHeader(w)

                ETIWriteUInt32(w, SessionRejectReason)
                iVarTextLen = 0
                If VarText IsNot Nothing Then
                    ' Convert.ToUInt16 throws OverflowException for a text longer than 65535
                    ' characters.
                    iVarTextLen = Convert.ToUInt16(VarText.Length)
                    ' Rounds up to the next multiple of 8: a 13-character text gives 13 Mod 8 = 5,
                    ' adds (8 - 5) Mod 8 = 3 and sends 16, while a length already divisible by 8
                    ' adds (8 - 0) Mod 8 = 0.
                    iVarTextLen += (8 - iVarTextLen Mod 8) Mod 8
                    ' The cap of 2000 is itself a multiple of 8, so a 2001-character text, padded
                    ' to 2008, is sent with a counter of 2000.
                    iVarTextLen = Math.Min(iVarTextLen, Convert.ToUInt16(2000))
                End If
                ETIWriteCounter16(w, iVarTextLen)
                ETIWriteUInt8(w, SessionStatus)
                ETIWritePad(w, 1)
                ' Passes the padded length rather than the text length, so the string field
                ' matches the counter the parser reads.
                ETIWriteString(w, VarText, iVarTextLen)

            Case 2
                Me.WriteNRResponseHeaderME(w)

                ETIWriteUInt32(w, SessionRejectReason)
                iVarTextLen = 0
                If VarText IsNot Nothing Then
                    iVarTextLen = Convert.ToUInt16(VarText.Length)
                    iVarTextLen += (8 - iVarTextLen Mod 8) Mod 8
                    iVarTextLen = Math.Min(iVarTextLen, Convert.ToUInt16(2000))
                End If
                ETIWriteCounter16(w, iVarTextLen)
                ETIWriteUInt8(w, SessionStatus)
                ETIWritePad(w, 1)
                ETIWriteString(w, VarText, iVarTextLen)

        End Select

        Return m.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim m As New IO.MemoryStream(pbData)
        Dim r As New IO.BinaryReader(m, Text.Encoding.UTF8)

        Select Case Me.MessageVersion
            Case 1
                Me.ReadResponseHeader(r)

                SessionRejectReason = ETIReadUInt32(r)
                Dim iVarTextLen As Nullable(Of UInt16) = ETIReadCounter16(r)
                SessionStatus = ETIReadUInt8(r)
                ETIReadPad(r, 1)
                ' A Nothing counter makes this comparison Nothing, which If treats as False; a
                ' zero counter also gives Nothing, so an empty VarText comes back as Nothing.
                If iVarTextLen > 0 Then
                    VarText = ETIReadString(r, Convert.ToInt32(iVarTextLen))
                Else
                    VarText = Nothing
                End If

            Case 2
                Me.ReadNRResponseHeaderME(r)

                SessionRejectReason = ETIReadUInt32(r)
                Dim iVarTextLen As Nullable(Of UInt16) = ETIReadCounter16(r)
                SessionStatus = ETIReadUInt8(r)
                ETIReadPad(r, 1)
                If iVarTextLen > 0 Then
                    VarText = ETIReadString(r, Convert.ToInt32(iVarTextLen))
                Else
                    VarText = Nothing
                End If
        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New XmlDocument
        Dim oMsg As XmlNode = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oMsg)

        ' The traced header follows the version so the XML matches the wire header; any other
        ' version traces only the three body fields.
        Select Case Me.MessageVersion
            Case 1
                Me.TraceResponseHeader(oMsg)

            Case 2
                Me.TraceNRResponseHeaderME(oMsg)
        End Select

        XMLUtil.SaveAttribute(oMsg, "SessionRejectReason", SessionRejectReason)
        XMLUtil.SaveAttribute(oMsg, "SessionStatus", SessionStatus)
        XMLUtil.SaveAttribute(oMsg, "VarText", VarText)

        Return oMsg.OuterXml
    End Function

    Public Overrides ReadOnly Property UsesMsgSeqNum() As Boolean
        Get
            Return True
        End Get
    End Property

End Class
