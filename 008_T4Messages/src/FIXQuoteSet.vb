' Groups quote entries under one quote set ID and underlying, and writes them as a QuoteSet
' element whose children are the entries' own elements.
Option Strict Off

Public Class FIXQuoteSet
    Public QuoteSetID As String = ""
    Public TotQuoteEntries As String = ""
    Public UnderlyingSymbol As String = ""
    Public UnderlyingSecurityID As String = ""
    Public QuoteEntries As New List(Of FIXQuoteEntry)

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)

        Dim oNode As System.Xml.XmlNode

        oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "QuoteSet", "")
        poRoot.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "QuoteSetID", Me.QuoteSetID)
        ' TotQuoteEntries is written as assigned and is not derived from QuoteEntries.Count. It
        ' and the two underlying fields pass False as the third argument, while QuoteSetID does
        ' not.
        XMLUtil.SaveAttribute(oNode, "TotQuoteEntries", Me.TotQuoteEntries, False)
        XMLUtil.SaveAttribute(oNode, "UnderlyingSymbol", Me.UnderlyingSymbol, False)
        XMLUtil.SaveAttribute(oNode, "UnderlyingSecurityID", Me.UnderlyingSecurityID, False)

        For Each o As FIXQuoteEntry In Me.QuoteEntries
            o.AddMessageXML(oNode)
        Next

    End Sub

End Class
