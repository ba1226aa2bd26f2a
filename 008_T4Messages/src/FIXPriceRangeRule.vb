''' <summary>
''' Holds one price range rule as preformatted strings: an ID, a product complex, the start and end
''' of the range, and a value and percentage. It writes them as attributes of a PriceRangeRule
''' element under the given parent.
''' </summary>
Public Class FIXPriceRangeRule
    Public PriceRangeRuleID As String = ""
    Public PriceRangeProductComplex As String = ""
    Public StartPriceRange As String = ""
    Public EndPriceRange As String = ""
    Public PriceRangeValue As String = ""
    Public PriceRangePercentage As String = ""

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)

        Dim oNode As System.Xml.XmlNode

        ' Values are written as text, without parsing the numbers or comparing the start of the
        ' range to its end.
        oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "PriceRangeRule", "")
        poRoot.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "PriceRangeRuleID", Me.PriceRangeRuleID)
        XMLUtil.SaveAttribute(oNode, "PriceRangeProductComplex", Me.PriceRangeProductComplex)
        XMLUtil.SaveAttribute(oNode, "StartPriceRange", Me.StartPriceRange)
        XMLUtil.SaveAttribute(oNode, "EndPriceRange", Me.EndPriceRange)
        XMLUtil.SaveAttribute(oNode, "PriceRangeValue", Me.PriceRangeValue)
        XMLUtil.SaveAttribute(oNode, "PriceRangePercentage", Me.PriceRangePercentage)

    End Sub

End Class
