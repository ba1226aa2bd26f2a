' Sends an order pull in an older binary layout. It wraps a MsgOrderPull2, either writing that
' object's fields out or reading bytes back into a new MsgOrderPull2. Pull must be assigned before
' BuildMessageBytes or BuildMessageXML runs, because InitMessageData leaves it unset and both
' methods dereference it. Only orders whose Send flag is set are written. The XML comes from the
' wrapped object's ToXML rather than being built here.
Imports System.Xml

<Obsolete("This class not needed when 4.0.10 is minimum version.")>
Public Class MsgOrderPull
  Inherits Message

  Private Const mciMessageVersion As Int16 = 5

  Public Pull As MsgOrderPull2

  Public Sub New()
    MyBase.New(MessageType.OrderPull, MessageCategory.Order, mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
    MyBase.New(MessageType.OrderPull, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData)
  End Sub

  ''' <summary>
  ''' Wraps poPull for sending, stamped with the current layout version.
  ''' </summary>
  Public Sub New(ByVal poPull As MsgOrderPull2)
    MyBase.New(MessageType.OrderPull, MessageCategory.Order, mciMessageVersion)
    Me.Pull = poPull
  End Sub

  Protected Overrides Sub InitMessageData()
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim ms As IO.MemoryStream = New IO.MemoryStream
    Dim bw As System.IO.BinaryWriter = New System.IO.BinaryWriter(ms, System.Text.Encoding.UTF8)
    Dim liSendSource As Int32
    Dim liIndex As Int32
    Dim loOrder As MsgOrderPull2.Order

    ' Counts the Send orders first because the count is written before the records and must equal
    ' the number of records that follow. For example, with three orders of which two have Send
    ' set, 2 is written and then exactly two records.
    liSendSource = 0
    For Each loOrder In Me.Pull
      If loOrder.Send Then liSendSource = liSendSource + 1
    Next

    bw.Write(IfNull(Me.Pull.AccountID, ""))
    bw.Write(IfNull(Me.Pull.ExchangeID, ""))
    bw.Write(IfNull(Me.Pull.MarketID, ""))
    bw.Write(IfNull(Me.Pull.ExchangeLoginID, ""))
    bw.Write(IfNull(Me.Pull.UserID, ""))
    bw.Write(IfNull(Me.Pull.UserName, ""))
    bw.Write(IfNull(Me.Pull.UserAddress, ""))
    bw.Write(Me.Pull.Time.Ticks)
    bw.Write(IfNull(Me.Pull.ExecutingLoginID, ""))
    bw.Write(IfNull(Me.Pull.SessionID, ""))
    bw.Write(IfNull(Me.Pull.AppID, ""))
    ' A fixed False fills a Boolean slot in this layout. ParseMessageBytes reads and discards it
    ' so the fields after it stay aligned.
    bw.Write(False)
    bw.Write(IfNull(Me.Pull.AppName, ""))
    bw.Write(IfNull(Me.Pull.UserSvr, ""))
    bw.Write(liSendSource)

    ' Orders without Send are skipped, which keeps the record total equal to the count from the
    ' first loop.
    For liIndex = 0 To Me.Pull.Count - 1
      loOrder = Me.Pull.Item(liIndex)
      If loOrder.Send Then
        bw.Write(IfNull(loOrder.UniqueID, ""))
        bw.Write(IfNull(loOrder.ExchangeOrderID, ""))
        bw.Write(IfNull(loOrder.Tag, ""))
        bw.Write(loOrder.FirstExchangeTag)
        bw.Write(loOrder.LastExchangeTag)
      End If
    Next

    ' PrimaryUser takes four bytes as an Int32, while AppType below uses the IntSize.Byte form;
    ' ParseMessageBytes reads each at the same width.
    bw.Write(Convert.ToInt32(CInt(Me.Pull.PrimaryUser)))
    bw.Write(IfNull(Me.Pull.RoutingUserID, ""))
    bw.Write(IfNull(Me.Pull.RoutingUserName, ""))
    bw.Write(IfNull(Me.Pull.ExchangeLocation, ""))
    bw.Write(IfNull(Me.Pull.UserRoles, ""))
    WriteInt(bw, CInt(Me.Pull.AppType), IntSize.Byte)

    Return ms.ToArray

  End Function

  ''' <summary>
  ''' Reads this layout into a new wrapped MsgOrderPull2.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
    Dim ms As IO.MemoryStream = New IO.MemoryStream(pbData)
    Dim br As System.IO.BinaryReader = New System.IO.BinaryReader(ms, System.Text.Encoding.UTF8)
    Dim liCount As Int32
    Dim loOrder As MsgOrderPull2.Order

    Me.Pull = New MsgOrderPull2
    Me.Pull.AccountID = br.ReadString
    Me.Pull.ExchangeID = br.ReadString
    Me.Pull.MarketID = br.ReadString
    Me.Pull.ExchangeLoginID = br.ReadString
    Me.Pull.UserID = br.ReadString
    Me.Pull.UserName = br.ReadString
    Me.Pull.UserAddress = br.ReadString
    Me.Pull.Time = New DateTime(br.ReadInt64)
    Me.Pull.ExecutingLoginID = br.ReadString
    Me.Pull.SessionID = br.ReadString
    Me.Pull.AppID = br.ReadString
    ' Consumes the Boolean slot that BuildMessageBytes always writes as False.
    br.ReadBoolean()
    Me.Pull.AppName = br.ReadString
    Me.Pull.UserSvr = br.ReadString
    liCount = br.ReadInt32
    For liIndex As Int32 = 0 To liCount - 1
      ' Every record read becomes an order through Pull.Add, since the sender wrote only the
      ' orders it meant to send.
      loOrder = Me.Pull.Add()
      loOrder.UniqueID = br.ReadString
      loOrder.ExchangeOrderID = br.ReadString
      loOrder.Tag = br.ReadString
      loOrder.FirstExchangeTag = br.ReadInt64
      loOrder.LastExchangeTag = br.ReadInt64
    Next
    Me.Pull.PrimaryUser = CType(br.ReadInt32, PrimaryUserType)
    Me.Pull.RoutingUserID = br.ReadString
    Me.Pull.RoutingUserName = br.ReadString
    Me.Pull.ExchangeLocation = br.ReadString
    Me.Pull.UserRoles = br.ReadString
    Me.Pull.AppType = CType(ReadInt(br, IntSize.Byte), ApplicationType)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    ' Delegates to the wrapped message, so the XML describes the MsgOrderPull2 content rather than
    ' this type's binary layout.
    Return Me.Pull.ToXML
  End Function

End Class
