''' <summary>
''' Wraps one MsgOrderUpdate for the compact encoding: enums take one byte and strings are written
''' with WriteShortString instead of the original base layout.
''' </summary>
Public Class MsgOrderUpdate2
  Inherits Message
  ''' <summary>
  ''' Fields are only ever appended. The tail comments below record the version that added each one,
  ''' so new fields go at the end and this number is raised.
  ''' </summary>
  Private Const mciMessageVersion As Short = 7

  Public Update As MsgOrderUpdate

  Public Sub New()
    MyBase.New(MessageType.OrderUpdate2, MessageCategory.Order, mciMessageVersion)
  End Sub
  ''' <summary>
  ''' piMessageVersion is the version pbData was written with, and mciMessageVersion is the newest
  ''' this class writes. The two can differ when data comes from an older sender.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
    MyBase.New(MessageType.OrderUpdate2, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub
  Public Sub New(ByVal poUpdate As MsgOrderUpdate)
    MyBase.New(MessageType.OrderUpdate2, MessageCategory.Order, mciMessageVersion)
    Me.Update = poUpdate
  End Sub

  Protected Overrides Sub InitMessageData()

  End Sub
  ''' <summary>
  ''' The order of the writes below is the wire format. A reader has to consume the fields in
  ''' exactly this sequence, so moving or removing one shifts every later field.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim moMemory As System.IO.MemoryStream = New System.IO.MemoryStream()
    Dim moWriter As System.IO.BinaryWriter = New System.IO.BinaryWriter(moMemory, System.Text.Encoding.UTF8)

    MsgOrderUpdateBase.BaseBuildMessageBytes2(moWriter, Me.Update)
    WriteShortString(moWriter, Me.Update.ExchangeOrderID) ' +base.message version 1
    moWriter.Write(Me.Update.TradeDate.Ticks) ' +base.message version 2
    WriteShortString(moWriter, Me.Update.ExchangeID) ' +base.message version 3
    WriteShortString(moWriter, Me.Update.ExchangeLoginID) ' +base.message version 4
    WriteShortString(moWriter, Me.Update.UserID) ' +base.message version 5
    WriteShortString(moWriter, Me.Update.UserName) ' +base.message version 5
    WriteShortString(moWriter, Me.Update.UserAddress) ' +base.message version 5
    ' Each of these enums takes a single byte, so its values have to fit in one byte.
    WriteInt(moWriter, Me.Update.BuySell, IntSize.Byte)
    WriteInt(moWriter, Me.Update.PriceType, IntSize.Byte)
    WriteInt(moWriter, Me.Update.TimeType, IntSize.Byte)
    ' Volumes and ticks are written at their declared width. Changing a field's type changes its
    ' byte size and the offsets of everything after it.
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
    ' The DateTime is sent as Ticks only, so its Kind does not travel.
    moWriter.Write(Me.Update.SubmitTime.Ticks)
    WriteInt(moWriter, Me.Update.BillingFee, IntSize.Byte) ' +base.message version 6
    WriteShortString(moWriter, Me.Update.OmnibusAccount) ' +base.message version 6
    WriteShortString(moWriter, Me.Update.ExecutingGroupID) ' +base.message version 6
    WriteShortString(moWriter, Me.Update.SessionID) ' +base.message version 6
    WriteShortString(moWriter, Me.Update.AppID) ' +base.message version 6
    WriteShortString(moWriter, Me.Update.AppName) ' +base.message version 6
    WriteInt(moWriter, Me.Update.ActivationType, IntSize.Byte) ' +base.message version 6
    WriteShortString(moWriter, Me.Update.ActivationValue) ' +base.message version 6

    ' Trades and TradeLegs write themselves into the same writer, and their length varies. Every
    ' later field can be found only after these are read back completely.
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

    ' ToArray returns just the bytes written, not the stream's spare capacity.
    Return moMemory.ToArray
  End Function

  ''' <summary>
  ''' Returns the inner update's own XML, with no element for this wrapper.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Return Update.ToXML
  End Function


End Class
