' Asks for the data history of one firm contract and expiry code between a start date and an end
' date, keyed by firm and unique ID. The body holds four short strings, the Int32 expiry code and
' two Int64 tick counts, which ParseMessageBytes reads back in the same order. The XML view writes
' the same fields as attributes.
Imports System.IO
Imports System.Text
Imports T4.Messages.MessageType
Imports T4.Messages.MessageCategory
Imports System.Xml

Public Class MsgFirmContractDataHistoryRequest
	Inherits Message
	Private Const mciMessageVersion As Short = 1

    Public FirmID As String
    Public UniqueID As String
    Public ExchangeID As String
    Public ContractID As String
    Public ExpiryDate As Integer
    Public StartDate As Date
    Public EndDate As Date

    Public Sub New()
        MyBase.New(FirmContractDataHistoryRequest, Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(FirmContractDataHistoryRequest, Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Only the strings are set here, so on a new message ExpiryDate goes out as 0 and both dates
    ''' as DateTime.MinValue (0 ticks) unless the caller sets them.
    ''' </summary>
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
        ' The expiry code takes 4 bytes and each date 8, so the body after the strings is 20 bytes
        ' long.
        lbwData.Write(ExpiryDate)
        lbwData.Write(StartDate.Ticks)
        lbwData.Write(EndDate.Ticks)

        Return lmsData.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim lmsData As New MemoryStream(pbData)
        Dim lbrData As New BinaryReader(lmsData, Encoding.UTF8)

        FirmID = ReadShortString(lbrData)
        UniqueID = ReadShortString(lbrData)
        ExchangeID = ReadShortString(lbrData)
        ContractID = ReadShortString(lbrData)
        ExpiryDate = lbrData.ReadInt32
        ' Dates are rebuilt from ticks with Kind Unspecified.
        StartDate = New Date(lbrData.ReadInt64)
        EndDate = New Date(lbrData.ReadInt64)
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
        ' Printed in the current culture's format, with the time of day included.
        SaveAttribute(lnMessage, "StartDate", StartDate.ToString)
        SaveAttribute(lnMessage, "EndDate", EndDate.ToString)

        ' Return the OUTER XML (children)
        Return lnMessage.OuterXml
    End Function

End Class
