Imports System.Xml
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' MsgNtKNDelete
''' Initiator:	client
''' Security Token:	required
''' </summary>
''' <remarks>
''' </remarks>
Public Class MsgNtKNDelete : Inherits Message

#Region " Private Constants "

    Private Const mciMessageVersion As Short = 1

#End Region

#Region " Private Members "

    Public DataType As String
    Public Data As XmlNode

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New(MessageType.NtKNDelete, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, _
     ByVal pbData() As Byte)
        MyBase.New(MessageType.NtKNDelete, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, _
         True)
    End Sub

#End Region

#Region " Overridable Methods "

    Protected Overrides Sub InitMessageData()

    End Sub

    ''' <summary>
    ''' The body is always the two characters [], whatever DataType and Data hold.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Return System.Text.Encoding.UTF8.GetBytes("[]")

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim lsData As String = System.Text.Encoding.UTF8.GetString(pbData)

        ' Empty input or JSON array text leaves Data and DataType as they were; other text that
        ' is not XML makes LoadXml throw.
        If lsData <> "" AndAlso Not lsData.TrimStart().StartsWith("[") Then
            Dim loXmlDocument As XmlDocument = New XmlDocument()
            ' The root element must be the document's first child, since Data takes FirstChild.
            loXmlDocument.LoadXml(lsData)

            ' Move to the root level node.
            Data = loXmlDocument.FirstChild ' moves to <metaData>

            ' Each child is a row record with attributes as data values
            For Each loNode As XmlNode In Data.ChildNodes
                ' Rows without a Key are skipped; if several rows carry data_type, the last one
                ' wins.
                Dim lsKey As String = XMLUtil.GetAttribute(loNode, "Key", "")
                If lsKey = "data_type" Then
                    DataType = XMLUtil.GetAttribute(loNode, "Value", "")
                End If

            Next
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXmlDocument As New XmlDocument
        Dim loXmlNode As XmlNode = _
         loXmlDocument.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        loXmlDocument.AppendChild(loXmlNode)

        XMLUtil.SaveAttribute(loXmlNode, "DataType", DataType)
        If Not (Data Is Nothing) Then
            ' Data is copied in whole as the element's inner XML.
            loXmlNode.InnerXml = Data.OuterXml
        End If

        Return loXmlNode.OuterXml

    End Function

#End Region

End Class
