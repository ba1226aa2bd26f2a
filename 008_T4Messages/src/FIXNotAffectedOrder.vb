''' <summary>
''' Pairs an original client order ID with an order ID and writes both as attributes of a
''' NotAffectedOrder element appended under the given parent.
''' </summary>
Public Class FIXNotAffectedOrder
    Public NotAffOrigClOrdID As String = ""
    Public NotAffectedOrderID As String = ""

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)

        Dim oNode As System.Xml.XmlNode

        oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "NotAffectedOrder", "")
        poRoot.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "NotAffOrigClOrdID", Me.NotAffOrigClOrdID)
        XMLUtil.SaveAttribute(oNode, "NotAffectedOrderID", Me.NotAffectedOrderID)

    End Sub

End Class
