''' <summary>
''' One quote event, written as a QuoteEvent element. Every attribute here, SecurityID included,
''' passes False, unlike FIXQuoteEntry, where SecurityID does not.
''' </summary>
Public Class FIXQuoteEvent
    ''' <summary>
    ''' Fields start as empty strings, so unset values reach XMLUtil.SaveAttribute as empty text,
    ''' not Nothing.
    ''' </summary>
    Public SecurityID As String = ""
    Public QuoteEventPx As String = ""
    Public QuoteMsgID As String = ""
    Public QuoteEventMatchID As String = ""
    Public QuoteEventExecID As String = ""
    Public QuoteEventQty As String = ""
    Public QuoteEventType As String = ""
    Public QuoteEventSide As String = ""
    Public QuoteEventLiquidityInd As String = ""

    ''' <summary>
    ''' Each call appends a fresh QuoteEvent element under poRoot, built through poRoot's
    ''' OwnerDocument. poRoot must therefore sit inside a document rather than be the XmlDocument
    ''' itself.
    ''' </summary>
    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)

        Dim oNode As System.Xml.XmlNode

        oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "QuoteEvent", "")
        ' Attaching the element first means a failing SaveAttribute call leaves a partly filled
        ' element in the tree.
        poRoot.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "SecurityID", Me.SecurityID, False)
        XMLUtil.SaveAttribute(oNode, "QuoteEventPx", Me.QuoteEventPx, False)
        XMLUtil.SaveAttribute(oNode, "QuoteMsgID", Me.QuoteMsgID, False)
        XMLUtil.SaveAttribute(oNode, "QuoteEventMatchID", Me.QuoteEventMatchID, False)
        XMLUtil.SaveAttribute(oNode, "QuoteEventExecID", Me.QuoteEventExecID, False)
        XMLUtil.SaveAttribute(oNode, "QuoteEventQty", Me.QuoteEventQty, False)
        XMLUtil.SaveAttribute(oNode, "QuoteEventType", Me.QuoteEventType, False)
        XMLUtil.SaveAttribute(oNode, "QuoteEventSide", Me.QuoteEventSide, False)
        XMLUtil.SaveAttribute(oNode, "QuoteEventLiquidityInd", Me.QuoteEventLiquidityInd, False)

    End Sub

End Class
