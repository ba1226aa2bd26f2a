' Four market data messages each hold header fields plus a list of MDEntry rows, and each can
' write itself to bytes, rebuild itself from bytes, and render itself as XML. BuildMessageBytes
' writes fields through the inherited Encode helpers in a fixed order. ParseMessageBytes must read
' them back in that same order, moving a running index by each field's width: 4 for uint32 fields,
' 5 for decimals, LEN_UINT8 for byte fields and 1 for an entry type. A one-byte count comes before
' the entry list, so a parsed message holds at most 255 entries. InitMessageData sets the empty
' starting state that both build methods iterate over.
Imports System.IO
Imports System.Text
Imports System.Xml
''' <summary>
''' Carries the widest header of the four messages: trading status, price type, sequence number,
''' previous close and volume, followed by entries that each include a volume type.
''' </summary>
Public Class MsgCBOECSMMarketDataRefresh
    Inherits MsgCBOECSM

    ''' <summary>
    ''' Passed to the base as this class's message version. The byte-array constructor passes it
    ''' alongside the version the caller received.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1

    Public Property ClassKey As Integer
    Public Property SecurityID As Integer
    Public Property SecurityTradingStatus As Integer
    Public Property PriceType As Integer
    ''' <summary>
    ''' Declared Long, but on the wire it takes four bytes, the same as the other uint32 fields.
    ''' </summary>
    Public Property ApplSeqNum As Long
    Public Property PrevClosePx As Decimal
    Public Property TradeVolume As Integer

    ''' <summary>
    ''' A public field, not a property, and ParseMessageBytes replaces it with a new list. A
    ''' reference taken before parsing keeps pointing at the old list.
    ''' </summary>
    Public MDEntries As List(Of MDEntry)

    ''' <summary>
    ''' Each message class nests its own MDEntry, so an entry from one message type is a distinct
    ''' .NET type and cannot be added to another message's list.
    ''' </summary>
    Public Class MDEntry
        Public Property MDEntryType As String
        Public Property MDEntryPx As Decimal
        Public Property MDEntrySize As Integer
        Public Property MDVolumeType As Integer

        Public Sub New(ByVal psMDEntryType As String, ByVal pdMDEntryPx As Decimal, ByVal piMDEntrySize As Integer, ByVal piMDVolumeType As Integer)
            MDEntryType = psMDEntryType
            MDEntryPx = pdMDEntryPx
            MDEntrySize = piMDEntrySize
            MDVolumeType = piMDVolumeType
        End Sub
    End Class

    Public Sub New()
        MyBase.New(MessageType.CBOECSMMarketDataRefresh, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' This overload registers MessageCategory.Depth, while the parameterless one registers
    ''' MessageCategory.Misc. Both hand the received version and mciMessageVersion to the base.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CBOECSMMarketDataRefresh, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    Protected Overrides Sub InitMessageData()
        ClassKey = 0
        SecurityID = 0
        SecurityTradingStatus = 0
        PriceType = 0
        ApplSeqNum = 0
        PrevClosePx = 0D
        TradeVolume = 0

        ' Starting with an empty list lets BuildMessageBytes write a zero count and lets both
        ' loops run without a null check.
        MDEntries = New List(Of MDEntry)

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemoryStream As New MemoryStream()
        Dim loBinaryWriter As New BinaryWriter(loMemoryStream)

        ' This write order is the wire layout that ParseMessageBytes walks with fixed offsets.
        ' Reordering a line here without matching the parser shifts every later field.
        EncodeUint32(ClassKey, loBinaryWriter)
        EncodeUint32(SecurityID, loBinaryWriter)
        EncodeUint8(SecurityTradingStatus, loBinaryWriter)
        EncodeUint8(PriceType, loBinaryWriter)
        EncodeUint32(ApplSeqNum, loBinaryWriter)
        EncodeDecimal(PrevClosePx, loBinaryWriter)
        EncodeUint32(TradeVolume, loBinaryWriter)
        ' The count is one byte, and the parser reads it back as a single array element. A list
        ' longer than 255 entries therefore cannot be read back in full.
        EncodeUint8(MDEntries.Count, loBinaryWriter)

        ' Per entry: type, price, size, volume type. This must match the four reads inside the
        ' parser loop.
        For Each entry In MDEntries
            EncodeSBString(entry.MDEntryType, loBinaryWriter)
            EncodeDecimal(entry.MDEntryPx, loBinaryWriter)
            EncodeUint32(entry.MDEntrySize, loBinaryWriter)
            EncodeUint8(entry.MDVolumeType, loBinaryWriter)
        Next

        Return loMemoryStream.ToArray()
    End Function


    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim liIndex As Integer

        ' Offsets start at zero, so pbData is expected to hold only this message's body, beginning
        ' with ClassKey.
        liIndex = 0
        ClassKey = CType(DecodeUint32(pbData, liIndex), Integer)
        liIndex = liIndex + 4
        SecurityID = CType(DecodeUint32(pbData, liIndex), Integer)
        liIndex = liIndex + 4
        SecurityTradingStatus = CType(pbData(liIndex), Integer)
        liIndex = liIndex + LEN_UINT8
        PriceType = CType(pbData(liIndex), Integer)
        liIndex = liIndex + LEN_UINT8
        ApplSeqNum = CType(DecodeUint32(pbData, liIndex), Integer)
        liIndex = liIndex + 4
        ' Decimals occupy five bytes on the wire, which is why the index moves by 5 rather than by
        ' a type size.
        PrevClosePx = DecodeDecimal(pbData, liIndex)
        liIndex = liIndex + 5
        TradeVolume = CType(DecodeUint32(pbData, liIndex), Integer)
        liIndex = liIndex + 4

        ' With the widths above, the count byte sits after 4+4+4+5+4 = 21 fixed bytes plus two
        ' LEN_UINT8 fields.
        Dim liMDEntryCount As Integer
        liMDEntryCount = CType(pbData(liIndex), Integer)
        liIndex = liIndex + LEN_UINT8

        ' A fresh list discards any entries from InitMessageData or an earlier parse.
        MDEntries = New List(Of MDEntry)
        ' A count of zero makes the range 0 To -1, so the loop body never runs and the list stays
        ' empty.
        For liIndex2 As Integer = 0 To liMDEntryCount - 1
            Dim sMDEntryType As String
            Dim dlMDEntryPx As Decimal
            Dim liMDEntrySize As Integer
            Dim liMDVolumeType As Integer


            ' The entry type is read as exactly one byte. Encoding.ASCII turns any byte above 127
            ' into a question mark.
            sMDEntryType = System.Text.Encoding.ASCII.GetString(pbData, liIndex, 1)
            liIndex = liIndex + 1
            dlMDEntryPx = DecodeDecimal(pbData, liIndex)
            liIndex = liIndex + 5
            liMDEntrySize = CType(DecodeUint32(pbData, liIndex), Integer)
            liIndex = liIndex + 4
            liMDVolumeType = CType(pbData(liIndex), Integer)
            liIndex = liIndex + LEN_UINT8
            ' Each entry consumes 1+5+4 bytes plus LEN_UINT8. For example, two entries advance the
            ' index by 20 plus twice LEN_UINT8, and a truncated array makes the direct byte reads
            ' throw.
            MDEntries.Add(New MDEntry(sMDEntryType, dlMDEntryPx, liMDEntrySize, liMDVolumeType))
        Next

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDocument As XmlDocument
        Dim oXmlRootNode As XmlNode
        oXmlDocument = New XmlDocument
        ' The root element is named from MessageType.ToString(), so each message class produces a
        ' differently named root.
        oXmlRootNode = oXmlDocument.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        oXmlDocument.AppendChild(oXmlRootNode)
        XMLUtil.SaveAttribute(oXmlRootNode, "ClassKey", ClassKey)
        XMLUtil.SaveAttribute(oXmlRootNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(oXmlRootNode, "SecurityTradingStatus", SecurityTradingStatus)
        XMLUtil.SaveAttribute(oXmlRootNode, "PriceType", PriceType)
        XMLUtil.SaveAttribute(oXmlRootNode, "ApplSeqNum", ApplSeqNum)
        XMLUtil.SaveAttribute(oXmlRootNode, "PrevClosePx", PrevClosePx)
        XMLUtil.SaveAttribute(oXmlRootNode, "TradeVolume", TradeVolume)

        For Each entry In MDEntries
            Dim node As XmlNode
            node = oXmlDocument.CreateNode(XmlNodeType.Element, "MDEntry", "")
            oXmlRootNode.AppendChild(node)
            XMLUtil.SaveAttribute(node, "MDEntryType", entry.MDEntryType)
            ' The attribute is written as MDEntryPrice, not MDEntryPx, so anything reading this
            ' XML must use that name.
            XMLUtil.SaveAttribute(node, "MDEntryPrice", entry.MDEntryPx)
            XMLUtil.SaveAttribute(node, "MDEntrySize", entry.MDEntrySize)
            XMLUtil.SaveAttribute(node, "MDVolumeType", entry.MDVolumeType)
        Next

        ' Only the root's OuterXml is returned. No XML declaration is added, and the XmlDocument
        ' serves just to create the nodes.
        Return oXmlRootNode.OuterXml
    End Function


End Class

''' <summary>
''' Same layout as MsgCBOECSMMarketDataRefresh without PrevClosePx and TradeVolume, so the entry
''' count follows straight after ApplSeqNum.
''' </summary>
Public Class MsgCBOECSMMarketRefresh
    Inherits MsgCBOECSM

    Private Const mciMessageVersion As Short = 1

    Public Property ClassKey As Integer
    Public Property SecurityID As Integer
    Public Property SecurityTradingStatus As Integer
    Public Property PriceType As Integer
    Public Property ApplSeqNum As Long

    Public MDEntries As List(Of MDEntry)

    ''' <summary>
    ''' Same fields as the other four-field entry classes, but a separate nested type.
    ''' </summary>
    Public Class MDEntry
        Public Property MDEntryType As String
        Public Property MDEntryPx As Decimal
        Public Property MDEntrySize As Integer
        Public Property MDVolumeType As Integer

        Public Sub New(ByVal psMDEntryType As String, ByVal pdMDEntryPx As Decimal, ByVal piMDEntrySize As Integer, ByVal piMDVolumeType As Integer)
            MDEntryType = psMDEntryType
            MDEntryPx = pdMDEntryPx
            MDEntrySize = piMDEntrySize
            MDVolumeType = piMDVolumeType
        End Sub
    End Class

    Public Sub New()
        MyBase.New(MessageType.CBOECSMMarketRefresh, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' As in the other classes, the byte-array overload registers the Depth category and the
    ''' parameterless one registers Misc.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CBOECSMMarketRefresh, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    Protected Overrides Sub InitMessageData()
        ClassKey = 0
        SecurityID = 0
        SecurityTradingStatus = 0
        PriceType = 0
        ApplSeqNum = 0

        ' An empty list here means a freshly built message encodes a zero entry count.
        MDEntries = New List(Of MDEntry)

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemoryStream As New MemoryStream()
        Dim loBinaryWriter As New BinaryWriter(loMemoryStream)

        EncodeUint32(ClassKey, loBinaryWriter)
        EncodeUint32(SecurityID, loBinaryWriter)
        EncodeUint8(SecurityTradingStatus, loBinaryWriter)
        EncodeUint8(PriceType, loBinaryWriter)
        ' ApplSeqNum is the last header field. The count byte is written right after it, with no
        ' decimal or volume fields in between.
        EncodeUint32(ApplSeqNum, loBinaryWriter)
        EncodeUint8(MDEntries.Count, loBinaryWriter)

        For Each entry In MDEntries
            EncodeSBString(entry.MDEntryType, loBinaryWriter)
            EncodeDecimal(entry.MDEntryPx, loBinaryWriter)
            EncodeUint32(entry.MDEntrySize, loBinaryWriter)
            EncodeUint8(entry.MDVolumeType, loBinaryWriter)
        Next

        Return loMemoryStream.ToArray()
    End Function


    ''' <summary>
    ''' Reads the layout BuildMessageBytes writes, starting at offset zero, with no length checks
    ''' before each read.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim liIndex As Integer

        liIndex = 0
        ClassKey = CType(DecodeUint32(pbData, liIndex), Integer)
        liIndex = liIndex + 4
        SecurityID = CType(DecodeUint32(pbData, liIndex), Integer)
        liIndex = liIndex + 4
        SecurityTradingStatus = CType(pbData(liIndex), Integer)
        liIndex = liIndex + LEN_UINT8
        PriceType = CType(pbData(liIndex), Integer)
        liIndex = liIndex + LEN_UINT8
        ApplSeqNum = CType(DecodeUint32(pbData, liIndex), Integer)
        liIndex = liIndex + 4

        ' The count byte sits after 4+4+4 = 12 fixed bytes plus two LEN_UINT8 fields.
        Dim liMDEntryCount As Integer
        liMDEntryCount = CType(pbData(liIndex), Integer)
        liIndex = liIndex + LEN_UINT8

        ' Replaces the list rather than appending, so parsing twice does not duplicate entries.
        MDEntries = New List(Of MDEntry)
        For liIndex2 As Integer = 0 To liMDEntryCount - 1
            Dim sMDEntryType As String
            Dim dlMDEntryPx As Decimal
            Dim liMDEntrySize As Integer
            Dim liMDVolumeType As Integer


            ' One byte per entry type, decoded as ASCII.
            sMDEntryType = System.Text.Encoding.ASCII.GetString(pbData, liIndex, 1)
            liIndex = liIndex + 1
            dlMDEntryPx = DecodeDecimal(pbData, liIndex)
            liIndex = liIndex + 5
            liMDEntrySize = CType(DecodeUint32(pbData, liIndex), Integer)
            liIndex = liIndex + 4
            liMDVolumeType = CType(pbData(liIndex), Integer)
            liIndex = liIndex + LEN_UINT8
            ' Each entry spans 10 bytes plus LEN_UINT8. For example, three entries advance the
            ' index by 30 plus three times LEN_UINT8.
            MDEntries.Add(New MDEntry(sMDEntryType, dlMDEntryPx, liMDEntrySize, liMDVolumeType))
        Next

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDocument As XmlDocument
        Dim oXmlRootNode As XmlNode
        oXmlDocument = New XmlDocument
        oXmlRootNode = oXmlDocument.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        oXmlDocument.AppendChild(oXmlRootNode)
        XMLUtil.SaveAttribute(oXmlRootNode, "ClassKey", ClassKey)
        XMLUtil.SaveAttribute(oXmlRootNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(oXmlRootNode, "SecurityTradingStatus", SecurityTradingStatus)
        XMLUtil.SaveAttribute(oXmlRootNode, "PriceType", PriceType)
        ' The XML carries the same header values as the binary form, and the entries follow as
        ' child elements.
        XMLUtil.SaveAttribute(oXmlRootNode, "ApplSeqNum", ApplSeqNum)

        For Each entry In MDEntries
            Dim node As XmlNode
            node = oXmlDocument.CreateNode(XmlNodeType.Element, "MDEntry", "")
            oXmlRootNode.AppendChild(node)
            XMLUtil.SaveAttribute(node, "MDEntryType", entry.MDEntryType)
            XMLUtil.SaveAttribute(node, "MDEntryPrice", entry.MDEntryPx)
            XMLUtil.SaveAttribute(node, "MDEntrySize", entry.MDEntrySize)
            XMLUtil.SaveAttribute(node, "MDVolumeType", entry.MDVolumeType)
        Next

        Return oXmlRootNode.OuterXml
    End Function


End Class

''' <summary>
''' The smallest header of the four: only ClassKey, SecurityID, status and price type come before
''' the entries, which still carry a volume type.
''' </summary>
Public Class MsgCBOECSMMarketUpdate
    Inherits MsgCBOECSM

    Private Const mciMessageVersion As Short = 1

    Public Property ClassKey As Integer
    Public Property SecurityID As Integer
    Public Property SecurityTradingStatus As Integer
    Public Property PriceType As Integer

    Public MDEntries As List(Of MDEntry)

    Public Class MDEntry
        Public Property MDEntryType As String
        Public Property MDEntryPx As Decimal
        Public Property MDEntrySize As Integer
        Public Property MDVolumeType As Integer

        Public Sub New(ByVal psMDEntryType As String, ByVal pdMDEntryPx As Decimal, ByVal piMDEntrySize As Integer, ByVal piMDVolumeType As Integer)
            MDEntryType = psMDEntryType
            MDEntryPx = pdMDEntryPx
            MDEntrySize = piMDEntrySize
            MDVolumeType = piMDVolumeType
        End Sub
    End Class

    Public Sub New()
        MyBase.New(MessageType.CBOECSMMarketUpdate, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Passes the received version and mciMessageVersion to the base and registers the Depth
    ''' category.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CBOECSMMarketUpdate, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    Protected Overrides Sub InitMessageData()
        ClassKey = 0
        SecurityID = 0
        SecurityTradingStatus = 0
        PriceType = 0

        ' Keeps MDEntries non-null so both build methods can iterate at once.
        MDEntries = New List(Of MDEntry)

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemoryStream As New MemoryStream()
        Dim loBinaryWriter As New BinaryWriter(loMemoryStream)

        EncodeUint32(ClassKey, loBinaryWriter)
        EncodeUint32(SecurityID, loBinaryWriter)
        EncodeUint8(SecurityTradingStatus, loBinaryWriter)
        EncodeUint8(PriceType, loBinaryWriter)
        ' Without a sequence number or decimals, the count byte follows the two single-byte fields
        ' directly.
        EncodeUint8(MDEntries.Count, loBinaryWriter)

        For Each entry In MDEntries
            EncodeSBString(entry.MDEntryType, loBinaryWriter)
            EncodeDecimal(entry.MDEntryPx, loBinaryWriter)
            EncodeUint32(entry.MDEntrySize, loBinaryWriter)
            EncodeUint8(entry.MDVolumeType, loBinaryWriter)
        Next

        Return loMemoryStream.ToArray()
    End Function


    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim liIndex As Integer

        ' Parsing begins at the first byte of pbData, which must be ClassKey.
        liIndex = 0
        ClassKey = CType(DecodeUint32(pbData, liIndex), Integer)
        liIndex = liIndex + 4
        SecurityID = CType(DecodeUint32(pbData, liIndex), Integer)
        liIndex = liIndex + 4
        SecurityTradingStatus = CType(pbData(liIndex), Integer)
        liIndex = liIndex + LEN_UINT8
        PriceType = CType(pbData(liIndex), Integer)
        liIndex = liIndex + LEN_UINT8

        ' The count byte sits after 4+4 = 8 bytes plus two LEN_UINT8 fields.
        Dim liMDEntryCount As Integer
        liMDEntryCount = CType(pbData(liIndex), Integer)
        liIndex = liIndex + LEN_UINT8

        MDEntries = New List(Of MDEntry)
        ' A zero count leaves the loop unexecuted and the list empty.
        For liIndex2 As Integer = 0 To liMDEntryCount - 1
            Dim sMDEntryType As String
            Dim dlMDEntryPx As Decimal
            Dim liMDEntrySize As Integer
            Dim liMDVolumeType As Integer


            ' Reads exactly one byte as the entry type.
            sMDEntryType = System.Text.Encoding.ASCII.GetString(pbData, liIndex, 1)
            liIndex = liIndex + 1
            dlMDEntryPx = DecodeDecimal(pbData, liIndex)
            liIndex = liIndex + 5
            liMDEntrySize = CType(DecodeUint32(pbData, liIndex), Integer)
            liIndex = liIndex + 4
            liMDVolumeType = CType(pbData(liIndex), Integer)
            liIndex = liIndex + LEN_UINT8
            ' The entry type, price, size and volume type are consumed in the same order the
            ' encoder wrote them.
            MDEntries.Add(New MDEntry(sMDEntryType, dlMDEntryPx, liMDEntrySize, liMDVolumeType))
        Next

    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDocument As XmlDocument
        Dim oXmlRootNode As XmlNode
        oXmlDocument = New XmlDocument
        oXmlRootNode = oXmlDocument.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        oXmlDocument.AppendChild(oXmlRootNode)
        XMLUtil.SaveAttribute(oXmlRootNode, "ClassKey", ClassKey)
        XMLUtil.SaveAttribute(oXmlRootNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(oXmlRootNode, "SecurityTradingStatus", SecurityTradingStatus)
        ' Only the four header fields appear as root attributes. Each entry becomes one MDEntry
        ' child element.
        XMLUtil.SaveAttribute(oXmlRootNode, "PriceType", PriceType)

        For Each entry In MDEntries
            Dim node As XmlNode
            node = oXmlDocument.CreateNode(XmlNodeType.Element, "MDEntry", "")
            oXmlRootNode.AppendChild(node)
            XMLUtil.SaveAttribute(node, "MDEntryType", entry.MDEntryType)
            XMLUtil.SaveAttribute(node, "MDEntryPrice", entry.MDEntryPx)
            XMLUtil.SaveAttribute(node, "MDEntrySize", entry.MDEntrySize)
            XMLUtil.SaveAttribute(node, "MDVolumeType", entry.MDVolumeType)
        Next

        Return oXmlRootNode.OuterXml
    End Function


End Class

''' <summary>
''' Drops SecurityTradingStatus and ApplSeqNum from the header but keeps PrevClosePx and
''' TradeVolume. Its entries have no volume type.
''' </summary>
Public Class MsgCBOECSMRecapUpdate
    Inherits MsgCBOECSM

    Private Const mciMessageVersion As Short = 1

    Public Property ClassKey As Integer
    Public Property SecurityID As Integer
    Public Property PriceType As Integer
    Public Property PrevClosePx As Decimal
    Public Property TradeVolume As Integer

    Public MDEntries As List(Of MDEntry)

    ''' <summary>
    ''' Has three fields, matching the ten-byte entry record this class reads and writes.
    ''' </summary>
    Public Class MDEntry
        Public Property MDEntryType As String
        Public Property MDEntryPx As Decimal
        Public Property MDEntrySize As Integer

        Public Sub New(ByVal psMDEntryType As String, ByVal pdMDEntryPx As Decimal, ByVal piMDEntrySize As Integer)
            MDEntryType = psMDEntryType
            MDEntryPx = pdMDEntryPx
            MDEntrySize = piMDEntrySize
        End Sub
    End Class

    Public Sub New()
        MyBase.New(MessageType.CBOECSMRecapUpdate, MessageCategory.Misc, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Registers the Depth category and forwards both versions to the base, as the other message
    ''' classes do.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.CBOECSMRecapUpdate, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

    Protected Overrides Sub InitMessageData()
        ClassKey = 0
        SecurityID = 0
        PriceType = 0
        PrevClosePx = 0D
        TradeVolume = 0

        ' An empty list gives a zero count in BuildMessageBytes and no child elements in
        ' BuildMessageXML.
        MDEntries = New List(Of MDEntry)

    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMemoryStream As New MemoryStream()
        Dim loBinaryWriter As New BinaryWriter(loMemoryStream)

        EncodeUint32(ClassKey, loBinaryWriter)
        EncodeUint32(SecurityID, loBinaryWriter)
        ' PriceType follows SecurityID directly, because this message has no status byte.
        EncodeUint8(PriceType, loBinaryWriter)
        EncodeDecimal(PrevClosePx, loBinaryWriter)
        EncodeUint32(TradeVolume, loBinaryWriter)
        EncodeUint8(MDEntries.Count, loBinaryWriter)

        ' Each entry writes only type, price and size, so nothing is written after MDEntrySize.
        For Each entry In MDEntries
            EncodeSBString(entry.MDEntryType, loBinaryWriter)
            EncodeDecimal(entry.MDEntryPx, loBinaryWriter)
            EncodeUint32(entry.MDEntrySize, loBinaryWriter)
        Next

        Return loMemoryStream.ToArray()
    End Function


    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim liIndex As Integer

        liIndex = 0
        ClassKey = CType(DecodeUint32(pbData, liIndex), Integer)
        liIndex = liIndex + 4
        SecurityID = CType(DecodeUint32(pbData, liIndex), Integer)
        liIndex = liIndex + 4
        PriceType = CType(pbData(liIndex), Integer)
        liIndex = liIndex + LEN_UINT8
        PrevClosePx = DecodeDecimal(pbData, liIndex)
        liIndex = liIndex + 5
        TradeVolume = CType(DecodeUint32(pbData, liIndex), Integer)
        liIndex = liIndex + 4

        ' The count byte sits after 4+4+5+4 = 17 fixed bytes plus one LEN_UINT8 field.
        Dim liMDEntryCount As Integer
        liMDEntryCount = CType(pbData(liIndex), Integer)
        liIndex = liIndex + LEN_UINT8

        ' A new list replaces whatever InitMessageData created.
        MDEntries = New List(Of MDEntry)
        For liIndex2 As Integer = 0 To liMDEntryCount - 1
            Dim sMDEntryType As String
            Dim dlMDEntryPx As Decimal
            Dim liMDEntrySize As Integer


            ' One ASCII byte gives the entry type.
            sMDEntryType = System.Text.Encoding.ASCII.GetString(pbData, liIndex, 1)
            liIndex = liIndex + 1
            dlMDEntryPx = DecodeDecimal(pbData, liIndex)
            liIndex = liIndex + 5
            liMDEntrySize = CType(DecodeUint32(pbData, liIndex), Integer)
            liIndex = liIndex + 4
            ' Each entry spans exactly 1+5+4 = 10 bytes, so three entries advance the index by 30.
            MDEntries.Add(New MDEntry(sMDEntryType, dlMDEntryPx, liMDEntrySize))
        Next

    End Sub

    ''' <summary>
    ''' Mirrors the binary fields: PrevClosePx and TradeVolume on the root, and no MDVolumeType
    ''' attribute on the entries.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDocument As XmlDocument
        Dim oXmlRootNode As XmlNode
        oXmlDocument = New XmlDocument
        oXmlRootNode = oXmlDocument.CreateNode(XmlNodeType.Element, MessageType.ToString(), "")
        oXmlDocument.AppendChild(oXmlRootNode)
        XMLUtil.SaveAttribute(oXmlRootNode, "ClassKey", ClassKey)
        XMLUtil.SaveAttribute(oXmlRootNode, "SecurityID", SecurityID)
        XMLUtil.SaveAttribute(oXmlRootNode, "PriceType", PriceType)
        XMLUtil.SaveAttribute(oXmlRootNode, "PrevClosePx", PrevClosePx)
        XMLUtil.SaveAttribute(oXmlRootNode, "TradeVolume", TradeVolume)

        For Each entry In MDEntries
            Dim node As XmlNode
            node = oXmlDocument.CreateNode(XmlNodeType.Element, "MDEntry", "")
            oXmlRootNode.AppendChild(node)
            XMLUtil.SaveAttribute(node, "MDEntryType", entry.MDEntryType)
            ' As in the other classes, the price attribute is named MDEntryPrice.
            XMLUtil.SaveAttribute(node, "MDEntryPrice", entry.MDEntryPx)
            XMLUtil.SaveAttribute(node, "MDEntrySize", entry.MDEntrySize)
        Next

        Return oXmlRootNode.OuterXml
    End Function


End Class
