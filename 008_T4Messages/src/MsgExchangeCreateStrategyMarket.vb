' Request to create a strategy market. It carries a creation identifier, executing logins, one
' MsgMarketDetails for the strategy and one for each leg. Each embedded MsgMarketDetails is stored
' as its message type, version, byte length and serialized bytes, so ParseMessageBytes can rebuild
' it through GetMessageFromMessageType. The leg count sits between the strategy block and the leg
' blocks, sized by IntSize.Byte on both sides. BuildMessageXML nests each component's own XML
' inside the root element.
Imports System.Text


Public Class MsgExchangeCreateStrategyMarket
    Inherits Message

    ' ExchangeCreateStrategyMarket
    ' #define EXCHANGE_CREATE_STRATEGY_MARKET 2032
    ' WORD 2032; //Message ID: EXCHANGE_CREATE_STRATEGY_MARKET
    ' STRING SecurityCreationIdentifier
    ' STRING ExecutingLogins
    ' WORD ComponentType; //Message ID of MsgMarketDetails
    ' WORD ComponentVersion;
    ' INT ComponentLength;
    ' byte[] ComponentData;
    ' BYTE LegCount
    ' DO LegCount
    ' WORD ComponentType; //Message ID of MsgMarketDetails
    ' WORD ComponentVersion;
    ' INT ComponentLength;
    ' byte[] ComponentData;

    Private Const mciMessageVersion As Short = 1

    Public Sub New()
        MyBase.new(MessageType.ExchangeCreateStrategyMarket, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.new(MessageType.ExchangeCreateStrategyMarket, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Protected Overrides Sub InitMessageData()
        Me.SecurityCreationIdentifier = ""
        Me.ExecutingLogins = ""
        ' Only the leg list gets a fresh instance. StrategyMarketDetails keeps its previous value
        ' and must be set before bytes or XML are built.
        Me.LegMarketDetails = New List(Of MsgMarketDetails)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New IO.MemoryStream
        Dim oWrite As New IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)
        WriteShortString(oWrite, Me.SecurityCreationIdentifier)
        WriteShortString(oWrite, Me.ExecutingLogins)
        ' The type and the version are written next, matching the two ReadInt16 calls the parser
        ' makes before reading the length.
        oWrite.Write(CShort(Me.StrategyMarketDetails.MessageType))
        oWrite.Write(Me.StrategyMarketDetails.MessageVersion)
        ' The Int32 length tells the parser exactly how many bytes belong to this component. A
        ' 120-byte detail block goes out as 120 followed by those 120 bytes.
        oWrite.Write(Me.StrategyMarketDetails.Bytes.Length)
        oWrite.Write(Me.StrategyMarketDetails.Bytes)
        ' Written with IntSize.Byte and read back with the same size, so the writer and parser
        ' must agree on that width.
        WriteInt(oWrite, Me.LegMarketDetails.Count, Message.IntSize.Byte)
        For Each oChild As MsgMarketDetails In Me.LegMarketDetails
            oWrite.Write(CShort(oChild.MessageType))
            oWrite.Write(oChild.MessageVersion)
            oWrite.Write(oChild.Bytes.Length)
            oWrite.Write(oChild.Bytes)
        Next

        Return oMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Reset first so legs from an earlier parse do not accumulate.
        Me.LegMarketDetails = New List(Of MsgMarketDetails)
        Dim lbData() As Byte
        Dim lnChildCount As Integer
        Dim lnDataLength As Integer
        Dim lnComponentType As Short
        Dim lnComponentVersion As Short
        Dim oMemory As New IO.MemoryStream(pbData)
        Dim oRead As New IO.BinaryReader(oMemory, System.Text.Encoding.UTF8)
        Me.SecurityCreationIdentifier = ReadShortString(oRead)
        Me.ExecutingLogins = ReadShortString(oRead)
        lnComponentType = oRead.ReadInt16()
        lnComponentVersion = oRead.ReadInt16()
        lnDataLength = oRead.ReadInt32()
        ' ReadBytes returns fewer bytes than requested if the stream ends early. That short buffer
        ' then goes to GetMessageFromMessageType.
        lbData = oRead.ReadBytes(lnDataLength)
        ' CType throws InvalidCastException if the embedded type decodes to anything other than
        ' MsgMarketDetails.
        Me.StrategyMarketDetails = CType(GetMessageFromMessageType(lnComponentType, lnComponentVersion, lbData), MsgMarketDetails)

        ' With two legs, the loop reads two more type, version, length and bytes blocks in the
        ' order they were written.
        lnChildCount = ReadInt(oRead, Message.IntSize.Byte)
        For i As Integer = 0 To lnChildCount - 1
            lnComponentType = oRead.ReadInt16()
            lnComponentVersion = oRead.ReadInt16()
            lnDataLength = oRead.ReadInt32()
            lbData = oRead.ReadBytes(lnDataLength)
            Dim loChild As MsgMarketDetails = CType(GetMessageFromMessageType(lnComponentType, lnComponentVersion, lbData), MsgMarketDetails)
            Me.LegMarketDetails.Add(loChild)
        Next
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlMessage As Xml.XmlNode = Nothing

        oXmlMessage = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlMessage)
        XMLUtil.SaveAttribute(oXmlMessage, "SecurityCreationIdentifier", Me.SecurityCreationIdentifier)
        XMLUtil.SaveAttribute(oXmlMessage, "ExecutingLogins", Me.ExecutingLogins)

        Dim sb As StringBuilder = New StringBuilder
        ' The strategy component's XML comes first, then each leg's XML on its own line.
        sb.AppendLine(Me.StrategyMarketDetails.ToXML)

        For Each oChild As MsgMarketDetails In Me.LegMarketDetails
            sb.AppendLine(oChild.ToXML)
        Next
        ' Assigning InnerXml parses the combined text, so every component's ToXML must yield
        ' well-formed XML.
        oXmlMessage.InnerXml = sb.ToString

        Return oXmlMessage.OuterXml

    End Function

    ''' <exclude />
    Public SecurityCreationIdentifier As String

    ''' <exclude />
    Public ExecutingLogins As String

    ''' <exclude />
    Public StrategyMarketDetails As MsgMarketDetails

    ''' <exclude />
    Public LegMarketDetails As List(Of MsgMarketDetails)

End Class
