' Carries the change history of a firm's data for one contract and expiry code. It holds the IDs,
' the expiry code and a list of history items, each with an update time, type, user, data string
' and deleted flag. The body writes the IDs, the expiry code, an Int32 item count and then each
' item, and ParseMessageBytes reads the same sequence and builds the list from the count. The XML
' view writes one History child element per item.
Imports System.IO
Imports System.Text
Imports T4.Messages.MessageType
Imports T4.Messages.MessageCategory
Imports System.Xml

Public Class MsgFirmContractDataHistory
	Inherits Message
	Private Const mciMessageVersion As Short = 1

	Public FirmID As String
	Public UniqueID As String
	Public ExchangeID As String
	Public ContractID As String
	Public ExpiryDate As Integer
	Public Items As List(Of HistoryItem)
	Public Class HistoryItem
		Public UpdateTime As Date
		Public UpdateType As String
		Public UpdateUser As String
		Public Data As String
		Public Deleted As Boolean
	End Class

    Public Sub New()
        MyBase.New(FirmContractDataHistory, Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(FirmContractDataHistory, Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        FirmID = ""
        UniqueID = ""
        ExchangeID = ""
        ContractID = ""
        ' Starting with an empty list lets the build methods loop over Items without a Nothing
        ' check.
        Items = New List(Of HistoryItem)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        ' Create the byte array for writing
        Dim lmsData As New MemoryStream
        ' Create the binary writer
        Dim lbwData As New BinaryWriter(lmsData, Encoding.UTF8)

        ' Write out data
        WriteShortString(lbwData, FirmID)
        WriteShortString(lbwData, UniqueID)
        WriteShortString(lbwData, ExchangeID)
        WriteShortString(lbwData, ContractID)
        lbwData.Write(ExpiryDate)
        lbwData.Write(Items.Count)
        For Each lHistoryItem As HistoryItem In Items
            ' Within an item the wire order is time, UpdateUser, UpdateType, Data, Deleted. That
            ' differs from HistoryItem's declaration order, and ParseMessageBytes follows the wire
            ' order.
            lbwData.Write(lHistoryItem.UpdateTime.Ticks)
            WriteShortString(lbwData, lHistoryItem.UpdateUser)
            WriteShortString(lbwData, lHistoryItem.UpdateType)
            ' Data is written as BinaryWriter's length-prefixed string with no IfNull, so a
            ' Nothing Data makes Write throw ArgumentNullException.
            lbwData.Write(lHistoryItem.Data)
            WriteBoolean(lbwData, lHistoryItem.Deleted)
        Next

        Return lmsData.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim lmsData As New MemoryStream(pbData)
        Dim lbrData As New BinaryReader(lmsData, Encoding.UTF8)
        ' Item count taken from the body; a value of 0 or less leaves Items empty.
        Dim liCount As Integer

        FirmID = ReadShortString(lbrData)
        UniqueID = ReadShortString(lbrData)
        ExchangeID = ReadShortString(lbrData)
        ContractID = ReadShortString(lbrData)
        ExpiryDate = lbrData.ReadInt32
        ' Items is replaced, not appended to, so a parse never keeps items from before.
        Items = New List(Of HistoryItem)
        liCount = lbrData.ReadInt32
        For i As Integer = 0 To liCount - 1
            Dim lHistoryItem As New HistoryItem
            ' Only ticks were sent, so UpdateTime comes back with Kind Unspecified; a UTC time,
            ' for example, loses its Utc marking.
            lHistoryItem.UpdateTime = New Date(lbrData.ReadInt64)
            lHistoryItem.UpdateUser = ReadShortString(lbrData)
            lHistoryItem.UpdateType = ReadShortString(lbrData)
            lHistoryItem.Data = lbrData.ReadString
            lHistoryItem.Deleted = ReadBoolean(lbrData)
            Items.Add(lHistoryItem)
        Next
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        ' Create the XML Document
        Dim ldocMessage As New XmlDocument
        ' Create the main node for the XML message
        Dim lnMessage As XmlNode = ldocMessage.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        ldocMessage.AppendChild(lnMessage)

        ' Add the properties
        SaveAttribute(lnMessage, "FirmID", FirmID)
        SaveAttribute(lnMessage, "UniqueID", UniqueID)
        SaveAttribute(lnMessage, "ExchangeID", ExchangeID)
        SaveAttribute(lnMessage, "ContractID", ContractID)
        SaveAttribute(lnMessage, "ExpiryDate", ExpiryDate.ToString)
        For Each lHistoryItem As HistoryItem In Items
            ' lnMessage.OwnerDocument is ldocMessage itself, so each child node belongs to the
            ' same document as the message node.
            Dim lnHistory As XmlNode = lnMessage.OwnerDocument.CreateNode(XmlNodeType.Element, "History", "")
            lnMessage.AppendChild(lnHistory)
            ' UpdateTime.ToString uses the current culture's date and time format.
            SaveAttribute(lnHistory, "UpdateTime", lHistoryItem.UpdateTime.ToString)
            SaveAttribute(lnHistory, "UpdateUser", lHistoryItem.UpdateUser)
            SaveAttribute(lnHistory, "UpdateType", lHistoryItem.UpdateType)
            SaveAttribute(lnHistory, "Data", lHistoryItem.Data)
            SaveAttribute(lnHistory, "Deleted", lHistoryItem.Deleted)
        Next

        ' Return the OUTER XML (children)
        Return lnMessage.OuterXml
    End Function

End Class
