''' <summary>
''' One quote entry of a quote set, written as a QuoteEntry element.
''' </summary>
Public Class FIXQuoteEntry
    ''' <summary>
    ''' Every field starts as an empty string, so a field that is never set still reaches
    ''' XMLUtil.SaveAttribute as empty text rather than Nothing. Values are kept as text and are not
    ''' parsed or checked here.
    ''' </summary>
    Public QuoteEntryID As String = ""
    Public Symbol As String = ""
    Public SecurityDesc As String = ""
    Public SecurityType As String = ""
    Public SecurityID As String = ""
    Public SecurityIDSource As String = ""
    Public QuoteEntryRejectReason As String = ""
    Public BidPx As String = ""
    Public OfferPx As String = ""
    Public BidSize As String = ""
    Public OfferSize As String = ""
    Public BidCxlSize As String = ""
    Public OfferCxlSize As String = ""
    Public QuoteEntryStatus As String = ""
    Public QuoteEntryRejectReasonText As String = ""
    Public TransactTime As String = ""

    ''' <summary>
    ''' Each call appends a new QuoteEntry element under poRoot, so calling it twice for one entry
    ''' yields two elements. poRoot must sit inside a document, because the element is created
    ''' through its OwnerDocument, which is Nothing when poRoot is itself an XmlDocument.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)

        Dim oNode As System.Xml.XmlNode

        ' The empty namespace URI gives the element no namespace, whatever namespace poRoot has.
        oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "QuoteEntry", "")
        ' The element is attached before any attribute is written, so it stays in the tree even if
        ' a later SaveAttribute call throws.
        poRoot.AppendChild(oNode)

        ' Every attribute except SecurityID passes False as the fourth argument. SecurityID is the
        ' only one written with the three-argument call, so keep that difference when editing this
        ' list.
        XMLUtil.SaveAttribute(oNode, "QuoteEntryID", Me.QuoteEntryID, False)
        XMLUtil.SaveAttribute(oNode, "Symbol", Me.Symbol, False)
        XMLUtil.SaveAttribute(oNode, "SecurityDesc", Me.SecurityDesc, False)
        XMLUtil.SaveAttribute(oNode, "SecurityType", Me.SecurityType, False)
        XMLUtil.SaveAttribute(oNode, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(oNode, "SecurityIDSource", Me.SecurityIDSource, False)
        XMLUtil.SaveAttribute(oNode, "QuoteEntryRejectReason", Me.QuoteEntryRejectReason, False)
        XMLUtil.SaveAttribute(oNode, "BidPx", Me.BidPx, False)
        XMLUtil.SaveAttribute(oNode, "OfferPx", Me.OfferPx, False)
        XMLUtil.SaveAttribute(oNode, "BidSize", Me.BidSize, False)
        XMLUtil.SaveAttribute(oNode, "OfferSize", Me.OfferSize, False)
        XMLUtil.SaveAttribute(oNode, "BidCxlSize", Me.BidCxlSize, False)
        XMLUtil.SaveAttribute(oNode, "OfferCxlSize", Me.OfferCxlSize, False)
        XMLUtil.SaveAttribute(oNode, "QuoteEntryStatus", Me.QuoteEntryStatus, False)
        XMLUtil.SaveAttribute(oNode, "QuoteEntryRejectReasonText", Me.QuoteEntryRejectReasonText, False)
        XMLUtil.SaveAttribute(oNode, "TransactTime", Me.TransactTime, False)


    End Sub

End Class
