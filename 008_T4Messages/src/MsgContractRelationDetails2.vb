''' <summary>
''' Second relation message, marked Obsolete: it keeps the header, locking and list handling of
''' MsgContractRelationDetails, and each Relation also carries a ContractType. In the binary layout
''' each item adds the contract type after its two tick values. That value is written through
''' WriteInt at IntSize.Byte and read back by ReadInt at the same size, so build and parse must
''' change together. The nested Relation can be built from the older Relation, in which case its
''' ContractType becomes Undefined. Add, Remove and Clear hold the SyncCtl lock around list changes,
''' while reads go straight to the list.
''' </summary>
<Obsolete("This class not needed when 2.0.70 is minimum version.")> _
Public Class MsgContractRelationDetails2
    Inherits Message

    Const mciMessageVersion As Short = 1

    Public ExchangeID As String
    Public ContractID As String
    ''' <summary>
    ''' Holds only this class's Relation objects, all inserted by Add, which is why Item can cast
    ''' them back.
    ''' </summary>
    Private moCol As ArrayList

    Public Sub New()
        MyBase.New(MessageType.ContractRelationDetails2, MessageCategory.Depth, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ContractRelationDetails2, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' ParseMessageBytes also sends every decoded item through here, so each parsed item takes and
    ''' releases the lock once.
    ''' </summary>
    Public Sub Add(ByVal psExchangeID As String, ByVal psContractID As String, ByVal pdStartDate As Date, ByVal pdEndDate As Date, ByVal penContractType As ContractType)
        Dim oItem As Relation = New Relation(psExchangeID, psContractID, pdStartDate, pdEndDate, penContractType)
        SyncCtl.EnterLock("MsgContractRelationDetails2::Add")
        Try
            moCol.Add(oItem)
        Finally
            ' Finally releases the lock even when the insert throws.
            SyncCtl.ExitLock("MsgContractRelationDetails2::Add")
        End Try
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As Relation
        Get
            ' Valid indexes run from 0 to Count - 1, and any other index makes ArrayList throw
            ' ArgumentOutOfRangeException.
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
        SyncCtl.EnterLock("MsgContractRelationDetails2::Remove")
        Try
            ' Later items shift down one index, so removing while stepping through ascending
            ' indexes skips the item that follows.
            moCol.RemoveAt(index)
        Finally
            SyncCtl.ExitLock("MsgContractRelationDetails2::Remove")
        End Try
    End Sub

    Public Sub Clear()
        SyncCtl.EnterLock("MsgContractRelationDetails2::Clear")
        Try
            moCol.Clear()
        Finally
            SyncCtl.ExitLock("MsgContractRelationDetails2::Clear")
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
        ' Count is written before the loop and must equal the number of items that follow, so the
        ' list must not change while the bytes are built.
        oWriter.Write(moCol.Count)

        For Each org As Relation In moCol
            WriteShortString(oWriter, org.ExchangeID)
            WriteShortString(oWriter, org.ContractID)
            oWriter.Write(org.StartDate.Ticks)
            oWriter.Write(org.EndDate.Ticks)
            ' CInt of the enum gives its number, which WriteInt stores at the IntSize.Byte width.
            WriteInt(oWriter, CInt(org.ContractType), IntSize.Byte)
        Next

        Return oMemoryStream.ToArray
    End Function

    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMemoryStream As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oMemoryStream, System.Text.Encoding.UTF8)

        ' A fresh list before reading means any earlier items are dropped, not merged.
        moCol = New ArrayList
        ExchangeID = ReadShortString(oReader)
        ContractID = ReadShortString(oReader)
        Dim liCount As Integer = oReader.ReadInt32
        For i As Integer = 0 To liCount - 1
            Dim lsExchangeID As String = ReadShortString(oReader)
            Dim lsContractID As String = ReadShortString(oReader)
            Dim StartDate As Date = New Date(oReader.ReadInt64)
            Dim EndDate As Date = New Date(oReader.ReadInt64)
            ' Whatever number ReadInt returns is cast to ContractType without checking that a
            ' named member exists.
            Dim lenContractType As ContractType = CType(ReadInt(oReader, IntSize.Byte), ContractType)
            Add(lsExchangeID, lsContractID, StartDate, EndDate, lenContractType)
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
            XMLUtil.SaveAttribute(oTempNode, "StartDate", org.StartDate.ToString)
            XMLUtil.SaveAttribute(oTempNode, "EndDate", org.EndDate.ToString)
            ' Enum ToString writes the member name, or the bare number when no member matches.
            XMLUtil.SaveAttribute(oTempNode, "ContractType", org.ContractType.ToString)
        Next

        Return XMLUtil.FormatXML(oMainNode.OuterXml)

    End Function


    ''' <summary>
    ''' Immutable record of one related contract, with ReadOnly fields set only in the constructors.
    ''' </summary>
    Public Class Relation

        Public ReadOnly ExchangeID As String
        Public ReadOnly ContractID As String
        Public ReadOnly StartDate As Date
        Public ReadOnly EndDate As Date
        Public ReadOnly ContractType As ContractType

        Friend Sub New(ByVal psExchangeID As String, ByVal psContractID As String, _
                         ByVal pdStartDate As Date, ByVal pdEndDate As Date, ByVal penContractType As ContractType)

            ExchangeID = psExchangeID
            ContractID = psContractID
            StartDate = pdStartDate
            EndDate = pdEndDate
            Me.ContractType = penContractType
        End Sub

        ''' <summary>
        ''' Converts an item of the older message, which has no contract type, so the result always
        ''' carries ContractType.Undefined.
        ''' </summary>
        Public Sub New(ByVal poRelation As MsgContractRelationDetails.Relation)
            ExchangeID = poRelation.ExchangeID
            ContractID = poRelation.ContractID
            StartDate = poRelation.StartDate
            EndDate = poRelation.EndDate
            Me.ContractType = ContractType.Undefined
        End Sub

    End Class

End Class
