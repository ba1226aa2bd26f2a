' Carries a firm's per-contract data, identified by firm, unique ID, exchange and contract, plus a
' list of expiry entries. Each entry holds an expiry code, a data string, a username and a deleted
' flag. The body writes the four IDs, then an Int32 entry count, then that many entries in a fixed
' field order; ParseMessageBytes rebuilds the list from the count. The XML view puts each entry in
' its own Expiry child element.
Imports System.IO
Imports System.Text
Imports T4.Messages.MessageType
Imports T4.Messages.MessageCategory
Imports System.Xml

Public Class MsgFirmContractData
	Inherits Message
	Private Const mciMessageVersion As Short = 1

	Public FirmID As String
	Public UniqueID As String
	Public ExchangeID As String
	Public ContractID As String
	Public Expiries As List(Of Expiry)
	Public Class Expiry
		''' <summary>
		''' Integer expiry code, written and read as 4 bytes; the code here never converts it to a
		''' date.
		''' </summary>
		Public ExpiryDate As Int32
		Public Data As String
		Public Username As String
        Public Deleted As Boolean
	End Class

    Public Sub New()
        MyBase.New(FirmContractData, Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(FirmContractData, Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        FirmID = ""
        UniqueID = ""
        ExchangeID = ""
        ContractID = ""
        ' Starting with an empty list lets BuildMessageBytes and BuildMessageXML loop over
        ' Expiries without a Nothing check.
        Expiries = New List(Of Expiry)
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
        ' The count is a 4-byte Int32 that ParseMessageBytes reads first; with no entries the body
        ' ends right after it.
        lbwData.Write(Expiries.Count)
        For Each lentry As Expiry In Expiries
            lbwData.Write(lentry.ExpiryDate)
            ' Entry Data uses BinaryWriter's length-prefixed string with no IfNull, so it must not
            ' be Nothing, or Write throws ArgumentNullException.
            lbwData.Write(lentry.Data)
            WriteShortString(lbwData, lentry.Username)
            WriteBoolean(lbwData, lentry.Deleted)
        Next

        Return lmsData.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim lmsData As New MemoryStream(pbData)
        Dim lbrData As New BinaryReader(lmsData, Encoding.UTF8)

        ' A new list is made before reading, so entries from InitMessageData or from an earlier
        ' parse never mix with the parsed ones.
        Expiries = New List(Of Expiry)
        FirmID = ReadShortString(lbrData)
        UniqueID = ReadShortString(lbrData)
        ExchangeID = ReadShortString(lbrData)
        ContractID = ReadShortString(lbrData)
        Dim liItemCount As Int32 = lbrData.ReadInt32
        ' With a count of 3 the loop runs for indexes 0, 1 and 2; a count of 0 or below does not
        ' run it at all.
        For liIndex As Integer = 0 To liItemCount - 1
            Dim lentry As New Expiry
            lentry.ExpiryDate = lbrData.ReadInt32
            lentry.Data = lbrData.ReadString
            lentry.Username = ReadShortString(lbrData)
            lentry.Deleted = ReadBoolean(lbrData)
            Expiries.Add(lentry)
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
        For Each lentry As Expiry In Expiries
            Dim lnExpiry As XmlNode = ldocMessage.CreateNode(XmlNodeType.Element, "Expiry", "")
            lnMessage.AppendChild(lnExpiry)
            SaveAttribute(lnExpiry, "ExpiryDate", lentry.ExpiryDate)
            SaveAttribute(lnExpiry, "Data", lentry.Data)
            SaveAttribute(lnExpiry, "Username", lentry.Username)
            SaveAttribute(lnExpiry, "Deleted", lentry.Deleted)
        Next

        ' Return the OUTER XML (children)
        Return lnMessage.OuterXml
    End Function

End Class
