''' <summary>
''' Holds six string fields, with PL, AvailableCash and Net defaulting to "0". BuildMessageBytes
''' joins the values in the order IDLookup, DescriptionLookup, Status, PL, AvailableCash, Net, with
''' a © between each and m_sTerminator after the last, then encodes the text as UTF-16 little-endian
''' through Encoding.Unicode. For ID "A1", description "X", empty status, PL "5", cash "0" and net
''' "5", the text before the terminator is A1©X©©5©0©5, eleven characters or 22 bytes. The value
''' constructor sets the fields directly; the parameterless one calls InitMessageData for the
''' defaults.
''' </summary>
Public Class MsgWTAccountDetails
  Inherits WTMessage
  Private Const mciMessageVersion As Short = 2

  Public IDLookup As String
  Public DescriptionLookup As String
  Public Status As String
  Public PL As String
  Public AvailableCash As String
  Public Net As String

  Public Sub New()
    MyBase.New(MessageType.WTAccountDetails, mciMessageVersion)
    InitMessageData()
  End Sub

  Public Sub New(sID As String, sDescription As String, sStatus As String, sPL As String, sAvailCash As String, sNet As String)
    MyBase.New(MessageType.WTAccountDetails, mciMessageVersion)
    IDLookup = sID
    DescriptionLookup = sDescription
    Status = sStatus
    PL = sPL
    AvailableCash = sAvailCash
    Net = sNet
  End Sub

  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.WTAccountDetails, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    IDLookup = ""
    DescriptionLookup = ""
    Status = ""
    PL = "0"
    AvailableCash = "0"
    Net = "0"
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sb As New System.Text.StringBuilder
    sb.Append(IDLookup) : sb.Append("©")
    sb.Append(DescriptionLookup) : sb.Append("©")
    sb.Append(Status) : sb.Append("©")
    sb.Append(PL) : sb.Append("©")
    sb.Append(AvailableCash) : sb.Append("©")
    sb.Append(Net) : sb.Append(m_sTerminator)
    Return System.Text.Encoding.Unicode.GetBytes(sb.ToString)
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim oNewDoc As New System.Xml.XmlDocument
    Dim oNewNode As System.Xml.XmlNode = oNewDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    oNewDoc.AppendChild(oNewNode)

    XMLUtil.SaveAttribute(oNewNode, "IDLookup", IDLookup)
    XMLUtil.SaveAttribute(oNewNode, "DescriptionLookup", DescriptionLookup)
    XMLUtil.SaveAttribute(oNewNode, "Status", Status)
    XMLUtil.SaveAttribute(oNewNode, "PL", PL)
    XMLUtil.SaveAttribute(oNewNode, "AvailableCash", AvailableCash)
    XMLUtil.SaveAttribute(oNewNode, "Net", Net)

    Return oNewNode.OuterXml
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub
End Class
