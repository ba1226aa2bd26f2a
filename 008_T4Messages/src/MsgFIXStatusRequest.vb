' Holds a FIX order status request as public string fields plus two repeating lists, parties and
' instrument legs. The message can be filled by hand or from an incoming tag stream, then turned
' into ASCII tag bytes or an XML element. InitMessageData resets every field to an empty string
' and creates both lists. ParseTag takes one tag at a time and rebuilds each repeating group by
' appending an entry whenever that group's leading tag arrives. BuildMessageBytes chooses the tags
' and their order by MessageVersion, while BuildMessageXML writes every field whatever the
' version.
Imports System.Text
Imports System.Xml

''' <summary>
''' Sent in the Order message category; the version numbers in the field comments below match the
''' branches of BuildMessageBytes.
''' </summary>
Public Class MsgFIXStatusRequest
    Inherits MsgFIXBase

#Region "Standard Fields (Version Specific)"

    Public Account As String            'Versions 1,8
    Public ClOrdID As String            'Versions 1,4,5,8
    Public OrderID As String            'Versions 1,8
    Public Side As String               'Versions 1,4,5,8
    Public Symbol As String             'Versions 1,4,5,8
    Public SecurityDesc As String       'Versions 1,8
    Public ClientID As String           'Versions 1,8
    Public SecurityType As String       'Versions 1,8
    Public StrikePrice As String        'Version 4
    Public CorrelationClOrdID As String 'Version 1
    Public ManualOrderIndicator As String 'Versions 1,8
    Public CFICode As String            'Version 4
#End Region

#Region "Custom Fields (Version Specific)"

    ''' <summary>
    ''' Written only by the version 8 branch, but ParseTag fills them whatever the version.
    ''' </summary>
    Public SecurityID As String
    Public SecurityExchange As String
    Public Text As String
#End Region

#Region "Component Blocks (Version Specific)"
    ''' <summary>
    ''' Rebuilt by ParseTag with one entry per tag 448, and written only by version 5, after a count
    ''' tag 453.
    ''' </summary>
    Public Parties As List(Of FIXParty) 'Version 5
    ''' <summary>
    ''' Rebuilt by ParseTag with one entry per tag 10004, and written only by version 4, after a
    ''' count tag 10010.
    ''' </summary>
    Public InstrumentLegs As List(Of FIXInstrumentLeg) 'Version 4
#End Region

    Public Sub New()
        MyBase.New(T4.Messages.MessageType.FIXStatusRequest, T4.Messages.MessageCategory.Order)
    End Sub

    ''' <summary>
    ''' Passes the version and the received bytes on to the base class, whereas the parameterless
    ''' constructor starts an empty outgoing message.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(T4.Messages.MessageType.FIXStatusRequest, T4.Messages.MessageCategory.Order, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Both lists are created here because ParseTag appends to and indexes them, and
    ''' BuildMessageBytes loops over them, without any null check.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()
        Account = ""
        ClOrdID = ""
        OrderID = ""
        Side = ""
        Symbol = ""
        SecurityDesc = ""
        ClientID = ""
        SecurityType = ""
        StrikePrice = ""
        CorrelationClOrdID = ""
        Parties = New List(Of FIXParty)
        ManualOrderIndicator = ""
        CFICode = ""
        SecurityID = ""
        SecurityExchange = ""
        Text = ""
        InstrumentLegs = New List(Of FIXInstrumentLeg)
    End Sub

    ''' <summary>
    ''' The version decides which tags follow the base part and in what order; a version with no
    ''' branch here yields the base part alone.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        'Derived classes must add each field in order
        Dim lsMessage As New StringBuilder
        lsMessage.Append(BaseBuildMessage())

        Select Case MessageVersion
            Case 1
                ' The last AddTag argument differs from field to field and from version to
                ' version, so keep it as each branch has it when changing a field.
                AddTag(lsMessage, "1", Account, True)
                AddTag(lsMessage, "11", ClOrdID, False)
                AddTag(lsMessage, "37", OrderID, True)
                AddTag(lsMessage, "54", Side, False)
                AddTag(lsMessage, "55", Symbol, False)
                AddTag(lsMessage, "107", SecurityDesc, False)
                AddTag(lsMessage, "109", ClientID, True)
                AddTag(lsMessage, "167", SecurityType, False)
                AddTag(lsMessage, "9717", CorrelationClOrdID, False)
                AddTag(lsMessage, "1028", ManualOrderIndicator, False)
            Case 4
                AddTag(lsMessage, "11", ClOrdID, False)
                AddTag(lsMessage, "55", Symbol, False)
                AddTag(lsMessage, "461", CFICode, False)
                ' The count is written even for an empty list, giving 10010=0 and no entries. With
                ' two legs the output is 10010=2, then 10004, 10000, 541 and 10001 for the first
                ' leg, then the same four for the second. ParseTag needs 10004 to open each entry.
                AddTag(lsMessage, "10010", InstrumentLegs.Count, False)
                For Each leg As FIXInstrumentLeg In InstrumentLegs
                    AddTag(lsMessage, "10004", leg.PromptType, False)
                    AddTag(lsMessage, "10000", leg.MaturityRollingPrompt, True)
                    AddTag(lsMessage, "541", leg.MaturityDate, True)
                    AddTag(lsMessage, "10001", leg.MaturityAveragePrompt, True)
                Next
                AddTag(lsMessage, "202", StrikePrice, True)
                AddTag(lsMessage, "54", Side, False)
            Case 5
                AddTag(lsMessage, "11", ClOrdID, False)
                ' Unlike the leg group, the count tag 453 and the whole party group are left out
                ' when the list is empty. Each entry is written as 448 then 452, the order
                ' ParseTag needs to pair a role with its ID.
                If Parties.Count > 0 Then
                    AddTag(lsMessage, "453", Parties.Count, False)
                    For Each oParty As FIXParty In Parties
                        AddTag(lsMessage, "448", oParty.PartyID, False)
                        AddTag(lsMessage, "452", oParty.PartyRole, False)
                    Next
                End If
                AddTag(lsMessage, "55", Symbol, False)
                AddTag(lsMessage, "54", Side, False)
            Case 8
                ' Version 8 is the only branch that writes SecurityID (48), SecurityExchange (207)
                ' and Text (58).
                AddTag(lsMessage, "1", Account, True)
                AddTag(lsMessage, "11", ClOrdID, True)
                AddTag(lsMessage, "37", OrderID, False)
                AddTag(lsMessage, "48", SecurityID, False)
                AddTag(lsMessage, "54", Side, False)
                AddTag(lsMessage, "55", Symbol, True)
                AddTag(lsMessage, "207", SecurityExchange, True)
                AddTag(lsMessage, "107", SecurityDesc, True)
                AddTag(lsMessage, "109", ClientID, True)
                AddTag(lsMessage, "167", SecurityType, True)
                AddTag(lsMessage, "58", Text, True)
                AddTag(lsMessage, "1028", ManualOrderIndicator, True)
        End Select

        ' Encoding.ASCII turns every character outside 7-bit ASCII into a question mark, so such
        ' characters in field values do not survive into the bytes.
        Return Encoding.ASCII.GetBytes(lsMessage.ToString())
    End Function

    ''' <summary>
    ''' Called once per incoming tag; it returns True when the tag belongs to this message and False
    ''' otherwise. It checks no version, so it accepts a tag that the active version never writes,
    ''' and a repeated tag overwrites the earlier value.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, _
                           ByVal psValue As String) As Boolean

        Select Case piTag
            Case 1
                Account = psValue
            Case 11
                ClOrdID = psValue
            Case 37
                OrderID = psValue
            Case 48
                SecurityID = psValue
            Case 54
                Side = psValue
            Case 55
                Symbol = psValue
            Case 107
                SecurityDesc = psValue
            Case 109
                ClientID = psValue
            Case 167
                SecurityType = psValue
            Case 207
                SecurityExchange = psValue
            Case 58
                Text = psValue
            Case 9717
                CorrelationClOrdID = psValue
            Case 1028
                ManualOrderIndicator = psValue
            Case 202
                StrikePrice = psValue
            ' The count tags 453 and 10010 are accepted but ignored. The list sizes come from how
            ' many 448 and 10004 tags arrive.
            Case 453
            Case 461
                CFICode = psValue
            Case 10010
            ' Tag 10004 opens a new leg, and tags 10000, 541 and 10001 fill the leg added last.
            ' Each of those tags therefore needs a 10004 before it, or the index becomes -1 on an
            ' empty list.
            Case 10004
                InstrumentLegs.Add(New FIXInstrumentLeg)
                InstrumentLegs(InstrumentLegs.Count - 1).PromptType = psValue
            Case 10000
                InstrumentLegs(InstrumentLegs.Count - 1).MaturityRollingPrompt = psValue
            Case 541
                InstrumentLegs(InstrumentLegs.Count - 1).MaturityDate = psValue
            Case 10001
                InstrumentLegs(InstrumentLegs.Count - 1).MaturityAveragePrompt = psValue
            ' Tag 448 opens a new party, and 452 sets the role on the party added last, so it
            ' likewise needs a 448 before it.
            Case 448
                Parties.Add(New FIXParty)
                Parties(Parties.Count - 1).PartyID = psValue
            Case 452
                Parties(Parties.Count - 1).PartyRole = psValue
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Builds a standalone XmlDocument whose root element is named after the message type, adds the
    ''' base attributes and then every field whatever the version, and returns only the root
    ''' element's markup.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmldoc As New XmlDocument
        Dim root As XmlNode

        'Root node is message type
        root = xmldoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        xmldoc.AppendChild(root)

        SaveBaseAttributes(root)
        XMLUtil.SaveAttribute(root, "Account", Account, False)
        XMLUtil.SaveAttribute(root, "ClOrdID", ClOrdID, False)
        XMLUtil.SaveAttribute(root, "OrderID", OrderID, False)
        XMLUtil.SaveAttribute(root, "Side", Side, False)
        XMLUtil.SaveAttribute(root, "Symbol", Symbol, False)
        XMLUtil.SaveAttribute(root, "SecurityID", SecurityID, False)
        XMLUtil.SaveAttribute(root, "SecurityExchange", SecurityExchange, False)
        XMLUtil.SaveAttribute(root, "Text", Text, False)
        XMLUtil.SaveAttribute(root, "SecurityDesc", SecurityDesc, False)
        XMLUtil.SaveAttribute(root, "CFICode", CFICode, False)
        XMLUtil.SaveAttribute(root, "ClientID", ClientID, False)
        XMLUtil.SaveAttribute(root, "SecurityType", SecurityType, False)
        XMLUtil.SaveAttribute(root, "CorrelationClOrdID", CorrelationClOrdID, False)
        XMLUtil.SaveAttribute(root, "ManualOrderIndicator", ManualOrderIndicator, False)
        XMLUtil.SaveAttribute(root, "StrikePrice", StrikePrice, False)

        ' Legs are added first and parties after; each one adds its own content under the root
        ' through AddMessageXML.
        For Each oLeg As FIXInstrumentLeg In InstrumentLegs
            oLeg.AddMessageXML(root)
        Next
        For Each oParty As FIXParty In Parties
            oParty.AddMessageXML(root)
        Next
        Return root.OuterXml
    End Function

End Class
