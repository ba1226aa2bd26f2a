' Encodes, decodes and renders as XML an incremental market-data update for one security. The
' layout is a fixed header, then a one-byte count of MDEntry records, each with its own one-byte
' count of VolumeEntry records. BuildMessageBytes and ParseMessageBytes must walk the same fields
' in the same order and at the same widths, because the parser moves its position by hand and the
' data holds no length markers. The receive constructor passes the payload to the base class, and
' the parse override rebuilds MDEntries from it. The XML override nests volumes inside entries in
' the same way.
Imports System.ComponentModel
Imports System.Text
Imports System.Xml
Imports System.IO

Public Class MsgCBOECSMIncrementalRefresh
    Inherits MsgCBOECSM

#Region " Message properties "
    Private Const mciMessageVersion As Int16 = 1

    Public ClassKey As Integer
    Public SecurityID As Integer
    Public RptSeq As Integer
    Public SecurityTradingStatus As Integer
    Public PriceType As Integer
    ''' <summary>
    ''' Ordered list of price-level updates. InitMessageData and ParseMessageBytes both leave it
    ''' non-null, and both build methods enumerate it, so callers should add to it rather than set
    ''' it to Nothing.
    ''' </summary>
    Public MDEntries As System.Collections.Generic.List(Of MDEntry)

    ''' <summary>
    ''' One size figure for a price level, tagged with a volume type. The parser reads it as a
    ''' 1-byte type followed by a 4-byte size, so each one takes 5 bytes.
    ''' </summary>
    Public Class VolumeEntry
        Public ReadOnly MDVolumeType As Integer
        Public ReadOnly MDEntrySize As Integer

        Public Sub New(ByVal psMDVolumeType As Integer, _
                       ByVal psMDEntrySize As Integer)

            Me.MDVolumeType = psMDVolumeType
            Me.MDEntrySize = psMDEntrySize

        End Sub
    End Class

    Public Class MDEntry

        ''' <summary>
        ''' The only field that stays writable after construction, so an entry's action can be
        ''' changed in place while its type, level, price and volumes stay fixed.
        ''' </summary>
        Public MDUpdateAction As Integer
        Public ReadOnly MDEntryType As String
        Public ReadOnly MDPriceLevel As Integer
        Public ReadOnly MDEntryPx As Decimal
        Public ReadOnly MDVolumeEntries As IEnumerable(Of VolumeEntry)

        Public Sub New(ByVal piMDUpdateAction As Integer, _
              ByVal psMDEntryType As String, _
              ByVal piMDEntryPriceLevel As Integer, _
              ByVal pdMDEntryPx As Decimal, _
              ByVal poVolumeEntries As System.Collections.Generic.List(Of VolumeEntry))

            Me.MDUpdateAction = piMDUpdateAction
            Me.MDEntryType = psMDEntryType
            Me.MDPriceLevel = piMDEntryPriceLevel
            Me.MDEntryPx = pdMDEntryPx
            ' Copies the list into a new array, so adding to or clearing the caller's list
            ' afterward does not change this entry.
            Me.MDVolumeEntries = poVolumeEntries.ToArray

        End Sub
    End Class

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Create the message to be filled before sending.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.CBOECSMIncrementalRefresh, MessageCategory.Misc, mciMessageVersion)
    End Sub
    ''' <summary>
    ''' Process a received message
    ''' </summary>
    ''' <param name="piMessageVersion">Version of message to use when parsing</param>
    ''' <param name="pbData">Data containing the message</param>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.CBOECSMIncrementalRefresh, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

#End Region
#Region " Public Methods "
    ''' <summary>
    ''' Initialize the message members to defaults
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Me.ClassKey = 0
        Me.SecurityID = 0
        Me.RptSeq = 0
        Me.SecurityTradingStatus = 0
        Me.PriceType = 0
        ' Starts with an empty list so both build methods can enumerate it even when no entries
        ' were added.
        Me.MDEntries = New System.Collections.Generic.List(Of MDEntry)
    End Sub

    ''' <summary>
    ''' Build the message from the message members
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As MemoryStream = New MemoryStream()
        Dim oBinaryWriter As BinaryWriter = New BinaryWriter(oStream)

        ' Save the message data
        MsgCBOECSM.EncodeUint32(Me.ClassKey, oBinaryWriter)
        MsgCBOECSM.EncodeUint32(Me.SecurityID, oBinaryWriter)
        MsgCBOECSM.EncodeUint32(Me.RptSeq, oBinaryWriter)
        MsgCBOECSM.EncodeUint8(Me.SecurityTradingStatus, oBinaryWriter)
        MsgCBOECSM.EncodeUint8(Me.PriceType, oBinaryWriter)
        ' The entry count goes out as a single byte and the parser reads it from a single byte, so
        ' a message carries at most 255 entries.
        MsgCBOECSM.EncodeUint8(MDEntries.Count, oBinaryWriter)
        For Each oData As MDEntry In MDEntries
            MsgCBOECSM.EncodeUint8(oData.MDUpdateAction, oBinaryWriter)
            MsgCBOECSM.EncodeSBString(oData.MDEntryType, oBinaryWriter)
            MsgCBOECSM.EncodeUint8(oData.MDPriceLevel, oBinaryWriter)
            MsgCBOECSM.EncodeDecimal(oData.MDEntryPx, oBinaryWriter)
            ' Each entry has its own volume count, taken from the array made in the MDEntry
            ' constructor, which is why the parser rebuilds a separate list per entry.
            MsgCBOECSM.EncodeUint8(oData.MDVolumeEntries.Count, oBinaryWriter)
            For Each oVolumeData As VolumeEntry In oData.MDVolumeEntries
                MsgCBOECSM.EncodeUint8(oVolumeData.MDVolumeType, oBinaryWriter)
                MsgCBOECSM.EncodeUint32(oVolumeData.MDEntrySize, oBinaryWriter)
            Next
        Next

        BuildMessageBytes = oStream.ToArray()
    End Function

    ''' <summary>
    ''' Parse the message into the message members
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        ' Each field advances the position by its fixed width. The header takes 4+4+4+1+1 = 14
        ' bytes, so the entry count sits at offset 14 and the first entry starts at 15.
        Dim iPos As Integer = 0

        Me.ClassKey = Convert.ToInt32(MsgCBOECSM.DecodeUint32(pbData, iPos))
        iPos += 4
        Me.SecurityID = Convert.ToInt32(MsgCBOECSM.DecodeUint32(pbData, iPos))
        iPos += 4
        Me.RptSeq = Convert.ToInt32(MsgCBOECSM.DecodeUint32(pbData, iPos))
        iPos += 4
        Me.SecurityTradingStatus = Convert.ToInt32(pbData(iPos))
        iPos += 1
        Me.PriceType = Convert.ToInt32(pbData(iPos))
        iPos += 1
        Dim iNumMDEntries As Integer
        Dim iMDUpdateAction As Integer
        Dim sMDEntryType As String
        Dim nMDPriceLevel As Integer
        Dim dMDEntryPx As Decimal
        Dim lMDVolumeEntries As List(Of VolumeEntry)
        Dim iNumMDVolumeEntries As Integer
        Dim iMDVolumeType As Integer
        Dim iMDEntrySize As Integer

        ' Reuses any existing list but empties it first, so entries from an earlier parse or from
        ' a caller are not kept alongside the new ones.
        If Me.MDEntries Is Nothing Then
            Me.MDEntries = New System.Collections.Generic.List(Of MDEntry)
        Else
            Me.MDEntries.Clear()
        End If

        ' A count of zero skips the loop and leaves MDEntries empty. If the buffer is shorter than
        ' the counts imply, the first direct byte read past the end throws
        ' IndexOutOfRangeException.
        iNumMDEntries = Convert.ToInt32(pbData(iPos))
        iPos += 1

        For i As Integer = 0 To iNumMDEntries - 1
            iMDUpdateAction = Convert.ToInt32(pbData(iPos))
            iPos += 1
            ' Reads the entry type as exactly one ASCII byte, not as a length-prefixed string.
            sMDEntryType = System.Text.Encoding.ASCII.GetString(pbData, iPos, 1)
            iPos += 1
            nMDPriceLevel = Convert.ToInt32(pbData(iPos))
            iPos += 1
            ' The price takes 5 bytes. That makes each entry 1+1+1+5+1 = 9 bytes before its
            ' volumes.
            dMDEntryPx = MsgCBOECSM.DecodeDecimal(pbData, iPos)
            iPos += 5
            iNumMDVolumeEntries = Convert.ToInt32(pbData(iPos))
            iPos += 1
            lMDVolumeEntries = New List(Of VolumeEntry)
            ' Reads iNumMDVolumeEntries volumes of 5 bytes each. For example, one entry with two
            ' volumes makes the payload 15 + 9 + 10 = 34 bytes.
            For j As Integer = 0 To iNumMDVolumeEntries - 1
                iMDVolumeType = Convert.ToInt32(pbData(iPos))
                iPos += 1
                iMDEntrySize = Convert.ToInt32(MsgCBOECSM.DecodeUint32(pbData, iPos))
                iPos += 4
                lMDVolumeEntries.Add(New VolumeEntry(iMDVolumeType, iMDEntrySize))
            Next
            ' The list built above is copied into an array by the MDEntry constructor, so a new
            ' list is made for each entry.
            Me.MDEntries.Add(New MDEntry(iMDUpdateAction, _
                                         sMDEntryType, _
                                         nMDPriceLevel, _
                                         dMDEntryPx, _
                                         lMDVolumeEntries))
        Next
    End Sub
    ''' <summary>
    ''' Build the message XML from the message members
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As XmlDocument = New XmlDocument()
        Dim oXmlMsg As XmlNode = oXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        oXmlDoc.AppendChild(oXmlMsg)
        XMLUtil.SaveAttribute(oXmlMsg, "ClassKey", Me.ClassKey)
        XMLUtil.SaveAttribute(oXmlMsg, "SecurityID", Me.SecurityID)
        XMLUtil.SaveAttribute(oXmlMsg, "RptSeq", Me.RptSeq)
        XMLUtil.SaveAttribute(oXmlMsg, "SecurityTradingStatus", Me.SecurityTradingStatus)
        XMLUtil.SaveAttribute(oXmlMsg, "PriceType", Me.PriceType)
        Dim oXmlMDEntry As XmlNode
        Dim oXmlVolumeEntry As XmlNode
        For Each oMDEntry As MDEntry In MDEntries
            ' Each entry becomes an L2MDEntry child of the root, and its volumes become
            ' L2VolumeEntry children of that entry, matching the nesting in the binary form.
            oXmlMDEntry = oXmlMsg.OwnerDocument.CreateNode(XmlNodeType.Element, "L2MDEntry", "")
            oXmlMsg.AppendChild(oXmlMDEntry)
            XMLUtil.SaveAttribute(oXmlMDEntry, "MDUpdateAction", oMDEntry.MDUpdateAction)
            XMLUtil.SaveAttribute(oXmlMDEntry, "MDEntryType", oMDEntry.MDEntryType)
            XMLUtil.SaveAttribute(oXmlMDEntry, "MDPriceLevel", oMDEntry.MDPriceLevel)
            XMLUtil.SaveAttribute(oXmlMDEntry, "MDEntryPx", oMDEntry.MDEntryPx)
            For Each oVolumeEntry As VolumeEntry In oMDEntry.MDVolumeEntries
                oXmlVolumeEntry = oXmlMsg.OwnerDocument.CreateNode(XmlNodeType.Element, "L2VolumeEntry", "")
                oXmlMDEntry.AppendChild(oXmlVolumeEntry)
                XMLUtil.SaveAttribute(oXmlVolumeEntry, "MDVolumeType", oVolumeEntry.MDVolumeType)
                XMLUtil.SaveAttribute(oXmlVolumeEntry, "MDEntrySize", oVolumeEntry.MDEntrySize)
            Next
        Next
        ' Returns only the root element's markup and no XML declaration.
        BuildMessageXML = oXmlMsg.OuterXml
    End Function

#End Region
End Class
