''' <summary>
''' Carries one contract month as a DUMMYContractMonthData Depth message: exchange and contract IDs,
''' an integer ExpiryDate, a description, a last trading date, a Numerator/Denominator pair and a
''' tick timestamp. Outgoing instances use New() at version 1, and received ones pass their version
''' and payload to the base. The binary and XML forms list the same eight fields in the same order.
''' ParseMessageBytes must mirror BuildMessageBytes type for type.
''' </summary>
Public Class MsgDUMMYContractMonthData
	Inherits Message

	Private Const mciMessageVersion As Short = 1

	Public ExchangeID As String
	Public ContractID As String
	Public ExpiryDate As Integer
	Public Description As String
  Public LastTradingDate As Date
  Public Numerator As Integer
  Public Denominator As Integer
  Public Time As Long

	Public Sub New()
    MyBase.New(MessageType.DUMMYContractMonthData, MessageCategory.Depth, mciMessageVersion)
	End Sub

	Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.DUMMYContractMonthData, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
	End Sub

	''' <summary>
	''' ExpiryDate, LastTradingDate, Numerator and Denominator keep their type defaults, 0 and the
	''' zero Date, unless the caller sets them.
	''' </summary>
	Protected Overrides Sub InitMessageData()
		ExchangeID = ""
		ContractID = ""
		Description = ""
    Time = Now.Ticks
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim oStream As New System.IO.MemoryStream
		Dim oWriter As New System.IO.BinaryWriter(oStream, System.Text.Encoding.UTF8)

		oWriter.Write(IfNull(ExchangeID, ""))
		oWriter.Write(IfNull(ContractID, ""))
		oWriter.Write(ExpiryDate)
		oWriter.Write(IfNull(Description, ""))
		' The date travels only as its 8-byte tick count, so its Kind is dropped.
		' ParseMessageBytes rebuilds it with New Date(ticks).
		oWriter.Write(LastTradingDate.Ticks)
    oWriter.Write(Numerator)
    oWriter.Write(Denominator)
    oWriter.Write(Time)

		Return oStream.ToArray
	End Function

	Protected Overrides Sub ParseMessageBytes(pbData() As Byte)
		Dim oStream As New System.IO.MemoryStream(pbData)
		Dim oReader As New System.IO.BinaryReader(oStream, System.Text.Encoding.UTF8)

		ExchangeID = oReader.ReadString
		ContractID = oReader.ReadString
		ExpiryDate = oReader.ReadInt32
		Description = oReader.ReadString
		' New Date throws ArgumentOutOfRangeException if the stored ticks fall outside Date's
		' range.
		LastTradingDate = New Date(oReader.ReadInt64)
		Numerator = oReader.ReadInt32
		Denominator = oReader.ReadInt32
		Time = oReader.ReadInt64
	End Sub

	Protected Overrides Function BuildMessageXML() As String
		Dim oDocument As New System.Xml.XmlDocument
		Dim oNode As System.Xml.XmlNode

		'Create the root element
		oNode = oDocument.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString(), "")
		oDocument.AppendChild(oNode)

		XMLUtil.SaveAttribute(oNode, "ExchangeID", ExchangeID)
		XMLUtil.SaveAttribute(oNode, "ContractID", ContractID)
		XMLUtil.SaveAttribute(oNode, "ExpiryDate", ExpiryDate.ToString)
		XMLUtil.SaveAttribute(oNode, "Description", Description)
		' Date.ToString uses the current culture, so this attribute's text can differ between
		' machines, unlike the tick form in the binary payload.
		XMLUtil.SaveAttribute(oNode, "LastTradingDate", LastTradingDate.ToString)
    XMLUtil.SaveAttribute(oNode, "Numerator", Numerator.ToString)
    XMLUtil.SaveAttribute(oNode, "Denominator", Denominator.ToString)
    XMLUtil.SaveAttribute(oNode, "Time", Time.ToString)

		Return oNode.OuterXml
	End Function

End Class
