' Holds one exchange driver's contracts, each paired with a multicast group and keyed by contract
' name in a Hashtable. Add, Remove and Clear edit the table and raise Changed. Item and Contains
' look up exact names, and FindKey matches a pattern. BuildMessageBytes writes driver ID, prefix,
' count and each contract with its group. ParseMessageBytes rebuilds the table and reads a group
' only when MessageVersion is above 1. BuildMessageXML renders the prefix, the count and one
' Contract element per entry.
Imports System.Text


Public Class MsgExchangeContractList
    Inherits Message

    ' ExchangeContractList
    ' #define EXCHANGE_CONTRACT_LIST 2015
    ' WORD 2015; //Message ID: EXCHANGE_CONTRACT_LIST
    ' STRING ExchangeDriverID;
    ' STRING ExchangePrefix;
    ' INT Count;
    ' DO count
    ' STRING ExchangeContract;
    ' VERSION2 STRING MulticastGroup;

    Private Const mciMessageVersion As Short = 2

    Public Sub New()
        MyBase.new(MessageType.ExchangeContractList, MessageCategory.Misc, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.new(MessageType.ExchangeContractList, MessageCategory.Misc, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Public ExchangeDriverID As String
    Public ExchangePrefix As String

    ''' <summary>
    ''' Set to True by Add, Remove and Clear. Nothing in this class resets it, and parsing does not
    ''' touch it.
    ''' </summary>
    Public Changed As Boolean = False

    ''' <summary>
    ''' Maps contract name to Contract. InitMessageData creates it and each parse replaces it, so
    ''' the list methods depend on one of those having run.
    ''' </summary>
    Private moHash As Hashtable

    Public Class Contract
        Public ReadOnly ExchangeContract As String
        Public ReadOnly MulticastGroup As String
        Public Sub New(ByVal psExchangeContract As String, _
                       ByVal psMulticastGroup As String)
            Me.ExchangeContract = psExchangeContract
            Me.MulticastGroup = psMulticastGroup
        End Sub
    End Class

    Public Sub Add(ByVal psExchangeContract As String, _
                   ByVal psMulticastGroup As String)
        ' Hashtable.Add throws ArgumentException for a name already present, and it does so before
        ' Changed is set.
        moHash.Add(psExchangeContract, New Contract(psExchangeContract, psMulticastGroup))
        Me.Changed = True
    End Sub

    'Default Property
    Public ReadOnly Property _
        Item(ByVal psExchangeContract As String) As Contract
        Get
            ' An unknown name returns Nothing rather than throwing.
            Return CType(moHash(psExchangeContract), Contract)
        End Get
    End Property

    Public Function Contains(ByVal psExchangeContract As String) As Boolean
        Return moHash.Contains(psExchangeContract)
    End Function

    ''' <summary>
    ''' Uses the VB Like operator, so the argument is a pattern. With keys ESZ4 and ESH5, the
    ''' pattern ES?4 returns ESZ4. When several keys match, the one returned depends on Hashtable
    ''' enumeration order, which is not insertion order.
    ''' </summary>
    Public Function FindKey(ByVal psExchangeContract As String) As String
        Dim sContract As String
        For Each sContract In moHash.Keys
            If sContract Like psExchangeContract Then
                Return sContract
            End If
        Next
        ' An empty string, not Nothing, means no key matched.
        Return ""
    End Function

    Public ReadOnly Property Count() As Integer
        Get
            Return moHash.Count
        End Get
    End Property

    ''' <summary>
    ''' Enumerates Contract objects rather than names, in hash order.
    ''' </summary>
    Public Function GetEnumerator() As IEnumerator
        Return moHash.Values.GetEnumerator
    End Function

    Public Sub Remove(ByVal psExchangeContract As String)
        moHash.Remove(psExchangeContract)
        Me.Changed = True
    End Sub

    Public Sub Clear()
        moHash.Clear()
        Me.Changed = True
    End Sub

    Protected Overrides Sub InitMessageData()
        Me.ExchangeDriverID = ""
        Me.ExchangePrefix = ""
        moHash = New Hashtable
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New IO.MemoryStream
        Dim oWrite As New IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)
        ' BinaryWriter writes strings length-prefixed in UTF-8, and a null driver ID or prefix
        ' goes out as an empty string.
        oWrite.Write(IfNull(Me.ExchangeDriverID, ""))
        oWrite.Write(IfNull(Me.ExchangePrefix, ""))
        ' A four-byte count read back by ReadInt32; it tells the parser how many contract pairs
        ' follow.
        oWrite.Write(moHash.Count)

        Dim lContract As Contract

        For Each lContract In moHash.Values
            oWrite.Write(IfNull(lContract.ExchangeContract, ""))
            ' The group is always written after each contract. That pair layout is what the parser
            ' reads when MessageVersion is above 1.
            oWrite.Write(IfNull(lContract.MulticastGroup, ""))
        Next
        Return oMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemory As New IO.MemoryStream(pbData)
        Dim oRead As New IO.BinaryReader(oMemory, System.Text.Encoding.UTF8)
        ' The driver ID is upper-cased on read but not on write, so a lowercase ID comes back
        ' changed after a round trip.
        Me.ExchangeDriverID = UCase$(oRead.ReadString)
        Me.ExchangePrefix = oRead.ReadString
        moHash = New Hashtable

        Dim lnCount As Integer = oRead.ReadInt32()
        Dim lsExchangeContract As String
        ' Assigned only for versions above 1, so every version 1 contract gets an empty group.
        Dim lsMulticastGroup As String = ""

        For i As Integer = 0 To lnCount - 1
            lsExchangeContract = oRead.ReadString
            If MessageVersion > 1 Then
                lsMulticastGroup = oRead.ReadString
            End If
            ' A repeated contract name in the data makes Hashtable.Add throw and aborts the parse
            ' partway.
            moHash.Add(lsExchangeContract, New Contract(lsExchangeContract, lsMulticastGroup))
        Next
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXmlDoc As New Xml.XmlDocument
        Dim oXmlMessage As Xml.XmlNode = Nothing
        Dim oXmlContract As Xml.XmlNode = Nothing
        Dim oContract As Contract

        oXmlMessage = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlMessage)
        ' ExchangeDriverID is not traced; only the prefix, count and contracts appear.
        XMLUtil.SaveAttribute(oXmlMessage, "ExchangePrefix", Me.ExchangePrefix)

        XMLUtil.SaveAttribute(oXmlMessage, "Count", moHash.Count.ToString)
        For Each oContract In moHash.Values
            oXmlContract = oXmlDoc.CreateNode(Xml.XmlNodeType.Element, "Contract", "")
            oXmlMessage.AppendChild(oXmlContract)
            XMLUtil.SaveAttribute(oXmlContract, "ExchangeContract", oContract.ExchangeContract)
            XMLUtil.SaveAttribute(oXmlContract, "MulticastGroup", oContract.MulticastGroup)
        Next

        Return oXmlMessage.OuterXml
    End Function
End Class
