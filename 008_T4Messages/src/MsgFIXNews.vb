' Carries a news message and converts it to and from tag=value bytes and to XML. The message holds
' a headline, an urgency, a user name, an original time and any number of text lines. For each
' version it knows, BuildMessageBytes writes a version-specific header, then the line count as tag
' 33 and one tag 58 per line. ParseTag accepts the tags of all those versions, so one parser reads
' each layout.
Imports System
Imports System.Xml
Imports System.Collections.Specialized
Imports System.Text
Public Class MsgFIXNews
  Inherits MsgFIXBase
  Public Headline As String
  Public Urgency As String
  Public Username As String
  Public Text As StringCollection
  Public OrigTime As String

  Public Sub New()
    MyBase.New(MessageType.FIXNews, MessageCategory.Misc)
  End Sub
  Public Sub New(ByVal piMessageVersion As Int16, _
                 ByVal pbData() As Byte)
    MyBase.New(MessageType.FIXNews, MessageCategory.Misc, _
               piMessageVersion, pbData)
  End Sub
  Protected Overrides Sub InitMessageData()
    BaseInitMessageData()
    Text = New StringCollection
    Headline = ""
    Urgency = ""
    Username = ""
    OrigTime = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sb As New StringBuilder
    Dim str As String

    sb.Append(MyBase.BaseBuildMessage())

    ' Versions 2, 3, 4 and 8 differ in which header tags they write. Version 3 writes the headline
    ' under tag 147 instead of 148, and any other version gets only the base message.
    Select Case MessageVersion
      Case 2
        AddTag(sb, "148", Headline, False)
        AddTag(sb, "61", Urgency, False)
        AddTag(sb, "553", Username, False)
        AddTag(sb, "33", CStr(Text.Count), False)
        For Each str In Text
          AddTag(sb, "58", str, False)
        Next str
      Case 3
        AddTag(sb, "147", Headline, False)
        AddTag(sb, "33", CStr(Text.Count), False)
        For Each str In Text
          AddTag(sb, "58", str, False)
        Next str
      Case 4
        AddTag(sb, "148", Headline, False)
        AddTag(sb, "33", CStr(Text.Count), False)
        For Each str In Text
          AddTag(sb, "58", str, False)
        Next str
      Case 8
        AddTag(sb, "42", OrigTime, True)
        AddTag(sb, "61", Urgency, True)
        AddTag(sb, "148", Headline, False)
        AddTag(sb, "553", Username, True)
        AddTag(sb, "33", CStr(Text.Count), False)
        For Each str In Text
          AddTag(sb, "58", str, False)
        Next
    End Select

    Return Encoding.ASCII.GetBytes(sb.ToString)
  End Function

  Protected Overrides Function ParseTag(ByVal piTag As Integer, _
                                        ByVal psValue As String) As Boolean
    ' Guards against Text being Nothing so the Add calls below cannot fail.
    If Text Is Nothing Then
      Text = New StringCollection
    End If
    Select Case piTag
      Case 148
        Headline = psValue
      Case 147
        Headline = psValue
      Case 61
        Urgency = psValue
      Case 553
        Username = psValue
      ' The line count is not kept. BuildMessageBytes derives it from Text.Count.
      Case 33
      Case 58
        Text.Add(psValue)
      ' Tag 30355 is treated as one more text line and is kept in arrival order together with the
      ' tag 58 lines.
      Case 30355
        Text.Add(psValue)
      Case 42
        OrigTime = psValue
      ' Tag 30354 is accepted and discarded, so the function still returns True for it.
      Case 30354
      Case Else
        Return False
    End Select
    Return True
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim doc As New XmlDocument
    Dim Node As XmlNode
    Dim XmlText As XmlNode
    Dim strText As String

    Node = doc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    doc.AppendChild(Node)
    SaveBaseAttributes(Node)
    XMLUtil.SaveAttribute(Node, "Headline", Headline, False)
    XMLUtil.SaveAttribute(Node, "Urgency", Urgency, False)
    XMLUtil.SaveAttribute(Node, "Username", Username, False)
    XMLUtil.SaveAttribute(Node, "OrigTime", OrigTime, False)
    ' Each text line becomes its own Text child element, with the line stored in a Text attribute,
    ' and the lines keep the order of the collection.
    For Each strText In Text
      XmlText = doc.CreateNode(XmlNodeType.Element, "Text", "")
      Node.AppendChild(XmlText)
      XMLUtil.SaveAttribute(XmlText, "Text", strText)
    Next
    Return Node.OuterXml
  End Function
End Class
