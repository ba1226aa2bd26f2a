' Encodes, decodes and renders as XML a list of typed prices for one symbol. As the parser reads
' it, the binary form is a length-prefixed ASCII Symbol, then a one-byte entry count, then a
' one-byte type and a 5-byte price for each entry. BuildMessageBytes and ParseMessageBytes must
' keep that order. The XML form puts Symbol on the root element and one MDEntry child under it for
' each entry.
Imports System.Text
Imports System.Xml
Imports System.IO

Public Class MsgCBOECSMIndexValue
    Inherits MsgCBOECSM

#Region " Message properties "
    Private Const mciMessageVersion As Int16 = 1

    ''' <summary>
    ''' Entries in message order. InitMessageData and ParseMessageBytes each replace it with a new
    ''' list, so a reference taken before parsing keeps pointing at the old list.
    ''' </summary>
    Public MDEntries As System.Collections.Generic.List(Of MDEntry)

    Public Class MDEntry
        Public Property MDEntryType() As String
        Public Property MDEntryPx() As Decimal

        Public Sub New(ByVal psMDEntryType As String, _
              ByVal pdMDEntryPx As Decimal)

            Me.MDEntryType = psMDEntryType
            Me.MDEntryPx = pdMDEntryPx

        End Sub
    End Class

#End Region


    Public Property Symbol() As String


#Region " Constructors "

    ''' <summary>
    ''' Create the message to be filled before sending.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.CBOECSMIndexValue, MessageCategory.Misc, mciMessageVersion)
    End Sub
    ''' <summary>
    ''' Process a received message
    ''' </summary>
    ''' <param name="piMessageVersion">Version of message to use when parsing</param>
    ''' <param name="pbData">Data containing the message</param>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.CBOECSMIndexValue, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
    End Sub

#End Region


#Region " Public Methods "
    ''' <summary>
    ''' Initialize the message members to defaults
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Me.Symbol = ""
        Me.MDEntries = New System.Collections.Generic.List(Of MDEntry)
    End Sub

    ''' <summary>
    ''' Build the message from the message members
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oStream As MemoryStream = New MemoryStream()
        Dim oBinaryWriter As BinaryWriter = New BinaryWriter(oStream)

        ' Save the message data

        MsgCBOECSM.EncodeString(Me.Symbol, oBinaryWriter)
        ' Written as one byte and read back from one byte, so a message carries at most 255
        ' entries.
        MsgCBOECSM.EncodeUint8(MDEntries.Count, oBinaryWriter)
        For Each oData As MDEntry In MDEntries
            MsgCBOECSM.EncodeSBString(oData.MDEntryType, oBinaryWriter)
            MsgCBOECSM.EncodeDecimal(oData.MDEntryPx, oBinaryWriter)
        Next

        BuildMessageBytes = oStream.ToArray()
    End Function

    ''' <summary>
    ''' Parse the message into the message members
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim iPos As Integer = 0

        ' The first byte gives the symbol length and the bytes after it hold the ASCII text. With
        ' pbData(0) = 3, Symbol is bytes 1 to 3 and iPos moves to 4.
        Me.Symbol = System.Text.Encoding.ASCII.GetString(pbData, iPos + 1, pbData(iPos))
        iPos += pbData(iPos) + 1

        Dim iNumMDEntries As Integer

        ' Each entry after this count takes 6 bytes. A three-character symbol with two entries
        ' gives 1 + 3 + 1 + 12 = 17 bytes. A count of zero leaves MDEntries empty.
        iNumMDEntries = Convert.ToInt32(pbData(iPos))
        iPos += 1

        ' Replaces the list on every parse rather than clearing it, so entries never build up
        ' across parses.
        Me.MDEntries = New System.Collections.Generic.List(Of MDEntry)
        Dim sMDEntryType As String
        Dim dMDEntryPx As Decimal
        For i As Integer = 0 To iNumMDEntries - 1
            ' The entry type is exactly one ASCII byte, and the price after it takes 5 bytes.
            sMDEntryType = System.Text.Encoding.ASCII.GetString(pbData, iPos, 1)
            iPos += 1
            dMDEntryPx = MsgCBOECSM.DecodeDecimal(pbData, iPos)
            iPos += 5
            Me.MDEntries.Add(New MDEntry(sMDEntryType, _
                                         dMDEntryPx))
        Next
    End Sub
    ''' <summary>
    ''' Build the message XML from the message members
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As XmlDocument = New XmlDocument()
        Dim oXmlMsg As XmlNode = oXmlDoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString(), "")
        oXmlDoc.AppendChild(oXmlMsg)
        XMLUtil.SaveAttribute(oXmlMsg, "Symbol", Me.Symbol)
        Dim oXmlMD As XmlNode
        For Each oMD As MDEntry In MDEntries
            oXmlMD = oXmlDoc.CreateNode(XmlNodeType.Element, "MDEntry", "")
            oXmlMsg.AppendChild(oXmlMD)
            XMLUtil.SaveAttribute(oXmlMD, "MDEntryType", oMD.MDEntryType)
            ' The price attribute is named MDEntryPrice, not MDEntryPx, so anything reading this
            ' XML must use that name.
            XMLUtil.SaveAttribute(oXmlMD, "MDEntryPrice", oMD.MDEntryPx)
        Next

        BuildMessageXML = oXmlMsg.OuterXml
    End Function

#End Region
End Class
