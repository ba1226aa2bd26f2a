' Holds a market's descriptive and pricing fields plus the legs of a strategy, and tracks whether
' any of them changed since the last parse or reset. Each property setter raises a private change
' flag only when the new value differs. The Changed property also consults the LegList, which
' flags itself when a leg is added or replaced. BuildMessageBytes and ParseMessageBytes share one
' fixed field order, with an optional RTS block and with the legs split into two passes; parsing
' ends by clearing Changed. BuildMessageXML renders the same data for display, with one child
' element per leg.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Xml
Imports T4.Messages.XMLUtil
Imports System.Text

Public Class MsgMarketDetails
  Inherits MsgMarketBase
  ''' <summary>
  ''' Version 4 layout; ParseMessageBytes has no version gates, so every field is read
  ''' unconditionally whatever MessageVersion says.
  ''' </summary>
  Private Const mciMessageVersion As Short = 4

  ' Message data fields
  Private mbChanged As Boolean

  ' Details
  Private msDescription As String
  Private msExchangeID As String
  Private msContractID As String
  Private miExpiryDate As Integer
  Private mdLastTradingDate As DateTime
  Private miNumerator As Integer
  Private miDenominator As Integer
  Private msPriceCode As String
  Private mdblTickValue As Double
  Private miOrderTypes As Integer
  Private menContractType As ContractType
  Private menStrategyType As StrategyType

  ' RTS
  Private msRTSPriceCode As String
  Private miRTSNumerator As Integer
  Private miRTSDenominator As Integer
  Private mdblRTSTickValue As Double

  ' Futures contract
  Private msMarketRef As String
  ' Spread contract
  Private miRealDecimals As Integer
  Private miDisplayDecimals As Integer
  Private miVolumeIncrement As Integer
  Private mdblStrategyRatio As Double
  Private mbDisabled As Boolean
  Private msGroup As String
  Private msMarketRef2 As String
  Private msDetails As String
  Private msVTT As String
  ''' <summary>
  ''' Public field with no setter logic, so assigning it never marks the message changed; it is
  ''' still serialised and shown in XML.
  ''' </summary>
  Public LastUpdateTime As DateTime
  ''' <summary>
  ''' InitMessageData replaces this with a new empty LegList, which also drops the old list's
  ''' Changed flag.
  ''' </summary>
  Private moLegs As LegList

  ''' <summary>
  ''' Immutable leg record: the fields are ReadOnly and the constructor is Friend, so a leg is
  ''' altered only by LegList.Add swapping in a new instance.
  ''' </summary>
  Public Class LegItem
    Public ReadOnly MarketID As String
    Public ReadOnly MarketRef As String
    Public ReadOnly Volume As Integer
    Public ReadOnly Delta As String
    Public ReadOnly Price As String
    Friend Sub New(ByVal psMarketID As String, ByVal piVolume As Integer, ByVal psMarketRef As String, ByVal psDelta As String, ByVal psPrice As String)
      Me.MarketID = psMarketID
      Me.Volume = piVolume
      Me.MarketRef = psMarketRef
      Me.Delta = psDelta
      Me.Price = psPrice
    End Sub
  End Class

#Region " New "
  ' Used by msg factory and BuildMessage
  Public Sub New()
    MyBase.New(MessageType.MarketDetails, MessageCategory.Depth, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.MarketDetails, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, True)
  End Sub
#End Region

#Region " Init buffers "
  ' Init all variables
  Protected Overrides Sub InitMessageData()
    msDescription = ""
    msExchangeID = ""
    msContractID = ""
    msPriceCode = ""
    msRTSPriceCode = ""

    msMarketRef = ""

    ' The only numeric default set here; a parsed message overwrites it from the payload.
    miVolumeIncrement = 1

    mbDisabled = False

    msGroup = ""
    msMarketRef2 = ""
    msDetails = ""
    msVTT = ""

    ' A fresh list means legs from an earlier parse cannot linger when ParseMessageBytes calls
    ' this first.
    moLegs = New LegList

  End Sub
#End Region

#Region " Properties "
  ''' <summary>
  ''' Reads True if either the scalar fields or the legs changed; assigning sets both flags, so
  ''' Changed = False also clears leg tracking.
  ''' </summary>
  Public Property Changed() As Boolean
    Get
      ' Note, value gets set if any legs change
      If Not mbChanged AndAlso Not moLegs.Changed Then
        Return False
      Else
        Return True
      End If
    End Get
    Set(ByVal value As Boolean)
      mbChanged = value
      moLegs.Changed = value
    End Set
  End Property


  Public Property Description() As String
    Get
      Return msDescription
    End Get
    Set(ByVal value As String)
      ' Setters compare before assigning, so re-applying an identical value, such as the same
      ' description from a repeated update, leaves Changed False.
      If msDescription <> value Then
        msDescription = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property ExchangeID() As String
    Get
      Return msExchangeID
    End Get
    Set(ByVal value As String)
      If msExchangeID <> value Then
        msExchangeID = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property ContractID() As String
    Get
      Return msContractID
    End Get
    Set(ByVal value As String)
      If msContractID <> value Then
        msContractID = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property ExpiryDate() As Integer
    Get
      Return miExpiryDate
    End Get
    Set(ByVal value As Integer)
      If miExpiryDate <> value Then
        miExpiryDate = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property LastTradingDate() As DateTime
    Get
      Return mdLastTradingDate
    End Get
    Set(ByVal value As DateTime)
      ' Compared at one-second resolution through formatted text: moving from 10:00:00.2 to
      ' 10:00:00.7 gives equal strings, so neither the stored value nor the change flag is
      ' updated.
      If Format(mdLastTradingDate, "dd MMM yyyy HH:mm:ss") <> Format(value, "dd MMM yyyy HH:mm:ss") Then
        mdLastTradingDate = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property VolumeIncrement() As Integer
    Get
      Return miVolumeIncrement
    End Get
    Set(ByVal value As Integer)
      If miVolumeIncrement <> value Then
        miVolumeIncrement = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property StrategyRatio() As Double
    Get
      Return mdblStrategyRatio
    End Get
    Set(ByVal value As Double)
      If mdblStrategyRatio <> value Then
        mdblStrategyRatio = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property Numerator() As Integer
    Get
      Return miNumerator
    End Get
    Set(ByVal value As Integer)
      If miNumerator <> value Then
        miNumerator = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property Denominator() As Integer
    Get
      Return miDenominator
    End Get
    Set(ByVal value As Integer)
      If miDenominator <> value Then
        miDenominator = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property PriceCode() As String
    Get
      Return msPriceCode
    End Get
    Set(ByVal value As String)
      If msPriceCode <> value Then
        msPriceCode = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property TickValue() As Double
    Get
      Return mdblTickValue
    End Get
    Set(ByVal value As Double)
      If mdblTickValue <> value Then
        mdblTickValue = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property OrderTypes() As Integer
    Get
      Return miOrderTypes
    End Get
    Set(ByVal value As Integer)
      If miOrderTypes <> value Then
        miOrderTypes = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property ContractType() As ContractType
    Get
      Return menContractType
    End Get
    Set(ByVal value As ContractType)
      If menContractType <> value Then
        menContractType = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property StrategyType() As StrategyType
    Get
      Return menStrategyType
    End Get
    Set(ByVal value As StrategyType)
      If menStrategyType <> value Then
        menStrategyType = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property RTSPriceCode() As String
    Get
      Return msRTSPriceCode
    End Get
    Set(ByVal value As String)
      If msRTSPriceCode <> value Then
        msRTSPriceCode = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property RTSNumerator() As Integer
    Get
      Return miRTSNumerator
    End Get
    Set(ByVal value As Integer)
      If miRTSNumerator <> value Then
        miRTSNumerator = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property RTSDenominator() As Integer
    Get
      Return miRTSDenominator
    End Get
    Set(ByVal value As Integer)
      If miRTSDenominator <> value Then
        miRTSDenominator = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property RTSTickValue() As Double
    Get
      Return mdblRTSTickValue
    End Get
    Set(ByVal value As Double)
      If mdblRTSTickValue <> value Then
        mdblRTSTickValue = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property MarketRef() As String
    Get
      Return msMarketRef
    End Get
    Set(ByVal value As String)
      If msMarketRef <> value Then
        msMarketRef = value
        mbChanged = True
      End If
    End Set
  End Property

  ''' <summary>
  ''' Read-only reference; callers change legs through LegList.Add, whose own Changed flag feeds the
  ''' Changed property.
  ''' </summary>
  Public ReadOnly Property Legs() As LegList
    Get
      Return moLegs
    End Get
  End Property

  Public Property RealDecimals() As Integer
    Get
      Return miRealDecimals
    End Get
    Set(ByVal value As Integer)
      If miRealDecimals <> value Then
        miRealDecimals = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property DisplayDecimals() As Integer
    Get
      Return miDisplayDecimals
    End Get
    Set(ByVal value As Integer)
      If miDisplayDecimals <> value Then
        miDisplayDecimals = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property Disabled() As Boolean
    Get
      Return mbDisabled
    End Get
    Set(ByVal value As Boolean)
      If mbDisabled <> value Then
        mbDisabled = value
        mbChanged = True
      End If
    End Set
  End Property


  Public Property Group() As String
    Get
      Return msGroup
    End Get
    Set(ByVal value As String)
      If msGroup <> value Then
        msGroup = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property MarketRef2() As String
    Get
      Return msMarketRef2
    End Get
    Set(ByVal value As String)
      If msMarketRef2 <> value Then
        msMarketRef2 = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property Details() As String
    Get
      Return msDetails
    End Get
    Set(ByVal value As String)
      If msDetails <> value Then
        msDetails = value
        mbChanged = True
      End If
    End Set
  End Property

  Public Property VTT() As String
    Get
      Return msVTT
    End Get
    Set(ByVal value As String)
      If msVTT <> value Then
        msVTT = value
        mbChanged = True
      End If
    End Set
  End Property

#End Region


#Region " Parse and build "

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMemStream As New MemoryStream
    Dim loWriter As New BinaryWriter(loMemStream, System.Text.Encoding.UTF8)


    Try
      ' The write order here is the contract with ParseMessageBytes, field for field; any
      ' reordering or insertion must be mirrored there.
      WriteShortString(loWriter, MarketID)
      WriteShortString(loWriter, msDescription)
      WriteShortString(loWriter, msExchangeID)
      WriteShortString(loWriter, msContractID)
      loWriter.Write(miExpiryDate)
      loWriter.Write(mdLastTradingDate.Ticks)
      loWriter.Write(miNumerator)
      loWriter.Write(miDenominator)
      WriteShortString(loWriter, msPriceCode)
      loWriter.Write(mdblTickValue)
      loWriter.Write(miOrderTypes)
      ' Both enums are written with IntSize.Byte and read back with the same size, so the pair
      ' must stay in step.
      WriteInt(loWriter, CInt(menContractType), IntSize.Byte)
      WriteInt(loWriter, CInt(menStrategyType), IntSize.Byte)
      ' The denominator doubles as a presence flag: a value of 0 or less sends only these four
      ' bytes and omits the RTS price code, numerator and tick value.
      loWriter.Write(miRTSDenominator)
      If miRTSDenominator > 0 Then
        WriteShortString(loWriter, msRTSPriceCode)
        loWriter.Write(miRTSNumerator)
        loWriter.Write(mdblRTSTickValue)
      End If
      WriteShortString(loWriter, msMarketRef)
      loWriter.Write(miRealDecimals)

      ' Legs are fetched by keys 0 to Count-1, which assumes contiguous keys; LegList.Validate
      ' checks exactly that.
      loWriter.Write(moLegs.Count)
      For liIndex As Integer = 0 To moLegs.Count - 1
        Dim loItem As LegItem = moLegs(liIndex)
        ' A missing key still writes an empty ID, a zero volume and an empty ref, keeping the
        ' number of entries equal to the count written above.
        If loItem IsNot Nothing Then
          WriteShortString(loWriter, moLegs(liIndex).MarketID)
          loWriter.Write(moLegs(liIndex).Volume)
          WriteShortString(loWriter, moLegs(liIndex).MarketRef)
        Else
          WriteShortString(loWriter, "")
          loWriter.Write(0)
          WriteShortString(loWriter, "")
        End If
      Next

      ' VolumeIncrement and the fields after it sit between the two leg passes; the parser reads
      ' them before the second pass.
      loWriter.Write(miVolumeIncrement)
      loWriter.Write(mdblStrategyRatio)

      WriteBoolean(loWriter, mbDisabled)
      WriteShortString(loWriter, msGroup)
      WriteShortString(loWriter, msMarketRef2)
      WriteShortString(loWriter, msDetails)
      WriteShortString(loWriter, msVTT)
      loWriter.Write(miDisplayDecimals)
      loWriter.Write(LastUpdateTime.Ticks)

      ' Second leg pass: Delta and Price for each leg in the same key order as the first pass,
      ' with empty placeholders for missing keys.
      For liIndex As Integer = 0 To moLegs.Count - 1
        Dim loItem As LegItem = moLegs(liIndex)
        If loItem IsNot Nothing Then
          WriteShortString(loWriter, moLegs(liIndex).Delta)
          WriteShortString(loWriter, moLegs(liIndex).Price)
        Else
          WriteShortString(loWriter, "")
          WriteShortString(loWriter, "")
        End If
      Next


      Return loMemStream.ToArray

    Catch ex As Exception
      ' Wraps any write failure, using the message's XML text as the exception message and the
      ' original exception as the inner one.
      Throw New Exception(ToXML, ex)
    End Try

  End Function

  ''' <summary>
  ''' Reads the layout of BuildMessageBytes into the backing fields. The legs' Delta and Price
  ''' come in the second pass, so the legs are added once both passes are read. A freshly parsed
  ''' message reports no change.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim loMemStream As New MemoryStream(pbData)
    Dim loReader As New BinaryReader(loMemStream, System.Text.Encoding.UTF8)
    Dim liLegCount As Integer

    ' Runs first so the leg list is new and string fields such as RTSPriceCode are empty when the
    ' RTS block is omitted.
    InitMessageData()

    MarketID = ReadShortString(loReader)
    msDescription = ReadShortString(loReader)
    msExchangeID = ReadShortString(loReader)
    msContractID = ReadShortString(loReader)
    miExpiryDate = loReader.ReadInt32
    ' Dates are stored as raw Int64 ticks, so DateTimeKind is not preserved across the round trip.
    mdLastTradingDate = New DateTime(loReader.ReadInt64)
    miNumerator = loReader.ReadInt32
    miDenominator = loReader.ReadInt32
    msPriceCode = ReadShortString(loReader)
    mdblTickValue = loReader.ReadDouble
    miOrderTypes = loReader.ReadInt32
    menContractType = CType(ReadInt(loReader, IntSize.Byte), ContractType)
    menStrategyType = CType(ReadInt(loReader, IntSize.Byte), StrategyType)
    miRTSDenominator = loReader.ReadInt32
    ' Mirrors the writer's test on the denominator just read; a value of 0 means the next bytes
    ' are MarketRef.
    If miRTSDenominator > 0 Then
      msRTSPriceCode = ReadShortString(loReader)
      miRTSNumerator = loReader.ReadInt32
      mdblRTSTickValue = loReader.ReadDouble
    End If
    msMarketRef = ReadShortString(loReader)
    miRealDecimals = loReader.ReadInt32

    ' Leg values are held in arrays until Delta and Price arrive; a count of 0 gives empty arrays
    ' (upper bound -1), and both loops are skipped.
    liLegCount = loReader.ReadInt32
    Dim lsLegMarketID(liLegCount - 1) As String
    Dim liLegVolume(liLegCount - 1) As Integer
    Dim lsLegMarketRef(liLegCount - 1) As String
    For liIndex As Integer = 0 To liLegCount - 1
      lsLegMarketID(liIndex) = ReadShortString(loReader)
      liLegVolume(liIndex) = loReader.ReadInt32
      lsLegMarketRef(liIndex) = ReadShortString(loReader)
    Next

    miVolumeIncrement = loReader.ReadInt32
    mdblStrategyRatio = loReader.ReadDouble

    mbDisabled = ReadBoolean(loReader)
    msGroup = ReadShortString(loReader)
    msMarketRef2 = ReadShortString(loReader)
    msDetails = ReadShortString(loReader)
    msVTT = ReadShortString(loReader)
    miDisplayDecimals = loReader.ReadInt32
    ' Read straight into the public field, outside change tracking.
    LastUpdateTime = New DateTime(loReader.ReadInt64)

    For liIndex As Integer = 0 To liLegCount - 1
      Dim lsDelta As String = ReadShortString(loReader)
      Dim lsPrice As String = ReadShortString(loReader)
      ' Keys are assigned 0, 1, 2 in payload order, so the rebuilt list is contiguous, and a
      ' placeholder entry becomes a leg with empty strings.
      moLegs.Add(liIndex, lsLegMarketID(liIndex), liLegVolume(liIndex), lsLegMarketRef(liIndex), lsDelta, lsPrice)
    Next

    ' Each Add on the new list set its Changed flag; clearing through the property resets both
    ' that flag and mbChanged.
    Changed = False
  End Sub

#End Region

#Region " XML "
  ''' <summary>
  ''' Builds one element named after the message type, with an attribute per field and a Leg child
  ''' element per leg key.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim loXMLDoc As New XmlDocument
    Dim loNode As XmlNode

    loNode = loXMLDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    loXMLDoc.AppendChild(loNode)

    ' Failures are recorded as an Exception child element instead of being thrown, so the method
    ' still returns the attributes saved before the error.
    Try
      SaveAttribute(loNode, "MarketID", MarketID)
      SaveAttribute(loNode, "Description", Description)
      SaveAttribute(loNode, "ExchangeID", ExchangeID)
      SaveAttribute(loNode, "ContractID", ContractID)
      SaveAttribute(loNode, "ExpiryDate", ExpiryDate.ToString)
      ' Dates use DateTime.ToString with the current culture, so the text varies by machine
      ' settings.
      SaveAttribute(loNode, "LastTradingDate", LastTradingDate.ToString)
      SaveAttribute(loNode, "Numerator", Numerator.ToString)
      SaveAttribute(loNode, "Denominator", Denominator.ToString)
      SaveAttribute(loNode, "PriceCode", PriceCode)
      SaveAttribute(loNode, "TickValue", TickValue.ToString)
      SaveAttribute(loNode, "OrderTypes", OrderTypes.ToString)
      SaveAttribute(loNode, "ContractType", ContractType.ToString)
      SaveAttribute(loNode, "StrategyType", StrategyType.ToString)
      ' Emitted only under the same condition BuildMessageBytes uses, so the XML reflects what the
      ' binary payload carries.
      If RTSDenominator > 0 Then
        SaveAttribute(loNode, "RTSPriceCode", RTSPriceCode)
        SaveAttribute(loNode, "RTSNumerator", RTSNumerator.ToString)
        SaveAttribute(loNode, "RTSDenominator", RTSDenominator.ToString)
        SaveAttribute(loNode, "RTSTickValue", RTSTickValue.ToString)
      End If

      SaveAttribute(loNode, "MarketRef", MarketRef)
      SaveAttribute(loNode, "RealDecimals", RealDecimals.ToString)
      SaveAttribute(loNode, "DisplayDecimals", DisplayDecimals.ToString)
      SaveAttribute(loNode, "VolumeIncrement", VolumeIncrement.ToString)
      SaveAttribute(loNode, "StrategyRatio", StrategyRatio.ToString)
      SaveAttribute(loNode, "Disabled", Disabled.ToString)
      SaveAttribute(loNode, "Group", Group)
      SaveAttribute(loNode, "MarketRef2", MarketRef2)
      SaveAttribute(loNode, "Details", Details)
      SaveAttribute(loNode, "VTT", VTT)
      SaveAttribute(loNode, "LastUpdateTime", LastUpdateTime.ToString)


      For liIndex As Integer = 0 To moLegs.Count - 1
        Dim loLegNode As XmlNode
        loLegNode = loXMLDoc.CreateNode(XmlNodeType.Element, "Leg", "")
        loNode.AppendChild(loLegNode)
        Dim loItem As LegItem = moLegs(liIndex)
        If loItem IsNot Nothing Then
          SaveAttribute(loLegNode, "MarketID", loItem.MarketID)
          SaveAttribute(loLegNode, "Volume", loItem.Volume.ToString)
          SaveAttribute(loLegNode, "MarketRef", loItem.MarketRef)
          SaveAttribute(loLegNode, "Delta", loItem.Delta)
          SaveAttribute(loLegNode, "Price", loItem.Price)
        Else
          ' A key gap is shown by a marker attribute instead of leg values.
          SaveAttribute(loLegNode, "MarketID", "Leg=Nothing!")
        End If
      Next

    Catch ex As Exception
      Dim loExceptionNode As XmlNode
      loExceptionNode = loXMLDoc.CreateNode(XmlNodeType.Element, "Exception", "")
      loNode.AppendChild(loExceptionNode)
      SaveAttribute(loExceptionNode, "Exception", ex.ToString)
    End Try

    Return loNode.OuterXml
  End Function

#End Region


#Region " Legs "
  ''' <summary>
  ''' Stores legs keyed by position number in a dictionary, so legs can be added in any order and
  ''' replaced in place.
  ''' </summary>
  Public Class LegList
    Private moCol As New Dictionary(Of Integer, LegItem)
    ''' <summary>
    ''' Friend, so only this assembly's code, chiefly the outer Changed property, reads or clears
    ''' it; Add is the only LegList member that sets it.
    ''' </summary>
    Friend Changed As Boolean = False

    Friend Sub New()
    End Sub
    Public Sub Add(ByVal piIndex As Integer, ByVal psMarketID As String, ByVal piVolume As Integer, ByVal psMarketRef As String, ByVal psDelta As String, ByVal psPrice As String)
      Dim loItem As LegItem = Nothing
      ' An existing key is replaced only when some field differs; re-adding an identical leg
      ' leaves Changed untouched.
      If moCol.TryGetValue(piIndex, loItem) Then
        ' Existing leg. Check if the same
        If loItem.MarketID <> psMarketID OrElse loItem.Volume <> piVolume OrElse loItem.MarketRef <> psMarketRef OrElse loItem.Delta <> psDelta OrElse loItem.Price <> psPrice Then
          ' Replacing rather than mutating keeps LegItem immutable for anyone holding the old
          ' instance.
          moCol(piIndex) = New LegItem(psMarketID, piVolume, psMarketRef, psDelta, psPrice)
          Changed = True
        End If
      Else
        ' New leg
        moCol.Add(piIndex, New LegItem(psMarketID, piVolume, psMarketRef, psDelta, psPrice))
        Changed = True
      End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for a key with no leg instead of throwing, which is why callers check IsNot
    ''' Nothing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As LegItem
      Get
        Dim loItem As LegItem = Nothing
        moCol.TryGetValue(index, loItem)
        Return loItem
      End Get
    End Property


    Public ReadOnly Property Count() As Integer
      Get
        Return moCol.Count
      End Get
    End Property

    ''' <summary>
    ''' Returns empty text when keys 0 to Count-1 are all present, and otherwise a message naming
    ''' the first gap; for keys {0, 2} it returns "Index 1 returned no item, Leg count: 2".
    ''' </summary>
    Public Function Validate() As String
      For liIndex As Integer = 0 To moCol.Count - 1
        Dim loItem As LegItem = Nothing
        If Not moCol.TryGetValue(liIndex, loItem) Then
          Return "Index " & liIndex & " returned no item, Leg count: " & moCol.Count
        End If
      Next
      Return "" ' OK
    End Function

  End Class

#End Region

End Class
