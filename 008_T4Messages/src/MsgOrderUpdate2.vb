''' <summary>
''' Wraps a MsgOrderUpdate so it travels in the compact binary layout under its own message type.
''' The inner update either comes from the third constructor or is rebuilt by ParseMessageBytes from
''' received bytes. BuildMessageBytes and BuildMessageXML both work through the one Update field, so
''' it must be set before either runs. BuildMessageBytes writes every field of the newest layout,
''' while ParseMessageBytes reads a group of fields only when the message version has it, so both
''' methods must keep exactly the same field order and sizes.
''' </summary>
Public Class MsgOrderUpdate2
  Inherits Message
  ''' <summary>
  ''' Latest layout this class writes; it matches the version 7 group in BuildMessageBytes and the
  ''' MessageVersion &gt; 6 block in ParseMessageBytes. New fields must go at the end of both
  ''' methods, because readers of lower versions stop before them.
  ''' </summary>
  Private Const mciMessageVersion As Short = 7

  ''' <summary>
  ''' Nothing after the parameterless constructor until the third constructor or ParseMessageBytes
  ''' sets it; BuildMessageBytes throws a NullReferenceException while it is still Nothing.
  ''' </summary>
  Public Update As MsgOrderUpdate

  Public Sub New()
    MyBase.New(MessageType.OrderUpdate2, MessageCategory.Order, mciMessageVersion)
  End Sub
  ''' <summary>
  ''' Receive-side constructor: the version read from the data, the latest version 7 and the raw
  ''' bytes go to the base, and ParseMessageBytes gates each field group on MessageVersion.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OrderUpdate2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub
  ''' <summary>
  ''' Stores the reference, so the caller and the wrapper share one update object rather than a
  ''' copy.
  ''' </summary>
  Public Sub New(ByVal poUpdate As MsgOrderUpdate)
    MyBase.New(MessageType.OrderUpdate2, MessageCategory.Order, mciMessageVersion)
    Me.Update = poUpdate
  End Sub

  ''' <summary>
  ''' Nothing to reset, since all content lives in Update, which the constructor or
  ''' ParseMessageBytes supplies.
  ''' </summary>
  Protected Overrides Sub InitMessageData()

  End Sub
  ''' <summary>
  ''' Always produces the version 7 layout whatever data it holds. Integers go out as little-endian
  ''' 4-byte values and Ticks as 8-byte values through BinaryWriter, while enums go through WriteInt
  ''' at IntSize.Byte, the same size ParseMessageBytes reads back.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim moMemory As System.IO.MemoryStream = New System.IO.MemoryStream()
    Dim moWriter As System.IO.BinaryWriter = New System.IO.BinaryWriter(moMemory, System.Text.Encoding.UTF8)

    ' Calls the Shared compact writer because this wrapper is not itself a MsgOrderUpdateBase;
    ' ParseMessageBytes calls BaseParseMessageBytes2 at the same point.
    MsgOrderUpdateBase.BaseBuildMessageBytes2(moWriter, Me.Update)
    WriteShortString(moWriter, Me.Update.ExchangeOrderID) ' +base.message version 1
    ' Only the raw ticks are stored, so the Date's Kind is lost and comes back as Unspecified
    ' after parsing.
    moWriter.Write(Me.Update.TradeDate.Ticks) ' +base.message version 2
    WriteShortString(moWriter, Me.Update.ExchangeID) ' +base.message version 3
    WriteShortString(moWriter, Me.Update.ExchangeLoginID) ' +base.message version 4
    WriteShortString(moWriter, Me.Update.UserID) ' +base.message version 5
    WriteShortString(moWriter, Me.Update.UserName) ' +base.message version 5
    WriteShortString(moWriter, Me.Update.UserAddress) ' +base.message version 5
    WriteInt(moWriter, Me.Update.BuySell, IntSize.Byte)
    WriteInt(moWriter, Me.Update.PriceType, IntSize.Byte)
    WriteInt(moWriter, Me.Update.TimeType, IntSize.Byte)
    moWriter.Write(Me.Update.CurrentVolume)
    moWriter.Write(Me.Update.CurrentLimitTicks)
    moWriter.Write(Me.Update.CurrentStopTicks)
    moWriter.Write(Me.Update.NewVolume)
    moWriter.Write(Me.Update.NewLimitTicks)
    moWriter.Write(Me.Update.NewStopTicks)
    WriteInt(moWriter, Me.Update.OpenClose, IntSize.Byte)
    WriteShortString(moWriter, Me.Update.AccountNumber)
    WriteInt(moWriter, Me.Update.CTI, IntSize.Byte)
    WriteInt(moWriter, Me.Update.Origin, IntSize.Byte)
    WriteInt(moWriter, Me.Update.AccountCode, IntSize.Byte)
    WriteShortString(moWriter, Me.Update.MemberAllocation)
    WriteShortString(moWriter, Me.Update.TraderAllocation)
    WriteShortString(moWriter, Me.Update.CustomerReference)
    WriteShortString(moWriter, Me.Update.Tag)
    moWriter.Write(Me.Update.TotalFillVolume)
    moWriter.Write(Me.Update.WorkingVolume)
    WriteShortString(moWriter, Me.Update.ExecutingLoginID)
    moWriter.Write(Me.Update.TrailTicks)
    moWriter.Write(Me.Update.TrailRevisionInterval)
    moWriter.Write(Me.Update.TrailRevisionChange)
    WriteInt(moWriter, Me.Update.OrderLink, IntSize.Byte)
    WriteShortString(moWriter, Me.Update.OrdersLinked)
    moWriter.Write(Me.Update.SubmitTime.Ticks)
    WriteInt(moWriter, Me.Update.BillingFee, IntSize.Byte) ' +base.message version 6
    WriteShortString(moWriter, Me.Update.OmnibusAccount) ' +base.message version 6
    WriteShortString(moWriter, Me.Update.ExecutingGroupID) ' +base.message version 6
    WriteShortString(moWriter, Me.Update.SessionID) ' +base.message version 6
    WriteShortString(moWriter, Me.Update.AppID) ' +base.message version 6
    WriteShortString(moWriter, Me.Update.AppName) ' +base.message version 6
    WriteInt(moWriter, Me.Update.ActivationType, IntSize.Byte) ' +base.message version 6
    WriteShortString(moWriter, Me.Update.ActivationValue) ' +base.message version 6

    ' The trade and leg collections serialize themselves inline with no byte count recorded here.
    ' Their ParseMessageBytes2 must consume exactly what BuildMessageBytes2 wrote, or every later
    ' field shifts.
    Me.Update.Trades.BuildMessageBytes2(moWriter) ' +base.message version 7
    Me.Update.TradeLegs.BuildMessageBytes2(moWriter) ' +base.message version 7
    WriteInt(moWriter, Me.Update.PrimaryUser, IntSize.Byte) ' +base.message version 7
    moWriter.Write(Me.Update.CurrentMaxShow) ' +base.message version 7
    moWriter.Write(Me.Update.NewMaxShow) ' +base.message version 7
    WriteShortString(moWriter, Me.Update.RoutingUserID) ' +base.message version 7
    WriteShortString(moWriter, Me.Update.RoutingUserName) ' +base.message version 7
    WriteShortString(moWriter, Me.Update.ExchangeLocation) ' +base.message version 7
    WriteInt(moWriter, Me.Update.OrderSource, IntSize.Byte) ' +base.message version 7
    WriteInt(moWriter, Me.Update.MasterType, IntSize.Byte) ' +base.message version 7
    WriteInt(moWriter, Me.Update.OrderSourceMethod, IntSize.Byte) ' +base.message version 7
    WriteShortString(moWriter, Me.Update.TagClOrdID) ' +base.message version 7
    WriteShortString(moWriter, Me.Update.TagOrigClOrdID) ' +base.message version 7
    WriteShortString(moWriter, Me.Update.TagRelationID) ' +base.message version 7
    moWriter.Write(Me.Update.SequenceOrder) ' +base.message version 7
    WriteShortString(moWriter, Me.Update.SMPID) ' +base.message version 7
    WriteShortString(moWriter, Me.Update.ATSRegulatoryID) ' +base.message version 7

    ' ToArray returns only the bytes written, not the stream's spare buffer capacity.
    Return moMemory.ToArray
  End Function

  ''' <summary>
  ''' Reads the layout of BuildMessageBytes into a new inner MsgOrderUpdate. Each group of fields is
  ''' read only when this wrapper's MessageVersion has it, as marked in BuildMessageBytes.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
    Dim moMemory As System.IO.MemoryStream = New System.IO.MemoryStream(pbData)
    Dim moReader As System.IO.BinaryReader = New System.IO.BinaryReader(moMemory, System.Text.Encoding.UTF8)
    ' Each parse starts from a new MsgOrderUpdate. Fields in groups the version lacks therefore
    ' keep whatever that new object holds, not values from an earlier parse.
    Me.Update = New MsgOrderUpdate
    MsgOrderUpdateBase.BaseParseMessageBytes2(moReader, Me.Update)
    Me.Update.ExchangeOrderID = ReadShortString(moReader)
    ' Each threshold is one below the version that introduced the group. For version 4 data the
    ' reader takes the base fields, ExchangeOrderID, TradeDate, ExchangeID and ExchangeLoginID,
    ' then stops before UserID.
    If MessageVersion > 1 Then
      Me.Update.TradeDate = New Date(moReader.ReadInt64)
    End If
    If MessageVersion > 2 Then
      Me.Update.ExchangeID = ReadShortString(moReader)
    End If
    If MessageVersion > 3 Then
      Me.Update.ExchangeLoginID = ReadShortString(moReader)
    End If
    ' Version 5 data reads everything from UserID through SubmitTime. No field carries a tag or a
    ' length, so the order here must match BuildMessageBytes exactly.
    If MessageVersion > 4 Then
      Me.Update.UserID = ReadShortString(moReader)
      Me.Update.UserName = ReadShortString(moReader)
      Me.Update.UserAddress = ReadShortString(moReader)
      Me.Update.BuySell = CType(ReadInt(moReader, IntSize.Byte), BuySell)
      Me.Update.PriceType = CType(ReadInt(moReader, IntSize.Byte), PriceType)
      Me.Update.TimeType = CType(ReadInt(moReader, IntSize.Byte), TimeType)
      Me.Update.CurrentVolume = moReader.ReadInt32
      Me.Update.CurrentLimitTicks = moReader.ReadInt32
      Me.Update.CurrentStopTicks = moReader.ReadInt32
      Me.Update.NewVolume = moReader.ReadInt32
      Me.Update.NewLimitTicks = moReader.ReadInt32
      Me.Update.NewStopTicks = moReader.ReadInt32
      Me.Update.OpenClose = CType(ReadInt(moReader, IntSize.Byte), OpenClose)
      Me.Update.AccountNumber = ReadShortString(moReader)
      Me.Update.CTI = CType(ReadInt(moReader, IntSize.Byte), CTI)
      Me.Update.Origin = CType(ReadInt(moReader, IntSize.Byte), Origin)
      Me.Update.AccountCode = CType(ReadInt(moReader, IntSize.Byte), AccountCode)
      Me.Update.MemberAllocation = ReadShortString(moReader)
      Me.Update.TraderAllocation = ReadShortString(moReader)
      Me.Update.CustomerReference = ReadShortString(moReader)
      Me.Update.Tag = ReadShortString(moReader)
      Me.Update.TotalFillVolume = moReader.ReadInt32
      Me.Update.WorkingVolume = moReader.ReadInt32
      Me.Update.ExecutingLoginID = ReadShortString(moReader)
      Me.Update.TrailTicks = moReader.ReadInt32
      Me.Update.TrailRevisionInterval = moReader.ReadInt32
      Me.Update.TrailRevisionChange = moReader.ReadInt32
      Me.Update.OrderLink = CType(ReadInt(moReader, IntSize.Byte), OrderLink)
      Me.Update.OrdersLinked = ReadShortString(moReader)
      Me.Update.SubmitTime = New Date(moReader.ReadInt64)
    End If
    If MessageVersion > 5 Then
      Me.Update.BillingFee = CType(ReadInt(moReader, IntSize.Byte), BillingFee)
      Me.Update.OmnibusAccount = ReadShortString(moReader)
      Me.Update.ExecutingGroupID = ReadShortString(moReader)
      Me.Update.SessionID = ReadShortString(moReader)
      Me.Update.AppID = ReadShortString(moReader)
      Me.Update.AppName = ReadShortString(moReader)
      Me.Update.ActivationType = CType(ReadInt(moReader, IntSize.Byte), ActivationType)
      Me.Update.ActivationValue = ReadShortString(moReader)
    End If
    If MessageVersion > 6 Then
      ' The collections are filled in place on the new Update and must read back exactly the bytes
      ' their BuildMessageBytes2 wrote.
      Me.Update.Trades.ParseMessageBytes2(moReader)
      Me.Update.TradeLegs.ParseMessageBytes2(moReader)
      Me.Update.PrimaryUser = CType(ReadInt(moReader, IntSize.Byte), PrimaryUserType)
      Me.Update.CurrentMaxShow = moReader.ReadInt32
      Me.Update.NewMaxShow = moReader.ReadInt32
      Me.Update.RoutingUserID = ReadShortString(moReader)
      Me.Update.RoutingUserName = ReadShortString(moReader)
      Me.Update.ExchangeLocation = ReadShortString(moReader)
      Me.Update.OrderSource = CType(ReadInt(moReader, IntSize.Byte), OrderSource)
      Me.Update.MasterType = CType(ReadInt(moReader, IntSize.Byte), MasterType)
      Me.Update.OrderSourceMethod = CType(ReadInt(moReader, IntSize.Byte), OrderSourceMethod)
      Me.Update.TagClOrdID = ReadShortString(moReader)
      Me.Update.TagOrigClOrdID = ReadShortString(moReader)
      Me.Update.TagRelationID = ReadShortString(moReader)
      Me.Update.SequenceOrder = moReader.ReadInt32
      Me.Update.SMPID = ReadShortString(moReader)
      Me.Update.ATSRegulatoryID = ReadShortString(moReader)
    End If
  End Sub

  ''' <summary>
  ''' Delegates to the inner update, so the XML is the inner message's own XML rather than anything
  ''' describing this wrapper.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Return Update.ToXML
  End Function


End Class
