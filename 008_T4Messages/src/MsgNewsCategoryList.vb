' Carries a list of news category names plus a source identifier, with a version-aware parser.
' Categories are written as a count followed by each name through WriteShortString, then SourceID;
' data with message version 1 has no SourceID and parses to an empty one. BuildMessageXML emits
' one Category child element per name, with the count and SourceID as attributes of the root.
Imports T4.Messages
Public Class MsgNewsCategoryList
    Inherits Message

    Private Const mciMessageVersion As Short = 2

    Public Categories As Specialized.StringCollection
    Public SourceID As String

#Region " Construction/Init "
    Public Sub New()
        MyBase.New(MessageType.NewsCategoryList, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.NewsCategoryList, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    Protected Overrides Sub InitMessageData()
        Categories = New Specialized.StringCollection
    End Sub
#End Region

#Region " Serialization "

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMem As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oMem, System.Text.Encoding.UTF8)

        Dim psCategory As String
        oWriter.Write(Categories.Count)

        Dim oE As System.Collections.Specialized.StringEnumerator = Categories.GetEnumerator
        While oE.MoveNext
            psCategory = oE.Current
            ' A Nothing entry is written as an empty string, so it parses back as empty rather
            ' than Nothing.
            WriteShortString(oWriter, IfNull(psCategory, ""))
        End While

        WriteShortString(oWriter, SourceID)

        Return oMem.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMem As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oMem, System.Text.Encoding.UTF8)

        Dim psCategory As String
        Dim piCount As Integer

        ' Parsing starts from a new collection, so categories already present are discarded and
        ' references to the old collection no longer track the message.
        Categories = New Specialized.StringCollection

        piCount = oReader.ReadInt32
        For i As Integer = 0 To piCount - 1
            psCategory = ReadShortString(oReader)
            Categories.Add(psCategory)
        Next

        ' Versions above 1 carry SourceID after the categories; version 1 payloads end after them.
        If MessageVersion > 1 Then
            SourceID = ReadShortString(oReader)
        Else
            SourceID = ""
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New System.Xml.XmlDocument
        Dim oElem As System.Xml.XmlNode
        Dim oAttr As System.Xml.XmlNode

        oElem = oDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oElem)
        XMLUtil.SaveAttribute(oElem, "Count", Categories.Count.ToString)

        Dim psCategory As String
        Dim oE As System.Collections.Specialized.StringEnumerator = Categories.GetEnumerator
        While oE.MoveNext
            psCategory = oE.Current
            oAttr = oDoc.CreateNode(Xml.XmlNodeType.Element, "Category", "")
            ' Each name becomes its own Category element, so names with any characters go into
            ' attribute values rather than element names.
            XMLUtil.SaveAttribute(oAttr, "Category", psCategory)
            oElem.AppendChild(oAttr)
        End While

        XMLUtil.SaveAttribute(oElem, "SourceID", SourceID)

        Return oElem.OuterXml
    End Function
#End Region

End Class
