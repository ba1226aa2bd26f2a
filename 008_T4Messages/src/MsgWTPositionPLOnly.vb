''' <summary>
''' Holds four string fields and encodes them in the order IDLookup, DescriptionLookup, PL,
''' ThrottleThreshold, joined by © and followed by m_sTerminator, as UTF-16 little-endian through
''' Encoding.Unicode. The value constructor fixes ThrottleThreshold at "0". With ID "7", an empty
''' description and PL "-12", the text before the terminator is 7©©-12©0, eight characters or 16
''' bytes. The parameterless constructor calls InitMessageData instead, which gives empty lookups
''' and "0" for PL and ThrottleThreshold. BuildMessageXML writes the same four values as attributes.
''' </summary>
Public Class MsgWTPositionPLOnly
  Inherits WTMessage
  Private Const mciMessageVersion As Short = 2

  Public IDLookup As String
  Public DescriptionLookup As String
  Public PL As String
  Public ThrottleThreshold As String

  Public Sub New()
    MyBase.New(MessageType.WTPositionPLOnly, mciMessageVersion)
    InitMessageData()
  End Sub

  Public Sub New(sID As String, sDescription As String, sPL As String)
    MyBase.New(MessageType.WTPositionPLOnly, mciMessageVersion)
    IDLookup = sID
    DescriptionLookup = sDescription
    PL = sPL
    ThrottleThreshold = "0"
  End Sub

  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.WTPositionPLOnly, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    IDLookup = ""
    DescriptionLookup = ""
    PL = "0"
    ThrottleThreshold = "0"
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sb As New System.Text.StringBuilder
    sb.Append(IDLookup) : sb.Append("©")
    sb.Append(DescriptionLookup) : sb.Append("©")
    sb.Append(PL) : sb.Append("©")
    sb.Append(ThrottleThreshold) : sb.Append(m_sTerminator)
    Return System.Text.Encoding.Unicode.GetBytes(sb.ToString)
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim oNewDoc As New System.Xml.XmlDocument
    Dim oNewNode As System.Xml.XmlNode = oNewDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    oNewDoc.AppendChild(oNewNode)

    XMLUtil.SaveAttribute(oNewNode, "IDLookup", IDLookup)
    XMLUtil.SaveAttribute(oNewNode, "DescriptionLookup", DescriptionLookup)
    XMLUtil.SaveAttribute(oNewNode, "PL", PL)
    XMLUtil.SaveAttribute(oNewNode, "ThrottleThreshold", ThrottleThreshold)

    Return oNewNode.OuterXml
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub
End Class
