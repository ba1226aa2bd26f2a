' Carries the reply to a login: the request sequence id, a one-character code, a text, and the
' list of permitted market types. The list travels as one comma-joined string in a 300-character
' slot after the 120-character text, so the body is 4 + 1 + 120 + 300 = 425 bytes.
' ParseMessageBytes splits that string back into the list, and BuildMessageXML writes each entry
' as its own child element.
Imports T4.Messages
Imports System.IO
Imports System.Xml
Imports System.Linq


    'Begin class definitions for MsgICEImpactLoginResponse

    Public Class MsgICEImpactLoginResponse
        Inherits MsgICEImpactMessageBase

        Public Sub New()
            MyBase.New(MessageType.ICEImpactLoginResponse, MessageCategory.Misc)
        End Sub

        Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
            MyBase.New(MessageType.ICEImpactLoginResponse, MessageCategory.Misc, piMessageVersion, pbData)
        End Sub

        Protected Overrides Sub InitMessageData()
            BaseInitMessageData()
            ' Code and Text are given no starting values, so they stay Nothing until they are set
            ' or parsed.
            Me.MarketTypesPermissioned = New ArrayList()
        End Sub


        Public RequestSeqID As Int32
        Public Code As String
        Public Text As String
        Public MarketTypesPermissioned As ArrayList


        Protected Overrides Function BuildMessageBytes() As Byte()

            Dim lMemoryStream As New MemoryStream()
            Dim lBinaryWriter As New BinaryWriter(lMemoryStream)


            EncodeIntegerValue(Me.RequestSeqID, lBinaryWriter)
            EncodeStringValue(Me.Code, 1, lBinaryWriter)
            EncodeStringValue(Me.Text, 120, lBinaryWriter)
            ' ToArray(GetType(String)) needs every list entry to be a String; any other type
            ' raises an InvalidCastException before anything is joined.
            EncodeStringValue(String.Join(",", CType(Me.MarketTypesPermissioned.ToArray(GetType(String)), String())), 300, lBinaryWriter)

            Return lMemoryStream.ToArray()

        End Function

        Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

            ' A new list is created so that the parse does not add to entries left from an earlier
            ' use of this instance.
            Me.MarketTypesPermissioned = New ArrayList()
            Me.RequestSeqID = DecodeIntegerValue(pbData, 0)
            Me.Code = DecodeStringValue(pbData, 4, 1)
            Me.Text = DecodeStringValue(pbData, 5, 120)
            Dim MarketTypesPermissionedCommaSeparatedString As String = DecodeStringValue(pbData, 125, 300)
            Me.MarketTypesPermissioned.Clear()
            ' Splitting "1,5" yields two entries. An empty decoded string still yields one empty
            ' entry, so a reply with no market types gives a list holding a single empty string.
            Me.MarketTypesPermissioned.AddRange(MarketTypesPermissionedCommaSeparatedString.Split(","c))

        End Sub

        Protected Overrides Function BuildMessageXML() As String
            Dim lXMLDoc As New XmlDocument()
            Dim lXMLMsg As XmlNode = lXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
            lXMLDoc.AppendChild(lXMLMsg)

            XMLUtil.SaveAttribute(lXMLMsg, "RequestSeqID", Me.RequestSeqID.ToString())
            XMLUtil.SaveAttribute(lXMLMsg, "Code", Me.Code)
            XMLUtil.SaveAttribute(lXMLMsg, "Text", Me.Text)
            ' The ids sit inside a MarketTypesPermissioned container, with one MarketTypeID
            ' element per entry and the value in its id attribute.
            Dim lXMLRptNode As XmlNode = lXMLDoc.CreateNode(XmlNodeType.Element, "MarketTypesPermissioned", "")
            lXMLMsg.AppendChild(lXMLRptNode)
            For Each MarketTypeID As String In Me.MarketTypesPermissioned
                Dim lXMLContainerNode As XmlNode = lXMLDoc.CreateNode(XmlNodeType.Element, "MarketTypeID", "")
                lXMLRptNode.AppendChild(lXMLContainerNode)
                XMLUtil.SaveAttribute(lXMLContainerNode, "id", MarketTypeID)
            Next


            Return lXMLMsg.OuterXml()

        End Function

    End Class

    ' End of class MsgICEImpactLoginResponse

