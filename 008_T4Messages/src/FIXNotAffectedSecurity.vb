''' <summary>
''' Wraps a single security ID and writes it as the only attribute of a NotAffectedSecurity element
''' appended under the given parent.
''' </summary>
Public Class FIXNotAffectedSecurity
    Public NotAffectedSecurityID As String = ""

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)

        Dim oNode As System.Xml.XmlNode

        oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "NotAffectedSecurity", "")
        poRoot.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "NotAffectedSecurityID", Me.NotAffectedSecurityID)

    End Sub

End Class
