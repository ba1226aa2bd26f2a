''' <summary>
''' Holds one trading account's settings as plain text fields and writes them as a single Account
''' element beneath an XML node the caller supplies. Every value is stored as a String that defaults
''' to the empty string, so nothing is parsed or formatted here; whatever text the caller assigns
''' goes straight into an attribute. AddMessageXML is the only behavior: it creates the element,
''' attaches it, and then adds one attribute per field, each named exactly as its field. A field
''' added to the class appears in the XML only once a matching SaveAttribute line is added to
''' AddMessageXML.
''' </summary>
Public Class FIXAccount

    ''' <summary>
    ''' Each field starts as the empty string rather than Nothing, so AddMessageXML can run on a
    ''' freshly constructed object and still pass SaveAttribute a real string for every attribute.
    ''' </summary>
    Public AccountID As String = ""
    Public AccountName As String = ""
    Public ActiveTimeStart As String = ""
    Public ActiveTimeStop As String = ""
    Public BlockExpiring As String = ""
    Public DayLossLimit As String = ""
    Public Deleted As String = ""
    Public DisplayName As String = ""
    Public EditMargin As String = ""
    Public EMail As String = ""
    Public Enabled As String = ""
    Public Firm As String = ""
    Public FirmID As String = ""
    Public LossLimit As String = ""
    Public LossLimitPC As String = ""
    Public MarginPC As String = ""
    Public MaxAccountPosition As String = ""
    Public MaxClipSize As String = ""
    Public MaxContractMargin As String = ""
    Public MaxPosition As String = ""
    Public MinBalance As String = ""
    Public Mode As String = ""
    Public OrderRouting As String = ""
    Public OvernightMarginPC As String = ""
    Public ParentFirmID As String = ""
    Public PLRollover As String = ""
    Public PositionRollover As String = ""
    Public PreTradeDisabled As String = ""
    Public RiskAlerts As String = ""
    Public StrategyMaxClipSize As String = ""
    Public StrategyMaxPosition As String = ""
    Public StrategyTotalPitTrades As String = ""
    Public TotalPitTrades As String = ""
    Public UsePLForMargin As String = ""
    Public WarningThresholdLossLimit As String = ""
    Public WarningThresholdMargin As String = ""
    Public WarningThresholdPL As String = ""
    Public WideMarket As String = ""

    ''' <summary>
    ''' Commission and CommType sit apart from the alphabetical block above and are written after
    ''' WideMarket, so they become the last two attributes of the element.
    ''' </summary>
    Public Commission As String = ""
    Public CommType As String = ""

    Public Sub New()
        ' Nothing to do 
    End Sub

    ''' <summary>
    ''' Appends a new Account element as the last child of poRoot and fills in its attributes. The
    ''' element is created through poRoot.OwnerDocument, so poRoot must be a node inside a document;
    ''' an XmlDocument has no owner document and cannot be passed here. Calling this twice on the
    ''' same root adds two Account elements.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)

        Dim loXMLNode As System.Xml.XmlNode

        loXMLNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Account", "")
        ' The element is attached before its attributes are set; because the same node object is
        ' then modified, the attributes still show up in the finished tree.
        poRoot.AppendChild(loXMLNode)

        ' Every call passes False as the fourth argument, and attributes are added in the same
        ' order as the field declarations.
        XMLUtil.SaveAttribute(loXMLNode, "AccountID", AccountID, False)
        XMLUtil.SaveAttribute(loXMLNode, "AccountName", AccountName, False)
        XMLUtil.SaveAttribute(loXMLNode, "ActiveTimeStart", ActiveTimeStart, False)
        XMLUtil.SaveAttribute(loXMLNode, "ActiveTimeStop", ActiveTimeStop, False)
        XMLUtil.SaveAttribute(loXMLNode, "BlockExpiring", BlockExpiring, False)
        XMLUtil.SaveAttribute(loXMLNode, "DayLossLimit", DayLossLimit, False)
        XMLUtil.SaveAttribute(loXMLNode, "Deleted", Deleted, False)
        XMLUtil.SaveAttribute(loXMLNode, "DisplayName", DisplayName, False)
        XMLUtil.SaveAttribute(loXMLNode, "EditMargin", EditMargin, False)
        XMLUtil.SaveAttribute(loXMLNode, "EMail", EMail, False)
        XMLUtil.SaveAttribute(loXMLNode, "Enabled", Enabled, False)
        XMLUtil.SaveAttribute(loXMLNode, "Firm", Firm, False)
        XMLUtil.SaveAttribute(loXMLNode, "FirmID", FirmID, False)
        XMLUtil.SaveAttribute(loXMLNode, "LossLimit", LossLimit, False)
        XMLUtil.SaveAttribute(loXMLNode, "LossLimitPC", LossLimitPC, False)
        XMLUtil.SaveAttribute(loXMLNode, "MarginPC", MarginPC, False)
        XMLUtil.SaveAttribute(loXMLNode, "MaxAccountPosition", MaxAccountPosition, False)
        XMLUtil.SaveAttribute(loXMLNode, "MaxClipSize", MaxClipSize, False)
        XMLUtil.SaveAttribute(loXMLNode, "MaxContractMargin", MaxContractMargin, False)
        XMLUtil.SaveAttribute(loXMLNode, "MaxPosition", MaxPosition, False)
        XMLUtil.SaveAttribute(loXMLNode, "MinBalance", MinBalance, False)
        XMLUtil.SaveAttribute(loXMLNode, "Mode", Mode, False)
        XMLUtil.SaveAttribute(loXMLNode, "OrderRouting", OrderRouting, False)
        XMLUtil.SaveAttribute(loXMLNode, "OvernightMarginPC", OvernightMarginPC, False)
        XMLUtil.SaveAttribute(loXMLNode, "ParentFirmID", ParentFirmID, False)
        XMLUtil.SaveAttribute(loXMLNode, "PLRollover", PLRollover, False)
        XMLUtil.SaveAttribute(loXMLNode, "PositionRollover", PositionRollover, False)
        XMLUtil.SaveAttribute(loXMLNode, "PreTradeDisabled", PreTradeDisabled, False)
        XMLUtil.SaveAttribute(loXMLNode, "RiskAlerts", RiskAlerts, False)
        XMLUtil.SaveAttribute(loXMLNode, "StrategyMaxClipSize", StrategyMaxClipSize, False)
        XMLUtil.SaveAttribute(loXMLNode, "StrategyMaxPosition", StrategyMaxPosition, False)
        XMLUtil.SaveAttribute(loXMLNode, "StrategyTotalPitTrades", StrategyTotalPitTrades, False)
        XMLUtil.SaveAttribute(loXMLNode, "TotalPitTrades", TotalPitTrades, False)
        XMLUtil.SaveAttribute(loXMLNode, "UsePLForMargin", UsePLForMargin, False)
        XMLUtil.SaveAttribute(loXMLNode, "WarningThresholdLossLimit", WarningThresholdLossLimit, False)
        XMLUtil.SaveAttribute(loXMLNode, "WarningThresholdMargin", WarningThresholdMargin, False)
        XMLUtil.SaveAttribute(loXMLNode, "WarningThresholdPL", WarningThresholdPL, False)
        XMLUtil.SaveAttribute(loXMLNode, "WideMarket", WideMarket, False)

        XMLUtil.SaveAttribute(loXMLNode, "Commission", Commission, False)
        XMLUtil.SaveAttribute(loXMLNode, "CommType", CommType, False)

    End Sub

End Class
