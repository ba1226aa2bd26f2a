' Carries a full depth snapshot for one security: header fields, then price-level entries that
' each hold their own volume entries. BuildMessageBytes writes this two-level structure with a
' count byte before each list. ParseMessageBytes reads it back in the same order, so the two must
' change together. BuildMessageXML mirrors the nesting as L2MDEntry elements holding L2VolumeEntry
' children. The nested entry objects are read-only once built; only the outer MDEntries list is
' mutable.
Imports System.Xml
Public Class MsgCBOECSMSnapshotFullRefresh
    Inherits MsgCBOECSM
    '***************************************************************************
    ' Class MsgCBOECSMSnapshotFullRefresh define internal distribution 
    ' message format
    '*************************************************************************
    Const mciMessageVersion As Int16 = 1

    Public ClassKey As Int32
    Public SecurityID As Int32
    ''' <summary>
    ''' RptSeq travels as a full 4-byte value, while SecurityTradingStatus and PriceType travel as
    ''' one byte each.
    ''' </summary>
    Public RptSeq As Int32
    Public SecurityTradingStatus As Int32
    Public PriceType As Int32
    Public RefreshIndicator As String
    Public MDEntries As List(Of MDEntry)

    Public Sub New()
        ' create message
        MyBase.New(MessageType.CBOECSMSnapshotFullRefresh, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        ' create message
        MyBase.New(MessageType.CBOECSMSnapshotFullRefresh, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)

    End Sub

    Protected Overrides Sub InitMessageData()
        ' fill defaults
        Me.ClassKey = 0
        Me.SecurityID = 0
        Me.RptSeq = 0
        Me.SecurityTradingStatus = 0
        Me.PriceType = 0
        Me.RefreshIndicator = ""
        Me.MDEntries = New List(Of MDEntry)
    End Sub

    ''' <summary>
    ''' The header is 16 bytes: three 4-byte integers, then one byte each for status, price type,
    ''' refresh indicator and entry count. Each MDEntry adds 8 bytes (type, level, 5-byte price,
    ''' volume count) plus 5 per volume entry. So one level with two volumes makes 16 + 8 + 10 = 34
    ''' bytes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As New IO.MemoryStream()

        Dim oWriter As New IO.BinaryWriter(oStream)
        EncodeUint32(Me.ClassKey, oWriter)
        EncodeUint32(Me.SecurityID, oWriter)
        EncodeUint32(Me.RptSeq, oWriter)
        EncodeUint8(Me.SecurityTradingStatus, oWriter)
        EncodeUint8(Me.PriceType, oWriter)
        EncodeSBString(Me.RefreshIndicator, oWriter)
        EncodeUint8(Me.MDEntries.Count, oWriter)
        For Each oMdEntry In Me.MDEntries
            EncodeSBString(oMdEntry.MDEntryType, oWriter)
            ' MDPriceLevel and MDVolumeType are read back from one byte each, so values above 255
            ' cannot round-trip.
            EncodeUint8(oMdEntry.MDPriceLevel, oWriter)
            EncodeDecimal(oMdEntry.MDEntryPx, oWriter)
            ' The nested count comes before its volume entries, which lets the reader know how
            ' many to read in the inner loop.
            EncodeUint8(oMdEntry.MDVolumeEntries.Count(), oWriter)
            For Each oVolumeEntry In oMdEntry.MDVolumeEntries
                EncodeUint8(oVolumeEntry.MDVolumeType, oWriter)
                EncodeUint32(oVolumeEntry.MDEntrySize, oWriter)
            Next

        Next

        Return oStream.ToArray()
    End Function

    ''' <summary>
    ''' A single running iIndex serves both loop levels. A truncated buffer raises an index error
    ''' after some fields have already been set.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)

        Dim iIndex As Integer = 0
        ' extract
        Me.ClassKey = DecodeUint32(pbData, iIndex)
        iIndex += 4
        Me.SecurityID = DecodeUint32(pbData, iIndex)
        iIndex += 4
        Me.RptSeq = DecodeUint32(pbData, iIndex)
        iIndex += 4
        Me.SecurityTradingStatus = pbData(iIndex)
        iIndex += 1
        Me.PriceType = pbData(iIndex)
        iIndex += 1
        Me.RefreshIndicator = System.Text.Encoding.ASCII.GetString(pbData, iIndex, 1)
        iIndex += 1

        ' Unlike the header fields, the existing list is cleared and reused, so any caller still
        ' holding MDEntries sees it emptied and refilled by this parse.
        If Me.MDEntries Is Nothing Then
            Me.MDEntries = New List(Of MDEntry)
        Else
            Me.MDEntries.Clear()
        End If
        ' This is the outer count byte; zero leaves MDEntries empty.
        Dim iNuberOfEntries As Integer = pbData(iIndex)
        iIndex += 1

        For i As Integer = 0 To iNuberOfEntries - 1
            Dim sMDEntryType As String = System.Text.Encoding.ASCII.GetString(pbData, iIndex, 1)
            iIndex += 1
            Dim iMDPriceLevel As Integer = pbData(iIndex)
            iIndex += 1
            Dim dMDEntryPx As Decimal = DecodeDecimal(pbData, iIndex)
            iIndex += 5
            ' This per-level volume count is separate from the outer iNuberOfEntries; zero gives
            ' an entry with no volumes.
            Dim iNumberOfEntries As Integer = pbData(iIndex)
            iIndex += 1
            ' A fresh list is made for each level; MDEntry copies it into an array, so it is not
            ' shared afterwards.
            Dim volumeEntries As New List(Of VolumeEntry)
            For j As Integer = 0 To iNumberOfEntries - 1
                Dim piMDVolumeType As Integer = pbData(iIndex)
                iIndex += 1
                Dim piMPEntrySize As Integer = DecodeUint32(pbData, iIndex)
                iIndex += 4
                volumeEntries.Add(New VolumeEntry(piMDVolumeType, piMPEntrySize))
            Next
            Me.MDEntries.Add(New MDEntry(sMDEntryType, iMDPriceLevel, dMDEntryPx, volumeEntries))
        Next

    End Sub


    ''' <summary>
    ''' The XML is nested the same way as the bytes: each L2MDEntry carries type, level and price,
    ''' and holds one L2VolumeEntry child per volume entry in list order.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        ' create base document and root element
        Dim oXMLDoc As New XmlDocument()
        Dim oRoot As XmlNode = oXMLDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        oXMLDoc.AppendChild(oRoot)

        XMLUtil.SaveAttribute(oRoot, "ClassKey", Me.ClassKey)
        XMLUtil.SaveAttribute(oRoot, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(oRoot, "RptSeq", Me.RptSeq)
        XMLUtil.SaveAttribute(oRoot, "SecurityTradingStatus", Me.SecurityTradingStatus)
        XMLUtil.SaveAttribute(oRoot, "PriceType", Me.PriceType)
        XMLUtil.SaveAttribute(oRoot, "RefreshIndicator", Me.RefreshIndicator)
        For Each oDepth As MDEntry In MDEntries
            Dim oL2EntryNode As XmlNode = oRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "L2MDEntry", "")
            oRoot.AppendChild(oL2EntryNode)
            XMLUtil.SaveAttribute(oL2EntryNode, "MDEntryType", oDepth.MDEntryType)
            XMLUtil.SaveAttribute(oL2EntryNode, "MDPriceLevel", oDepth.MDPriceLevel)
            XMLUtil.SaveAttribute(oL2EntryNode, "MDEntryPx", oDepth.MDEntryPx)
            For Each oVolumeEntry As VolumeEntry In oDepth.MDVolumeEntries
                Dim oL2VolumeEntry As XmlNode = oRoot.OwnerDocument.CreateNode(XmlNodeType.Element, "L2VolumeEntry", "")
                oL2EntryNode.AppendChild(oL2VolumeEntry)
                XMLUtil.SaveAttribute(oL2VolumeEntry, "MDVolumeType", oVolumeEntry.MDVolumeType)
                XMLUtil.SaveAttribute(oL2VolumeEntry, "MDEntrySize", oVolumeEntry.MDEntrySize)

            Next
        Next

        Return oRoot.OuterXml()

    End Function

    ''' <summary>
    ''' MDEntry is one price level. Its fields are ReadOnly, and the constructor copies the volume
    ''' list into an array, so the entry cannot be changed through these members after construction.
    ''' </summary>
    Public Class MDEntry
        Public ReadOnly MDEntryType As String
        Public ReadOnly MDPriceLevel As Integer
        Public ReadOnly MDEntryPx As Decimal
        Public ReadOnly MDVolumeEntries As IEnumerable(Of VolumeEntry)

        Public Sub New(ByVal psMDEntryType As String, ByVal piMDEntryPriceLevel As Integer, ByVal pdMDEntryPx As Decimal, ByVal poVolumeEntries As List(Of VolumeEntry))

            Me.MDEntryType = psMDEntryType
            Me.MDPriceLevel = piMDEntryPriceLevel
            Me.MDEntryPx = pdMDEntryPx
            Me.MDVolumeEntries = poVolumeEntries.ToArray()
        End Sub
    End Class

    ''' <summary>
    ''' VolumeEntry is one size at a price level, tagged with a volume type; both values are fixed
    ''' at construction.
    ''' </summary>
    Public Class VolumeEntry
        Public ReadOnly MDVolumeType As Integer
        Public ReadOnly MDEntrySize As Integer

        Public Sub New(ByVal psMDVolumeType As Integer, ByVal psMDEntrySize As Integer)
            Me.MDVolumeType = psMDVolumeType
            Me.MDEntrySize = psMDEntrySize
        End Sub
    End Class
End Class
