' Holds one market definition message and converts it three ways: to a tag=value byte stream, back
' from parsed tags, and to an XML element. BuildMessageBytes and ParseTag must stay in step: each
' repeating group is written with its entry's first tag leading, and ParseTag opens a new entry
' only when it sees that same leading tag. InitMessageData gives every field a non-null starting
' value, which both builders and ParseTag rely on. The wire body is written only for the EurexRDI
' version, while the XML form always carries every scalar field and group.
Imports System.Text
Imports System.Xml

''' <summary>
''' The message type and the Depth category are fixed here and passed to the base class by both
''' constructors, so callers never set them.
''' </summary>
Public Class MsgFIXMarketDefinition
    Inherits MsgFIXBase

    '###Field Declarations
    Public MarketID As String
    Public MarketSegmentID As String
    Public TradeDate As String
    Public MarketSegment As String
    Public MarketSegmentDesc As String
    Public MarketSegmentSymbol As String
    Public ParentMktSegmID As String
    Public Currency As String
    Public MarketSegmentStatus As String
    Public USFirmFlag As String
    Public UnderlyingSecurity As String
    Public UnderlyingID As String
    Public UnderlyingLastPx As String
    Public RefMarketSegmentID As String
    Public QuoteSideIndicator As String
    Public FastMarketPercentage As String
    Public UnderlyingSecurityExchange As String
    Public UnderlyingSymbol As String
    Public UnderlyingSecurityID As String
    Public UnderlyingSecurityIDSource As String
    Public UnderlyingPrevClosePx As String
    ''' <summary>
    ''' Each of the six lists below is one repeating group; one list item is one group entry, and
    ''' the list length is the group count written on the wire.
    ''' </summary>
    Public TickRules As List(Of FIXTickRule)
    Public MatchRules As List(Of FIXMatchRule)
    Public QuoteSizeRules As List(Of FIXQuoteSizeRule)
    Public FlexRules As List(Of FIXFlexRule)
    Public Feeds As List(Of FIXFeed)
    Public PriceRangeRules As List(Of FIXPriceRangeRule)

    ''' <summary>
    ''' Use this constructor to build a message to send; the fields start from whatever
    ''' InitMessageData sets.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.FIXMarketDefinition, MessageCategory.Depth)
    End Sub

    ''' <summary>
    ''' Use this constructor for received data: the version and raw bytes go straight to the base
    ''' constructor along with the fixed type and category.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXMarketDefinition, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Calls the base reset first and then sets every string to empty and every group to a new
    ''' empty list, so no field is left as Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        '###Field Initialization Declarations
        MarketID = ""
        MarketSegmentID = ""
        TradeDate = ""
        MarketSegment = ""
        MarketSegmentDesc = ""
        MarketSegmentSymbol = ""
        ParentMktSegmID = ""
        Currency = ""
        MarketSegmentStatus = ""
        USFirmFlag = ""
        UnderlyingSecurity = ""
        UnderlyingID = ""
        UnderlyingLastPx = ""
        RefMarketSegmentID = ""
        QuoteSideIndicator = ""
        FastMarketPercentage = ""
        UnderlyingSecurityExchange = ""
        UnderlyingSymbol = ""
        UnderlyingSecurityID = ""
        UnderlyingSecurityIDSource = ""
        UnderlyingPrevClosePx = ""
        ' The lists must exist before ParseTag runs, because its group cases call Add or index the
        ' last item without checking for Nothing.
        TickRules = New List(Of FIXTickRule)
        MatchRules = New List(Of FIXMatchRule)
        QuoteSizeRules = New List(Of FIXQuoteSizeRule)
        FlexRules = New List(Of FIXFlexRule)
        Feeds = New List(Of FIXFeed)
        PriceRangeRules = New List(Of FIXPriceRangeRule)
    End Sub

    ''' <summary>
    ''' Builds the ASCII tag=value body: the base part first, then this message's tags in a fixed
    ''' order that ParseTag can read back.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loBuilder As New StringBuilder
        Dim loTick As FIXTickRule
        Dim loMatch As FIXMatchRule
        Dim loQuoteSize As FIXQuoteSizeRule
        Dim loFlex As FIXFlexRule
        Dim loFeed As FIXFeed
        Dim loPriceRange As FIXPriceRangeRule

        ' The base header text goes first so the message-specific tags follow it in the same
        ' buffer.
        loBuilder.Append(BaseBuildMessage)
        ' MessageVersion is converted to the FIX version enum so the Select below can choose the
        ' tag layout for that version.
        Dim loFixEnum As FIXUtil.FixMessageVersion = MessageVersion

        Select Case loFixEnum
            Case FIXUtil.FixMessageVersion.EurexRDI
                '### AddTag Calls
                AddTag(loBuilder, "1301", MarketID, False)
                AddTag(loBuilder, "1300", MarketSegmentID, False)
                AddTag(loBuilder, "75", TradeDate, False)
                AddTag(loBuilder, "7703", MarketSegment, False)
                AddTag(loBuilder, "1396", MarketSegmentDesc, False)
                AddTag(loBuilder, "7177", MarketSegmentSymbol, False)
                AddTag(loBuilder, "1325", ParentMktSegmID, False)
                AddTag(loBuilder, "15", Currency, False)
                AddTag(loBuilder, "28599", MarketSegmentStatus, False)
                AddTag(loBuilder, "9543", USFirmFlag, False)
                AddTag(loBuilder, "6426", UnderlyingSecurity, True)
                AddTag(loBuilder, "5336", UnderlyingID, True)
                AddTag(loBuilder, "9939", UnderlyingLastPx, True)
                AddTag(loBuilder, "30308", UnderlyingSecurityExchange, True)
                AddTag(loBuilder, "30311", UnderlyingSymbol, True)
                AddTag(loBuilder, "30309", UnderlyingSecurityID, True)
                AddTag(loBuilder, "30305", UnderlyingSecurityIDSource, True)
                AddTag(loBuilder, "28843", UnderlyingPrevClosePx, True)
                AddTag(loBuilder, "28700", RefMarketSegmentID, True)
                AddTag(loBuilder, "28814", QuoteSideIndicator, False)
                AddTag(loBuilder, "28833", FastMarketPercentage, True)
                ' A group is written only when it has entries, so an empty list adds neither a
                ' count tag nor any entry tags.
                If TickRules.Count > 0 Then
                    ' The count tag takes the list length as an Integer; for example, three
                    ' TickRules give a count value of 3, followed by three blocks of four tags.
                    AddTag(loBuilder, "1205", TickRules.Count, False)
                    ' Each entry starts with 28823, the tag ParseTag uses to open a new
                    ' FIXTickRule; putting any other tag first would attach the values to the
                    ' previous entry on the way back in.
                    For Each loTick In TickRules
                        AddTag(loBuilder, "28823", loTick.TickRuleProductComplex, False)
                        AddTag(loBuilder, "1206", loTick.StartTickPriceRange, False)
                        AddTag(loBuilder, "1207", loTick.EndTickPriceRange, False)
                        AddTag(loBuilder, "1208", loTick.TickIncrement, False)
                    Next
                End If
                ' Match rules follow the same pattern, with 28824 as the leading tag that starts a
                ' new entry when parsed.
                If MatchRules.Count > 0 Then
                    AddTag(loBuilder, "1235", MatchRules.Count, False)
                    For Each loMatch In MatchRules
                        AddTag(loBuilder, "28824", loMatch.MatchRuleProductComplex, False)
                        AddTag(loBuilder, "1142", loMatch.MatchAlgorithm, False)
                        AddTag(loBuilder, "574", loMatch.MatchType, True)
                    Next
                End If
                ' For quote size rules the leading tag is 647 (MinBidSize), so every entry must
                ' carry a MinBidSize tag or ParseTag will not create it.
                If QuoteSizeRules.Count > 0 Then
                    AddTag(loBuilder, "28829", QuoteSizeRules.Count, False)
                    For Each loQuoteSize In QuoteSizeRules
                        AddTag(loBuilder, "647", loQuoteSize.MinBidSize, False)
                        AddTag(loBuilder, "648", loQuoteSize.MinOfferSize, True)
                        AddTag(loBuilder, "28828", loQuoteSize.FastMarketIndicator, True)
                    Next
                End If
                ' For flex rules the leading tag is 28831, which ParseTag uses to add a new
                ' FIXFlexRule.
                If FlexRules.Count > 0 Then
                    AddTag(loBuilder, "28830", FlexRules.Count, False)
                    For Each loFlex In FlexRules
                        AddTag(loBuilder, "28831", loFlex.FlexProductEligibilityComplex, False)
                        AddTag(loBuilder, "1242", loFlex.FlexProductEligibilityIndicator, False)
                    Next
                End If
                ' Each feed entry starts with 1022 (MDFeedType); the other eight tags fill in the
                ' feed that was added most recently.
                If Feeds.Count > 0 Then
                    AddTag(loBuilder, "1141", Feeds.Count, False)
                    For Each loFeed In Feeds
                        AddTag(loBuilder, "1022", loFeed.MDFeedType, False)
                        AddTag(loBuilder, "1021", loFeed.MDBookType, False)
                        AddTag(loBuilder, "264", loFeed.MarketDepth, True)
                        AddTag(loBuilder, "28850", loFeed.MarketDepthTimeInterval, True)
                        AddTag(loBuilder, "28851", loFeed.MDRecoveryTimeInterval, True)
                        AddTag(loBuilder, "28590", loFeed.MDPrimaryFeedLineID, False)
                        AddTag(loBuilder, "28591", loFeed.MDPrimaryFeedLineSubID, False)
                        AddTag(loBuilder, "28592", loFeed.MDSecondaryFeedLineID, True)
                        AddTag(loBuilder, "28593", loFeed.MDSecondaryFeedLineSubID, True)
                    Next
                End If
                ' Each price range entry starts with 28806 (PriceRangeRuleID), which is the tag
                ' that creates the entry when parsed.
                If PriceRangeRules.Count > 0 Then
                    AddTag(loBuilder, "28805", PriceRangeRules.Count, False)
                    For Each loPriceRange In PriceRangeRules
                        AddTag(loBuilder, "28806", loPriceRange.PriceRangeRuleID, False)
                        AddTag(loBuilder, "28810", loPriceRange.PriceRangeProductComplex, False)
                        AddTag(loBuilder, "28812", loPriceRange.StartPriceRange, False)
                        AddTag(loBuilder, "28813", loPriceRange.EndPriceRange, False)
                        AddTag(loBuilder, "28808", loPriceRange.PriceRangeValue, True)
                        AddTag(loBuilder, "28809", loPriceRange.PriceRangePercentage, True)
                    Next
                End If
            ' For any other version only the base part is produced, and every field and group on
            ' this class is left off the wire.
            Case Else
                'do nothing, no known body fields
        End Select

        ' Encoding.ASCII turns any character outside the ASCII range into '?', so non-ASCII text
        ' in a field does not come back unchanged.
        Return System.Text.Encoding.ASCII.GetBytes(loBuilder.ToString)
    End Function

    ''' <summary>
    ''' Takes one parsed tag and its value at a time; it returns True when this message used the tag
    ''' and False otherwise.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean
        Select Case piTag
            ' If a scalar tag appears more than once, each later value replaces the earlier one.
            Case 1301
                MarketID = psValue
            Case 1300
                MarketSegmentID = psValue
            Case 75
                TradeDate = psValue
            Case 7703
                MarketSegment = psValue
            Case 1396
                MarketSegmentDesc = psValue
            Case 7177
                MarketSegmentSymbol = psValue
            Case 1325
                ParentMktSegmID = psValue
            Case 15
                Currency = psValue
            Case 28599
                MarketSegmentStatus = psValue
            Case 9543
                USFirmFlag = psValue
            Case 6426
                UnderlyingSecurity = psValue
            Case 5336
                UnderlyingID = psValue
            Case 9939
                UnderlyingLastPx = psValue
            Case 28700
                RefMarketSegmentID = psValue
            Case 28814
                QuoteSideIndicator = psValue
            Case 28833
                FastMarketPercentage = psValue
            Case 30308
                UnderlyingSecurityExchange = psValue
            Case 30311
                UnderlyingSymbol = psValue
            Case 30309
                UnderlyingSecurityID = psValue
            Case 30305
                UnderlyingSecurityIDSource = psValue
            Case 28843
                UnderlyingPrevClosePx = psValue

            ' Group count tags such as 1205 are accepted but ignored, because the list length is
            ' rebuilt from the leading tags instead of being taken from the count.
            Case 1205
                Exit Select
            ' A leading tag adds a new entry and fills its first field. For example, the sequence
            ' 1205, 28823, 1206, 1207, 1208, 28823, 1206 gives two TickRules, and only the second
            ' rule's StartTickPriceRange is set.
            Case 28823
                TickRules.Add(New FIXTickRule)
                TickRules(TickRules.Count - 1).TickRuleProductComplex = psValue
            ' A non-leading group tag always writes to the last entry; if it arrives before any
            ' leading tag, the index is -1 and List throws ArgumentOutOfRangeException.
            Case 1206
                TickRules(TickRules.Count - 1).StartTickPriceRange = psValue
            Case 1207
                TickRules(TickRules.Count - 1).EndTickPriceRange = psValue
            Case 1208
                TickRules(TickRules.Count - 1).TickIncrement = psValue

            ' The match group count is ignored too; entries are created on 28824.
            Case 1235
                Exit Select
            Case 28824
                MatchRules.Add(New FIXMatchRule)
                MatchRules(MatchRules.Count - 1).MatchRuleProductComplex = psValue
            Case 1142
                MatchRules(MatchRules.Count - 1).MatchAlgorithm = psValue
            Case 574
                MatchRules(MatchRules.Count - 1).MatchType = psValue

            ' The quote size count is ignored; entries are created on 647.
            Case 28829
                Exit Select
            ' MinBidSize starts the entry, so a MinOfferSize or FastMarketIndicator seen before
            ' any 647 has no entry to go into.
            Case 647
                QuoteSizeRules.Add(New FIXQuoteSizeRule)
                QuoteSizeRules(QuoteSizeRules.Count - 1).MinBidSize = psValue
            Case 648
                QuoteSizeRules(QuoteSizeRules.Count - 1).MinOfferSize = psValue
            Case 28828
                QuoteSizeRules(QuoteSizeRules.Count - 1).FastMarketIndicator = psValue

            Case 28830
                Exit Select
            Case 28831
                FlexRules.Add(New FIXFlexRule)
                FlexRules(FlexRules.Count - 1).FlexProductEligibilityComplex = psValue
            Case 1242
                FlexRules(FlexRules.Count - 1).FlexProductEligibilityIndicator = psValue

            ' The feed group count is ignored; a feed entry exists only after its 1022 tag has
            ' been seen.
            Case 1141
                Exit Select
            Case 1022
                ' All later feed tags, up to the next 1022, update this new feed through
                ' Feeds.Count - 1.
                Feeds.Add(New FIXFeed)
                Feeds(Feeds.Count - 1).MDFeedType = psValue
            Case 1021
                Feeds(Feeds.Count - 1).MDBookType = psValue
            Case 264
                Feeds(Feeds.Count - 1).MarketDepth = psValue
            Case 28850
                Feeds(Feeds.Count - 1).MarketDepthTimeInterval = psValue
            Case 28851
                Feeds(Feeds.Count - 1).MDRecoveryTimeInterval = psValue
            Case 28590
                Feeds(Feeds.Count - 1).MDPrimaryFeedLineID = psValue
            Case 28591
                Feeds(Feeds.Count - 1).MDPrimaryFeedLineSubID = psValue
            Case 28592
                Feeds(Feeds.Count - 1).MDSecondaryFeedLineID = psValue
            Case 28593
                Feeds(Feeds.Count - 1).MDSecondaryFeedLineSubID = psValue

            ' The price range count is ignored; entries are created on 28806.
            Case 28805
                Exit Select
            Case 28806
                PriceRangeRules.Add(New FIXPriceRangeRule)
                PriceRangeRules(PriceRangeRules.Count - 1).PriceRangeRuleID = psValue
            Case 28810
                PriceRangeRules(PriceRangeRules.Count - 1).PriceRangeProductComplex = psValue
            Case 28812
                PriceRangeRules(PriceRangeRules.Count - 1).StartPriceRange = psValue
            Case 28813
                PriceRangeRules(PriceRangeRules.Count - 1).EndPriceRange = psValue
            Case 28808
                PriceRangeRules(PriceRangeRules.Count - 1).PriceRangeValue = psValue
            Case 28809
                PriceRangeRules(PriceRangeRules.Count - 1).PriceRangePercentage = psValue
            ' An unknown tag returns False without changing any state, so the caller can see that
            ' this message did not use it.
            Case Else
                Return False
        End Select
        ' Every tag this method handled, including the ignored count tags, returns True.
        Return True
    End Function

    ''' <summary>
    ''' Builds one XML element named after the message type, with the base attributes, every scalar
    ''' field as an attribute and one child element for each group entry.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loXmlDoc As New XmlDocument
        Dim loBaseNode As XmlNode
        Dim loTickNode As XmlNode
        Dim loTick As FIXTickRule
        Dim loMatchNode As XmlNode
        Dim loMatch As FIXMatchRule
        Dim loQuoteSizeNode As XmlNode
        Dim loQuoteSize As FIXQuoteSizeRule
        Dim loFlexNode As XmlNode
        Dim loFlex As FIXFlexRule
        Dim loFeedNode As XmlNode
        Dim loFeed As FIXFeed
        Dim loPriceRangeNode As XmlNode
        Dim loPriceRange As FIXPriceRangeRule

        ' The root element takes its name from MessageType.ToString and uses no namespace.
        loBaseNode = loXmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        loXmlDoc.AppendChild(loBaseNode)
        ' The base attributes are saved before this message's own attributes, so they come first
        ' on the element.
        SaveBaseAttributes(loBaseNode)

        '###SaveAttribute Calls
        XMLUtil.SaveAttribute(loBaseNode, "MarketID", MarketID, False)
        XMLUtil.SaveAttribute(loBaseNode, "MarketSegmentID", MarketSegmentID, False)
        XMLUtil.SaveAttribute(loBaseNode, "TradeDate", TradeDate, False)
        XMLUtil.SaveAttribute(loBaseNode, "MarketSegment", MarketSegment, False)
        XMLUtil.SaveAttribute(loBaseNode, "MarketSegmentDesc", MarketSegmentDesc, False)
        XMLUtil.SaveAttribute(loBaseNode, "MarketSegmentSymbol", MarketSegmentSymbol, False)
        XMLUtil.SaveAttribute(loBaseNode, "ParentMktSegmID", ParentMktSegmID, False)
        XMLUtil.SaveAttribute(loBaseNode, "Currency", Currency, False)
        XMLUtil.SaveAttribute(loBaseNode, "MarketSegmentStatus", MarketSegmentStatus, False)
        XMLUtil.SaveAttribute(loBaseNode, "USFirmFlag", USFirmFlag, False)
        XMLUtil.SaveAttribute(loBaseNode, "UnderlyingSecurity", UnderlyingSecurity, False)
        XMLUtil.SaveAttribute(loBaseNode, "UnderlyingID", UnderlyingID, False)
        XMLUtil.SaveAttribute(loBaseNode, "UnderlyingLastPx", UnderlyingLastPx, False)
        XMLUtil.SaveAttribute(loBaseNode, "RefMarketSegmentID", RefMarketSegmentID, False)
        XMLUtil.SaveAttribute(loBaseNode, "QuoteSideIndicator", QuoteSideIndicator, False)
        XMLUtil.SaveAttribute(loBaseNode, "FastMarketPercentage", FastMarketPercentage, False)
        XMLUtil.SaveAttribute(loBaseNode, "UnderlyingSecurityExchange", UnderlyingSecurityExchange, False)
        XMLUtil.SaveAttribute(loBaseNode, "UnderlyingSymbol", UnderlyingSymbol, False)
        XMLUtil.SaveAttribute(loBaseNode, "UnderlyingSecurityID", UnderlyingSecurityID, False)
        XMLUtil.SaveAttribute(loBaseNode, "UnderlyingSecurityIDSource", UnderlyingSecurityIDSource, False)
        XMLUtil.SaveAttribute(loBaseNode, "UnderlyingPrevClosePx", UnderlyingPrevClosePx, False)

        '### Repeating Groups
        For Each loTick In TickRules
            loTickNode = loXmlDoc.CreateNode(XmlNodeType.Element, "TickRule", "")
            loBaseNode.AppendChild(loTickNode)
            'field builds
            XMLUtil.SaveAttribute(loTickNode, "TickRuleProductComplex", loTick.TickRuleProductComplex)
            XMLUtil.SaveAttribute(loTickNode, "StartTickPriceRange", loTick.StartTickPriceRange)
            XMLUtil.SaveAttribute(loTickNode, "EndTickPriceRange", loTick.EndTickPriceRange)
            XMLUtil.SaveAttribute(loTickNode, "TickIncrement", loTick.TickIncrement)
        Next
        For Each loMatch In MatchRules
            loMatchNode = loXmlDoc.CreateNode(XmlNodeType.Element, "MatchRule", "")
            loBaseNode.AppendChild(loMatchNode)
            'field builds
            XMLUtil.SaveAttribute(loMatchNode, "MatchRuleProductComplex", loMatch.MatchRuleProductComplex)
            XMLUtil.SaveAttribute(loMatchNode, "MatchAlgorithm", loMatch.MatchAlgorithm)
            XMLUtil.SaveAttribute(loMatchNode, "MatchType", loMatch.MatchType)
        Next
        For Each loQuoteSize In QuoteSizeRules
            loQuoteSizeNode = loXmlDoc.CreateNode(XmlNodeType.Element, "QuoteSizeRule", "")
            loBaseNode.AppendChild(loQuoteSizeNode)
            'field builds
            XMLUtil.SaveAttribute(loQuoteSizeNode, "MinBidSize", loQuoteSize.MinBidSize)
            XMLUtil.SaveAttribute(loQuoteSizeNode, "MinOfferSize", loQuoteSize.MinOfferSize)
            XMLUtil.SaveAttribute(loQuoteSizeNode, "FastMarketIndicator", loQuoteSize.FastMarketIndicator)
        Next
        For Each loFlex In FlexRules
            loFlexNode = loXmlDoc.CreateNode(XmlNodeType.Element, "FlexRule", "")
            loBaseNode.AppendChild(loFlexNode)
            'field builds
            XMLUtil.SaveAttribute(loFlexNode, "FlexProductEligibilityComplex", loFlex.FlexProductEligibilityComplex)
            XMLUtil.SaveAttribute(loFlexNode, "FlexProductEligibilityIndicator", loFlex.FlexProductEligibilityIndicator)
        Next
        ' Each Feed element gets the attributes listed below, taken from that FIXFeed.
        For Each loFeed In Feeds
            loFeedNode = loXmlDoc.CreateNode(XmlNodeType.Element, "Feed", "")
            loBaseNode.AppendChild(loFeedNode)
            'field builds
            XMLUtil.SaveAttribute(loFeedNode, "MDFeedType", loFeed.MDFeedType)
            XMLUtil.SaveAttribute(loFeedNode, "MDBookType", loFeed.MDBookType)
            XMLUtil.SaveAttribute(loFeedNode, "MarketDepth", loFeed.MarketDepth)
            XMLUtil.SaveAttribute(loFeedNode, "MDPrimaryFeedLineID", loFeed.MDPrimaryFeedLineID)
            XMLUtil.SaveAttribute(loFeedNode, "MDPrimaryFeedLineSubID", loFeed.MDPrimaryFeedLineSubID)
            XMLUtil.SaveAttribute(loFeedNode, "MDSecondaryFeedLineID", loFeed.MDSecondaryFeedLineID)
            XMLUtil.SaveAttribute(loFeedNode, "MDSecondaryFeedLineSubID", loFeed.MDSecondaryFeedLineSubID)
        Next
        For Each loPriceRange In PriceRangeRules
            loPriceRangeNode = loXmlDoc.CreateNode(XmlNodeType.Element, "PriceRangeRule", "")
            loBaseNode.AppendChild(loPriceRangeNode)
            'field builds
            XMLUtil.SaveAttribute(loPriceRangeNode, "PriceRangeRuleID", loPriceRange.PriceRangeRuleID)
            XMLUtil.SaveAttribute(loPriceRangeNode, "PriceRangeProductComplex", loPriceRange.PriceRangeProductComplex)
            XMLUtil.SaveAttribute(loPriceRangeNode, "StartPriceRange", loPriceRange.StartPriceRange)
            XMLUtil.SaveAttribute(loPriceRangeNode, "EndPriceRange", loPriceRange.EndPriceRange)
            XMLUtil.SaveAttribute(loPriceRangeNode, "PriceRangeValue", loPriceRange.PriceRangeValue)
            XMLUtil.SaveAttribute(loPriceRangeNode, "PriceRangePercentage", loPriceRange.PriceRangePercentage)
        Next

        ' Only the root element's OuterXml is returned, without an XML declaration, because the
        ' document itself is never serialized.
        BuildMessageXML = loBaseNode.OuterXml
        Return BuildMessageXML
    End Function

End Class
