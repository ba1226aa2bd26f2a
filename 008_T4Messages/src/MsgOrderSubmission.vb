' Writes and reads an order submission in a separate byte layout while keeping all its data in a
' wrapped MsgOrderSubmission2, exposed as Submission. BuildMessageBytes flattens the wrapped
' header, the orders with Send True and the trailing fields, using BinaryWriter strings and full
' Int32 enum values. ParseMessageBytes builds a new MsgOrderSubmission2 from that layout.
' BuildMessageXML hands off to the wrapped object. Submission has to be assigned, by the wrapping
' constructor or by parsing, before bytes or XML are built.
Imports System.IO

<Obsolete("This class not needed when 4.0.10 is minimum version.", False)> _
Public Class MsgOrderSubmission
  Inherits Message

#Region "INITIALIZATIONS"
  ''' <summary>
  ''' Version of this layout, sent under the OrderSubmission type instead of OrderSubmission2.
  ''' </summary>
  Private Const mciMessageVersion As Short = 10
#End Region '/ INITIALIZATIONS

#Region "DATA"
  ''' <remarks>
  ''' Deprecated in favor of MsgOrderSubmission2 in 4.0.10
  ''' </remarks>
  Public Submission As MsgOrderSubmission2
#End Region '/ DATA

#Region "CONSTRUCTORS"
  ''' <summary>
  ''' Empty message; Submission must be assigned before it is built.
  ''' </summary>
  Sub New()

    MyBase.New( _
     MessageType.OrderSubmission, _
     MessageCategory.Order, _
     MsgOrderSubmission.mciMessageVersion)

  End Sub
  ''' <summary>
  ''' Payload path: the received version, this class's version and the raw bytes go to the base
  ''' constructor.
  ''' </summary>
  Sub New( _
   ByVal piMessageVersion As Short, _
   ByVal pbData As Byte())

    MyBase.New( _
     MessageType.OrderSubmission, _
     MessageCategory.Order, _
     piMessageVersion, _
     MsgOrderSubmission.mciMessageVersion, _
     pbData, _
     True, _
     False)

  End Sub

  ''' <summary>
  ''' Wraps the given object by reference, so changes made to it later show up when this message is
  ''' built.
  ''' </summary>
  Sub New( _
   ByVal poSubmission As MsgOrderSubmission2)

    MyBase.New( _
     MessageType.OrderSubmission, _
     MessageCategory.Order, _
     MsgOrderSubmission.mciMessageVersion)

    Submission = poSubmission

  End Sub

#End Region '/ CONSTRUCTORS

#Region "METHODS"
  ''' <summary>
  ''' Nothing to reset, because all data lives in Submission.
  ''' </summary>
  Protected Overrides Sub InitMessageData()

  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim bytes As MemoryStream = New MemoryStream
    Dim writer As BinaryWriter = New BinaryWriter(bytes, System.Text.Encoding.UTF8)

    Dim iCount As Integer = 0

    ' For Each uses MsgOrderSubmission2.GetEnumerator; only orders with Send True are counted,
    ' because only they are written below.
    For Each oOrder As MsgOrderSubmission2.Order In Me.Submission
      If oOrder.Send Then iCount += 1
    Next

    writer.Write(Message.IfNull(Me.Submission.AccountID, ""))
    writer.Write(Message.IfNull(Me.Submission.ExchangeID, ""))
    writer.Write(Message.IfNull(Me.Submission.MarketID, ""))
    writer.Write(Message.IfNull(Me.Submission.ExchangeLoginID, ""))
    writer.Write(Message.IfNull(Me.Submission.UserID, ""))
    writer.Write(Message.IfNull(Me.Submission.UserName, ""))
    writer.Write(Message.IfNull(Me.Submission.UserAddress, ""))
    writer.Write(Me.Submission.Time.Ticks)
    writer.Write(Me.Submission.TradeDate.Ticks)
    writer.Write(Message.IfNull(Me.Submission.AccountNumber, ""))
    writer.Write(Convert.ToInt32(Me.Submission.CTI))
    writer.Write(Convert.ToInt32(Me.Submission.Origin))
    writer.Write(Convert.ToInt32(Me.Submission.AccountCode))
    writer.Write(Message.IfNull(Me.Submission.MemberAllocation, ""))
    writer.Write(Message.IfNull(Me.Submission.TraderAllocation, ""))
    writer.Write(Message.IfNull(Me.Submission.CustomerReference, ""))
    writer.Write(Convert.ToInt32(Me.Submission.BillingFee))
    writer.Write(Message.IfNull(Me.Submission.OmnibusAccount, ""))
    writer.Write(Message.IfNull(Me.Submission.ExecutingGroupID, ""))
    writer.Write(Convert.ToInt32(Me.Submission.OrderLink))
    writer.Write(Message.IfNull(Me.Submission.ExecutingLoginID, ""))
    writer.Write(Message.IfNull(Me.Submission.SessionID, ""))
    writer.Write(Message.IfNull(Me.Submission.AppID, ""))
    ' A constant False fills the Boolean slot, which ParseMessageBytes reads and drops, so the
    ' fields after it stay in place.
    writer.Write(False)
    writer.Write(Message.IfNull(Me.Submission.AppName, ""))
    writer.Write(Message.IfNull(Me.Submission.UserSvr, ""))

    ' In this layout the count sits between the header and the order records, whereas
    ' MsgOrderSubmission2 writes it after AutoPull.
    writer.Write(iCount)
    For i As Integer = 0 To Me.Submission.Count - 1
      Dim oOrder As MsgOrderSubmission2.Order
      oOrder = Me.Submission(i)
      If oOrder.Send Then
        ' Order fields are written inline as length-prefixed strings and Int32 values; TagClOrdId
        ' and TagRelationID have no slot here, and neither do SMPID and ATSRegulatoryID.
        writer.Write(Message.IfNull(oOrder.UniqueID, ""))
        writer.Write(Message.IfNull(oOrder.ExchangeOrderID, ""))
        writer.Write(Convert.ToInt32(oOrder.BuySell))
        writer.Write(Convert.ToInt32(oOrder.PriceType))
        writer.Write(Convert.ToInt32(oOrder.TimeType))
        writer.Write(oOrder.Volume)
        writer.Write(oOrder.LimitTicks)
        writer.Write(oOrder.StopTicks)
        writer.Write(Convert.ToInt32(oOrder.OpenClose))
        writer.Write(Message.IfNull(oOrder.Tag, ""))
        writer.Write(oOrder.TrailTicks)
        writer.Write(oOrder.TrailRevisionInterval)
        writer.Write(oOrder.TrailRevisionChange)
        writer.Write(Convert.ToInt32(oOrder.ActivationType))
        writer.Write(Message.IfNull(oOrder.ActivationValue, ""))
        writer.Write(oOrder.MaxShow)
      End If
    Next
    writer.Write(Convert.ToInt32(Me.Submission.PrimaryUser))
    writer.Write(Message.IfNull(Me.Submission.RoutingUserID, ""))
    writer.Write(Message.IfNull(Me.Submission.RoutingUserName, ""))
    writer.Write(Message.IfNull(Me.Submission.ExchangeLocation, ""))
    writer.Write(Message.IfNull(Me.Submission.OrdersLinked, ""))
    writer.Write(Message.IfNull(Me.Submission.UserRoles, ""))
    ' These last five values go through Message.WriteInt with the Byte size and are read back with
    ' ReadInt at the same size.
    Message.WriteInt(writer, Convert.ToInt32(Me.Submission.OrderSource), Message.IntSize.Byte)
    Message.WriteInt(writer, Me.Submission.AppType, Message.IntSize.Byte)
    Message.WriteInt(writer, Me.Submission.MasterType, Message.IntSize.Byte)
    Message.WriteInt(writer, Convert.ToInt32(Me.Submission.OrderSourceMethod), Message.IntSize.Byte)
    Message.WriteInt(writer, Me.Submission.AutoPull, Message.IntSize.Byte)

    Return bytes.ToArray()
  End Function

  ''' <summary>
  ''' Reads this layout into a new wrapped MsgOrderSubmission2.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
    Dim bytes As MemoryStream = New MemoryStream(pbData)
    Dim reader As BinaryReader = New BinaryReader(bytes, System.Text.Encoding.UTF8)
    Dim iCount As Integer

    ' A fresh object for each parse, so an object wrapped earlier is left unchanged.
    Me.Submission = New MsgOrderSubmission2
    Me.Submission.AccountID = reader.ReadString()
    Me.Submission.ExchangeID = reader.ReadString()
    Me.Submission.MarketID = reader.ReadString()
    Me.Submission.ExchangeLoginID = reader.ReadString()
    Me.Submission.UserID = reader.ReadString()
    Me.Submission.UserName = reader.ReadString()
    Me.Submission.UserAddress = reader.ReadString()
    Me.Submission.Time = New DateTime(reader.ReadInt64())
    Me.Submission.TradeDate = New DateTime(reader.ReadInt64())
    Me.Submission.AccountNumber = reader.ReadString()
    Me.Submission.CTI = reader.ReadInt32()
    Me.Submission.Origin = reader.ReadInt32()
    Me.Submission.AccountCode = reader.ReadInt32()
    Me.Submission.MemberAllocation = reader.ReadString()
    Me.Submission.TraderAllocation = reader.ReadString()
    Me.Submission.CustomerReference = reader.ReadString()
    Me.Submission.BillingFee = reader.ReadInt32()
    Me.Submission.OmnibusAccount = reader.ReadString()
    Me.Submission.ExecutingGroupID = reader.ReadString()
    Me.Submission.OrderLink = reader.ReadInt32()
    Me.Submission.ExecutingLoginID = reader.ReadString()
    Me.Submission.SessionID = reader.ReadString()
    Me.Submission.AppID = reader.ReadString()
    ' Reads and discards the Boolean slot that BuildMessageBytes fills with False.
    reader.ReadBoolean()
    Me.Submission.AppName = reader.ReadString()
    Me.Submission.UserSvr = reader.ReadString()
    iCount = reader.ReadInt32()
    For i As Integer = 0 To iCount - 1
      ' Add appends an order with Send True, so every parsed order counts as sendable if this
      ' object is built again.
      Dim oOrder As MsgOrderSubmission2.Order = Me.Submission.Add()
      oOrder.UniqueID = reader.ReadString()
      oOrder.ExchangeOrderID = reader.ReadString()
      ' Int32 values are assigned to enum fields by implicit conversion; a number with no named
      ' member is kept as it is.
      oOrder.BuySell = reader.ReadInt32()
      oOrder.PriceType = reader.ReadInt32()
      oOrder.TimeType = reader.ReadInt32()
      oOrder.Volume = reader.ReadInt32()
      oOrder.LimitTicks = reader.ReadInt32()
      oOrder.StopTicks = reader.ReadInt32()
      oOrder.OpenClose = reader.ReadInt32()
      oOrder.Tag = reader.ReadString()
      oOrder.TrailTicks = reader.ReadInt32()
      oOrder.TrailRevisionInterval = reader.ReadInt32()
      oOrder.TrailRevisionChange = reader.ReadInt32()
      oOrder.ActivationType = reader.ReadInt32()
      oOrder.ActivationValue = reader.ReadString()
      oOrder.MaxShow = reader.ReadInt32()
    Next
    Me.Submission.PrimaryUser = reader.ReadInt32()
    Me.Submission.RoutingUserID = reader.ReadString()
    Me.Submission.RoutingUserName = reader.ReadString()
    Me.Submission.ExchangeLocation = reader.ReadString()
    Me.Submission.OrdersLinked = reader.ReadString()
    Me.Submission.UserRoles = reader.ReadString()
    Me.Submission.OrderSource = Message.ReadInt(reader, Message.IntSize.Byte)
    Me.Submission.AppType = Message.ReadInt(reader, Message.IntSize.Byte)
    Me.Submission.MasterType = Message.ReadInt(reader, Message.IntSize.Byte)
    Me.Submission.OrderSourceMethod = Message.ReadInt(reader, Message.IntSize.Byte)
    Me.Submission.AutoPull = Message.ReadInt(reader, Message.IntSize.Byte)
  End Sub

  ''' <summary>
  ''' The XML comes from the wrapped object's ToXML, so it shows MsgOrderSubmission2's fields rather
  ''' than this byte layout.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String

    Return Me.Submission.ToXML

  End Function
#End Region '/ METHODS

End Class
