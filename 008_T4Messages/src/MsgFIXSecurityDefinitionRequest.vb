''' <summary>
''' Holds the fields of a FIX security definition request and converts them to and from tag=value
''' text and XML. BuildMessageBytes starts with the text from BaseBuildMessage, adds a tag set
''' chosen by MessageVersion, and encodes the result as ASCII. ParseTag receives one tag number and
''' value per call and stores the value either into the matching scalar field or into the most
''' recently opened leg. Both directions read Legs, so InitMessageData has to create the list before
''' either one runs. BuildMessageXML writes every field as an attribute, whatever the version, and
''' then adds one child per leg.
''' </summary>
Public Class MsgFIXSecurityDefinitionRequest
    Inherits MsgFIXBase

    ''' <summary>
    ''' Every field is kept as the raw string from the wire, and nothing in this class converts or
    ''' checks numeric, price or date values.
    ''' </summary>
    Public SecurityReqID As String
    Public SecurityRequestType As String
    Public SecurityType As String
    Public Symbol As String
    Public SubscriptionRequestType As String
    Public SecurityID As String
    Public IDSource As String
    Public MaturityMonthYear As String
    Public MaturityDay As String
    Public PutOrCall As String
    Public StrikePrice As String
    Public SecurityDesc As String
    Public TradingSessionID As String
    Public SecuritySubType As String
    Public PriceType As String
    Public StrikePriceType As String
    Public SecurityExchange As String
    Public MarketSegmentID As String
    Public ProductComplex As String
    Public RegulatoryText As String
    Public ManualOrderIndicator As String
    ''' <summary>
    ''' Repeating leg group. List order is the order in which legs are written and parsed, and the
    ''' 555 count is taken from Count rather than stored.
    ''' </summary>
    Public Legs As List(Of FIXLeg)

    ''' <summary>
    ''' Creates an empty request tagged with its message type and the Misc category.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.FIXSecurityDefinitionRequest, MessageCategory.Misc)
    End Sub

    ''' <summary>
    ''' Hands received bytes to the base constructor, together with the version that selects which
    ''' tag layout applies.
    ''' </summary>
    Public Sub New(piMessageVersion As Short, pbData As Byte())
        MyBase.New(MessageType.FIXSecurityDefinitionRequest, MessageCategory.Misc, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Clears the base fields, then sets every scalar to an empty string and Legs to a new empty
    ''' list, so Legs.Count and Legs.Add work without a Nothing check.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        SecurityReqID = ""
        SecurityRequestType = ""
        SecurityType = ""
        Symbol = ""
        SubscriptionRequestType = ""
        SecurityID = ""
        IDSource = ""
        MaturityMonthYear = ""
        MaturityDay = ""
        PutOrCall = ""
        StrikePrice = ""
        SecurityDesc = ""
        TradingSessionID = ""
        SecuritySubType = ""
        PriceType = ""
        StrikePriceType = ""
        SecurityExchange = ""
        MarketSegmentID = ""
        ProductComplex = ""
        RegulatoryText = ""
        ManualOrderIndicator = ""
        Legs = New List(Of FIXLeg)
    End Sub

    ''' <summary>
    ''' Writes the base text first, then the tags for MessageVersion in a fixed order; a version not
    ''' listed here gets only the base text. Inside each leg, the first tag written must be the one
    ''' ParseTag uses to open a new leg (600, or 603 in version 7); otherwise a reader of this
    ''' output would merge legs together.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim msBuilder As New Text.StringBuilder
        msBuilder.Append(BaseBuildMessage)

        Select Case MessageVersion
            Case 2
                AddTag(msBuilder, "320", SecurityReqID)
                AddTag(msBuilder, "321", SecurityRequestType)
                AddTag(msBuilder, "48", SecurityID)
                AddTag(msBuilder, "167", SecurityType)

                ' Version 2 always writes the count, so an empty Legs list still produces 555=0.
                AddTag(msBuilder, "555", CStr(Legs.Count))

                For Each row In Legs
                    AddTag(msBuilder, "600", row.LegSymbol)
                    AddTag(msBuilder, "609", row.LegSecurityType, True)
                    AddTag(msBuilder, "624", row.LegSide)
                    AddTag(msBuilder, "612", row.LegStrikePrice, True)
                    AddTag(msBuilder, "623", row.LegRatioQty)
                    AddTag(msBuilder, "566", row.LegPrice, True)
                    AddTag(msBuilder, "1017", row.LegOptionDelta, True)
                Next

            ' Only version 5 sends SubscriptionRequestType as 263. Version 6 sends the same field
            ' as 9463, and ParseTag maps both tags back to it.
            Case 5
                AddTag(msBuilder, "320", SecurityReqID)
                AddTag(msBuilder, "321", SecurityRequestType)
                AddTag(msBuilder, "55", Symbol)
                AddTag(msBuilder, "263", SubscriptionRequestType)

            Case 6
                AddTag(msBuilder, "320", SecurityReqID)
                AddTag(msBuilder, "321", SecurityRequestType)
                AddTag(msBuilder, "55", Symbol, True)
                AddTag(msBuilder, "48", SecurityID, True)
                AddTag(msBuilder, "22", IDSource, True)
                AddTag(msBuilder, "167", SecurityType, True)
                AddTag(msBuilder, "200", MaturityMonthYear, True)
                AddTag(msBuilder, "205", MaturityDay, True)
                AddTag(msBuilder, "201", PutOrCall, True)
                AddTag(msBuilder, "202", StrikePrice, True)
                AddTag(msBuilder, "107", SecurityDesc, True)
                AddTag(msBuilder, "336", TradingSessionID)
                AddTag(msBuilder, "9463", SubscriptionRequestType, True)

            ' Unlike the other versions, version 7 places 321 after the security fields and starts
            ' each leg with 603 instead of 600, which matches the version check in ParseTag.
            Case 7
                AddTag(msBuilder, "320", SecurityReqID)
                AddTag(msBuilder, "22", IDSource)
                AddTag(msBuilder, "48", SecurityID)
                AddTag(msBuilder, "167", SecurityType)
                AddTag(msBuilder, "762", SecuritySubType)
                AddTag(msBuilder, "423", PriceType, True)
                AddTag(msBuilder, "8007", StrikePriceType, True)

                AddTag(msBuilder, "321", SecurityRequestType)

                AddTag(msBuilder, "555", CStr(Legs.Count))

                For Each row In Legs
                    ' 603 must stay first in the leg, because in version 7 it is the tag that
                    ' makes ParseTag add a new FIXLeg.
                    AddTag(msBuilder, "603", row.LegSecurityIDSource)
                    AddTag(msBuilder, "602", row.LegSecurityID)
                    AddTag(msBuilder, "623", row.LegRatioQty)
                    AddTag(msBuilder, "609", row.LegSecurityType, True)
                    AddTag(msBuilder, "1358", row.LegPutOrCall, True)
                    AddTag(msBuilder, "566", row.LegPrice, True)
                    AddTag(msBuilder, "612", row.LegStrikePrice, True)
                    AddTag(msBuilder, "1303", row.LegMaturityMonthYearFormat, True)
                    AddTag(msBuilder, "610", row.LegMaturityMonthYear, True)
                    AddTag(msBuilder, "624", row.LegSide)
                Next

            ' Version 1 is the only layout that sends ManualOrderIndicator (1028), and it sends
            ' that tag ahead of the request ID.
            Case 1
                AddTag(msBuilder, "1028", ManualOrderIndicator)
                AddTag(msBuilder, "320", SecurityReqID)
                AddTag(msBuilder, "321", SecurityRequestType)

                AddTag(msBuilder, "762", SecuritySubType, True)

                AddTag(msBuilder, "555", CStr(Legs.Count))
                For Each row In Legs
                    AddTag(msBuilder, "600", row.LegSymbol)
                    AddTag(msBuilder, "602", row.LegSecurityID, True)
                    AddTag(msBuilder, "603", row.LegSecurityIDSource, True)
                    AddTag(msBuilder, "608", row.LegCFICode, True)
                    AddTag(msBuilder, "620", row.LegSecurityDesc)
                    AddTag(msBuilder, "623", row.LegRatioQty, True)
                    AddTag(msBuilder, "624", row.LegSide)
                    AddTag(msBuilder, "566", row.LegPrice, True)
                    AddTag(msBuilder, "1017", row.LegOptionDelta, True)
                Next

            Case 8
                AddTag(msBuilder, "320", SecurityReqID)
                AddTag(msBuilder, "321", SecurityRequestType)
                AddTag(msBuilder, "55", Symbol, True)
                AddTag(msBuilder, "167", SecurityType, True)
                AddTag(msBuilder, "200", MaturityMonthYear, True)
                AddTag(msBuilder, "205", MaturityDay, True)
                AddTag(msBuilder, "201", PutOrCall, True)
                AddTag(msBuilder, "202", StrikePrice, True)
                AddTag(msBuilder, "207", SecurityExchange, True)
                AddTag(msBuilder, "48", SecurityID, True)
                AddTag(msBuilder, "107", SecurityDesc, True)
                AddTag(msBuilder, "762", SecuritySubType, True)

                ' Versions 1, 2 and 7 write 555=0 when there are no legs, but version 8 leaves out
                ' the whole leg group.
                If Legs.Count > 0 Then
                    AddTag(msBuilder, "555", CStr(Legs.Count))
                    For Each row In Legs
                        AddTag(msBuilder, "600", row.LegSymbol)
                        AddTag(msBuilder, "602", row.LegSecurityID, True)
                        AddTag(msBuilder, "620", row.LegSecurityDesc)
                        AddTag(msBuilder, "623", row.LegRatioQty, True)
                        AddTag(msBuilder, "624", row.LegSide)
                        AddTag(msBuilder, "566", row.LegPrice, True)
                        AddTag(msBuilder, "1017", row.LegOptionDelta, True)
                    Next
                End If
        End Select

        ' ASCII encoding assumes every field value is plain ASCII; the encoder substitutes a
        ' replacement character for anything else.
        Return System.Text.Encoding.ASCII.GetBytes(msBuilder.ToString)
    End Function

    ''' <summary>
    ''' Stores one received tag into its field and returns True, or returns False for any tag not
    ''' listed. Scalar tags overwrite their field, so a repeated tag keeps its last value.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean
        Select Case piTag
            Case 320
                SecurityReqID = psValue
            Case 321
                SecurityRequestType = psValue

            Case 167
                SecurityType = psValue
            Case 55
                Symbol = psValue
            Case 263
                SubscriptionRequestType = psValue
            Case 48
                SecurityID = psValue
            Case 22
                IDSource = psValue
            Case 200
                MaturityMonthYear = psValue
            Case 205
                MaturityDay = psValue
            Case 201
                PutOrCall = psValue
            Case 202
                StrikePrice = psValue
            Case 107
                SecurityDesc = psValue
            Case 336
                TradingSessionID = psValue

            ' 9463 and 263 both land in SubscriptionRequestType, so if a message carries both,
            ' whichever arrives last wins.
            Case 9463
                SubscriptionRequestType = psValue
            Case 762
                SecuritySubType = psValue
            Case 423
                PriceType = psValue
            Case 8007
                StrikePriceType = psValue
            Case 207
                SecurityExchange = psValue

            ' The leg count is accepted but not used. Legs grows by one entry per opening tag, so
            ' the list size reflects the legs actually received.
            Case 555 'NoLegs
            ' In version 7, 603 opens a new leg; in other versions it fills the leg most recently
            ' opened by 600. Example: the version 7 tags 603=A, 602=X, 603=B, 602=Y give two legs,
            ' A/X and B/Y.
            Case 603
                'LegSecurityIDSource
                If MessageVersion = 7 Then
                    Legs.Add(New FIXLeg)
                End If
                Legs(Legs.Count - 1).LegSecurityIDSource = psValue
            ' This tag and the other leg tags write into the last leg in the list, so in the input
            ' they must follow the tag that opened that leg.
            Case 602
                Legs(Legs.Count - 1).LegSecurityID = psValue
            Case 623
                Legs(Legs.Count - 1).LegRatioQty = psValue
            Case 609
                Legs(Legs.Count - 1).LegSecurityType = psValue
            Case 1358
                Legs(Legs.Count - 1).LegPutOrCall = psValue
            Case 566
                Legs(Legs.Count - 1).LegPrice = psValue
            Case 612
                Legs(Legs.Count - 1).LegStrikePrice = psValue
            Case 1303
                Legs(Legs.Count - 1).LegMaturityMonthYearFormat = psValue
            Case 610
                Legs(Legs.Count - 1).LegMaturityMonthYear = psValue
            Case 624
                Legs(Legs.Count - 1).LegSide = psValue

            ' 600 opens a leg in every version except 7. In version 7 it only sets LegSymbol on
            ' the leg that 603 opened.
            Case 600
                'LegSymbol
                If MessageVersion <> 7 Then
                    Legs.Add(New FIXLeg)
                End If
                Legs(Legs.Count - 1).LegSymbol = psValue
            Case 608
                Legs(Legs.Count - 1).LegCFICode = psValue
            Case 620
                Legs(Legs.Count - 1).LegSecurityDesc = psValue
            Case 1017
                Legs(Legs.Count - 1).LegOptionDelta = psValue

            Case 1300
                MarketSegmentID = psValue
            Case 1227
                ProductComplex = psValue
            Case 25015
                RegulatoryText = psValue
            Case 1028
                ManualOrderIndicator = psValue

            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Creates a root element named after MessageType and adds the base attributes. It then adds
    ''' every field as an attribute regardless of MessageVersion, and lets each FIXLeg add its own
    ''' content under the root.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim msgDoc As New Xml.XmlDocument
        Dim sdNode As Xml.XmlNode
        sdNode = msgDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        msgDoc.AppendChild(sdNode)

        SaveBaseAttributes(sdNode)

        XMLUtil.SaveAttribute(sdNode, "SecurityReqID", SecurityReqID)
        XMLUtil.SaveAttribute(sdNode, "SecurityRequestType", SecurityRequestType)
        XMLUtil.SaveAttribute(sdNode, "SecurityType", SecurityType)
        XMLUtil.SaveAttribute(sdNode, "SecuritySubType", SecuritySubType)
        XMLUtil.SaveAttribute(sdNode, "Symbol", Symbol)
        XMLUtil.SaveAttribute(sdNode, "PriceType", PriceType)
        XMLUtil.SaveAttribute(sdNode, "SubscriptionRequestType", SubscriptionRequestType)
        XMLUtil.SaveAttribute(sdNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(sdNode, "IDSource", IDSource)
        XMLUtil.SaveAttribute(sdNode, "MaturityMonthYear", MaturityMonthYear)
        XMLUtil.SaveAttribute(sdNode, "MaturityDay", MaturityDay)
        XMLUtil.SaveAttribute(sdNode, "PutOrCall", PutOrCall)
        XMLUtil.SaveAttribute(sdNode, "StrikePrice", StrikePrice)
        XMLUtil.SaveAttribute(sdNode, "StrikePriceType", StrikePriceType)
        XMLUtil.SaveAttribute(sdNode, "SecurityDesc", SecurityDesc)
        XMLUtil.SaveAttribute(sdNode, "TradingSessionID", TradingSessionID)
        XMLUtil.SaveAttribute(sdNode, "SecurityExchange", SecurityExchange)
        XMLUtil.SaveAttribute(sdNode, "MarketSegmentID", MarketSegmentID)
        XMLUtil.SaveAttribute(sdNode, "ProductComplex", ProductComplex)
        XMLUtil.SaveAttribute(sdNode, "RegulatoryText", RegulatoryText)
        XMLUtil.SaveAttribute(sdNode, "ManualOrderIndicator", ManualOrderIndicator)

        For Each row In Legs
            row.AddMessageXML(sdNode)
        Next

        ' Only the root element's markup is returned; the XmlDocument serves solely to create the
        ' node.
        Return sdNode.OuterXml
    End Function

End Class
