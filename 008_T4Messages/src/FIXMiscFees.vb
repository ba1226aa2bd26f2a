''' <summary>
''' Carries one miscellaneous fee as four strings and writes it as a MiscFees element nested under a
''' given parent node.
''' </summary>
Public Class FIXMiscFees
    Public MiscFeeAmt As String = ""
    Public MiscFeeCurr As String = ""
    Public MiscFeeType As String = ""
    Public MiscFeeBasis As String = ""

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies the four values in parameter order. The parameterless overload leaves all four as
    ''' empty strings.
    ''' </summary>
    Public Sub New(ByVal psMiscFeeAmt As String, ByVal psMiscFeeCurr As String, ByVal psMiscFeeType As String, ByVal psMiscFeeBasis As String)
        MiscFeeAmt = psMiscFeeAmt
        MiscFeeCurr = psMiscFeeCurr
        MiscFeeType = psMiscFeeType
        MiscFeeBasis = psMiscFeeBasis
    End Sub

    Public Sub AddMessageXML(ByVal poRoot As System.Xml.XmlNode)

        Dim oNode As System.Xml.XmlNode

        ' Created through poRoot's owning document so it can be appended to poRoot. The attributes
        ' follow in amount, currency, type, basis order.
        oNode = poRoot.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "MiscFees", "")
        poRoot.AppendChild(oNode)

        XMLUtil.SaveAttribute(oNode, "MiscFeeAmt", Me.MiscFeeAmt)
        XMLUtil.SaveAttribute(oNode, "MiscFeeCurr", Me.MiscFeeCurr)
        XMLUtil.SaveAttribute(oNode, "MiscFeeType", Me.MiscFeeType)
        XMLUtil.SaveAttribute(oNode, "MiscFeeBasis", Me.MiscFeeBasis)

    End Sub

End Class
