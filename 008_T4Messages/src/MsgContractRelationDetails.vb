''' <summary>
''' Answers with the relations of one exchange ID and contract ID, marked Obsolete: a list of
''' related contracts, each with a start and end date. Items enter through Add, from callers or from
''' ParseMessageBytes, and are held as immutable Relation objects in an ArrayList that
''' InitMessageData creates. The binary layout is the two header strings, an Int32 item count, then
''' two strings and two Int64 tick values per item. The XML form nests one Relation element per
''' item. Add, Remove and Clear take the SyncCtl lock, while indexing, Count, enumeration and the
''' Build methods read the list without it.
''' </summary>
<Obsolete("This class not needed when 2.0.70 is minimum version.")> _
Public Class MsgContractRelationDetails
    Inherits Message

    Const mciMessageVersion As Short = 1

    Public ExchangeID As String
    Public ContractID As String
    ''' <summary>
    ''' Untyped list; Item casts each element back to Relation, and Add is the only member here that
    ''' inserts, always a Relation.
    ''' </summary>
    Private moCol As ArrayList

    Public Sub New()
        MyBase.New(MessageType.ContractRelationDetails, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ContractRelationDetails, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    Public Sub Add(ByVal psExchangeID As String, ByVal psContractID As String, ByVal pdStartDate As Date, ByVal pdEndDate As Date)
        ' The Relation is built before the lock is taken, so the locked section holds only the
        ' list insert.
        Dim oItem As Relation = New Relation(psExchangeID, psContractID, pdStartDate, pdEndDate)
        SyncCtl.EnterLock("MsgContractRelationDetails::Add")
        Try
            moCol.Add(oItem)
        Finally
            SyncCtl.ExitLock("MsgContractRelationDetails::Add")
        End Try
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As Relation
        Get
            ' An index outside 0 to Count - 1 makes ArrayList throw ArgumentOutOfRangeException.
            Return CType(moCol.Item(index), Relation)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return moCol.Count
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator
        ' To support For Each
        Return moCol.GetEnumerator
    End Function

    Public Sub Remove(ByVal index As Integer)
        SyncCtl.EnterLock("MsgContractRelationDetails::Remove")
        Try
            moCol.RemoveAt(index)
        Finally
            SyncCtl.ExitLock("MsgContractRelationDetails::Remove")
        End Try
    End Sub

    Public Sub Clear()
        SyncCtl.EnterLock("MsgContractRelationDetails::Clear")
        Try
            moCol.Clear()
        Finally
            SyncCtl.ExitLock("MsgContractRelationDetails::Clear")
        End Try
    End Sub


    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        ContractID = ""
        moCol = New ArrayList
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMemoryStream As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oMemoryStream, System.Text.Encoding.UTF8)

        WriteShortString(oWriter, ExchangeID)
        WriteShortString(oWriter, ContractID)
        ' The item count is written as a 4-byte Int32 ahead of the items, and ParseMessageBytes
        ' relies on it to know how many to read.
        oWriter.Write(moCol.Count)

        For Each org As Relation In moCol
            WriteShortString(oWriter, org.ExchangeID)
            WriteShortString(oWriter, org.ContractID)
            ' Ticks count 100-nanosecond intervals from Date.MinValue, so the exact instant
            ' survives, but New Date(ticks) on parse does not restore the Kind.
            oWriter.Write(org.StartDate.Ticks)
            oWriter.Write(org.EndDate.Ticks)
        Next

        Return oMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemoryStream As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)

        ' A new list replaces any earlier items, so parsing never appends to existing content.
        moCol = New ArrayList
        ExchangeID = ReadShortString(oReader)
        ContractID = ReadShortString(oReader)
        ' A count of 2 reads two items of two strings and 16 bytes of ticks each, while a zero or
        ' negative count runs the loop zero times and leaves the list empty.
        Dim liCount As Integer = oReader.ReadInt32
        For i As Integer = 0 To liCount - 1
            Dim lsExchangeID As String = ReadShortString(oReader)
            Dim lsContractID As String = ReadShortString(oReader)
            Dim StartDate As Date = New Date(oReader.ReadInt64)
            Dim EndDate As Date = New Date(oReader.ReadInt64)
            Add(lsExchangeID, lsContractID, StartDate, EndDate)
        Next
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oXMLdoc As New System.Xml.XmlDocument
        Dim oMainNode, oTempNode As System.Xml.XmlNode

        oMainNode = oXMLdoc.CreateNode(System.Xml.XmlNodeType.Element, MessageType.ToString, "")
        oXMLdoc.AppendChild(oMainNode)

        XMLUtil.SaveAttribute(oMainNode, "ExchangeID", ExchangeID)
        XMLUtil.SaveAttribute(oMainNode, "ContractID", ContractID)

        For Each org As Relation In moCol
            oTempNode = oXMLdoc.CreateNode(System.Xml.XmlNodeType.Element, "Relation", "")
            oMainNode.AppendChild(oTempNode)
            XMLUtil.SaveAttribute(oTempNode, "ExchangeID", org.ExchangeID)
            XMLUtil.SaveAttribute(oTempNode, "ContractID", org.ContractID)
            ' Date.ToString follows the current culture, so this text varies by machine while the
            ' binary form keeps exact ticks.
            XMLUtil.SaveAttribute(oTempNode, "StartDate", org.StartDate.ToString)
            XMLUtil.SaveAttribute(oTempNode, "EndDate", org.EndDate.ToString)
        Next

        Return XMLUtil.FormatXML(oMainNode.OuterXml)

    End Function

    Public Class Relation

        Public ReadOnly ExchangeID As String
        Public ReadOnly ContractID As String
        Public ReadOnly StartDate As Date
        Public ReadOnly EndDate As Date

        ''' <summary>
        ''' Friend, so only code in this assembly creates relations, and the ReadOnly fields stay
        ''' fixed once built.
        ''' </summary>
        Friend Sub New(ByVal psExchangeID As String, ByVal psContractID As String, _
                         ByVal pdStartDate As Date, ByVal pdEndDate As Date)

            ExchangeID = psExchangeID
            ContractID = psContractID
            StartDate = pdStartDate
            EndDate = pdEndDate
        End Sub

    End Class

End Class
