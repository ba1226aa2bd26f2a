' Holds one contract's record (identity, type, day-change time, yield terms, currency, category,
' strike and parent references) plus a priority-keyed list of related contracts, and converts it
' to and from a binary payload and an XML string through the Message overrides. Property setters
' raise a local change flag only when a value really differs, and RelationList keeps its own flag,
' so Changed reports either one. BuildMessageBytes and ParseMessageBytes must stay in lockstep:
' the same field order, the yield block gated by YieldYears, and the relation Details written in a
' second pass after ContractRef. MsgContractDetailsMulti puts an exchange ID in front of the list
' data that MessageArray handles.
Imports System.IO
Imports System.Xml
Imports System.Text


Public Class MsgContractDetails2 : Inherits Message
  ''' <summary>
  ''' Passed to the base constructor as this class's message version by both constructors.
  ''' </summary>
  Private Const mciMessageVersion As Short = 6

  ''' <summary>
  ''' Tracks edits to the scalar fields only; relation edits live in RelationList.Changed, and the
  ''' Changed property combines the two.
  ''' </summary>
  Private mbChanged As Boolean
  Private msExchangeID As String
  Private msContractID As String
  Private menContractType As ContractType
  Private msDescription As String
  Private mdDayChangeTime As Date
  Private msDayChangeTimeExceptions As String
  Private mbDisabled As Boolean
  Private miYieldYears As Integer
  Private mdblYieldParValue As Double
  Private mdblYieldRate As Double
  Private miYieldValueDenominator As Integer
  Private mdblYieldRedemption As Double
  Private mdblYieldPaymentsPerYear As Double
  Private miYieldBasis As Integer
  Private msCurrency As String
  Private menCategory As CategoryType
  Private msStrikeDetails As String
  Private msContractRef As String
  Private moRelations As RelationList

  Public Property Changed() As Boolean
    Get
      ' True if either flag is set; adding a new relation leaves mbChanged False but still makes
      ' this return True.
      If mbChanged = False And moRelations.Changed = False Then Return False Else Return True
    End Get
    Set(ByVal Value As Boolean)
      ' Setting raises or clears both flags together, which is how ParseMessageBytes hides the
      ' Adds it made.
      mbChanged = Value
      moRelations.Changed = Value
    End Set
  End Property

  Public ReadOnly Property Relations() As RelationList
    Get
      Return moRelations
    End Get
  End Property

  ''' <summary>
  ''' Every field is ReadOnly and set once here, so changing a relation means adding a new one with
  ''' the same Priority.
  ''' </summary>
  Public Class Relation
    Public ReadOnly ExchangeID, ContractID As String
    Public ReadOnly StartDate, EndDate As Date
    Public ReadOnly ContractType As ContractType
    Public ReadOnly Priority As Integer
    Public ReadOnly Details As String

    Public Sub New(ByVal psExchangeID As String, ByVal psContractID As String, ByVal pdStartDate As Date, ByVal pdEndDate As Date, ByVal penContractType As ContractType, ByVal piPriority As Integer, ByVal psDetails As String)
      Me.ExchangeID = psExchangeID
      Me.ContractID = psContractID
      Me.StartDate = pdStartDate
      Me.EndDate = pdEndDate
      Me.ContractType = penContractType
      Me.Priority = piPriority
      Me.Details = psDetails
    End Sub
  End Class

  Public Class RelationList
    ''' <summary>
    ''' Keyed by Priority (a boxed Integer), so the list holds at most one relation per priority and
    ''' enumerates them in ascending priority.
    ''' </summary>
    Private moCol As New SortedList
    ''' <summary>
    ''' Friend so the outer class can read and reset it; Add sets it only when the stored set
    ''' actually changes.
    ''' </summary>
    Friend Changed As Boolean = False

    Friend Sub New()
    End Sub

    Public Sub Add(ByVal poRelation As Relation)
      ' don't add it if it's the same as what we already have
      Dim oRelation As Relation = CType(moCol(poRelation.Priority), Relation)
      If Not oRelation Is Nothing Then
        ' Every field must match for the Add to be a no-op; Priority always matches here since it
        ' was the lookup key. VB string = treats Nothing and "" as equal, so those count as the
        ' same.
        If oRelation.ExchangeID = poRelation.ExchangeID Then
          If oRelation.ContractID = poRelation.ContractID Then
            If oRelation.StartDate = poRelation.StartDate Then
              If oRelation.EndDate = poRelation.EndDate Then
                If oRelation.ContractType = poRelation.ContractType Then
                  If oRelation.Priority = poRelation.Priority Then
                    If oRelation.Details = poRelation.Details Then Exit Sub
                  End If
                End If
              End If
            End If
          End If
        End If
      End If

      ' Same priority with any difference replaces the stored entry; e.g. adding priority 2 with a
      ' new EndDate overwrites the old priority 2 relation and Count stays the same.
      moCol(poRelation.Priority) = poRelation
      Changed = True
    End Sub

    ''' <summary>
    ''' index is a position in priority order, not a priority: with priorities 5 and 9 stored,
    ''' Item(0) is the priority 5 relation, Item(1) the priority 9 one, and Item(5) is out of range.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Relation
      Get
        Return CType(moCol.GetByIndex(index), Relation)
      End Get
    End Property

    Public ReadOnly Property Count() As Integer
      Get
        Return moCol.Count
      End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator
      ' Lets For Each walk the relations in ascending priority; BuildMessageBytes relies on two
      ' separate walks giving the same order.
      Return moCol.Values.GetEnumerator
    End Function
  End Class

  Public Property ExchangeID() As String
    Get
      Return msExchangeID
    End Get
    Set(ByVal Value As String)
      ' Returning early on an equal value keeps a reassignment of the current value from marking
      ' the message changed; every setter below follows this pattern.
      If msExchangeID = Value Then Exit Property
      msExchangeID = Value
      mbChanged = True
    End Set
  End Property

  Public Property ContractID() As String
    Get
      Return msContractID
    End Get
    Set(ByVal Value As String)
      If msContractID = Value Then Exit Property
      msContractID = Value
      mbChanged = True
    End Set
  End Property

  Public Property ContractType() As ContractType
    Get
      Return menContractType
    End Get
    Set(ByVal Value As ContractType)
      If menContractType = Value Then Exit Property
      menContractType = Value
      mbChanged = True
    End Set
  End Property

  Public Property Description() As String
    Get
      Return msDescription
    End Get
    Set(ByVal Value As String)
      If msDescription = Value Then Exit Property
      msDescription = Value
      mbChanged = True
    End Set
  End Property

  Public Property DayChangeTime() As Date
    Get
      Return mdDayChangeTime
    End Get
    Set(ByVal Value As Date)
      If mdDayChangeTime = Value Then Exit Property
      mdDayChangeTime = Value
      mbChanged = True
    End Set
  End Property

  Public Property DayChangeTimeExceptions() As String
    Get
      Return msDayChangeTimeExceptions
    End Get
    Set(ByVal Value As String)
      If msDayChangeTimeExceptions = Value Then Exit Property
      msDayChangeTimeExceptions = Value
      mbChanged = True
    End Set
  End Property

  Public Property Disabled() As Boolean
    Get
      Return mbDisabled
    End Get
    Set(ByVal Value As Boolean)
      If mbDisabled = Value Then Exit Property
      mbDisabled = Value
      mbChanged = True
    End Set
  End Property

  Public Property YieldYears() As Integer
    Get
      Return miYieldYears
    End Get
    Set(ByVal Value As Integer)
      If miYieldYears = Value Then Exit Property
      miYieldYears = Value
      mbChanged = True
    End Set
  End Property

  Public Property YieldParValue() As Double
    Get
      Return mdblYieldParValue
    End Get
    Set(ByVal Value As Double)
      If mdblYieldParValue = Value Then Exit Property
      mdblYieldParValue = Value
      mbChanged = True
    End Set
  End Property

  Public Property YieldRate() As Double
    Get
      Return mdblYieldRate
    End Get
    Set(ByVal Value As Double)
      If mdblYieldRate = Value Then Exit Property
      mdblYieldRate = Value
      mbChanged = True
    End Set
  End Property

  Public Property YieldValueDenominator() As Integer
    Get
      Return miYieldValueDenominator
    End Get
    Set(ByVal Value As Integer)
      If miYieldValueDenominator = Value Then Exit Property
      miYieldValueDenominator = Value
      mbChanged = True
    End Set
  End Property

  Public Property YieldRedemption() As Double
    Get
      Return mdblYieldRedemption
    End Get
    Set(ByVal Value As Double)
      If mdblYieldRedemption = Value Then Exit Property
      mdblYieldRedemption = Value
      mbChanged = True
    End Set
  End Property

  Public Property YieldPaymentsPerYear() As Double
    Get
      Return mdblYieldPaymentsPerYear
    End Get
    Set(ByVal Value As Double)
      If mdblYieldPaymentsPerYear = Value Then Exit Property
      mdblYieldPaymentsPerYear = Value
      mbChanged = True
    End Set
  End Property

  Public Property YieldBasis() As Integer
    Get
      Return miYieldBasis
    End Get
    Set(ByVal Value As Integer)
      If miYieldBasis = Value Then Exit Property
      miYieldBasis = Value
      mbChanged = True
    End Set
  End Property

  Public Property Currency() As String
    Get
      Return msCurrency
    End Get
    Set(ByVal Value As String)
      If msCurrency = Value Then Exit Property
      msCurrency = Value
      mbChanged = True
    End Set
  End Property

  Public Property Category() As CategoryType
    Get
      Return menCategory
    End Get
    Set(ByVal Value As CategoryType)
      If menCategory = Value Then Exit Property
      menCategory = Value
      mbChanged = True
    End Set
  End Property

  ''' <summary>
  ''' Optional extra data, specified as string key=value pairs, used to describe strike properties such as Put/Call, Strike Price etc
  ''' e.g. "PC=P;SP=1.6825;SM=D";  
  ''' </summary>
  Public Property StrikeDetails() As String
    Get
      Return msStrikeDetails
    End Get
    Set(ByVal Value As String)
      If msStrikeDetails = Value Then Exit Property
      msStrikeDetails = Value
      mbChanged = True
    End Set
  End Property

  ''' <summary>
  ''' Optional extra data, specified as string key=value pairs, used reference the parent contract e.g. for a future, StrikeDetails may be the expiry date (e.g. "E=200803") and the ContractRef is the underlying code (e.g. "C=GBODE")
  ''' </summary>
  Public Property ContractRef() As String
    Get
      Return msContractRef
    End Get
    Set(ByVal Value As String)
      If msContractRef = Value Then Exit Property
      msContractRef = Value
      mbChanged = True
    End Set
  End Property

  Public Sub New()
    MyBase.New(MessageType.ContractDetails2, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.ContractDetails2, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  ''' <summary>
  ''' Used for new messages and again before parsing; the fresh RelationList drops earlier relations
  ''' and their change flag. The enum, Disabled and yield fields other than YieldYears are not reset
  ''' here.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    msExchangeID = ""
    msContractID = ""
    msDescription = ""
    msDayChangeTimeExceptions = "Sat=N;Sun=N" ' default for data API
    msCurrency = ""
    moRelations = New RelationList
    mdDayChangeTime = New Date(1900, 1, 1, 18, 0, 0) ' default for data API
    miYieldYears = 0
    msStrikeDetails = ""
    msContractRef = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oStream As New IO.MemoryStream
    Dim oWriter As New IO.BinaryWriter(oStream, Encoding.UTF8)

    Message.WriteShortString(oWriter, msExchangeID)
    Message.WriteShortString(oWriter, msContractID)
    ' Enums are written at IntSize.Byte width, as are YieldYears, the relation count and each
    ' Priority; the parser reads each back at the same width.
    Message.WriteInt(oWriter, menContractType, IntSize.Byte)
    Message.WriteShortString(oWriter, msDescription)
    ' Dates go out as their Int64 tick count, so date and time (including the placeholder
    ' 1900-01-01 date) come back exactly; DateTimeKind is not written.
    oWriter.Write(mdDayChangeTime.Ticks)
    Message.WriteShortString(oWriter, msDayChangeTimeExceptions)
    Message.WriteBoolean(oWriter, mbDisabled)
    Message.WriteInt(oWriter, miYieldYears, IntSize.Byte)
    ' Yield block only when YieldYears > 0: four Doubles and two Int32s, 40 bytes. With YieldYears
    ' = 0 the six fields are neither written nor read, so values set on them are not sent.
    If miYieldYears > 0 Then
      oWriter.Write(mdblYieldParValue)
      oWriter.Write(mdblYieldRate)
      oWriter.Write(miYieldValueDenominator)
      oWriter.Write(mdblYieldRedemption)
      oWriter.Write(mdblYieldPaymentsPerYear)
      oWriter.Write(miYieldBasis)
    End If
    Message.WriteInt(oWriter, Relations.Count, IntSize.Byte)

    Dim oRelation As Relation
    ' First pass writes every relation field except Details, in priority order.
    For Each oRelation In Relations
      Message.WriteShortString(oWriter, oRelation.ExchangeID)
      Message.WriteShortString(oWriter, oRelation.ContractID)
      oWriter.Write(oRelation.StartDate.Ticks)
      oWriter.Write(oRelation.EndDate.Ticks)
      Message.WriteInt(oWriter, oRelation.ContractType, IntSize.Byte)
      Message.WriteInt(oWriter, oRelation.Priority, IntSize.Byte)
    Next

    Message.WriteShortString(oWriter, msCurrency)
    Message.WriteInt(oWriter, menCategory, IntSize.Byte)

    Message.WriteShortString(oWriter, msStrikeDetails)
    Message.WriteShortString(oWriter, msContractRef)

    ' Second pass appends each Details after ContractRef in the same order; the parser pairs them
    ' with the first pass by position, so both loops must enumerate identically.
    For Each oRelation In Relations
      Message.WriteShortString(oWriter, oRelation.Details)
    Next

    Return oStream.ToArray
  End Function

  ''' <summary>
  ''' Reads the layout of BuildMessageBytes into the backing fields; the yield block is there only
  ''' when YieldYears > 0, and the relations' Details follow ContractRef. A freshly parsed message
  ''' reports no change.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim oStream As New IO.MemoryStream(pbData)
    Dim oReader As New IO.BinaryReader(oStream, Encoding.UTF8)
    Dim iCount As Integer

    ' Clears earlier state first, in particular replacing the relation list so the Adds below do
    ' not merge with old entries.
    InitMessageData()

    msExchangeID = Message.ReadShortString(oReader)
    msContractID = Message.ReadShortString(oReader)
    menContractType = CType(Message.ReadInt(oReader, IntSize.Byte), ContractType)
    msDescription = Message.ReadShortString(oReader)
    mdDayChangeTime = New Date(oReader.ReadInt64)
    msDayChangeTimeExceptions = Message.ReadShortString(oReader)
    mbDisabled = Message.ReadBoolean(oReader)
    miYieldYears = Message.ReadInt(oReader, IntSize.Byte)
    If miYieldYears > 0 Then
      mdblYieldParValue = oReader.ReadDouble
      mdblYieldRate = oReader.ReadDouble
      miYieldValueDenominator = oReader.ReadInt32
      mdblYieldRedemption = oReader.ReadDouble
      mdblYieldPaymentsPerYear = oReader.ReadDouble
      miYieldBasis = oReader.ReadInt32
    End If
    ' A zero count gives arrays with upper bound -1, and both relation loops then do nothing.
    iCount = Message.ReadInt(oReader, IntSize.Byte)

    ' Relation fields are buffered because each relation's Details string sits later in the
    ' stream, after ContractRef.
    Dim sExchangeID(iCount - 1), sContractID(iCount - 1) As String
    Dim dStartDate(iCount - 1), dEndDate(iCount - 1) As Date
    Dim eContractType(iCount - 1) As ContractType
    Dim iPriority(iCount - 1) As Integer
    For i As Integer = 0 To iCount - 1
      sExchangeID(i) = Message.ReadShortString(oReader)
      sContractID(i) = Message.ReadShortString(oReader)
      dStartDate(i) = New Date(oReader.ReadInt64)
      dEndDate(i) = New Date(oReader.ReadInt64)
      eContractType(i) = CType(Message.ReadInt(oReader, IntSize.Byte), ContractType)
      iPriority(i) = Message.ReadInt(oReader, IntSize.Byte)
    Next

    msCurrency = Message.ReadShortString(oReader)
    menCategory = CType(Message.ReadInt(oReader, IntSize.Byte), CategoryType)

    msStrikeDetails = Message.ReadShortString(oReader)
    msContractRef = Message.ReadShortString(oReader)

    For i As Integer = 0 To iCount - 1
      ' Goes through Add, so two incoming relations sharing a Priority collapse into the later
      ' one.
      moRelations.Add(New Relation(sExchangeID(i), sContractID(i), dStartDate(i), dEndDate(i), eContractType(i), iPriority(i), Message.ReadShortString(oReader)))
    Next

    ' Add raised the relation flag; clearing Changed makes the parsed state report no change.
    Changed = False
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oDoc As New XmlDocument
    Dim oNode As XmlNode

    ' One element named after the message type, holding the scalar fields as attributes and one
    ' Relation child per relation.
    oNode = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    oDoc.AppendChild(oNode)

    XMLUtil.SaveAttribute(oNode, "ExchangeID", ExchangeID)
    XMLUtil.SaveAttribute(oNode, "ContractID", ContractID)
    XMLUtil.SaveAttribute(oNode, "ContractType", ContractType.ToString)
    XMLUtil.SaveAttribute(oNode, "Description", Description)
    ' Date and Double ToString here use the current culture, so this attribute text can differ
    ' between machines.
    XMLUtil.SaveAttribute(oNode, "DayChangeTime", DayChangeTime.ToString)
    XMLUtil.SaveAttribute(oNode, "DayChangeTimeExceptions", DayChangeTimeExceptions)
    XMLUtil.SaveAttribute(oNode, "Disabled", Disabled.ToString)
    XMLUtil.SaveAttribute(oNode, "Currency", Currency)
    XMLUtil.SaveAttribute(oNode, "Category", Category.ToString)
    XMLUtil.SaveAttribute(oNode, "StrikeDetails", StrikeDetails)
    XMLUtil.SaveAttribute(oNode, "ContractRef", ContractRef)

    ' Same YieldYears > 0 gate as the binary yield block.
    If miYieldYears > 0 Then
      XMLUtil.SaveAttribute(oNode, "YieldYears", YieldYears.ToString)
      XMLUtil.SaveAttribute(oNode, "YieldParValue", YieldParValue.ToString)
      XMLUtil.SaveAttribute(oNode, "YieldRate", YieldRate.ToString)
      XMLUtil.SaveAttribute(oNode, "YieldValueDenominator", YieldValueDenominator.ToString)
      XMLUtil.SaveAttribute(oNode, "YieldRedemption", YieldRedemption.ToString)
      XMLUtil.SaveAttribute(oNode, "YieldPaymentsPerYear", YieldPaymentsPerYear.ToString)
      XMLUtil.SaveAttribute(oNode, "YieldBasis", YieldBasis.ToString)
    End If

    ' Relations appear in ascending priority, with Details on the same element.
    For Each oRelation As Relation In Relations
      Dim oRelationNode As XmlNode = oDoc.CreateNode(XmlNodeType.Element, "Relation", "")
      oNode.AppendChild(oRelationNode)

      XMLUtil.SaveAttribute(oRelationNode, "ExchangeID", oRelation.ExchangeID)
      XMLUtil.SaveAttribute(oRelationNode, "ContractID", oRelation.ContractID)
      XMLUtil.SaveAttribute(oRelationNode, "StartDate", oRelation.StartDate.ToString)
      XMLUtil.SaveAttribute(oRelationNode, "EndDate", oRelation.EndDate.ToString)
      XMLUtil.SaveAttribute(oRelationNode, "ContractType", oRelation.ContractType.ToString)
      XMLUtil.SaveAttribute(oRelationNode, "Priority", oRelation.Priority.ToString)
      XMLUtil.SaveAttribute(oRelationNode, "Details", oRelation.Details)
    Next

    Return oNode.OuterXml
  End Function

End Class

''' <summary>
''' Batch message: an exchange ID written in front of the list data that MessageArray builds and
''' parses.
''' </summary>
Public Class MsgContractDetailsMulti : Inherits MessageArray

  Public ExchangeID As String

  Public Sub New()
    MyBase.New(MessageType.ContractDetailsMulti, MessageCategory.Depth)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.ContractDetailsMulti, MessageCategory.Depth, piMessageVersion, pbData)
  End Sub

  Protected Overrides Sub InitMessageData()
    ' Base list reset first, then the exchange ID.
    BaseInitMessageData()
    ExchangeID = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim oStream As New IO.MemoryStream
    Dim oWriter As New IO.BinaryWriter(oStream, Encoding.UTF8)
    ' Unlike WriteShortString, BinaryWriter.Write(String) uses its own length prefix and throws on
    ' Nothing, hence IfNull; it must precede the base list data.
    oWriter.Write(IfNull(ExchangeID, ""))
    MyBase.BaseBuildMessageBytes(oWriter)
    Return oStream.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim oStream As New IO.MemoryStream(pbData)
    Dim oReader As New IO.BinaryReader(oStream, Encoding.UTF8)
    ' Read with ReadString before BaseParseMessageBytes, mirroring the write order.
    ExchangeID = oReader.ReadString
    BaseParseMessageBytes(oReader)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim oDoc As New XmlDocument
    Dim oNode As XmlNode
    oNode = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    oDoc.AppendChild(oNode)
    XMLUtil.SaveAttribute(oNode, "ExchangeID", ExchangeID)
    ListToXML(oNode)
    Return oNode.OuterXml
  End Function
End Class
