' Two miscellaneous messages whose received payload is UTF-8 XML text with child elements that
' carry Key and Value attributes. Parsing maps that text onto fields, but building the binary
' payload always emits the text "[]" whatever the fields hold. Because ParseMessageBytes skips any
' text that is empty or starts with "[", a payload built here parses back without changing
' anything. BuildMessageXML renders the current fields as a new element for display.
Imports System.Xml

Public Class MsgNtKNStatus
    Inherits Message

    Private Const mciMessageVersion As Short = 1   'Version

    Public DataType As String
    Public LoginID As String
    Public Status As String
    Public Enabled As String
    Public Protocol As String
    Public Feeds As Specialized.StringCollection

#Region "Message Body"

    'Create Msg
    Public Sub New()
        MyBase.New(MessageType.NtKNStatus, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte) 'Read Msg

        MyBase.New(MessageType.NtKNStatus, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    Protected Overrides Sub InitMessageData()
        'Init Msg Variables
        DataType = "STATUS_DATA"
        ' DataType starts at STATUS_DATA, while LoginID, Status, Enabled and Protocol start as
        ' Nothing until a parse sets them.
        Feeds = New Specialized.StringCollection
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsgBuf As String
        Dim lbBuf() As Byte


        ' The payload ignores every field; UTF-8 encodes "[]" as two bytes.
        lsgBuf = "[]"

        lbBuf = System.Text.Encoding.UTF8.GetBytes(lsgBuf)
        Return lbBuf
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim lsData As String
        ' Feeds is reset before parsing so entries from an earlier parse do not linger. With empty
        ' or JSON array data the list stays empty while the other fields keep their values.
        Feeds = New Specialized.StringCollection
        lsData = System.Text.Encoding.UTF8.GetString(pbData)

        ' Leading whitespace is trimmed only for this check, so "  [1]" is skipped too; any other
        ' non-empty text must be well-formed XML or LoadXml throws XmlException.
        If Not lsData = "" AndAlso Not lsData.TrimStart().StartsWith("[") Then
            Dim lxdDocument As XmlDocument
            Dim lxnBase As XmlNode
            Dim lxnData As XmlNode
            Dim lxnFeed As XmlNode

            lxdDocument = New XmlDocument()
            ' With no resolver set, LoadXml does not fetch external DTDs or entities that the text
            ' references.
            lxdDocument.XmlResolver = Nothing
            lxdDocument.LoadXml(lsData)

            lxnBase = lxdDocument.FirstChild ' this will be "NtKNStatus"
            For Each lxnData In lxnBase.ChildNodes
                ' Children are matched by their Key attribute, and unknown or missing keys are
                ' ignored; a missing Value yields an empty string. For example, a child with Key
                ' "status" and Value "up" sets Status to "up".
                Select Case XMLUtil.GetAttribute(lxnData, "Key", "")
                    Case "data_type"
                        DataType = XMLUtil.GetAttribute(lxnData, "Value", "")
                    Case "loginID"
                        LoginID = XMLUtil.GetAttribute(lxnData, "Value", "")
                    Case "status"
                        Status = XMLUtil.GetAttribute(lxnData, "Value", "")
                    Case "enabled"
                        Enabled = XMLUtil.GetAttribute(lxnData, "Value", "")
                    Case "protocol"
                        Protocol = XMLUtil.GetAttribute(lxnData, "Value", "")
                    Case "feeds"
                        ' Feed entries are the Value attributes of the feeds child's own children,
                        ' appended in document order.
                        For Each lxnFeed In lxnData.ChildNodes
                            Feeds.Add(XMLUtil.GetAttribute(lxnFeed, "Value", ""))
                        Next
                End Select
            Next

        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        'Build Message contents into XML
        Dim lxdDoc As New XmlDocument()
        Dim lts As String
        Dim lxnBase As XmlNode = lxdDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxdDoc.AppendChild(lxnBase)

        'Write Msg Values here, else the XML returned with have base data only.
        XMLUtil.SaveAttribute(lxnBase, "DataType", DataType)
        XMLUtil.SaveAttribute(lxnBase, "LoginID", LoginID)
        XMLUtil.SaveAttribute(lxnBase, "Status", Status)
        XMLUtil.SaveAttribute(lxnBase, "Enabled", Enabled)
        XMLUtil.SaveAttribute(lxnBase, "Protocol", Protocol)
        ' Feeds are written as Feed child elements with the text as inner text, not in the
        ' Key/Value form that ParseMessageBytes reads.
        For Each lts In Feeds
            Dim lxn As XmlNode
            lxn = lxdDoc.CreateNode(XmlNodeType.Element, "Feed", "")
            lxnBase.AppendChild(lxn)
            lxn.InnerText = lts
        Next

        Return lxnBase.OuterXml
    End Function

#End Region

End Class

''' <summary>
''' Keeps the whole parsed root node in Data and extracts only data_type from it.
''' </summary>
Public Class MsgNtKNUpdate
    Inherits Message

    Private Const mciMessageVersion As Short = 1   'Version
    Public DataType As String
    Public Data As XmlNode
#Region "Message Body"

    'Create Msg
    Public Sub New()
        MyBase.New(MessageType.NtKNUpdate, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte) 'Read Msg

        MyBase.New(MessageType.NtKNUpdate, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    Protected Overrides Sub InitMessageData()
        'Init Msg Variables
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim lsgBuf As String
        Dim lbBuf() As Byte


        lsgBuf = "[]"

        lbBuf = System.Text.Encoding.UTF8.GetBytes(lsgBuf)
        Return lbBuf
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim lsData As String

        lsData = System.Text.Encoding.UTF8.GetString(pbData)

        If Not lsData = "" AndAlso Not lsData.TrimStart().StartsWith("[") Then
            Dim lxdDocument As XmlDocument
            Dim lxnData As XmlNode

            lxdDocument = New XmlDocument()
            lxdDocument.XmlResolver = Nothing
            lxdDocument.LoadXml(lsData)

            ' Data holds the parsed document's first node, so its children stay reachable after
            ' parsing; on empty or "[" input Data keeps its previous value.
            Data = lxdDocument.FirstChild
            For Each lxnData In Data.ChildNodes
                Select Case XMLUtil.GetAttribute(lxnData, "Key", "")
                    Case "data_type"
                        DataType = XMLUtil.GetAttribute(lxnData, "Value", "")

                End Select
            Next

        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        'Build Message contents into XML
        Dim lxdDoc As New XmlDocument()
        Dim lxnBase As XmlNode = lxdDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxdDoc.AppendChild(lxnBase)

        'Write Msg Values here, else the XML returned with have base data only.
        XMLUtil.SaveAttribute(lxnBase, "DataType", DataType)
        If Not Data Is Nothing Then
            ' The received root's markup is parsed again and nested under the new element, after
            ' the DataType attribute.
            lxnBase.InnerXml = Data.OuterXml
        End If

        Return lxnBase.OuterXml
    End Function

#End Region

End Class
