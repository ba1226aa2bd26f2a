' Builds, parses and renders as XML a FIX market data request whose tag layout is chosen by
' MessageVersion. InitMessageData resets the public fields. BuildMessageBytes writes the base text
' and then the tags for the current version. ParseTag takes one tag/value pair per call and fills
' the same fields, opening a new repeating-group entry whenever a group's leading tag arrives.
' BuildMessageXML writes every field regardless of version. The repeating groups only round-trip
' because the builder writes each group's leading tag first and the parser attaches the tags that
' follow it to the newest entry.
Imports System.Text
Imports System.Collections.Specialized
Imports T4.Types
Imports System.Xml
Imports T4.Core

''' <summary>
''' Overrides the base class's init, build, parse and XML members; both constructors pass the
''' FIXMarketDataRequest type and the Depth category to the base.
''' </summary>
Public Class MsgFIXMarketDataRequest
    Inherits MsgFIXBase

    Public Sub New()
        MyBase.New(MessageType.FIXMarketDataRequest, MessageCategory.Depth)
    End Sub

    ''' <summary>
    ''' The version given here selects the tag layout in BuildMessageBytes and decides whether
    ''' ParseTag stores tag 55 in Symbols or in FixSymbols.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FIXMarketDataRequest, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets each field declared in this class to an empty string or a new empty collection, so
    ''' the Count reads and loops in BuildMessageBytes and BuildMessageXML never meet Nothing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        BaseInitMessageData()

        MDEntryTypes = New StringCollection
        Symbols = New StringCollection
        MDReqID = ""
        SubscriptionRequestType = ""
        MarketDepth = ""
        AggregatedBook = ""
        MDUpdateType = ""
        ApplBeginSeqNo = ""
        ApplEndSeqNo = ""
        MDQuoteType = ""
        TradeDateStart = ""
        TradeDateEnd = ""
        SessionStartTime = ""
        SessionEndTime = ""
        ChartType = ""
        DataFormat = ""
        FixSymbols = New List(Of FIXSymbol)
        MDScope = ""
        OpenCloseSettleFlag = ""
        ApplicationQueueActionRequest = ""
        TradeSeqNoSeries = New List(Of FixTradeSeqNoSeries)
        MDSource = ""
        MDReportCodes = New List(Of String)
    End Sub

    ''' <summary>
    ''' Appends the base text, then the body for the current version; a version outside 2, 3, 4, 5,
    ''' 6 and 8 gets only the base text. A repeating group is a count tag followed by one entry tag
    ''' per item: two entry types "0" and "1" give 267=2, then 269=0 and 269=1, with AddTag deciding
    ''' the exact formatting.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim buf As New StringBuilder

        buf.Append(BaseBuildMessage())

        Select Case Me.MessageVersion
            Case 2
                AddTag(buf, "262", MDReqID)
                AddTag(buf, "263", SubscriptionRequestType)
                AddTag(buf, "264", MarketDepth)
                AddTag(buf, "265", MDUpdateType)
                AddTag(buf, "267", MDEntryTypes.Count)
                For Each sMDEntryType As String In MDEntryTypes
                    AddTag(buf, "269", sMDEntryType)
                Next
                AddTag(buf, "146", Symbols.Count)
                For Each sSymbol As String In Symbols
                    AddTag(buf, "55", sSymbol)
                Next

            ' Version 3 sends only ApplID, the request id and the sequence range; it sends no
            ' entry types or symbols.
            Case 3
                AddTag(buf, "1180", ApplID)
                AddTag(buf, "262", MDReqID)
                AddTag(buf, "1182", ApplBeginSeqNo)
                AddTag(buf, "1183", ApplEndSeqNo)

            ' Version 4 extends the version 2 layout with AggregatedBook, the trade series group,
            ' MDSource and the report codes.
            Case 4
                AddTag(buf, "262", MDReqID)
                AddTag(buf, "263", SubscriptionRequestType)
                AddTag(buf, "264", MarketDepth)
                AddTag(buf, "265", MDUpdateType)
                AddTag(buf, "266", AggregatedBook, True)
                AddTag(buf, "267", MDEntryTypes.Count)
                For Each sMDEntryType As String In MDEntryTypes
                    AddTag(buf, "269", sMDEntryType)
                Next
                ' With an empty list none of 7565, 7555 or 7554 is written. Each pair is written
                ' with 7555 before 7554 because ParseTag opens a new entry on 7555 and fills the
                ' newest entry on 7554.
                If TradeSeqNoSeries.Count > 0 Then
                    AddTag(buf, "7565", TradeSeqNoSeries.Count, True)
                    For Each tradeSeq As FixTradeSeqNoSeries In TradeSeqNoSeries
                        AddTag(buf, "7555", tradeSeq.TradeSeqNoSeries)
                        AddTag(buf, "7554", tradeSeq.TradeSeqNo)
                    Next
                End If
                AddTag(buf, "146", Symbols.Count)
                For Each sSymbol As String In Symbols
                    AddTag(buf, "55", sSymbol)
                Next
                AddTag(buf, "10035", MDSource, True)
                ' The 10041 count appears only when there are codes; with zero codes the loop
                ' below writes nothing either, so the group is left out entirely.
                If MDReportCodes.Count > 0 Then
                    AddTag(buf, "10041", MDReportCodes.Count, True)
                End If
                For Each sMdCode As String In MDReportCodes
                    AddTag(buf, "10030", sMdCode, False)
                Next

            ' Version 5 repeats the version 2 layout plus AggregatedBook, which is written here
            ' without the third AddTag argument that versions 4 and 6 pass.
            Case 5
                AddTag(buf, "262", MDReqID)
                AddTag(buf, "263", SubscriptionRequestType)
                AddTag(buf, "264", MarketDepth)
                AddTag(buf, "265", MDUpdateType)
                AddTag(buf, "266", AggregatedBook)
                AddTag(buf, "267", MDEntryTypes.Count)
                For Each sMDEntryType As String In MDEntryTypes
                    AddTag(buf, "269", sMDEntryType)
                Next
                AddTag(buf, "146", Symbols.Count)
                For Each sSymbol As String In Symbols
                    AddTag(buf, "55", sSymbol)
                Next

            ' Versions 6 and 8 take their instruments from FixSymbols; the plain Symbols
            ' collection is ignored for them.
            Case 6
                AddTag(buf, "262", MDReqID)
                AddTag(buf, "263", SubscriptionRequestType)
                AddTag(buf, "264", MarketDepth)
                AddTag(buf, "265", MDUpdateType)
                AddTag(buf, "266", AggregatedBook, True)
                AddTag(buf, "267", MDEntryTypes.Count)
                For Each sMDEntryType As String In MDEntryTypes
                    AddTag(buf, "269", sMDEntryType)
                Next
                AddTag(buf, "146", FixSymbols.Count)
                ' Tag 55 must come first in each instrument block, because ParseTag creates a new
                ' FIXSymbol on 55 and writes the tags that follow onto that last entry.
                For Each sSymbol As FIXSymbol In FixSymbols
                    AddTag(buf, "55", sSymbol.Symbol)
                    AddTag(buf, "48", sSymbol.SecurityID, True)
                    AddTag(buf, "22", sSymbol.SecurityIDSource, True)
                    AddTag(buf, "167", sSymbol.SecurityType, True)
                    AddTag(buf, "200", sSymbol.MaturityMonthYear, True)
                    AddTag(buf, "205", sSymbol.MaturityDay, True)
                    AddTag(buf, "201", sSymbol.PutOrCall, True)
                    AddTag(buf, "202", sSymbol.StrikePrice, True)
                    AddTag(buf, "336", sSymbol.TradingSessionID)
                Next

                ' These three fields follow the instrument group and are written only for version
                ' 6.
                AddTag(buf, "9315", MDScope, True)
                AddTag(buf, "286", OpenCloseSettleFlag, True)
                AddTag(buf, "6700", ApplicationQueueActionRequest, True)

            ' Version 8 adds MDQuoteType plus a per-instrument exchange and description, writes 48
            ' and 167 without the third argument, and does not write 336.
            Case 8
                AddTag(buf, "262", MDReqID)
                AddTag(buf, "263", SubscriptionRequestType)
                AddTag(buf, "264", MarketDepth)
                AddTag(buf, "265", MDUpdateType, True)
                AddTag(buf, "266", AggregatedBook, True)
                AddTag(buf, "1070", MDQuoteType, True)
                AddTag(buf, "267", MDEntryTypes.Count)
                For Each sMDEntryType As String In MDEntryTypes
                    AddTag(buf, "269", sMDEntryType)
                Next
                AddTag(buf, "146", FixSymbols.Count)
                For Each sSymbol As FIXSymbol In FixSymbols
                    AddTag(buf, "55", sSymbol.Symbol)
                    AddTag(buf, "48", sSymbol.SecurityID)
                    AddTag(buf, "22", sSymbol.SecurityIDSource, True)
                    AddTag(buf, "167", sSymbol.SecurityType)
                    AddTag(buf, "200", sSymbol.MaturityMonthYear, True)
                    AddTag(buf, "205", sSymbol.MaturityDay, True)
                    AddTag(buf, "201", sSymbol.PutOrCall, True)
                    AddTag(buf, "202", sSymbol.StrikePrice, True)
                    AddTag(buf, "207", sSymbol.SecurityExchange, True)
                    AddTag(buf, "107", sSymbol.SecurityDesc, True)
                Next

                'Trade Date/Session - Charts
                AddTag(buf, "3200", TradeDateStart, True)
                AddTag(buf, "3201", TradeDateEnd, True)
                AddTag(buf, "3202", SessionStartTime, True)
                AddTag(buf, "3203", SessionEndTime, True)
                AddTag(buf, "3204", ChartType, True)
                AddTag(buf, "3205", DataFormat, True)
        End Select

        ' Encoding.ASCII replaces any character outside ASCII with '?', so field values are
        ' expected to be plain ASCII.
        Return Encoding.ASCII.GetBytes(buf.ToString)
    End Function

    ''' <summary>
    ''' Handles one tag/value pair per call and returns True when the tag belongs to this message,
    ''' or False for any tag not listed. Values are stored as the raw strings received.
    ''' </summary>
    Protected Overrides Function ParseTag(ByVal piTag As Integer, ByVal psValue As String) As Boolean

        ' Tags found in DataFlow
        If MDEntryTypes Is Nothing Then
            ' The collections are created here when they are Nothing, so the Add calls and
            ' indexing below have a list to work on even if parsing begins before InitMessageData
            ' has run.
            MDEntryTypes = New StringCollection
        End If

        If Symbols Is Nothing Then
            Symbols = New StringCollection
        End If

        If FixSymbols Is Nothing Then
            FixSymbols = New List(Of FIXSymbol)
        End If

        Select Case piTag
            Case 262 : MDReqID = psValue
            Case 263 : SubscriptionRequestType = psValue
            Case 264 : MarketDepth = psValue
            Case 265 : MDUpdateType = psValue
            Case 266 : AggregatedBook = psValue
            ' Count tags such as 267 and 146 are accepted but not stored; each list's length comes
            ' from the number of entry tags actually seen.
            Case 267 '  NoMDEntryTypes
            Case 269 : MDEntryTypes.Add(psValue)
            Case 146 '  NoSymbols
            ' For version 8, the sequence 55=A, 48=1, 55=B gives two FIXSymbols, with SecurityID
            ' set on the first only; other versions just append the value to Symbols.
            Case 55
                Select Case Me.MessageVersion
                    Case 6, 8
                        FixSymbols.Add(New FIXSymbol)
                        FixSymbols(FixSymbols.Count - 1).Symbol = psValue
                    Case Else
                        Symbols.Add(psValue)
                End Select
            Case 1070 : MDQuoteType = psValue
            Case 1182 : ApplBeginSeqNo = psValue
            Case 1183 : ApplEndSeqNo = psValue
            Case 9315 : MDScope = psValue
            Case 286 : OpenCloseSettleFlag = psValue
            Case 6700 : ApplicationQueueActionRequest = psValue

            ' Tags 48 through 336 write onto the most recently opened FIXSymbol, so they must
            ' arrive after their own tag 55.
            Case 48
                FixSymbols(FixSymbols.Count - 1).SecurityID = psValue
            Case 22
                FixSymbols(FixSymbols.Count - 1).SecurityIDSource = psValue
            Case 167
                FixSymbols(FixSymbols.Count - 1).SecurityType = psValue
            Case 200
                FixSymbols(FixSymbols.Count - 1).MaturityMonthYear = psValue
            Case 205
                FixSymbols(FixSymbols.Count - 1).MaturityDay = psValue
            Case 201
                FixSymbols(FixSymbols.Count - 1).PutOrCall = psValue
            Case 202
                FixSymbols(FixSymbols.Count - 1).StrikePrice = psValue
            Case 336
                FixSymbols(FixSymbols.Count - 1).TradingSessionID = psValue

            Case 207
                ' Unlike the tags above, 207 and 107 are dropped when no FIXSymbol has been opened
                ' yet.
                If FixSymbols.Count > 0 Then FixSymbols(FixSymbols.Count - 1).SecurityExchange = psValue
            Case 107
                If FixSymbols.Count > 0 Then FixSymbols(FixSymbols.Count - 1).SecurityDesc = psValue

            Case 7565 '  NoTradeSeries
            ' Mirrors the build order: 7555 opens a new series entry and the 7554 after it fills
            ' that entry.
            Case 7555 : TradeSeqNoSeries.Add(New FixTradeSeqNoSeries) : TradeSeqNoSeries(TradeSeqNoSeries.Count - 1).TradeSeqNoSeries = psValue
            Case 7554 : TradeSeqNoSeries(TradeSeqNoSeries.Count - 1).TradeSeqNo = psValue
            Case 10035 : MDSource = psValue
            ' The report code count is accepted and ignored; codes are collected one per 10030
            ' tag.
            Case 10041
            Case 10030 : MDReportCodes.Add(psValue)

            'Trade Date/Session - Charts
            Case 3200 : TradeDateStart = psValue
            Case 3201 : TradeDateEnd = psValue
            Case 3202 : SessionStartTime = psValue
            Case 3203 : SessionEndTime = psValue
            Case 3204 : ChartType = psValue
            Case 3205 : DataFormat = psValue
            Case Else
                Return False
        End Select

        Return True

    End Function

    ''' <summary>
    ''' Creates a root element named after the message type, adds the base attributes and then every
    ''' scalar field as an attribute whatever the version, followed by one child element per
    ''' collection item. Returns the root's OuterXml.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New XmlDocument
        Dim oxn As System.Xml.XmlNode

        oxn = oDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oxn)

        SaveBaseAttributes(oxn)

        XMLUtil.SaveAttribute(oxn, "MDReqID", MDReqID, False)
        XMLUtil.SaveAttribute(oxn, "SubscriptionRequestType", SubscriptionRequestType, False)
        XMLUtil.SaveAttribute(oxn, "MarketDepth", MarketDepth, False)
        XMLUtil.SaveAttribute(oxn, "MDUpdateType", MDUpdateType, False)
        XMLUtil.SaveAttribute(oxn, "AggregatedBook", AggregatedBook, False)
        XMLUtil.SaveAttribute(oxn, "ApplBeginSeqNo", ApplBeginSeqNo, False)
        XMLUtil.SaveAttribute(oxn, "ApplEndSeqNo", ApplEndSeqNo, False)
        XMLUtil.SaveAttribute(oxn, "MDScope", MDScope, False)
        XMLUtil.SaveAttribute(oxn, "OpenCloseSettleFlag", OpenCloseSettleFlag, False)
        XMLUtil.SaveAttribute(oxn, "ApplicationQueueActionRequest", ApplicationQueueActionRequest, False)
        XMLUtil.SaveAttribute(oxn, "MDSource", MDSource, False)
        XMLUtil.SaveAttribute(oxn, "MDQuoteType", MDQuoteType, False)
        XMLUtil.SaveAttribute(oxn, "TradeDateStart", TradeDateStart, False)
        XMLUtil.SaveAttribute(oxn, "TradeDateEnd", TradeDateEnd, False)
        XMLUtil.SaveAttribute(oxn, "SessionStartTime", SessionStartTime, False)
        XMLUtil.SaveAttribute(oxn, "SessionEndTime", SessionEndTime, False)
        XMLUtil.SaveAttribute(oxn, "ChartType", ChartType, False)
        XMLUtil.SaveAttribute(oxn, "DataFormat", DataFormat, False)

        Dim oNode As System.Xml.XmlNode
        Dim sMDEntryType As String
        Dim sSymbol As String
        Dim symbol As FIXSymbol
        Dim oNode2 As System.Xml.XmlNode

        ' Each MDEntryTypes and Symbols value becomes its own child element, with the value held
        ' in an attribute of the same name.
        For Each sMDEntryType In MDEntryTypes
            oNode = oDoc.CreateNode(XmlNodeType.Element, "MDEntryType", "")
            oxn.AppendChild(oNode)

            XMLUtil.SaveAttribute(oNode, "MDEntryType", sMDEntryType)
        Next

        For Each sSymbol In Symbols
            oNode = oDoc.CreateNode(XmlNodeType.Element, "Symbol", "")
            oxn.AppendChild(oNode)

            XMLUtil.SaveAttribute(oNode, "Symbol", sSymbol)
        Next

        ' FIXSymbol and FixTradeSeqNoSeries entries append their own child nodes to the root
        ' through AddMessageXML.
        For Each symbol In FixSymbols
            symbol.AddMessageXML(oxn)
        Next

        For Each tradeSeq As FixTradeSeqNoSeries In TradeSeqNoSeries
            tradeSeq.AddMessageXML(oxn)
        Next

        ' Each report code becomes an MDReportCode child element, with the value held in its Code
        ' attribute.
        For Each mdreportcode As String In MDReportCodes
            oNode2 = oDoc.CreateNode(XmlNodeType.Element, "MDReportCode", "")
            oxn.AppendChild(oNode2)

            XMLUtil.SaveAttribute(oNode2, "Code", mdreportcode)
        Next

        Return oxn.OuterXml

    End Function

    ''' <summary>
    ''' Public fields shared by the build, parse and XML paths. Scalars hold tag values as strings,
    ''' exactly as sent or received.
    ''' </summary>
    Public MDReqID As String
    Public SubscriptionRequestType As String
    Public MarketDepth As String
    Public MDUpdateType As String
    Public AggregatedBook As String
    ''' <summary>
    ''' Used by versions 2, 4, 5, 6 and 8 as the 269 entries.
    ''' </summary>
    Public MDEntryTypes As StringCollection
    ''' <summary>
    ''' Plain symbols for versions 2, 4 and 5; versions 6 and 8 use FixSymbols instead.
    ''' </summary>
    Public Symbols As StringCollection
    Public ApplBeginSeqNo As String
    Public ApplEndSeqNo As String
    Public FixSymbols As List(Of FIXSymbol)
    Public MDScope As String
    Public OpenCloseSettleFlag As String
    Public ApplicationQueueActionRequest As String
    ''' <summary>
    ''' Pairs of 7555 and 7554 values, written only by version 4.
    ''' </summary>
    Public TradeSeqNoSeries As List(Of FixTradeSeqNoSeries)
    Public MDSource As String
    ''' <summary>
    ''' Written as 10030 tags by version 4, behind a 10041 count when the list is not empty.
    ''' </summary>
    Public MDReportCodes As List(Of String)
    Public MDQuoteType As String

    'Trade Date/Session - Charts
    Public TradeDateStart As String
    ''' <summary>
    ''' Like TradeDateStart above, these are written only for version 8, as tags 3201 to 3205.
    ''' </summary>
    Public TradeDateEnd As String
    Public SessionStartTime As String
    Public SessionEndTime As String
    Public ChartType As String
    Public DataFormat As String

End Class
