' Writes a strike low limit and a gradation as a Strike element under the given parent node.
Option Strict Off

Public Class FIXStrike
    ''' <summary>
    ''' These two fields have no initializer, so each is Nothing until it is assigned.
    ''' </summary>
    Public StrikeLowLimit As String
    Public StrikeGradation As String

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)

        Dim oNode As System.Xml.XmlNode

        oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Strike", "")
        poRoot.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "StrikeLowLimit", Me.StrikeLowLimit)
        XMLUtil.SaveAttribute(oNode, "StrikeGradation", Me.StrikeGradation)


    End Sub

End Class
