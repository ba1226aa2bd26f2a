''' <summary>
''' Carries one account's per-contract trading limits and margins as a versioned Message, currently
''' written at version 5. BuildMessageBytes always writes every field. ParseMessageBytes reads the
''' fixed leading fields, then reads each later field only if the incoming MessageVersion is high
''' enough, and fills defaults for fields that older senders lack. BuildMessageXML mirrors the
''' fields as attributes. The shared Assign merges an incoming update into an existing record unless
''' the update may edit margins.
''' </summary>
Public Class MsgAccountContract : Inherits Message

	Const mciMessageVersion As Short = 5
	'Version	Date		T4Ver	Change
	'1			4 Sep 2006	2.12	Replaces MsgAccountContractLimit
	'2			30 Mar 2007	2.170	Column Name Change, added MaxPosition & StrategyMaxPosition

	Public AccountID As String
	Public ExchangeID As String
	Public ContractID As String
	Public Enabled As Boolean
	Public MaxClipSize As Integer
	Public StrategyMaxClipSize As Integer
	Public MaxPosition As Integer
	Public StrategyMaxPosition As Integer
	Public Margin As Double
	Public StrategyMargin As Double
	Public TotalPitTrades As Integer
	Public StrategyTotalPitTrades As Integer
	Public MaxContractMargin As Double
	Public BlockExpiring As Integer
	Public EditMargin As Boolean

	Public Sub New()
		MyBase.New(MessageType.AccountContract, MessageCategory.Account, mciMessageVersion)
	End Sub

	''' <summary>
	''' Used when rebuilding a received message: the sender's version and payload go to Message with
	''' this class's current version.
	''' </summary>
	Public Sub New( _
	ByVal piMessageVersion As Short, _
	ByVal pbData() As Byte)

		MyBase.New(MessageType.AccountContract, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData)
	End Sub

	''' <summary>
	''' Only the three strings are reset; numeric and Boolean fields keep their earlier values or
	''' their type defaults.
	''' </summary>
	Protected Overrides Sub InitMessageData()

		AccountID = ""
		ExchangeID = ""
		ContractID = ""
	End Sub

	Protected Overrides Function BuildMessageBytes() As Byte()
		Dim loMemoryStream As New IO.MemoryStream
		Dim loWriter As New IO.BinaryWriter(loMemoryStream, Text.Encoding.UTF8)

		loWriter.Write(IfNull(AccountID, ""))
		loWriter.Write(IfNull(ExchangeID, ""))
		loWriter.Write(IfNull(ContractID, ""))
		' The order of these writes is the wire format and must match ParseMessageBytes; a new
		' field goes at the end and needs a version check on the read side.
		loWriter.Write(Enabled)
		loWriter.Write(MaxClipSize)
		loWriter.Write(StrategyMaxClipSize)
		loWriter.Write(MaxPosition)
		loWriter.Write(StrategyMaxPosition)
		loWriter.Write(Margin)
		loWriter.Write(StrategyMargin)
		loWriter.Write(TotalPitTrades)
		loWriter.Write(StrategyTotalPitTrades)
		loWriter.Write(MaxContractMargin)
		' Written at IntSize.Short and read back at the same size, so both sides must keep this
		' width.
		WriteInt(loWriter, BlockExpiring, IntSize.Short)
		WriteBoolean(loWriter, EditMargin)

		Return loMemoryStream.ToArray()
	End Function

	Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
		Dim loMemoryStream As New IO.MemoryStream(pbData)
		Dim loReader As New IO.BinaryReader(loMemoryStream, Text.Encoding.UTF8)

		AccountID = UCase(loReader.ReadString)
		ExchangeID = loReader.ReadString
		ContractID = loReader.ReadString
		Enabled = loReader.ReadBoolean()
		MaxClipSize = loReader.ReadInt32
		StrategyMaxClipSize = loReader.ReadInt32
		MaxPosition = loReader.ReadInt32
		StrategyMaxPosition = loReader.ReadInt32
		Margin = loReader.ReadDouble
		StrategyMargin = loReader.ReadDouble

		' Each test reads one group of fields that a later version added. For example, a version 3
		' payload reads the pit-trade counts and MaxContractMargin, then sets BlockExpiring to 0
		' and EditMargin to True.
		If MessageVersion > 1 Then
			' For version 1 payloads, both pit-trade counts are skipped and keep whatever values
			' they held.
			TotalPitTrades = loReader.ReadInt32
			StrategyTotalPitTrades = loReader.ReadInt32
		End If
		If MessageVersion > 2 Then
			MaxContractMargin = loReader.ReadDouble
		Else
			' Version 1 and 2 payloads carry no maximum contract margin and come out as -1.
			MaxContractMargin = -1
		End If
		If MessageVersion > 3 Then
			BlockExpiring = ReadInt(loReader, IntSize.Short)
		Else
			BlockExpiring = 0
		End If
		If MessageVersion > 4 Then
			EditMargin = ReadBoolean(loReader)
		Else
			' Payloads older than version 5 default EditMargin to True, which makes Assign take
			' such an update whole.
			EditMargin = True
		End If
	End Sub

	Protected Overrides Function BuildMessageXML() As String

		Dim loXmlDocument As New Xml.XmlDocument
		Dim loNode As Xml.XmlNode = loXmlDocument.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString(), "")
		loXmlDocument.AppendChild(loNode)
		XMLUtil.SaveAttribute(loNode, "AccountID", AccountID)
		XMLUtil.SaveAttribute(loNode, "ExchangeID", ExchangeID)
		XMLUtil.SaveAttribute(loNode, "ContractID", ContractID)
		XMLUtil.SaveAttribute(loNode, "MaxClipSize", MaxClipSize.ToString())
		XMLUtil.SaveAttribute(loNode, "StrategyMaxClipSize", StrategyMaxClipSize.ToString())
		XMLUtil.SaveAttribute(loNode, "MaxPosition", MaxPosition.ToString())
		XMLUtil.SaveAttribute(loNode, "StrategyMaxPosition", StrategyMaxPosition.ToString())
		XMLUtil.SaveAttribute(loNode, "Margin", Margin.ToString())
		XMLUtil.SaveAttribute(loNode, "StrategyMargin", StrategyMargin.ToString())
		XMLUtil.SaveAttribute(loNode, "Enabled", Enabled.ToString())
		XMLUtil.SaveAttribute(loNode, "TotalPitTrades", TotalPitTrades.ToString())
		XMLUtil.SaveAttribute(loNode, "StrategyTotalPitTrades", StrategyTotalPitTrades.ToString())
		XMLUtil.SaveAttribute(loNode, "MaxContractMargin", MaxContractMargin.ToString())
		XMLUtil.SaveAttribute(loNode, "BlockExpiring", BlockExpiring.ToString())
		XMLUtil.SaveAttribute(loNode, "EditMargin", EditMargin.ToString())

		Return loNode.OuterXml
	End Function

	''' <summary>
	''' If poNew.EditMargin is True, poNew is returned and poExisting is left alone. Otherwise the
	''' limits, flags and counters are copied onto poExisting, which is returned, while its
	''' AccountID, Margin, StrategyMargin and EditMargin stay as they were. For example, an update
	''' with EditMargin False and Margin 500 leaves an existing Margin of 300 at 300.
	''' </summary>
	Public Shared Function Assign(ByVal poNew As MsgAccountContract, ByVal poExisting As MsgAccountContract) As MsgAccountContract
		If poNew.EditMargin = True Then
			Assign = poNew
		Else
			poExisting.ExchangeID = poNew.ExchangeID
			poExisting.ContractID = poNew.ContractID
			poExisting.MaxClipSize = poNew.MaxClipSize
			poExisting.StrategyMaxClipSize = poNew.StrategyMaxClipSize
			poExisting.MaxPosition = poNew.MaxPosition
			poExisting.StrategyMaxPosition = poNew.StrategyMaxPosition
			poExisting.Enabled = poNew.Enabled
			poExisting.TotalPitTrades = poNew.TotalPitTrades
			poExisting.StrategyTotalPitTrades = poNew.StrategyTotalPitTrades
			poExisting.MaxContractMargin = poNew.MaxContractMargin
			poExisting.BlockExpiring = poNew.BlockExpiring
			Assign = poExisting
		End If
	End Function

End Class
