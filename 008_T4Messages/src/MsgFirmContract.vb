' Carries one firm's settings for a single contract: enabled state, margins, fees and block-expiry
' settings, at message version 4. BuildMessageBytes always writes the full version 4 layout.
' ParseMessageBytes reads only the fields that the received version has and fills defaults for the
' rest, checking Me.MessageVersion in increasing steps. New fields must therefore be appended at
' the end of both methods and guarded by a new version check, with mciMessageVersion raised to
' match.
Imports System.Xml
Imports System.IO

''' -----------------------------------------------------------------------------
''' Project	 : TTMessages
''' Class	 : MsgFirmContract
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Firm Contract Message - A contract's limits for a Firm
''' </summary>
''' -----------------------------------------------------------------------------
Public Class MsgFirmContract
    Inherits Message

    Private Const mciMessageVersion As Int16 = 4

    Public FirmID As String
    Public ExchangeID As String
    Public ContractID As String
    ''' <summary>
    ''' The ThreeState value is written as a 4-byte integer and read back with ReadInt32, which is
    ''' assigned straight to this enum field.
    ''' </summary>
    Public Enabled As ThreeState
    Public Margin As Double
    Public StrategyMargin As Double
    Public CustomerFee As Double
    Public MemberFee As Double
    Public BlockExpiring As Integer
    Public BlockExpiringCanOverride As Boolean

    Public Sub New()
        MyBase.New(MessageType.FirmContract, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FirmContract, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' Initialize default values
        Me.FirmID = ""
        Me.ExchangeID = ""
        Me.ContractID = ""
        Me.Enabled = ThreeState.True
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMemoryStream As MemoryStream
        Dim loBinaryWriter As BinaryWriter

        loMemoryStream = New MemoryStream
        loBinaryWriter = New BinaryWriter(loMemoryStream, System.Text.UTF8Encoding.UTF8)

        ' Used to be WriteShortString, but strategy spread contract (SMZ3/7) are longer than 15
        loBinaryWriter.Write(Message.IfNull(Me.FirmID, ""))
        ' Each string goes out with BinaryWriter's own length prefix, and ParseMessageBytes reads
        ' these three with ReadString in the same order.
        loBinaryWriter.Write(Message.IfNull(Me.ExchangeID, ""))
        loBinaryWriter.Write(Message.IfNull(Me.ContractID, ""))

        loBinaryWriter.Write(Convert.ToInt32(Me.Enabled))
        loBinaryWriter.Write(Me.Margin)
        loBinaryWriter.Write(Me.StrategyMargin)

        loBinaryWriter.Write(Me.CustomerFee)
        loBinaryWriter.Write(Me.MemberFee)

        ' BlockExpiring is written with the Short size even though the field is an Integer, and
        ' ParseMessageBytes reads it with the same size; the two must match.
        Message.WriteInt(loBinaryWriter, Me.BlockExpiring, Message.IntSize.Short)
        Message.WriteBoolean(loBinaryWriter, Me.BlockExpiringCanOverride)

        Return loMemoryStream.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMemoryStream As MemoryStream
        Dim loBinaryReader As BinaryReader

        loMemoryStream = New MemoryStream(pbData)
        loBinaryReader = New BinaryReader(loMemoryStream, System.Text.UTF8Encoding.UTF8)

        ' Used to be ReadShortString, but strategy spread contract (SMZ3/7) are longer than 15
        Me.FirmID = UCase(loBinaryReader.ReadString())
        Me.ExchangeID = loBinaryReader.ReadString()
        Me.ContractID = loBinaryReader.ReadString()

        Me.Enabled = loBinaryReader.ReadInt32()
        Me.Margin = loBinaryReader.ReadDouble()
        Me.StrategyMargin = loBinaryReader.ReadDouble()

        ' Traced for a version 2 message: the strings, Enabled, Margin and StrategyMargin are
        ' read, then both fees because 2 > 1; 2 is not above 2 or 3, so BlockExpiring becomes 0
        ' and BlockExpiringCanOverride becomes True.
        If Me.MessageVersion > 1 Then
            Me.CustomerFee = loBinaryReader.ReadDouble()
            Me.MemberFee = loBinaryReader.ReadDouble()
        Else
            Me.CustomerFee = 0.0
            Me.MemberFee = 0.0
        End If

        If Me.MessageVersion > 2 Then
            Me.BlockExpiring = Message.ReadInt(loBinaryReader, Message.IntSize.Short)
        Else
            Me.BlockExpiring = 0
        End If

        If Me.MessageVersion > 3 Then
            Me.BlockExpiringCanOverride = Message.ReadBoolean(loBinaryReader)
        Else
            ' Messages older than version 4 are read as allowing the block-expiry override, while
            ' a newly constructed object starts with False because InitMessageData leaves this
            ' field alone.
            Me.BlockExpiringCanOverride = True
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As System.Xml.XmlDocument
        Dim loXMLNode As System.Xml.XmlNode

        loXMLDoc = New XmlDocument
        loXMLNode = loXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        loXMLDoc.AppendChild(loXMLNode)

        XMLUtil.SaveAttribute(loXMLNode, "FirmID", Me.FirmID)
        XMLUtil.SaveAttribute(loXMLNode, "ExchangeID", Me.ExchangeID)
        XMLUtil.SaveAttribute(loXMLNode, "ContractID", Me.ContractID)
        XMLUtil.SaveAttribute(loXMLNode, "Enabled", Me.Enabled.ToString)
        ' The numbers are formatted with ToString and the current culture, so the decimal
        ' separator in this XML follows the machine's settings.
        XMLUtil.SaveAttribute(loXMLNode, "Margin", Me.Margin.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "StrategyMargin", Me.StrategyMargin.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "CustomerFee", Me.CustomerFee.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "MemberFee", Me.MemberFee.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "BlockExpiring", Me.BlockExpiring.ToString)
        XMLUtil.SaveAttribute(loXMLNode, "BlockExpiringCanOverride", Me.BlockExpiringCanOverride.ToString)

        Return loXMLNode.OuterXml

    End Function

End Class
