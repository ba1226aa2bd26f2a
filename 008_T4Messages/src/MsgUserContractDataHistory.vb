''' <summary>
''' Carries the change history for one user's contract entry at a single ExpiryDate as a
''' UserContractDataHistory Misc message. Each HistoryItem records an update time, user, type, Data
''' and Deleted flag. IDs and each item's user and type go through the base short-string helpers,
''' Data uses BinaryWriter's length-prefixed string, and times travel as 8-byte ticks.
''' ParseMessageBytes must read the header, then the Int32 item count, then each item's fields, in
''' exactly the order BuildMessageBytes writes them.
''' </summary>
Public Class MsgUserContractDataHistory
  Inherits Message

  Private Const mciMessageVersion As Short = 1

  Public UserID As String
  Public UniqueID As String
  Public ExchangeID As String
  Public ContractID As String
  Public ExpiryDate As Integer
  Public Items As Generic.List(Of HistoryItem)

  Public Sub New()
    MyBase.New(MessageType.UserContractDataHistory, MessageCategory.Misc, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.UserContractDataHistory, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Protected Overrides Sub InitMessageData()
    UserID = ""
    UniqueID = ""
    ExchangeID = ""
    ContractID = ""
    Items = New Generic.List(Of HistoryItem)
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oStream As New System.IO.MemoryStream
    Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

    WriteShortString(oWriter, UserID)
    WriteShortString(oWriter, UniqueID)
    WriteShortString(oWriter, ExchangeID)
    WriteShortString(oWriter, ContractID)
    oWriter.Write(ExpiryDate)
    oWriter.Write(Items.Count)
    For Each loHistory As HistoryItem In Items
      ' Only ticks are sent, so the Date's Kind is lost. The reader gets an Unspecified Date with
      ' the same clock value.
      oWriter.Write(loHistory.UpdateTime.Ticks)
      ' The wire order is UpdateUser then UpdateType, the reverse of HistoryItem's field
      ' declaration order. The reader follows this order, not the class layout.
      Message.WriteShortString(oWriter, loHistory.UpdateUser)
      Message.WriteShortString(oWriter, loHistory.UpdateType)
      ' Data must not be Nothing, because BinaryWriter.Write(String) rejects a null string.
      oWriter.Write(loHistory.Data)
      WriteBoolean(oWriter, loHistory.Deleted)
    Next

    Return oStream.ToArray()
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim oStream As New System.IO.MemoryStream(pbData)
    Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)
    Dim iCount As Integer

    UserID = ReadShortString(oReader)
    UniqueID = ReadShortString(oReader)
    ExchangeID = ReadShortString(oReader)
    ContractID = ReadShortString(oReader)
    ExpiryDate = oReader.ReadInt32()
    ' Items is replaced before the count is read. If a read fails partway through, the list holds
    ' only the items parsed so far.
    Items = New Generic.List(Of HistoryItem)
    iCount = oReader.ReadInt32()
    For i As Integer = 0 To iCount - 1
      Dim loHistory As New HistoryItem
      ' New Date throws ArgumentOutOfRangeException if the stored ticks fall outside Date's range.
      loHistory.UpdateTime = New Date(oReader.ReadInt64())
      loHistory.UpdateUser = Message.ReadShortString(oReader)
      loHistory.UpdateType = Message.ReadShortString(oReader)
      loHistory.Data = oReader.ReadString()
      loHistory.Deleted = ReadBoolean(oReader)
      Items.Add(loHistory)
    Next
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oDocument As New System.Xml.XmlDocument
    Dim oNode As System.Xml.XmlNode

    'Create the root element
    oNode = oDocument.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
    oDocument.AppendChild(oNode)

    XMLUtil.SaveAttribute(oNode, "UserID", UserID)
    XMLUtil.SaveAttribute(oNode, "UniqueID", UniqueID)
    XMLUtil.SaveAttribute(oNode, "ExchangeID", ExchangeID)
    XMLUtil.SaveAttribute(oNode, "ContractID", ContractID)
    XMLUtil.SaveAttribute(oNode, "ExpiryDate", ExpiryDate.ToString)
    For Each loHistory As HistoryItem In Items
      Dim loNode As System.Xml.XmlNode = oNode.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "History", "")
      oNode.AppendChild(loNode)

      ' UpdateTime is rendered in the current culture's date format, unlike the
      ' culture-independent ticks in the binary form.
      XMLUtil.SaveAttribute(loNode, "UpdateTime", loHistory.UpdateTime.ToString)
      XMLUtil.SaveAttribute(loNode, "UpdateUser", loHistory.UpdateUser)
      XMLUtil.SaveAttribute(loNode, "UpdateType", loHistory.UpdateType)
      XMLUtil.SaveAttribute(loNode, "Data", loHistory.Data)
      XMLUtil.SaveAttribute(loNode, "Deleted", loHistory.Deleted)
    Next

    Return oNode.OuterXml
  End Function

  Public Class HistoryItem
    Public UpdateTime As Date
    Public UpdateType As String
    Public UpdateUser As String
    Public Data As String
    Public Deleted As Boolean
  End Class
End Class
