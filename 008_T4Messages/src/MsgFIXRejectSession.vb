' Represents a FIX session-level reject as a set of string fields that InitMessageData clears to
' empty. BuildMessageBytes appends to the base header a version-specific subset of those fields
' and returns ASCII bytes; ParseTag maps incoming tag numbers onto the fields one pair at a time;
' BuildMessageXML saves every field as an attribute. The wire form therefore carries fewer fields
' than the XML form for most versions.
Imports T4.Utils
Imports System.Xml
Imports System.Text
Public Class MsgFIXRejectSession
    Inherits MsgFIXBase

    ''' <summary>
    ''' Each field holds the raw string taken from its tag, with no numeric conversion even for
    ''' sequence numbers or lengths.
    ''' </summary>
    Public RefSeqNum As String
    Public Text As String
    Public RefTagID As String
    Public RefMsgType As String
    Public SessionRejectReason As String

    Public EncodedTextLength As String
    Public EncodedText As String


    ''' <summary>
    ''' Filled from tags 6396 and 5555, and written back to bytes only by the version 7 branch.
    ''' </summary>
    Public RejectCode As String
    Public ReturnCode As String


    ''' <summary>
    ''' These four come from tags 30354, 1409, 30355 and 1028 and are saved to XML; only
    ''' ManualOrderIndicator is also written to bytes, in the EurexEMDI branch.
    ''' </summary>
    Public VarTextLen As String
    Public SessionStatus As String
    Public VarText As String
    Public ManualOrderIndicator As String


    Public Sub New()
        MyBase.New(MessageType.FIXRejectSession, MessageCategory.Order)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXRejectSession, MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        RefSeqNum = ""
        Text = ""
        RefTagID = ""
        RefMsgType = ""
        SessionRejectReason = ""


        EncodedTextLength = ""
        EncodedText = ""
        RejectCode = ""
        ReturnCode = ""

        VarTextLen = ""
        SessionStatus = ""
        VarText = ""
        ManualOrderIndicator = ""

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim str As StringBuilder
        str = New StringBuilder

        str.Append(BaseBuildMessage())

        ' RefSeqNum is the one tag written by every listed branch; any other version emits just
        ' the base tags. Versions 2 and 4 produce identical tag sequences, and version 8 is the
        ' same minus the encoded-text pair.
        Select Case MessageVersion
            Case 2
                AddTag(str, FIXUtil.Tags.RefSeqNum, RefSeqNum)
                AddTag(str, FIXUtil.Tags.RefTagID, RefTagID, True)
                AddTag(str, FIXUtil.Tags.RefMsgType, RefMsgType, True)
                AddTag(str, FIXUtil.Tags.SessionRejectReason, SessionRejectReason, True)
                AddTag(str, FIXUtil.Tags.Text, Text, True)
                AddTag(str, FIXUtil.Tags.EncodedTextLen, EncodedTextLength, True)
                AddTag(str, FIXUtil.Tags.EncodedText, EncodedText, True)


            Case FIXUtil.FixMessageVersion.EurexEMDI
                AddTag(str, FIXUtil.Tags.RefSeqNum, RefSeqNum)
                AddTag(str, FIXUtil.Tags.Text, Text, True)
                AddTag(str, FIXUtil.Tags.ManualOrderIndicator, ManualOrderIndicator)
            Case 4
                AddTag(str, FIXUtil.Tags.RefSeqNum, RefSeqNum)
                AddTag(str, FIXUtil.Tags.RefTagID, RefTagID, True)
                AddTag(str, FIXUtil.Tags.RefMsgType, RefMsgType, True)
                AddTag(str, FIXUtil.Tags.SessionRejectReason, SessionRejectReason, True)
                AddTag(str, FIXUtil.Tags.Text, Text, True)
                AddTag(str, FIXUtil.Tags.EncodedTextLen, EncodedTextLength, True)
                AddTag(str, FIXUtil.Tags.EncodedText, EncodedText, True)


            Case 5
                AddTag(str, FIXUtil.Tags.RefSeqNum, RefSeqNum)
                AddTag(str, FIXUtil.Tags.RefTagID, RefTagID, True)
                ' This branch passes False for RefMsgType and SessionRejectReason, where versions
                ' 2, 4 and 8 pass True for the same tags.
                AddTag(str, FIXUtil.Tags.RefMsgType, RefMsgType, False)
                AddTag(str, FIXUtil.Tags.SessionRejectReason, SessionRejectReason, False)
                AddTag(str, FIXUtil.Tags.Text, Text, True)
            Case 6
                AddTag(str, FIXUtil.Tags.RefSeqNum, RefSeqNum)
                AddTag(str, FIXUtil.Tags.Text, Text, True)
            Case 7
                AddTag(str, FIXUtil.Tags.RefSeqNum, RefSeqNum)
                ' Literal tags 6396 and 5555 match the cases ParseTag reads into RejectCode and
                ' ReturnCode, so a version 7 message round-trips these values.
                AddTag(str, "6396", RejectCode, True)
                AddTag(str, "5555", ReturnCode, True)
                AddTag(str, FIXUtil.Tags.SessionRejectReason, SessionRejectReason, True)
                AddTag(str, FIXUtil.Tags.Text, Text, True)
                AddTag(str, FIXUtil.Tags.RefMsgType, RefMsgType, True)
            Case 8
                AddTag(str, FIXUtil.Tags.RefSeqNum, RefSeqNum)
                AddTag(str, FIXUtil.Tags.RefTagID, RefTagID, True)
                AddTag(str, FIXUtil.Tags.RefMsgType, RefMsgType, True)
                AddTag(str, FIXUtil.Tags.SessionRejectReason, SessionRejectReason, True)
                AddTag(str, FIXUtil.Tags.Text, Text, True)


        End Select

        Return Encoding.ASCII.GetBytes(str.ToString())
    End Function

    ''' <summary>
    ''' Returns True when the tag maps to one of this message's fields, storing the value, and False
    ''' for any other tag; a repeated tag overwrites the earlier value.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        Select Case piTag
            Case 45 : RefSeqNum = psValue
            Case 371 : RefTagID = psValue
            Case 372 : RefMsgType = psValue
            Case 373 : SessionRejectReason = psValue
            Case 58 : Text = psValue

            Case 354 : EncodedTextLength = psValue
            Case 355 : EncodedText = psValue
            Case 6396 : RejectCode = psValue
            Case 5555 : ReturnCode = psValue


            Case 30354 : VarTextLen = psValue
            Case 1409 : SessionStatus = psValue
            Case 30355 : VarText = psValue
            Case 1028 : ManualOrderIndicator = psValue
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Every field is saved whatever the MessageVersion, so the XML can hold values such as VarText
    ''' that no bytes branch sends.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim objDom As XmlDocument

        objDom = New XmlDocument
        Dim objRoot As XmlNode = objDom.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        objDom.AppendChild(objRoot)

        SaveBaseAttributes(objRoot)

        XMLUtil.SaveAttribute(objRoot, "RefSeqNum", RefSeqNum)
        XMLUtil.SaveAttribute(objRoot, "Text", Text)
        XMLUtil.SaveAttribute(objRoot, "RefTagID", RefTagID)
        XMLUtil.SaveAttribute(objRoot, "RefMsgType", RefMsgType)
        XMLUtil.SaveAttribute(objRoot, "SessionRejectReason", SessionRejectReason)
        XMLUtil.SaveAttribute(objRoot, "EncodedTextLength", EncodedTextLength)
        XMLUtil.SaveAttribute(objRoot, "EncodedText", EncodedText)
        XMLUtil.SaveAttribute(objRoot, "RejectCode", RejectCode)
        XMLUtil.SaveAttribute(objRoot, "ReturnCode", ReturnCode)

        XMLUtil.SaveAttribute(objRoot, "VarTextLen", VarTextLen)
        XMLUtil.SaveAttribute(objRoot, "SessionStatus", SessionStatus)
        XMLUtil.SaveAttribute(objRoot, "VarText", VarText)
        XMLUtil.SaveAttribute(objRoot, "ManualOrderIndicator", ManualOrderIndicator)

        Return objRoot.OuterXml
    End Function

End Class
