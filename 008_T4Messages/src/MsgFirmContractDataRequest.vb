' Asks for a firm's contract data, identified by firm, unique ID, exchange and contract and
' limited by a minimum expiry code. The body is four short strings followed by a 4-byte Int32,
' which ParseMessageBytes reads in that order. The XML view lists the same five values as
' attributes.
Imports System.IO
Imports System.Text
Imports T4.Messages.MessageType
Imports T4.Messages.MessageCategory
Imports System.Xml

Public Class MsgFirmContractDataRequest
	Inherits Message
	Private Const mciMessageVersion As Short = 1

    Public FirmID As String
    Public UniqueID As String
    Public ExchangeID As String
    Public ContractID As String
    ''' <summary>
    ''' InitMessageData does not set it, so on a new message an unset minimum goes out as 0.
    ''' </summary>
    Public MinExpiryDate As Integer

    Public Sub New()
        MyBase.New(FirmContractDataRequest, Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(FirmContractDataRequest, Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        FirmID = ""
        UniqueID = ""
        ExchangeID = ""
        ContractID = ""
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
        ' The only non-string field, and it closes the body; a new field added after it must also
        ' be read after MinExpiryDate.
        lbwData.Write(MinExpiryDate)

        Return lmsData.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim lmsData As New MemoryStream(pbData)
        Dim lbrData As New BinaryReader(lmsData, Encoding.UTF8)

        FirmID = ReadShortString(lbrData)
        UniqueID = ReadShortString(lbrData)
        ExchangeID = ReadShortString(lbrData)
        ContractID = ReadShortString(lbrData)
        ' ReadInt32 needs four bytes left in the stream; a shorter body raises
        ' EndOfStreamException.
        MinExpiryDate = lbrData.ReadInt32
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
        SaveAttribute(lnMessage, "MinExpiryDate", MinExpiryDate)

        ' Return the OUTER XML (children)
        Return lnMessage.OuterXml
    End Function

End Class
