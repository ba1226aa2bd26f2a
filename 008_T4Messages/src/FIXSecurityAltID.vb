' Holds one alternate security identifier and its source, and writes them as a SecurityAltID
' element under a parent node. The element and its first attribute share the name SecurityAltID.
Option Strict Off

Public Class FIXSecurityAltID
    Public SecurityAltID As String = ""
    Public SecurityAltIDSource As String = ""

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)

        Dim oNode As System.Xml.XmlNode

        oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "SecurityAltID", "")
        poRoot.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "SecurityAltID", Me.SecurityAltID)
        XMLUtil.SaveAttribute(oNode, "SecurityAltIDSource", Me.SecurityAltIDSource)

    End Sub

End Class
