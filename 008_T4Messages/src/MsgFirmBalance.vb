' Carries a firm identifier and its balance as an Account-category message, with matching binary
' and XML forms. BuildMessageBytes writes the identifier through WriteShortString and then the
' balance as an 8-byte double. ParseMessageBytes reads them back in that order, so the two methods
' must change together. The first constructor builds a message at the current version; the second
' passes a received version and raw bytes to the base class.
Imports System.Xml
Imports System.IO

''' -----------------------------------------------------------------------------
''' Project	 : TTMessages
''' Class	 : MsgFirmBalance
''' 
''' -----------------------------------------------------------------------------
''' <summary>
''' Firm Balance Message - For supporting comma separated calculations
''' </summary>
''' -----------------------------------------------------------------------------
Public Class MsgFirmBalance
    Inherits Message

    Private Const mciMessageVersion As Int16 = 1

    ''' <summary>
    ''' InitMessageData resets only FirmID; Balance keeps the Double default of 0.
    ''' </summary>
    Public FirmID As String
    Public Balance As Double

    Public Sub New()
        MyBase.New(MessageType.FirmBalance, MessageCategory.Account, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.FirmBalance, MessageCategory.Account, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        ' Initialize default values
        Me.FirmID = ""
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim loMemoryStream As MemoryStream
        Dim loBinaryWriter As BinaryWriter

        loMemoryStream = New MemoryStream
        loBinaryWriter = New BinaryWriter(loMemoryStream, System.Text.UTF8Encoding.UTF8)

        Message.WriteShortString(loBinaryWriter, Me.FirmID)
        ' BinaryWriter writes the Double as 8 bytes, so any field appended later must follow it
        ' here and be read after ReadDouble in ParseMessageBytes.
        loBinaryWriter.Write(Me.Balance)

        Return loMemoryStream.ToArray()

    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim loMemoryStream As MemoryStream
        Dim loBinaryReader As BinaryReader

        loMemoryStream = New MemoryStream(pbData)
        loBinaryReader = New BinaryReader(loMemoryStream, System.Text.UTF8Encoding.UTF8)

        Me.FirmID = Message.ReadShortString(loBinaryReader)
        Me.Balance = loBinaryReader.ReadDouble

    End Sub

    Protected Overrides Function BuildMessageXML() As String

        Dim loXMLDoc As System.Xml.XmlDocument
        Dim loXMLNode As System.Xml.XmlNode

        loXMLDoc = New XmlDocument
        loXMLNode = loXMLDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        loXMLDoc.AppendChild(loXMLNode)

        XMLUtil.SaveAttribute(loXMLNode, "FirmID", Me.FirmID)
        ' Balance.ToString uses the invariant culture, so the decimal separator in the text
        ' does not depend on the machine's settings.
        XMLUtil.SaveAttribute(loXMLNode, "Balance", Me.Balance.ToString(System.Globalization.CultureInfo.InvariantCulture))

        Return loXMLNode.OuterXml

    End Function

End Class
