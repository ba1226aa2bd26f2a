''' <summary>
''' Holds minimum bid and offer sizes with a fast market flag, and writes all three as attributes of
''' a QuoteSizeRule element appended under the given parent.
''' </summary>
Public Class FIXQuoteSizeRule
    Public MinBidSize As String = ""
    Public MinOfferSize As String = ""
    Public FastMarketIndicator As String = ""

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)

        Dim oNode As System.Xml.XmlNode

        oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "QuoteSizeRule", "")
        poRoot.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "MinBidSize", Me.MinBidSize)
        XMLUtil.SaveAttribute(oNode, "MinOfferSize", Me.MinOfferSize)
        XMLUtil.SaveAttribute(oNode, "FastMarketIndicator", Me.FastMarketIndicator)

    End Sub

End Class
