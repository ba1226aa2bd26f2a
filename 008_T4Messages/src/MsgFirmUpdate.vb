' Carries a summary of a firm's totals on one server at message version 4: time, account count,
' balance, profit and loss, margin, premium, overnight figures and fees. BuildMessageBytes writes
' two short strings, the time as ticks, an Int32 and eight doubles. ParseMessageBytes reads them
' back in exactly that order. Unlike the other firm messages, its ParseMessageBytes has no version
' checks, so every received message is read with the full current layout.
Imports System.Xml
Imports System.IO

''' <summary>A firm update</summary>
Public Class MsgFirmUpdate
    Inherits Message

    Private Const mciMessageVersion As Int16 = 4

    Public FirmID As String
    Public Server As String
    ''' <summary>
    ''' Time travels as its Ticks value, so the DateTime rebuilt on read has Kind Unspecified
    ''' whatever Kind it had when written.
    ''' </summary>
    Public Time As DateTime
    Public Accounts As Int32
    Public TotalBalance As Double
    Public UPL As Double
    Public RPL As Double

    Public Margin As Double
    Public Premium As Double
    Public OvernightUPL As Double

    Public FeesAndCommissions As Double

    Public Sub New()

        MyBase.New(MessageType.FirmUpdate, MessageCategory.Account, mciMessageVersion)

    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)

        MyBase.New(MessageType.FirmUpdate, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)

    End Sub

    ''' <summary>
    ''' Only the two strings get defaults here; the time keeps DateTime's zero value and the numbers
    ''' stay 0 until set.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ' Initialize default values
        Me.FirmID = ""
        Me.Server = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMemoryStream As MemoryStream
        Dim loBinaryWriter As BinaryWriter

        loMemoryStream = New MemoryStream
        loBinaryWriter = New BinaryWriter(loMemoryStream, System.Text.UTF8Encoding.UTF8)

        Message.WriteShortString(loBinaryWriter, Me.FirmID)
        Message.WriteShortString(loBinaryWriter, Me.Server)
        loBinaryWriter.Write(Me.Time.Ticks)
        loBinaryWriter.Write(Me.Accounts)
        loBinaryWriter.Write(Me.TotalBalance)
        ' RPL is written before UPL, the reverse of their declaration order, and ParseMessageBytes
        ' reads them in the same RPL-then-UPL order; swapping either side alone would exchange the
        ' two values.
        loBinaryWriter.Write(Me.RPL)
        loBinaryWriter.Write(Me.UPL)
        loBinaryWriter.Write(Me.Margin)
        loBinaryWriter.Write(Me.Premium)
        loBinaryWriter.Write(Me.OvernightUPL)
        loBinaryWriter.Write(Me.FeesAndCommissions)

        Return loMemoryStream.ToArray()

    End Function


    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loMemoryStream As New MemoryStream(pbData)
        Dim loBinaryReader As New BinaryReader(loMemoryStream, System.Text.UTF8Encoding.UTF8)

        Me.FirmID = Message.ReadShortString(loBinaryReader)
        Me.Server = Message.ReadShortString(loBinaryReader)
        Me.Time = New DateTime(loBinaryReader.ReadInt64)
        Me.Accounts = loBinaryReader.ReadInt32
        Me.TotalBalance = loBinaryReader.ReadDouble
        Me.RPL = loBinaryReader.ReadDouble
        Me.UPL = loBinaryReader.ReadDouble
        Me.Margin = loBinaryReader.ReadDouble
        Me.Premium = loBinaryReader.ReadDouble
        Me.OvernightUPL = loBinaryReader.ReadDouble
        Me.FeesAndCommissions = loBinaryReader.ReadDouble
    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As System.Xml.XmlDocument
        Dim loXMLNode As System.Xml.XmlNode

        loXMLDoc = New XmlDocument
        loXMLNode = loXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        loXMLDoc.AppendChild(loXMLNode)

        XMLUtil.SaveAttribute(loXMLNode, "FirmID", Me.FirmID)
        XMLUtil.SaveAttribute(loXMLNode, "Server", Me.Server)
        ' Time.ToString and the Double ToString calls use the current culture, so this XML text
        ' varies with the machine's regional settings.
        XMLUtil.SaveAttribute(loXMLNode, "Time", Me.Time.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "Accounts", Me.Accounts.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "TotalBalance", Me.TotalBalance.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "RPL", Me.RPL.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "UPL", Me.UPL.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "Margin", Me.Margin.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "Premium", Me.Premium.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "OvernightUPL", Me.OvernightUPL.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "FeesAndCommissions", Me.FeesAndCommissions.ToString)

        Return loXMLNode.OuterXml

    End Function

End Class
