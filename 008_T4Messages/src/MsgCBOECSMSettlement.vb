' Carries a settlement record: class and security keys, a price type, and a list of MDEntry
' type/price pairs. InitMessageData resets everything, and BuildMessageBytes and ParseMessageBytes
' share one fixed layout that must change on both sides together. BuildMessageXML writes the same
' data as a root element with one MDEntry child per entry.
Imports System.Xml
Public Class MsgCBOECSMSettlement
    Inherits MsgCBOECSM
    '***************************************************************************
    ' Class MsgCBOECSMSettlement define internal distribution 
    ' message format
    '*************************************************************************
    ' define and assign message type version
    Const mciMessageVersion As Int16 = 1

    Public Property ClassKey As Int32
    Public Property SecurityID As Int32
    Public Property PriceType As Int32
    ''' <summary>
    ''' MDEntries is a public field; InitMessageData and each ParseMessageBytes call replace it with
    ''' a new list.
    ''' </summary>
    Public MDEntries As List(Of MDEntry)

    Public Sub New()
        ' create message
        MyBase.New(MessageType.CBOECSMSettlement, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' This received-data constructor registers under MessageCategory.Depth, while the empty
    ''' constructor uses Misc.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)

        MyBase.New(MessageType.CBOECSMSettlement, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    Protected Overrides Sub InitMessageData()
        '' fill defaults
        Me.ClassKey = 0
        Me.SecurityID = 0
        Me.PriceType = 0
        Me.MDEntries = New List(Of MDEntry)

    End Sub

    ''' <summary>
    ''' The layout is a 4-byte ClassKey and a 4-byte SecurityID, then one byte each for PriceType
    ''' and the entry count. Each entry then adds 6 bytes: a one-byte type and a 5-byte decimal. Two
    ''' entries give 10 + 12 = 22 bytes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New IO.MemoryStream()
        Dim oWriter As New IO.BinaryWriter(oStream)
        EncodeUint32(Me.ClassKey, oWriter)
        EncodeUint32(Me.SecurityID, oWriter)
        ' PriceType and the count are read back as single bytes, so values above 255 do not
        ' round-trip.
        EncodeUint8(Me.PriceType, oWriter)
        EncodeUint8(Me.MDEntries.Count, oWriter)
        For Each oMDEntry In MDEntries
            EncodeSBString(oMDEntry.MDEntryType, oWriter)
            EncodeDecimal(oMDEntry.MDEntryPx, oWriter)
        Next
        ' return encoded bytes
        Return oStream.ToArray()
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim iIndex As Integer = 0
        '' extract
        Me.ClassKey = DecodeUint32(pbData, iIndex)
        iIndex += 4
        Me.SecurityID = DecodeUint32(pbData, iIndex)
        iIndex += 4
        Me.PriceType = pbData(iIndex)
        iIndex += 1
        Dim iNumberEntries As Integer = pbData(iIndex)
        iIndex += 1
        Me.MDEntries = New List(Of MDEntry)

        ' A zero count skips the loop and leaves MDEntries empty; each entry advances iIndex by 6.
        For i As Integer = 0 To iNumberEntries - 1
            Dim psSettlementPriceType As String = System.Text.Encoding.ASCII.GetString(pbData, iIndex, 1)
            iIndex += 1
            Dim piminPriceLevel As Decimal = DecodeDecimal(pbData, iIndex)
            iIndex += 5

            Me.MDEntries.Add(New MDEntry(psSettlementPriceType, piminPriceLevel))
        Next

    End Sub
    Protected Overrides Function BuildMessageXML() As String
        ' create base document and root element
        Dim oXMLDoc As New XmlDocument()
        Dim oRoot As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        oXMLDoc.AppendChild(oRoot)
        '   set attributes
        XMLUtil.SaveAttribute(oRoot, "ClassKey", Me.ClassKey)
        XMLUtil.SaveAttribute(oRoot, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(oRoot, "PriceType", Me.PriceType)
        For Each oMDEntry In Me.MDEntries
            Dim oEntryNode As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, "MDEntry", "")
            oRoot.AppendChild(oEntryNode)
            XMLUtil.SaveAttribute(oEntryNode, "MDEntryType", oMDEntry.MDEntryType)
            ' The price attribute is named MDEntryPrice, although the property is MDEntryPx.
            XMLUtil.SaveAttribute(oEntryNode, "MDEntryPrice", oMDEntry.MDEntryPx)
        Next
        ' return XML string
        Return oRoot.OuterXml()
    End Function

    Public Class MDEntry
        Public Property MDEntryType As String
        Public Property MDEntryPx As Decimal

        Public Sub New(ByVal psMDEntryType As String, ByVal pdMDEntryPx As Decimal)
            Me.MDEntryType = psMDEntryType
            Me.MDEntryPx = pdMDEntryPx
        End Sub
    End Class
End Class
