' Carries a list of order messages for one market and account, with a three-field header ahead of
' the list that MessageArray writes and reads. The header strings use BinaryWriter's
' length-prefixed form. There is no version check, so a reader must expect the header exactly as
' BuildMessageBytes writes it.
Imports T4

Public Class MsgOrderUpdateMulti
  Inherits MessageArray

  Public MarketID As String
  Public AccountID As String
  Public Historical As Boolean

  Public Sub New()
    MyBase.New(MessageType.OrderUpdateMulti, MessageCategory.Order)
  End Sub
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OrderUpdateMulti, MessageCategory.Order, piMessageVersion, pbData)
  End Sub
  ''' <summary>
  ''' Empty strings keep BinaryWriter.Write(String) from receiving Nothing, and IfNull in
  ''' BuildMessageBytes covers later assignments of Nothing.
  ''' </summary>
  Protected Overrides Sub InitMessageData()

    MyBase.BaseInitMessageData()
    Me.MarketID = ""
    Me.AccountID = ""
    Me.Historical = False
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim moMemoryStream As System.IO.MemoryStream = New System.IO.MemoryStream()
    Dim moWriter As System.IO.BinaryWriter = New System.IO.BinaryWriter(moMemoryStream, System.Text.Encoding.UTF8)

    ' Header first, then the list. ParseMessageBytes must consume the header before handing the
    ' rest of the stream to MyBase.BaseParseMessageBytes.
    moWriter.Write(IfNull(Me.MarketID, ""))
    moWriter.Write(IfNull(Me.AccountID, ""))
    moWriter.Write(Me.Historical)
    MyBase.BaseBuildMessageBytes(moWriter)

    Return moMemoryStream.ToArray()
  End Function
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim moMemoryStream As System.IO.MemoryStream = New System.IO.MemoryStream(pbData)
    Dim moReader As System.IO.BinaryReader = New System.IO.BinaryReader(moMemoryStream, System.Text.Encoding.UTF8)

    Me.MarketID = moReader.ReadString
    ' Upper-cased only on read, so an AccountID sent as "abc12" arrives as "ABC12".
    Me.AccountID = UCase(moReader.ReadString)
    Me.Historical = moReader.ReadBoolean
    MyBase.BaseParseMessageBytes(moReader)

  End Sub
  Protected Overrides Function BuildMessageXML() As String
    Dim oDoc As System.Xml.XmlDocument
    Dim oNode As System.Xml.XmlNode

    oDoc = New System.Xml.XmlDocument()

    oNode = oDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
    oDoc.AppendChild(oNode)

    XMLUtil.SaveAttribute(oNode, "MarketID", Me.MarketID)
    XMLUtil.SaveAttribute(oNode, "AccountID", Me.AccountID)
    XMLUtil.SaveAttribute(oNode, "Historical", Me.Historical.ToString)

    ' List entries go onto the same root node, after the header attributes.
    MyBase.ListToXML(oNode)

    Return oNode.OuterXml
  End Function

End Class
