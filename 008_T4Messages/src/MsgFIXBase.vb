' Holds the header fields shared by FIX-style messages, writes them as tag=value pairs separated
' by the character with code 1, and reads such bytes back into the fields. Parsing goes
' ParseMessageBytes, then the subclass's InitMessageData, then ProcessTagValue once per pair.
' Header tags land in the fields here, and any other tag is passed to the subclass's ParseTag.
' Building works the other way: a subclass calls BaseBuildMessage for the header, appends its own
' body tags through AddTag, and calls SaveBaseAttributes for the XML form. MessageVersion decides
' which header tags are written and in what order.
Option Explicit On
Imports System.Text
Imports System.Xml
Public MustInherit Class MsgFIXBase : Inherits Message

#Region "Message Members"
    'Supported Internal Versions
    ' 1=Version 3,4,5,6,7,8,9
    ' 2=4.2
    ' 3=NewOrderSingle

    Const mciMessageVersion As Short = 1
    ''' <summary>
    ''' AddTag joins fields with this character and ParseMessageBytes splits on it, so a value that
    ''' contains it would be cut into separate segments when parsed.
    ''' </summary>
    Const mcDelim As Char = Chr(1)  'Delimeter between key-valuse

    ''' <summary>
    ''' All header fields are kept as the raw strings seen on the wire, with no conversion or
    ''' validation here, and BaseInitMessageData resets each one to an empty string.
    ''' </summary>
    Public MsgType As String
    Public MsgSeqNum As String
    Public PossDupFlag As String
    Public SenderCompID As String
    Public SenderSubID As String
    Public SendingTime As String
    Public TargetCompID As String
    Public TargetSubID As String
    Public PossResend As String
    Public OrigSendingTime As String
    Public SenderLocationID As String
    Public LastMsgSeqNumProcessed As String
    Public ApplVerID As String
    Public DefaultApplVerID As String
    Public OnBehalfOfCompID As String
    Public OnBehalfOfSubID As String
    Public OnBehalfOfLocationID As String
    Public DeliverToCompID As String
    Public DeliverToSubID As String
    Public DeliverToLocationID As String
    Public SecureData As String
    Public SecureDataLen As String
    Public TargetLocationID As String
    Public XMLDataLen As String
    Public XMLData As String
    Public MessageEncoding As String
    ''' <summary>
    ''' This is a repeating group built from tags 628 to 630 while parsing, and only the version 5
    ''' header writes it back. It is created in BaseInitMessageData, so it does not exist until
    ''' InitMessageData has run.
    ''' </summary>
    Public Hops As List(Of FIXHop)
    Public RequestTime As String
    Public TrdRegTSTimeIn As String
    Public TrdRegTSTimeOut As String
    Public PartitionID As String
    Public ApplID As String
    Public ApplSubID As String
    Public ApplMsgID As String
    Public ApplResendFlag As String
    Public LastFragment As String

#End Region 'Message Members

#Region "Command Methods"
    ''' <summary>
    ''' ProcessTagValue calls this for every tag it has no case for. A subclass returns True when it
    ''' stored the value and False otherwise, and a False with a non-empty value makes
    ''' ProcessTagValue trace the tag as unexpected.
    ''' </summary>
    Protected MustOverride Function ParseTag(ByVal piTag As Int32, ByVal psValue As String) As Boolean
#End Region 'Command Methods

#Region "Base Class Methods"

    ''' <summary>
    ''' This constructor starts an outgoing message at version 1, so BaseBuildMessage writes the
    ''' Case 1 header set.
    ''' </summary>
    Public Sub New(ByVal penMsgType As MessageType, _
                   ByVal penCatagory As MessageCategory)
        MyBase.New(penMsgType, penCatagory, MsgFIXBase.mciMessageVersion)
    End Sub

    'Constructor for when we already have a Message ID
    Public Sub New(ByVal penMsgType As MessageType, _
                   ByVal penCatagory As MessageCategory, _
                   ByVal piMessageVersion As Short, _
                   ByVal pbData() As Byte)
        ' This constructor is for received data: the raw bytes and version go to the Message base,
        ' and ParseMessageBytes is this class's override for decoding such bytes.
        MyBase.New(penMsgType, penCatagory, piMessageVersion, piMessageVersion, pbData, True, True)
    End Sub

    ''' <summary>
    ''' Subclasses call this first from InitMessageData so every header field starts as an empty
    ''' string instead of Nothing. It also replaces Hops with a new list, which discards hops left
    ''' from an earlier parse.
    ''' </summary>
    Protected Sub BaseInitMessageData()
        'Custom Message Fields
        MsgType = ""
        MsgSeqNum = ""
        PossDupFlag = ""
        SenderCompID = ""
        SenderSubID = ""
        SendingTime = ""
        TargetCompID = ""
        TargetSubID = ""
        PossResend = ""
        OrigSendingTime = ""
        SenderLocationID = ""
        LastMsgSeqNumProcessed = ""
        ApplVerID = ""
        DefaultApplVerID = ""
        OnBehalfOfCompID = ""
        OnBehalfOfSubID = ""
        OnBehalfOfLocationID = ""
        DeliverToCompID = ""
        DeliverToSubID = ""
        DeliverToLocationID = ""
        SecureData = ""
        SecureDataLen = ""
        TargetLocationID = ""
        XMLDataLen = ""
        XMLData = ""
        MessageEncoding = ""
        Hops = New List(Of FIXHop)
        RequestTime = ""
        TrdRegTSTimeIn = ""
        TrdRegTSTimeOut = ""
        PartitionID = ""
        ApplID = ""
        ApplSubID = ""
        ApplMsgID = ""
        ApplResendFlag = ""
        LastFragment = ""
    End Sub

#End Region 'Base Class Methods

#Region "Internal Methods"

    ''' <summary>
    ''' Returns only the header tags and never writes tag 35, though ProcessTagValue reads it. A tag
    ''' passed without the optional flag is always written, even as an empty value, and an optional
    ''' one is skipped when empty. For example, version 1 with MsgSeqNum "7", SenderCompID "A" and
    ''' every other field empty gives 34=7, 49=A, 50=, 52=, 56=, 57= and 142=, each followed by the
    ''' delimiter. A MessageVersion that matches no case gives an empty string.
    ''' </summary>
    Protected Function BaseBuildMessage() As String
        Dim loMsg As New StringBuilder

        Select Case MessageVersion   'FIX version
            Case 2  'FIX4.2
                AddTag(loMsg, "34", MsgSeqNum)
                AddTag(loMsg, "43", PossDupFlag, True)
                AddTag(loMsg, "49", SenderCompID)
                AddTag(loMsg, "50", SenderSubID)
                AddTag(loMsg, "52", SendingTime)
                AddTag(loMsg, "56", TargetCompID)
                AddTag(loMsg, "122", OrigSendingTime, True)
                AddTag(loMsg, "115", OnBehalfOfCompID, True)
                AddTag(loMsg, "116", OnBehalfOfSubID, True)
                AddTag(loMsg, "144", OnBehalfOfLocationID, True)
            Case 1
                AddTag(loMsg, "34", MsgSeqNum)
                AddTag(loMsg, "43", PossDupFlag, True)
                AddTag(loMsg, "49", SenderCompID)
                AddTag(loMsg, "50", SenderSubID)
                AddTag(loMsg, "52", SendingTime)
                AddTag(loMsg, "56", TargetCompID)
                AddTag(loMsg, "57", TargetSubID)
                AddTag(loMsg, "97", PossResend, True)
                AddTag(loMsg, "122", OrigSendingTime, True)
                AddTag(loMsg, "142", SenderLocationID)
                AddTag(loMsg, "143", TargetLocationID, True)
                AddTag(loMsg, "369", LastMsgSeqNumProcessed, True)
            Case 3
                AddTag(loMsg, "34", MsgSeqNum)
                ' Version 3 is the only header set that writes tag 43 even when PossDupFlag is
                ' empty.
                AddTag(loMsg, "43", PossDupFlag)
                AddTag(loMsg, "49", SenderCompID)
                AddTag(loMsg, "52", SendingTime)
                AddTag(loMsg, "1128", ApplVerID)
                AddTag(loMsg, "1137", DefaultApplVerID, True)
            Case 4  'Proprietary Fast Version1
                AddTag(loMsg, "49", SenderCompID)
                AddTag(loMsg, "56", TargetCompID)
                AddTag(loMsg, "34", MsgSeqNum)
                AddTag(loMsg, "43", PossDupFlag, True)
                AddTag(loMsg, "52", SendingTime)
                AddTag(loMsg, "122", OrigSendingTime, True)
                AddTag(loMsg, "369", LastMsgSeqNumProcessed, True)
                AddTag(loMsg, "50", SenderSubID, True)
                AddTag(loMsg, "142", SenderLocationID, True)
                AddTag(loMsg, "57", TargetSubID, True)
                AddTag(loMsg, "97", PossResend, True)
            Case 5  'Proprietary Fast Version2
                AddTag(loMsg, "49", SenderCompID)
                AddTag(loMsg, "56", TargetCompID)
                AddTag(loMsg, "115", OnBehalfOfCompID, True)
                AddTag(loMsg, "128", DeliverToCompID, True)
                AddTag(loMsg, "90", SecureDataLen, True)
                AddTag(loMsg, "91", SecureData, True)
                AddTag(loMsg, "34", MsgSeqNum)
                AddTag(loMsg, "50", SenderSubID, True)
                AddTag(loMsg, "142", SenderLocationID, True)
                AddTag(loMsg, "57", TargetSubID, True)
                AddTag(loMsg, "143", TargetLocationID, True)
                AddTag(loMsg, "116", OnBehalfOfSubID, True)
                AddTag(loMsg, "144", OnBehalfOfLocationID, True)
                AddTag(loMsg, "129", DeliverToSubID, True)
                AddTag(loMsg, "145", DeliverToLocationID, True)
                AddTag(loMsg, "43", PossDupFlag, True)
                AddTag(loMsg, "97", PossResend, True)
                AddTag(loMsg, "52", SendingTime)
                AddTag(loMsg, "122", OrigSendingTime, True)
                AddTag(loMsg, "212", XMLDataLen, True)
                AddTag(loMsg, "213", XMLData, True)
                AddTag(loMsg, "347", MessageEncoding, True)
                AddTag(loMsg, "369", LastMsgSeqNumProcessed, True)
                ' The explicit False makes 1137 mandatory here, so it is written as "1137=" when
                ' DefaultApplVerID is empty.
                AddTag(loMsg, "1137", DefaultApplVerID, False)
                ' The group is a count under 627 followed by 628, 629 and 630 for each hop in list
                ' order. For example, two hops give 627=2 and then the three tags twice. The three
                ' hop tags are mandatory, so a hop with an empty field still writes that tag with
                ' no value.
                If Hops.Count > 0 Then
                    AddTag(loMsg, "627", CStr(Hops.Count))
                    For Each loHop As FIXHop In Hops
                        AddTag(loMsg, "628", loHop.HopCompID)
                        AddTag(loMsg, "629", loHop.HopSendingTime)
                        AddTag(loMsg, "630", loHop.HopRefID)
                    Next
                End If
            Case 6   'Proprietary Fast Version 3
                AddTag(loMsg, "49", SenderCompID)
                AddTag(loMsg, "56", TargetCompID)
                AddTag(loMsg, "115", OnBehalfOfCompID, True)
                AddTag(loMsg, "34", MsgSeqNum)
                AddTag(loMsg, "52", SendingTime)
                AddTag(loMsg, "50", SenderSubID, True)
                AddTag(loMsg, "142", SenderLocationID, True)
            Case 7  'Proprietary Fast Version 4
                AddTag(loMsg, "34", MsgSeqNum)
                AddTag(loMsg, "52", SendingTime)
                AddTag(loMsg, "49", SenderCompID)
                AddTag(loMsg, "56", TargetCompID)
                AddTag(loMsg, "43", PossDupFlag, True)
                AddTag(loMsg, "97", PossResend, True)

            Case 8   ' for KR Market AcceptMessage,Position
                AddTag(loMsg, "34", MsgSeqNum)
                AddTag(loMsg, "49", SenderCompID)
                AddTag(loMsg, "56", TargetCompID)
                AddTag(loMsg, "50", SenderSubID, True)
                AddTag(loMsg, "52", SendingTime)
                AddTag(loMsg, "142", SenderLocationID, True)
                AddTag(loMsg, "143", TargetLocationID, True)
                AddTag(loMsg, "57", TargetSubID, True)
                AddTag(loMsg, "43", PossDupFlag, True)
                AddTag(loMsg, "97", PossResend, True)
                AddTag(loMsg, "122", OrigSendingTime, True)
                AddTag(loMsg, "369", LastMsgSeqNumProcessed, True)
                AddTag(loMsg, "91", SecureData, True)
                AddTag(loMsg, "90", SecureDataLen, True)
            ' Every tag in these versions is optional, so any empty field is left out entirely.
            Case 9, 10, 12 'Heartbeats
                AddTag(loMsg, "34", MsgSeqNum, True)
                AddTag(loMsg, "49", SenderCompID, True)
                AddTag(loMsg, "50", SenderSubID, True)
                AddTag(loMsg, "369", LastMsgSeqNumProcessed, True)
        End Select

        Return loMsg.ToString
    End Function

    ''' <summary>
    ''' Clears all fields through the subclass's InitMessageData, decodes the bytes as ASCII and
    ''' splits on the delimiter. Each tag=value segment then goes to ProcessTagValue in wire order.
    ''' Empty segments are skipped, such as the one after a trailing delimiter.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim lsTagValue As String = ""
        Try
            Me.InitMessageData()
            Dim lsBytes As String = ASCIIEncoding.ASCII.GetString(pbData)
            Dim lsTagValues() As String = lsBytes.Split(mcDelim)
            For liCurrIx As Integer = 0 To lsTagValues.Length - 1
                lsTagValue = lsTagValues(liCurrIx)
                If Not String.IsNullOrEmpty(lsTagValue) Then
                    ' Splitting at the first '=' only keeps any later '=' inside the value, so
                    ' "58=a=b" gives tag 58 with the value "a=b".
                    Dim lsTagValuePair() As String = lsTagValue.Split(New Char() {"="c}, 2)
                    ' A segment with no '=' has no second element, and a tag that is not numeric
                    ' makes Convert.ToInt32 throw; either exception goes to the Catch below.
                    ProcessTagValue(Convert.ToInt32(lsTagValuePair(0)), lsTagValuePair(1))
                End If
            Next
        Catch ex As Exception
            ' lsTagValue still holds the segment being processed when the error happened, so the
            ' trace shows that pair next to the whole decoded message, and the exception is then
            ' thrown on to the caller.
            Trace.WriteLine(String.Format("MsgFIXBase::ParseMessageBytes Tag: [{0}] Msg: [{1}] Error: {2}", lsTagValue, ASCIIEncoding.ASCII.GetString(pbData), ex.ToString), "EMail")
            Throw ex
        End Try
    End Sub

#End Region 'Internal Methods

#Region "Parse Methods"

    Public Overrides Sub ProcessTagValue(ByVal piTag As Int32, _
                                         ByVal psValue As String)
        ' lsValue swaps Nothing for an empty string, and it is the value handed to ParseTag in the
        ' Case Else branch.
        Dim lsValue As String = If(psValue Is Nothing, "", psValue)

        Select Case piTag
            Case 35
                MsgType = lsValue
            Case 34
                MsgSeqNum = lsValue
            Case 43
                PossDupFlag = lsValue
            Case 49
                SenderCompID = lsValue
            Case 50
                SenderSubID = lsValue
            Case 52
                SendingTime = lsValue
            Case 56
                TargetCompID = lsValue
            Case 57
                TargetSubID = lsValue
            Case 97
                PossResend = lsValue
            Case 122
                OrigSendingTime = lsValue
            Case 369
                LastMsgSeqNumProcessed = lsValue
            Case 1128
                ApplVerID = lsValue
            Case 1137
                DefaultApplVerID = psValue
            Case 115
                OnBehalfOfCompID = psValue
            Case 116
                OnBehalfOfSubID = psValue
            Case 144
                OnBehalfOfLocationID = psValue
            Case 128
                DeliverToCompID = psValue
            Case 129
                DeliverToSubID = psValue
            Case 145
                DeliverToLocationID = psValue
            Case 91
                SecureData = psValue
            Case 90
                SecureDataLen = psValue
            Case 142
                SenderLocationID = psValue
            Case 143
                TargetLocationID = psValue
            Case 212
                XMLDataLen = psValue
            Case 213
                XMLData = psValue
            Case 347
                MessageEncoding = psValue
            ' The hop count is read and ignored. The list length comes from the number of 628
            ' tags, and BaseBuildMessage recomputes the count from Hops.Count.
            Case 627
            Case 628
                ' Each 628 starts a new hop, and the 629 and 630 that follow fill in the most
                ' recently added one, so those two tags depend on a 628 earlier in the message.
                Hops.Add(New FIXHop)
                Hops(Hops.Count - 1).HopCompID = psValue
            Case 629
                Hops(Hops.Count - 1).HopSendingTime = psValue
            Case 630
                Hops(Hops.Count - 1).HopRefID = psValue
            Case 28500
                ' FixFastTemplate is not declared in this class, and SaveBaseAttributes writes it
                ' as the first attribute.
                FixFastTemplate = psValue
            Case 5979 'Request Time
                RequestTime = psValue
            Case 21002 'Time Stamp Time In
                TrdRegTSTimeIn = psValue
            Case 21003 'Time Stamp Time Out
                TrdRegTSTimeOut = psValue
            Case 5948
                PartitionID = psValue
            Case 1180
                ApplID = psValue
            Case 28727
                ApplSubID = psValue
            Case 28704
                ApplMsgID = psValue
            Case 1352
                ApplResendFlag = psValue
            Case 893
                LastFragment = psValue
            Case Else
                'We must let the subclasses override the message
                'and tag values that they are interested in
                If Not ParseTag(piTag, lsValue) AndAlso
                   (Not String.IsNullOrEmpty(lsValue)) Then
                    'This is not normally a problem
                    If Me.MessageVersion = 8 Then
                        ' An unrecognised non-empty tag is traced under the "Message" category for
                        ' version 8 and under "Error" for every other version, and an unrecognised
                        ' empty value is never traced.
                        Trace.WriteLine(String.Format("{0}::ParseTag Tag={1} Value={2} not expected for this message", Me.MessageType.ToString, piTag, psValue), "Message")
                    Else
                        Trace.WriteLine(String.Format("{0}::ParseTag Tag={1} Value={2} not expected for this message", Me.MessageType.ToString, piTag, psValue), "Error")
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Writes every header field as an attribute on poRoot, including MsgType, RequestTime and the
    ''' other fields BaseBuildMessage never emits, then passes the same root to each hop's
    ''' AddMessageXML. Subclasses call this before adding their own attributes.
    ''' </summary>
    Protected Sub SaveBaseAttributes(ByVal poRoot As XmlNode)
        XMLUtil.SaveAttribute(poRoot, "FixFastTemplate", FixFastTemplate)
        XMLUtil.SaveAttribute(poRoot, "MsgType", MsgType)
        XMLUtil.SaveAttribute(poRoot, "MsgSeqNum", MsgSeqNum)
        XMLUtil.SaveAttribute(poRoot, "PossDupFlag", PossDupFlag)
        XMLUtil.SaveAttribute(poRoot, "SenderCompID", SenderCompID)
        XMLUtil.SaveAttribute(poRoot, "SenderSubID", SenderSubID)
        XMLUtil.SaveAttribute(poRoot, "SendingTime", SendingTime)
        XMLUtil.SaveAttribute(poRoot, "TargetCompID", TargetCompID)
        XMLUtil.SaveAttribute(poRoot, "TargetSubID", TargetSubID)
        XMLUtil.SaveAttribute(poRoot, "PossResend", PossResend)
        XMLUtil.SaveAttribute(poRoot, "OrigSendingTime", OrigSendingTime)
        XMLUtil.SaveAttribute(poRoot, "SenderLocationID", SenderLocationID)
        XMLUtil.SaveAttribute(poRoot, "LastMsgSeqNumProcessed", LastMsgSeqNumProcessed)
        XMLUtil.SaveAttribute(poRoot, "ApplVerID", ApplVerID)
        XMLUtil.SaveAttribute(poRoot, "DefaultApplVerID", DefaultApplVerID)
        XMLUtil.SaveAttribute(poRoot, "OnBehalfOfCompID", OnBehalfOfCompID)
        XMLUtil.SaveAttribute(poRoot, "OnBehalfOfSubID", OnBehalfOfSubID)
        XMLUtil.SaveAttribute(poRoot, "OnBehalfOfLocationID", OnBehalfOfLocationID)
        XMLUtil.SaveAttribute(poRoot, "DeliverToCompID", DeliverToCompID)
        XMLUtil.SaveAttribute(poRoot, "DeliverToSubID", DeliverToSubID)
        XMLUtil.SaveAttribute(poRoot, "DeliverToLocationID", DeliverToLocationID)
        XMLUtil.SaveAttribute(poRoot, "SecureData", SecureData)
        XMLUtil.SaveAttribute(poRoot, "SecureDataLen", SecureDataLen)
        XMLUtil.SaveAttribute(poRoot, "TargetLocationID", TargetLocationID)
        XMLUtil.SaveAttribute(poRoot, "XMLDataLen", XMLDataLen)
        XMLUtil.SaveAttribute(poRoot, "XMLData", XMLData)
        XMLUtil.SaveAttribute(poRoot, "MessageEncoding", MessageEncoding)
        XMLUtil.SaveAttribute(poRoot, "RequestTime", RequestTime)
        XMLUtil.SaveAttribute(poRoot, "TrdRegTSTimeIn", TrdRegTSTimeIn)
        XMLUtil.SaveAttribute(poRoot, "TrdRegTSTimeOut", TrdRegTSTimeOut)
        XMLUtil.SaveAttribute(poRoot, "PartitionID", PartitionID)
        XMLUtil.SaveAttribute(poRoot, "ApplID", ApplID)
        XMLUtil.SaveAttribute(poRoot, "ApplSubID", ApplSubID)
        XMLUtil.SaveAttribute(poRoot, "ApplMsgID", ApplMsgID)
        XMLUtil.SaveAttribute(poRoot, "ApplResendFlag", ApplResendFlag)
        XMLUtil.SaveAttribute(poRoot, "LastFragment", LastFragment)
        For Each loHop As FIXHop In Hops
            loHop.AddMessageXML(poRoot)
        Next
    End Sub

    ''' <summary>
    ''' Appends the tag, "=", the value and the delimiter. A mandatory tag is always written, with
    ''' nothing after "=" when the value is empty. An optional tag is written only when its value is
    ''' non-empty. For example, AddTag(sb, "43", "", True) adds nothing, while AddTag(sb, "43", "")
    ''' adds "43=" and the delimiter.
    ''' </summary>
    Protected Sub AddTag(ByRef psBuilder As StringBuilder, _
                         ByVal psTagName As String, _
                         ByVal psValue As String, _
                         Optional ByVal pbOptional As Boolean = False)
        Dim lsValue As String = Message.IfNull(psValue, "")
        If Not pbOptional OrElse (lsValue <> "") Then
            psBuilder.Append(psTagName)
            psBuilder.Append("=")
            psBuilder.Append(lsValue)
            psBuilder.Append(mcDelim)
        End If
    End Sub

#End Region 'Parse Methods

End Class
