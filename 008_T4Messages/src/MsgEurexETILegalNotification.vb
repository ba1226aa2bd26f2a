' Converts a legal notification between bytes, typed fields and an XML trace. Unlike the gap fill,
' it starts with the RBC header, followed by a UTC transaction time, the padded text length, the
' user status, a 5-byte pad and finally the text. BuildMessageBytes and ParseMessageBytes follow
' that sequence in the same order for versions 1 and 2, and do nothing for any other version.
Option Explicit On
Option Strict On
Imports System.IO
Imports System.Xml
Imports T4.Utility

<CLSCompliant(False)> _
Public Class MsgEurexETILegalNotification
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' Cleared to Nothing by InitMessageData; set by ParseMessageBytes or by callers before
    ''' building.
    ''' </summary>
    Public TransactTime As Date?
    Public UserStatus As Byte?
    Public VarText As String

    Public Sub New()
        MyBase.New(MessageType.EurexETILegalNotification, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETILegalNotification, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        TransactTime = Nothing
        UserStatus = Nothing
        VarText = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim objMemoryStream As New MemoryStream
        Dim objBW As New BinaryWriter(objMemoryStream, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                Me.WriteRBCHeader(objBW)
                Me.ETIWriteUTCTimestamp(objBW, Me.TransactTime)
                ' Same length rule as the gap fill: 21 characters gives 21 + 3 = 24, capped at
                ' 2000. A null VarText gives 0, and more than 65535 characters throws
                ' OverflowException.
                Dim iLenVarText As UInt16 = 0
                If Not Me.VarText Is Nothing Then
                    iLenVarText = Convert.ToUInt16(Me.VarText.Length)
                    ' Mod is applied before the subtraction, and the outer Mod keeps a length such
                    ' as 24 from growing to 32. Lengths 65529 to 65535 overflow here under the
                    ' default overflow checking.
                    iLenVarText += Convert.ToUInt16((8 - iLenVarText Mod 8) Mod 8)
                    iLenVarText = Math.Min(iLenVarText, Convert.ToUInt16(2000))
                End If
                ' The length goes in the fixed part ahead of UserStatus while the text is written
                ' last, so the fixed fields keep their offsets.
                Me.ETIWriteCounter16(objBW, iLenVarText)
                Me.ETIWriteUInt8(objBW, Me.UserStatus)
                ' This message uses five pad bytes where the gap fill uses four, and
                ' ParseMessageBytes must skip the same five.
                Me.ETIWritePad(objBW, Convert.ToUInt16(5))
                Me.ETIWriteString(objBW, Me.VarText, iLenVarText)
            Case 2
                ' Version 2 writes exactly the version 1 layout.
                Me.WriteRBCHeader(objBW)
                Me.ETIWriteUTCTimestamp(objBW, Me.TransactTime)
                Dim iLenVarText As UInt16 = 0
                If Not Me.VarText Is Nothing Then
                    iLenVarText = Convert.ToUInt16(Me.VarText.Length)
                    iLenVarText += Convert.ToUInt16((8 - iLenVarText Mod 8) Mod 8)
                    iLenVarText = Math.Min(iLenVarText, Convert.ToUInt16(2000))
                End If
                Me.ETIWriteCounter16(objBW, iLenVarText)
                Me.ETIWriteUInt8(objBW, Me.UserStatus)
                Me.ETIWritePad(objBW, Convert.ToUInt16(5))
                Me.ETIWriteString(objBW, Me.VarText, iLenVarText)
        End Select

        Return objMemoryStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim objMemoryStream As New MemoryStream(pbData)
        Dim objBR As New BinaryReader(objMemoryStream, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                Me.ReadRBCHeader(objBR)
                Me.TransactTime = Me.ETIReadUTCTimestamp(objBR)
                ' Nullable so that a counter returned as Nothing falls to the Else branch below.
                Dim iLenVarText As UInt16? = Me.ETIReadCounter16(objBR)
                Me.UserStatus = Me.ETIReadUInt8(objBR)
                Me.ETIReadPad(objBR, Convert.ToUInt16(5))
                ' A zero or Nothing length gives VarText = Nothing, so an empty string round-trips
                ' as Nothing.
                If iLenVarText > 0 Then
                    Me.VarText = Me.ETIReadString(objBR, Convert.ToInt32(iLenVarText))
                Else
                    Me.VarText = Nothing
                End If
            Case 2
                Me.ReadRBCHeader(objBR)
                Me.TransactTime = Me.ETIReadUTCTimestamp(objBR)
                Dim iLenVarText As UInt16? = Me.ETIReadCounter16(objBR)
                Me.UserStatus = Me.ETIReadUInt8(objBR)
                Me.ETIReadPad(objBR, Convert.ToUInt16(5))
                If iLenVarText > 0 Then
                    Me.VarText = Me.ETIReadString(objBR, Convert.ToInt32(iLenVarText))
                Else
                    Me.VarText = Nothing
                End If
        End Select
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim objXMLDoc As New XmlDocument
        Dim objXMLNode As XmlNode
        objXMLNode = objXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        objXMLDoc.AppendChild(objXMLNode)

        ' RBC header attributes come first, then the body fields in the order they appear on the
        ' wire.
        Me.TraceRBCHeader(objXMLNode)
        XMLUtil.SaveAttribute(objXMLNode, "TransactTime", Me.TransactTime)
        XMLUtil.SaveAttribute(objXMLNode, "UserStatus", Me.UserStatus)
        XMLUtil.SaveAttribute(objXMLNode, "VarText", Me.VarText)

        Return objXMLNode.OuterXml
    End Function

End Class
