' Holds one allocation's four text values and writes them as an Alloc element appended under an
' XML node the caller supplies; the second constructor presets only AllocAccount.
Imports System.Xml


Public Class FIXAlloc

    Public AllocHandlInst As String = ""
    Public GiveUpClearingFirm As String = ""
    Public AllocAccount As String = ""
    Public AllocQty As String = ""

    Public Sub New()
        ' Nothing to do ...
    End Sub

    Public Sub New(ByVal psAllocAccount As String)
        Me.AllocAccount = psAllocAccount
    End Sub

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)

        Dim loXMLNode As Xml.XmlNode

        loXMLNode = poRoot.OwnerDocument.CreateNode(Xml.XmlNodeType.Element, "Alloc", "")
        poRoot.AppendChild(loXMLNode)

        ' AllocAccount is written first, ahead of its declaration order, and these calls use
        ' SaveAttribute's three-argument form.
        XMLUtil.SaveAttribute(loXMLNode, "AllocAccount", Me.AllocAccount)
        XMLUtil.SaveAttribute(loXMLNode, "AllocHandlInst", Me.AllocHandlInst)
        XMLUtil.SaveAttribute(loXMLNode, "GiveUpClearingFirm", Me.GiveUpClearingFirm)
        XMLUtil.SaveAttribute(loXMLNode, "AllocQty", Me.AllocQty)

    End Sub

End Class
