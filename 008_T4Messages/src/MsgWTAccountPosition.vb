''' <summary>
''' Holds nine string fields and turns them into ©-separated text that ends with m_sTerminator,
''' encoded as UTF-16 little-endian through Encoding.Unicode. The order is IDLookup,
''' DescriptionLookup, Net, PL, Buys, Sells, WorkingBuys, WorkingSells, ThrottleThreshold. This puts
''' WorkingBuys before WorkingSells, although the value constructor and the XML take them the other
''' way round. The text is positional, so a reader must follow this exact order. The value
''' constructor sets ThrottleThreshold to "0". The parameterless one calls InitMessageData, which
''' sets the two lookups to empty and the seven other fields to "0".
''' </summary>
Public Class MsgWTAccountPosition
  Inherits WTMessage
  Private Const mciMessageVersion As Short = 2

  Public IDLookup As String
  Public DescriptionLookup As String
  Public Net As String
  Public PL As String
  Public Buys As String
  Public Sells As String
  Public WorkingSells As String
  Public WorkingBuys As String
  Public ThrottleThreshold As String

  Public Sub New()
    MyBase.New(MessageType.WTAccountPosition, mciMessageVersion)
    InitMessageData()
  End Sub

  Public Sub New(sID As String, sDescription As String, sNet As String, sPL As String, sBuys As String, sSells As String, sWorkingSells As String, sWorkingBuys As String)
    MyBase.New(MessageType.WTAccountPosition, mciMessageVersion)
    IDLookup = sID
    DescriptionLookup = sDescription
    Net = sNet
    PL = sPL
    Buys = sBuys
    Sells = sSells
    WorkingSells = sWorkingSells
    WorkingBuys = sWorkingBuys
    ThrottleThreshold = "0"
  End Sub

  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.WTAccountPosition, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    IDLookup = ""
    DescriptionLookup = ""
    Net = "0"
    PL = "0"
    Buys = "0"
    Sells = "0"
    WorkingSells = "0"
    WorkingBuys = "0"
    ThrottleThreshold = "0"
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim sb As New System.Text.StringBuilder
    sb.Append(IDLookup) : sb.Append("©")
    sb.Append(DescriptionLookup) : sb.Append("©")
    sb.Append(Net) : sb.Append("©")
    sb.Append(PL) : sb.Append("©")
    sb.Append(Buys) : sb.Append("©")
    sb.Append(Sells) : sb.Append("©")
    sb.Append(WorkingBuys) : sb.Append("©")
    sb.Append(WorkingSells) : sb.Append("©")
    sb.Append(ThrottleThreshold) : sb.Append(m_sTerminator)
    Return System.Text.Encoding.Unicode.GetBytes(sb.ToString)
  End Function

  Protected Overrides Function BuildMessageXML() As String
    Dim oNewDoc As New System.Xml.XmlDocument
    Dim oNewNode As System.Xml.XmlNode = oNewDoc.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
    oNewDoc.AppendChild(oNewNode)

    XMLUtil.SaveAttribute(oNewNode, "IDLookup", IDLookup)
    XMLUtil.SaveAttribute(oNewNode, "DescriptionLookup", DescriptionLookup)
    XMLUtil.SaveAttribute(oNewNode, "Net", Net)
    XMLUtil.SaveAttribute(oNewNode, "PL", PL)
    XMLUtil.SaveAttribute(oNewNode, "Buys", Buys)
    XMLUtil.SaveAttribute(oNewNode, "Sells", Sells)
    XMLUtil.SaveAttribute(oNewNode, "WorkingSells", WorkingSells)
    XMLUtil.SaveAttribute(oNewNode, "WorkingBuys", WorkingBuys)
    XMLUtil.SaveAttribute(oNewNode, "ThrottleThreshold", ThrottleThreshold)

    Return oNewNode.OuterXml
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Throw New Exception("Not implemented")
  End Sub
End Class
