''' <summary>
''' Holds per-contract data keyed by user as a UserContractData Misc message: user, unique, exchange
''' and contract IDs, plus a list of Expiry entries. Each Expiry has an integer date, a Data string
''' and a Deleted flag. The four IDs use the base WriteShortString/ReadShortString helpers, while
''' each entry's Data uses BinaryWriter's own length-prefixed string, so the two string forms must
''' not be swapped. ParseMessageBytes rebuilds Expiries in payload order, and BuildMessageXML emits
''' one Expiry child per entry.
''' </summary>
Public Class MsgUserContractData
	Inherits Message

	Private Const mciMessageVersion As Short = 1

	Public UserID As String
	Public UniqueID As String
	Public ExchangeID As String
	Public ContractID As String
	Public Expiries As Generic.List(Of Expiry)

	Public Sub New()
		MyBase.New(MessageType.UserContractData, MessageCategory.Misc, mciMessageVersion)
	End Sub

	Public Sub New(piMessageVersion As Short, pbData() As Byte)
		MyBase.New(MessageType.UserContractData, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub

	Protected Overrides Sub InitMessageData()
		UserID = ""
		UniqueID = ""
		ExchangeID = ""
		ContractID = ""
    Expiries = New Generic.List(Of Expiry)
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oStream As New System.IO.MemoryStream
		Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

		WriteShortString(oWriter, UserID)
		WriteShortString(oWriter, UniqueID)
		WriteShortString(oWriter, ExchangeID)
		WriteShortString(oWriter, ContractID)
    ' The Int32 count comes before the entries so ParseMessageBytes knows how many to read. A
    ' count of 0 yields an empty list.
    oWriter.Write(Expiries.Count)
    For Each oExpiry As Expiry In Expiries
      oWriter.Write(oExpiry.ExpiryDate)
      ' Data must not be Nothing, because BinaryWriter.Write(String) rejects a null string.
      oWriter.Write(oExpiry.Data)
      WriteBoolean(oWriter, oExpiry.Deleted)
    Next

    Return oStream.ToArray()
  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
    Dim oStream As New System.IO.MemoryStream(pbData)
    Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

    ' A fresh list drops any entries left from InitMessageData or an earlier parse.
    Expiries = New Generic.List(Of Expiry)
    UserID = ReadShortString(oReader)
    UniqueID = ReadShortString(oReader)
    ExchangeID = ReadShortString(oReader)
    ContractID = ReadShortString(oReader)
    Dim liCount As Integer = oReader.ReadInt32
    For liIndex As Integer = 0 To liCount - 1
      Dim loExpiry As New Expiry
      loExpiry.ExpiryDate = oReader.ReadInt32
      loExpiry.Data = oReader.ReadString
      ' The Deleted flag is read with the base ReadBoolean, matching WriteBoolean on the build
      ' side, not BinaryReader's own ReadBoolean.
      loExpiry.Deleted = ReadBoolean(oReader)
      Expiries.Add(loExpiry)
    Next liIndex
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
    ' No count attribute is written; the number of Expiry children stands for the count.
    For Each loExpiry As MsgUserContractData.Expiry In Expiries
      Dim loExpiryNode As System.Xml.XmlNode = oDocument.CreateNode(System.Xml.XmlNodeType.Element, "Expiry", "")
      oNode.AppendChild(loExpiryNode)
      XMLUtil.SaveAttribute(loExpiryNode, "ExpiryDate", loExpiry.ExpiryDate)
      XMLUtil.SaveAttribute(loExpiryNode, "Data", loExpiry.Data)
      XMLUtil.SaveAttribute(loExpiryNode, "Deleted", loExpiry.Deleted)
    Next

    Return oNode.OuterXml
  End Function

  Public Class Expiry
    Public ExpiryDate As Integer
    Public Data As String
    Public Deleted As Boolean
  End Class
End Class
