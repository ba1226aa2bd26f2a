''' <summary>
''' Identifies one party by ID, ID source and role, and writes them as a Party element under a
''' parent node.
''' </summary>
Public Class FIXParty
    Public PartyID As String = ""
    Public PartyIDSource As String = ""
    Public PartyRole As String = ""

    Public Sub New()
    End Sub

    ''' <summary>
    ''' PartyIDSource is not a parameter here, so it stays an empty string unless it is set
    ''' afterwards.
    ''' </summary>
    Public Sub New(ByVal psPartyID As String, ByVal psPartyRole As String)
        PartyID = psPartyID
        PartyRole = psPartyRole
    End Sub

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)

        Dim oNode As System.Xml.XmlNode

        oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Party", "")
        poRoot.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "PartyID", Me.PartyID)
        ' This is the only attribute in this class that is passed with False as the third
        ' argument.
        XMLUtil.SaveAttribute(oNode, "PartyIDSource", Me.PartyIDSource, False)
        XMLUtil.SaveAttribute(oNode, "PartyRole", Me.PartyRole)

    End Sub

End Class
