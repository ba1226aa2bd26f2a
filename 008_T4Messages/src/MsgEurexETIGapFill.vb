' Converts a gap-fill message between its binary form, a set of typed fields and an XML trace.
' BuildMessageBytes writes the notification header, the fixed fields, a padded text length, a
' 4-byte pad and finally the text. ParseMessageBytes reads the same sequence back in the same
' order, so the two methods must be changed together. Versions 1 and 2 share one layout, and any
' other version writes and reads nothing.
Option Explicit On
Option Strict On
Imports System.IO
Imports System.Xml
Imports T4.Utility

<CLSCompliant(False)> _
Public Class MsgEurexETIGapFill
    Inherits MsgEurexETIBase

    ''' <summary>
    ''' InitMessageData resets all five fields to Nothing; ParseMessageBytes fills them from the
    ''' data, or callers set them before BuildMessageBytes.
    ''' </summary>
    Public ApplIDStatus As UInteger?
    Public RefApplSubID As UInteger?
    Public RefApplID As Byte?
    Public SessionStatus As Byte?
    Public VarText As String

    Public Sub New()
        MyBase.New(MessageType.EurexETIGapFill, MessageCategory.Misc)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.EurexETIGapFill, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        MyBase.InitMessageData()

        ApplIDStatus = Nothing
        RefApplSubID = Nothing
        RefApplID = Nothing
        SessionStatus = Nothing
        VarText = Nothing
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim objMemoryStream As New MemoryStream
        Dim objBW As New BinaryWriter(objMemoryStream, System.Text.Encoding.UTF8)

        ' With no Case Else, a version other than 1 or 2 leaves the stream empty and an empty
        ' array is returned.
        Select Case MessageVersion
            Case 1
                Me.WriteNotifHeader(objBW)
                Me.ETIWriteUInt32(objBW, Me.ApplIDStatus)
                Me.ETIWriteUInt32(objBW, Me.RefApplSubID)
                ' Length example: 13 characters is padded up to 16, and the result is
                ' capped at 2000. A null VarText gives 0. Strings longer than 65535 characters
                ' throw OverflowException in Convert.ToUInt16.
                Dim iLenVarText As UInt16 = 0
                If Not Me.VarText Is Nothing Then
                    iLenVarText = Convert.ToUInt16(Me.VarText.Length)
                    ' Mod binds tighter than subtraction, so this adds 8 - (length Mod 8), and the
                    ' outer Mod turns a pad of 8 into 0 so 16 stays 16. Under Visual Basic's
                    ' default overflow checking, lengths 65529 to 65535 overflow on this addition.
                    iLenVarText += Convert.ToUInt16((8 - iLenVarText Mod 8) Mod 8)
                    ' 2000 is a multiple of 8, so the cap keeps the length aligned: 2001
                    ' characters pads to 2008 and is cut to 2000.
                    iLenVarText = Math.Min(iLenVarText, Convert.ToUInt16(2000))
                End If
                ' The counter sits among the fixed fields and the text is written last, so the
                ' fixed fields keep the same offsets whatever the text length.
                Me.ETIWriteCounter16(objBW, iLenVarText)
                Me.ETIWriteUInt8(objBW, Me.RefApplID)
                Me.ETIWriteUInt8(objBW, Me.SessionStatus)
                ' These 4 pad bytes must match the 4 skipped in ParseMessageBytes, or every later
                ' field is read from the wrong offset.
                Me.ETIWritePad(objBW, Convert.ToUInt16(4))
                Me.ETIWriteString(objBW, Me.VarText, iLenVarText)
            Case 2
                Me.WriteNotifHeader(objBW)
                Me.ETIWriteUInt32(objBW, Me.ApplIDStatus)
                Me.ETIWriteUInt32(objBW, Me.RefApplSubID)
                Dim iLenVarText As UInt16 = 0
                If Not Me.VarText Is Nothing Then
                    iLenVarText = Convert.ToUInt16(Me.VarText.Length)
                    iLenVarText += Convert.ToUInt16((8 - iLenVarText Mod 8) Mod 8)
                    iLenVarText = Math.Min(iLenVarText, Convert.ToUInt16(2000))
                End If
                Me.ETIWriteCounter16(objBW, iLenVarText)
                Me.ETIWriteUInt8(objBW, Me.RefApplID)
                Me.ETIWriteUInt8(objBW, Me.SessionStatus)
                Me.ETIWritePad(objBW, Convert.ToUInt16(4))
                Me.ETIWriteString(objBW, Me.VarText, iLenVarText)
        End Select

        Return objMemoryStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim objMemoryStream As New MemoryStream(pbData)
        Dim objBR As New BinaryReader(objMemoryStream, System.Text.Encoding.UTF8)

        Select Case MessageVersion
            Case 1
                Me.ReadNotifHeader(objBR)
                Me.ApplIDStatus = Me.ETIReadUInt32(objBR)
                Me.RefApplSubID = Me.ETIReadUInt32(objBR)
                Dim iLenVarText As UInt16? = Me.ETIReadCounter16(objBR)
                Me.RefApplID = Me.ETIReadUInt8(objBR)
                Me.SessionStatus = Me.ETIReadUInt8(objBR)
                Me.ETIReadPad(objBR, Convert.ToUInt16(4))
                ' A Nothing counter makes this comparison Nothing, which If treats as false, so a
                ' missing or zero length leaves VarText as Nothing; an empty string built above
                ' therefore parses back as Nothing.
                If iLenVarText > 0 Then
                    Me.VarText = Me.ETIReadString(objBR, Convert.ToInt32(iLenVarText))
                Else
                    Me.VarText = Nothing
                End If
            Case 2
                Me.ReadNotifHeader(objBR)
                Me.ApplIDStatus = Me.ETIReadUInt32(objBR)
                Me.RefApplSubID = Me.ETIReadUInt32(objBR)
                Dim iLenVarText As UInt16? = Me.ETIReadCounter16(objBR)
                Me.RefApplID = Me.ETIReadUInt8(objBR)
                Me.SessionStatus = Me.ETIReadUInt8(objBR)
                Me.ETIReadPad(objBR, Convert.ToUInt16(4))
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

        ' Header attributes are traced first, then the body fields in their wire order.
        Me.TraceNotifHeader(objXMLNode)
        XMLUtil.SaveAttribute(objXMLNode, "ApplIDStatus", Me.ApplIDStatus)
        XMLUtil.SaveAttribute(objXMLNode, "RefApplSubID", Me.RefApplSubID)
        XMLUtil.SaveAttribute(objXMLNode, "RefApplID", Me.RefApplID)
        XMLUtil.SaveAttribute(objXMLNode, "SessionStatus", Me.SessionStatus)
        XMLUtil.SaveAttribute(objXMLNode, "VarText", Me.VarText)

        Return objXMLNode.OuterXml
    End Function

End Class
