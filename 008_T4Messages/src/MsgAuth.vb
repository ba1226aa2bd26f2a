' Defines the login request, two forms of login reply, a user's account permissions and a user's
' settings text as messages. Each class sets defaults in InitMessageData, writes its fields with a
' UTF-8 BinaryWriter in BuildMessageBytes, reads them back in the same order in ParseMessageBytes,
' and renders one XML element in BuildMessageXML, all as overrides of Message. Field order on the
' wire is fixed, so the build and parse of a class must change together. MsgLogin, MsgUserAccounts
' and MsgUserSettings read later fields only when MessageVersion is high enough, and otherwise
' fill defaults.
Imports System.IO
Imports System.Xml

Public Class MsgLogin
  Inherits Message


  ''' <summary>
  ''' Current layout version. A new field needs this raised, the write appended at the end of
  ''' BuildMessageBytes, and a matching MessageVersion guard appended at the end of
  ''' ParseMessageBytes, following the guards up to &gt; 7.
  ''' </summary>
  Private Const mciMessageVersion As Short = 8

  Public Firm As String
  Public Username As String
  Public Password As String
  Public Version As String
  Public AppName As String
  Public AppLicense As String
  ''' <summary>
  ''' Defaults to True in InitMessageData, unlike the other flags.
  ''' </summary>
  Public FirstLogin As Boolean
  Public AdditionalUser As Boolean
  Public NewPassword As String
  ''' <summary>
  ''' Read only from data at MessageVersion 4 or above; older data gets APISystem.Unknown.
  ''' </summary>
  Public APISystem As APISystem

  Public MACAddress As String
  Public ClientIP As String

  Public Culture As String

  Public OSPlatform As String
  Public OSVersion As String

  Public VirtualMachine As Boolean

  Public Sub New()
    MyBase.New(MessageType.Login, MessageCategory.Misc,
               mciMessageVersion)
  End Sub

  ''' <summary>
  ''' Builds the message from received bytes, passing the sender's layout version along with this
  ''' class's current one.
  ''' </summary>
  Public Sub New(ByVal piMessageVersion As Short,
                 ByVal pbData As Byte())
    MyBase.New(MessageType.Login, MessageCategory.Misc,
               piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  ''' <summary>
  ''' These defaults equal the values ParseMessageBytes assigns when data is too old to hold a
  ''' field, so a new message and an old parsed one look alike.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    Firm = ""
    Username = ""
    Password = ""
    Version = ""
    AppName = ""
    AppLicense = ""
    FirstLogin = True
    AdditionalUser = False
    NewPassword = ""
    APISystem = APISystem.Unknown
    MACAddress = ""
    ClientIP = ""
    Culture = ""
    OSPlatform = ""
    OSVersion = ""
    VirtualMachine = False
  End Sub

  ''' <summary>
  ''' The order here is the wire layout. The first six strings and NewPassword use BinaryWriter's
  ''' own length-prefixed string format, with null turned into empty by IfNull. Fields from
  ''' MACAddress on use the WriteShortString and WriteBoolean helpers, so ParseMessageBytes must
  ''' read each field with the matching reader.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMem As New MemoryStream
    ' UTF-8 fixes how string characters are encoded; ParseMessageBytes opens its reader with the
    ' same encoding.
    Dim loWrite As New BinaryWriter(loMem,
                                    System.Text.Encoding.UTF8)

    loWrite.Write(IfNull(Firm, ""))
    loWrite.Write(IfNull(Username, ""))
    loWrite.Write(IfNull(Password, ""))
    loWrite.Write(IfNull(Version, ""))
    loWrite.Write(IfNull(AppName, ""))
    loWrite.Write(IfNull(AppLicense, ""))
    loWrite.Write(FirstLogin)
    loWrite.Write(AdditionalUser)
    loWrite.Write(IfNull(NewPassword, ""))
    ' CInt gives the Int32 that ParseMessageBytes reads back with ReadInt32 and casts to
    ' APISystem.
    loWrite.Write(CInt(APISystem))
    WriteShortString(loWrite, MACAddress)
    WriteShortString(loWrite, ClientIP)

    WriteShortString(loWrite, Culture)

    WriteShortString(loWrite, OSPlatform)
    WriteShortString(loWrite, OSVersion)
    WriteBoolean(loWrite, VirtualMachine)
    ' ToArray copies only the bytes written, not the stream's spare capacity.
    Return loMem.ToArray
  End Function

  ''' <summary>
  ''' Reads fields in build order. A guard of &gt; n admits data at version n+1 and above. For data
  ''' at MessageVersion 5, reads run through MACAddress and ClientIP, while Culture, OSPlatform,
  ''' OSVersion and VirtualMachine get defaults. Data at version 8 reads every field.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
    Dim loMem As New MemoryStream(pbData)
    Dim loRead As New BinaryReader(loMem,
                                   System.Text.Encoding.UTF8)

    Firm = loRead.ReadString
    Username = loRead.ReadString
    Password = loRead.ReadString
    Version = loRead.ReadString
    AppName = loRead.ReadString
    AppLicense = loRead.ReadString
    FirstLogin = loRead.ReadBoolean

    If MessageVersion > 1 Then
      AdditionalUser = loRead.ReadBoolean
    Else
      AdditionalUser = False
    End If
    If MessageVersion > 2 Then
      NewPassword = loRead.ReadString
    Else
      NewPassword = ""
    End If
    If MessageVersion > 3 Then
      APISystem = CType(loRead.ReadInt32, APISystem)
    Else
      APISystem = APISystem.Unknown
    End If

    If MessageVersion > 4 Then
      MACAddress = ReadShortString(loRead)
      ClientIP = ReadShortString(loRead)
    Else
      MACAddress = ""
      ClientIP = ""
    End If

    If MessageVersion > 5 Then
      Culture = ReadShortString(loRead)
    Else
      Culture = ""
    End If

    If MessageVersion > 6 Then
      OSPlatform = ReadShortString(loRead)
      OSVersion = ReadShortString(loRead)
    Else
      OSPlatform = ""
      OSVersion = ""
    End If

    If MessageVersion > 7 Then
      VirtualMachine = ReadBoolean(loRead)
    Else
      VirtualMachine = False
    End If
  End Sub

  ''' <summary>
  ''' Builds one element with an attribute per field. Password, AppLicense and NewPassword are
  ''' written as a fixed mask, so the XML text never holds their values.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim loDoc As New XmlDocument
    Dim loNode As XmlNode

    loNode = loDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    loDoc.AppendChild(loNode)

    XMLUtil.SaveAttribute(loNode, "Firm", Firm)
    XMLUtil.SaveAttribute(loNode, "Username", Username)
    XMLUtil.SaveAttribute(loNode, "Password", "***")
    XMLUtil.SaveAttribute(loNode, "Version", Version)
    XMLUtil.SaveAttribute(loNode, "AppName", AppName)
    XMLUtil.SaveAttribute(loNode, "AppLicense", "***")
    XMLUtil.SaveAttribute(loNode, "FirstLogin", FirstLogin.ToString)
    XMLUtil.SaveAttribute(loNode, "AdditionalUser", AdditionalUser.ToString)
    XMLUtil.SaveAttribute(loNode, "NewPassword", "***")
    XMLUtil.SaveAttribute(loNode, "APISystem", APISystem.ToString)
    XMLUtil.SaveAttribute(loNode, "MACAddress", MACAddress)
    XMLUtil.SaveAttribute(loNode, "ClientIP", ClientIP)

    XMLUtil.SaveAttribute(loNode, "Culture", Culture)

    XMLUtil.SaveAttribute(loNode, "OSPlatform", OSPlatform)
    XMLUtil.SaveAttribute(loNode, "OSVersion", OSVersion)

    XMLUtil.SaveAttribute(loNode, "VirtualMachine", VirtualMachine)

    ' Returns only the element's markup; the XmlDocument serves just to create nodes.
    Return loNode.OuterXml
  End Function

End Class

''' <summary>
''' When explicit login 2 was implemented, the old login type was no longer needed.
''' </summary>
''' <remarks></remarks>
<Obsolete("This class not needed when 4.1.0 is minimum version.", False)>
Public Class MsgLoginResponse
  Inherits Message

  ''' <summary>
  ''' ParseMessageBytes has no version guards, so it expects every field of the layout built below.
  ''' </summary>
  Private Const mciMessageVersion As Short = 7

  Public UserID As String
  Public Result As LoginResult
  Public Roles As String
  Public BrandName As String
  Public UserName As String
  Public ServerName As String
  Public PwdComplexity As Boolean
  Public PwdExpireDays As Integer
  Public PwdHistoryDays As Integer
  Public AutoPull As AutoPullType
  Public PwdExpiresAt As Date
  Public ServerVersion As String

  Public Sub New()
    MyBase.New(MessageType.LoginResponse, MessageCategory.Misc,
               mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short,
                 ByVal pbData As Byte())
    MyBase.New(MessageType.LoginResponse, MessageCategory.Misc,
               piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  ''' <summary>
  ''' Only strings get defaults. Result, the flags, the day counts, AutoPull and PwdExpiresAt keep
  ''' their type defaults, so an unset PwdExpiresAt is Date.MinValue and goes out as 0 ticks.
  ''' </summary>
  Protected Overrides Sub InitMessageData()
    UserID = ""
    Roles = ""
    BrandName = ""
    UserName = ""
    ServerName = ""
    ServerVersion = ""
  End Sub

  ''' <summary>
  ''' Result goes as a full Int32. AutoPull goes through WriteInt with IntSize.Byte and is read back
  ''' with the same size. ServerVersion, last, uses WriteShortString.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMem As New MemoryStream
    Dim loWrite As New BinaryWriter(loMem,
                                    System.Text.Encoding.UTF8)

    loWrite.Write(IfNull(UserID, ""))
    loWrite.Write(Convert.ToInt32(Result))
    loWrite.Write(IfNull(Roles, ""))
    loWrite.Write(IfNull(BrandName, ""))
    loWrite.Write(IfNull(UserName, ""))
    loWrite.Write(IfNull(ServerName, ""))
    loWrite.Write(PwdComplexity)
    loWrite.Write(PwdExpireDays)
    loWrite.Write(PwdHistoryDays)
    ' The date travels as its Ticks count. New Date(ticks) on the reading side restores the moment
    ' but not the DateTimeKind, which comes back Unspecified.
    loWrite.Write(PwdExpiresAt.Ticks)
    WriteInt(loWrite, AutoPull, IntSize.Byte)
    WriteShortString(loWrite, ServerVersion)

    Return loMem.ToArray
  End Function

  ''' <summary>
  ''' Mirrors BuildMessageBytes field for field; changing one read without the matching write shifts
  ''' every later field.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
    Dim loMem As New MemoryStream(pbData)
    Dim loRead As New BinaryReader(loMem,
                                   System.Text.Encoding.UTF8)

    UserID = loRead.ReadString
    Result = CType(loRead.ReadInt32, LoginResult)
    Roles = loRead.ReadString
    BrandName = loRead.ReadString
    UserName = loRead.ReadString
    ServerName = loRead.ReadString
    PwdComplexity = loRead.ReadBoolean
    PwdExpireDays = loRead.ReadInt32
    PwdHistoryDays = loRead.ReadInt32
    PwdExpiresAt = New Date(loRead.ReadInt64)
    AutoPull = CType(ReadInt(loRead, IntSize.Byte), AutoPullType)
    ServerVersion = ReadShortString(loRead)
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loDoc As New XmlDocument
    Dim loNode As XmlNode

    loNode = loDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    loDoc.AppendChild(loNode)

    XMLUtil.SaveAttribute(loNode, "UserID", UserID)
    XMLUtil.SaveAttribute(loNode, "Result", Result.ToString)
    XMLUtil.SaveAttribute(loNode, "Roles", Roles)
    XMLUtil.SaveAttribute(loNode, "BrandName", BrandName)
    XMLUtil.SaveAttribute(loNode, "UserName", UserName)
    XMLUtil.SaveAttribute(loNode, "ServerName", ServerName)
    XMLUtil.SaveAttribute(loNode, "PwdComplexity", PwdComplexity.ToString)
    XMLUtil.SaveAttribute(loNode, "PwdExpireDays", PwdExpireDays.ToString)
    XMLUtil.SaveAttribute(loNode, "PwdHistoryDays", PwdHistoryDays.ToString)
    ' Date.ToString uses the current culture's format, so this attribute suits display rather than
    ' parsing back.
    XMLUtil.SaveAttribute(loNode, "PwdExpiresAt", PwdExpiresAt.ToString)
    XMLUtil.SaveAttribute(loNode, "AutoPull", AutoPull.ToString)
    XMLUtil.SaveAttribute(loNode, "ServerVersion", ServerVersion)
    Return loNode.OuterXml
  End Function
End Class


Public Class MsgLoginResponse2
  Inherits Message

  ''' <summary>
  ''' ParseMessageBytes reads every section unconditionally, so the byte layout must match
  ''' BuildMessageBytes exactly, whatever version is passed in.
  ''' </summary>
  Private Const mciMessageVersion As Short = 4

  Public UserID As String
  Public Result As LoginResult
  Public Roles As String
  Public BrandName As String
  Public UserName As String
  Public ServerName As String
  Public PwdComplexity As Boolean
  Public PwdExpireDays As Integer
  Public PwdHistoryDays As Integer
  Public AutoPull As AutoPullType
  Public PwdExpiresAt As Date
  Public ServerVersion As String
  ''' <summary>
  ''' Exchanges, Accounts and Messages are created in InitMessageData and again at the start of
  ''' ParseMessageBytes, so a parse replaces the lists rather than appending to them.
  ''' </summary>
  Public Exchanges As List(Of Exchange)
  Public Accounts As List(Of Account)
  ''' <summary>
  ''' Nested messages carried inside this one, each with its own type, version and bytes.
  ''' </summary>
  Public Messages As List(Of Message)

  Public Sub New()
    MyBase.New(MessageType.LoginResponse2, MessageCategory.Misc,
               mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short,
                 ByVal pbData As Byte())
    MyBase.New(MessageType.LoginResponse2, MessageCategory.Misc,
               piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Protected Overrides Sub InitMessageData()
    UserID = ""
    Roles = ""
    BrandName = ""
    UserName = ""
    ServerName = ""
    ServerVersion = ""

    Exchanges = New List(Of Exchange)
    Accounts = New List(Of Account)
    Messages = New List(Of Message)
  End Sub

  ''' <summary>
  ''' Result and AutoPull go as single bytes via WriteInt, and Roles as a medium string. After the
  ''' header come, in order: the exchange count and records, the account count and records, one UDS
  ''' flag per exchange, the nested message count and records, and one MarketDataType byte per
  ''' exchange.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMem As New MemoryStream
    Dim loWrite As New BinaryWriter(loMem,
                                    System.Text.Encoding.UTF8)
    Dim loEx As Exchange
    Dim loAcct As Account

    WriteShortString(loWrite, UserID)
    WriteInt(loWrite, Convert.ToInt32(Result), IntSize.Byte)
    WriteMediumString(loWrite, Roles)
    WriteShortString(loWrite, BrandName)
    WriteShortString(loWrite, UserName)
    WriteShortString(loWrite, ServerName)
    WriteBoolean(loWrite, PwdComplexity)
    loWrite.Write(PwdExpireDays)
    loWrite.Write(PwdHistoryDays)
    loWrite.Write(PwdExpiresAt.Ticks)
    WriteInt(loWrite, AutoPull, IntSize.Byte)
    WriteShortString(loWrite, ServerVersion)

    ' Counts are plain Int32 values; an empty list writes 0 and no records.
    loWrite.Write(Exchanges.Count)
    For Each loEx In Exchanges
      WriteShortString(loWrite, loEx.ExchangeID)
      WriteShortString(loWrite, loEx.Description)
      WriteBoolean(loWrite, loEx.Disabled)
      WriteInt(loWrite, loEx.ContractType, IntSize.Byte)
      WriteBoolean(loWrite, loEx.HasPermission)
      ' Fixed False placeholder in each exchange record; ParseMessageBytes reads and drops it, so
      ' both sides keep the same record width.
      WriteBoolean(loWrite, False)
    Next

    loWrite.Write(Accounts.Count)
    For Each loAcct In Accounts
      WriteShortString(loWrite, loAcct.AccountID)
      WriteShortString(loWrite, loAcct.AccountNumber)
    Next

    ' No count precedes these flags. The reader relies on the exchange count already read, so this
    ' loop must visit the same list in the same order as the first exchange loop.
    For Each loEx In Exchanges
      WriteBoolean(loWrite, loEx.UDS)
    Next

    loWrite.Write(Messages.Count)
    ' Each nested record is the type as Int16, the MessageVersion (read back as Int16), an Int32
    ' byte length, then the bytes, so the reader can skip to the next record without knowing the
    ' nested layout.
    For Each loMessage As Message In Messages
      loWrite.Write(CShort(loMessage.MessageType))
      loWrite.Write(loMessage.MessageVersion)
      loWrite.Write(loMessage.Bytes.Length)
      loWrite.Write(loMessage.Bytes)
    Next

    For Each loEx In Exchanges
      WriteInt(loWrite, loEx.MarketDataType, IntSize.Byte)
    Next

    Return loMem.ToArray

  End Function

  ''' <summary>
  ''' Reads the layout of BuildMessageBytes in the same order: the UDS flags and MarketDataType
  ''' values follow later sections, one per exchange already read.
  ''' </summary>
  Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
    Dim loMem As New MemoryStream(pbData)
    Dim loRead As New BinaryReader(loMem,
                                   System.Text.Encoding.UTF8)
    Dim loEx As Exchange
    Dim loAcct As Account
    Dim liCount As Integer

    Exchanges = New List(Of Exchange)
    Accounts = New List(Of Account)
    Messages = New List(Of Message)

    UserID = ReadShortString(loRead)
    Result = CType(ReadInt(loRead, IntSize.Byte), LoginResult)
    Roles = ReadMediumString(loRead)
    BrandName = ReadShortString(loRead)
    UserName = ReadShortString(loRead)
    ServerName = ReadShortString(loRead)
    PwdComplexity = ReadBoolean(loRead)
    PwdExpireDays = loRead.ReadInt32
    PwdHistoryDays = loRead.ReadInt32
    PwdExpiresAt = New Date(loRead.ReadInt64)
    AutoPull = CType(ReadInt(loRead, IntSize.Byte), AutoPullType)
    ServerVersion = ReadShortString(loRead)

    ' Exchange count; each record then yields five fields plus one dropped flag.
    liCount = loRead.ReadInt32
    For i As Integer = 0 To liCount - 1
      loEx = New Exchange
      loEx.ExchangeID = ReadShortString(loRead)
      loEx.Description = ReadShortString(loRead)
      loEx.Disabled = ReadBoolean(loRead)
      loEx.ContractType = CType(ReadInt(loRead, IntSize.Byte), ContractType)
      loEx.HasPermission = ReadBoolean(loRead)
      ' Drops the placeholder flag that BuildMessageBytes writes as False.
      ReadBoolean(loRead)
      Exchanges.Add(loEx)
    Next

    liCount = loRead.ReadInt32
    For i As Integer = 0 To liCount - 1
      loAcct = New Account
      loAcct.AccountID = ReadShortString(loRead)
      loAcct.AccountNumber = ReadShortString(loRead)
      Accounts.Add(loAcct)
    Next

    For Each loEx In Exchanges
      loEx.UDS = ReadBoolean(loRead)
    Next

    liCount = loRead.ReadInt32
    For i As Integer = 0 To liCount - 1
      ' Type and version are passed with the exact byte slice to GetMessageFromMessageType, and
      ' the result is stored in list order.
      Dim liType As Short = loRead.ReadInt16
      Dim liVersion As Short = loRead.ReadInt16
      ' The Int32 length is read first and sets how many bytes ReadBytes takes, leaving the stream
      ' at the next record.
      Dim lbData As Byte() = loRead.ReadBytes(loRead.ReadInt32)
      Messages.Add(GetMessageFromMessageType(liType, liVersion, lbData))
    Next

    For Each loEx In Exchanges
      loEx.MarketDataType = CType(ReadInt(loRead, IntSize.Byte), MarketDataType)
    Next
  End Sub

  ''' <summary>
  ''' Exchange elements carry UDS and MarketDataType, the latter as its integer value. Nested
  ''' messages are rendered by their own ToXML and joined under the Messages element.
  ''' </summary>
  Protected Overrides Function BuildMessageXML() As String
    Dim loDoc As New XmlDocument
    Dim loNode As XmlNode
    Dim loExchanges As XmlNode
    Dim loExNode As XmlNode
    Dim loEx As Exchange
    Dim loAccounts As XmlNode
    Dim loAcctNode As XmlNode
    Dim loAcct As Account
    Dim loMessagesNode As XmlNode
    Dim loData As System.Text.StringBuilder

    loNode = loDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    loDoc.AppendChild(loNode)

    XMLUtil.SaveAttribute(loNode, "UserID", UserID)
    XMLUtil.SaveAttribute(loNode, "UserName", UserName)
    XMLUtil.SaveAttribute(loNode, "Result", Result.ToString)
    XMLUtil.SaveAttribute(loNode, "Roles", Roles)
    XMLUtil.SaveAttribute(loNode, "BrandName", BrandName)
    XMLUtil.SaveAttribute(loNode, "PwdComplexity", PwdComplexity.ToString)
    XMLUtil.SaveAttribute(loNode, "PwdExpireDays", PwdExpireDays.ToString)
    XMLUtil.SaveAttribute(loNode, "PwdHistoryDays", PwdHistoryDays.ToString)
    XMLUtil.SaveAttribute(loNode, "PwdExpiresAt", PwdExpiresAt.ToString)
    XMLUtil.SaveAttribute(loNode, "AutoPull", AutoPull.ToString)
    XMLUtil.SaveAttribute(loNode, "ServerName", ServerName)
    XMLUtil.SaveAttribute(loNode, "ServerVersion", ServerVersion)

    loExchanges = loDoc.CreateNode(XmlNodeType.Element, "Exchanges", "")
    loNode.AppendChild(loExchanges)
    For Each loEx In Exchanges
      loExNode = loDoc.CreateNode(XmlNodeType.Element, "Exchange", "")
      loExchanges.AppendChild(loExNode)
      XMLUtil.SaveAttribute(loExNode, "ExchangeID", loEx.ExchangeID)
      XMLUtil.SaveAttribute(loExNode, "Description", loEx.Description)
      XMLUtil.SaveAttribute(loExNode, "Disabled", loEx.Disabled)
      XMLUtil.SaveAttribute(loExNode, "ContractType", loEx.ContractType.ToString)
      XMLUtil.SaveAttribute(loExNode, "HasPermission", loEx.HasPermission)
      XMLUtil.SaveAttribute(loExNode, "UDS", loEx.UDS)
      XMLUtil.SaveAttribute(loExNode, "MarketDataType", CInt(loEx.MarketDataType))
    Next

    loAccounts = loDoc.CreateNode(XmlNodeType.Element, "Accounts", "")
    loNode.AppendChild(loAccounts)
    For Each loAcct In Accounts
      loAcctNode = loDoc.CreateNode(XmlNodeType.Element, "Account", "")
      loAccounts.AppendChild(loAcctNode)
      XMLUtil.SaveAttribute(loAcctNode, "AccountID", loAcct.AccountID)
      XMLUtil.SaveAttribute(loAcctNode, "AccountNumber", loAcct.AccountNumber)
    Next

    loMessagesNode = loDoc.CreateNode(XmlNodeType.Element, "Messages", "")
    loNode.AppendChild(loMessagesNode)
    loData = New System.Text.StringBuilder
    For Each loMessage As Message In Me.Messages
      loData.Append(loMessage.ToXML)
    Next
    ' InnerXml parses the joined text, so each nested ToXML must be well-formed. Several sibling
    ' elements are accepted as a fragment, and an empty list leaves the element empty.
    loMessagesNode.InnerXml = loData.ToString

    Return loNode.OuterXml
  End Function

  ''' <summary>
  ''' One exchange's data is spread over three sections of the byte layout: the main record, the UDS
  ''' flags and the MarketDataType bytes.
  ''' </summary>
  Public Class Exchange
    Public ExchangeID As String
    Public Description As String
    Public Disabled As Boolean
    Public ContractType As ContractType
    <Obsolete("This property not needed when 4.3.0 is minimum version", False)>
    Public HasPermission As Boolean
    Public UDS As Boolean
    Public MarketDataType As MarketDataType
  End Class

  Public Class Account
    Public AccountID As String
    Public AccountNumber As String
  End Class

End Class

''' <summary>
''' Supplies the accounts that this user is allowed to book on and/or trade.
''' </summary>
''' <remarks></remarks>
Public Class MsgUserAccounts
  Inherits Message

  ''' <summary>
  ''' Layout version 2 puts AssignedType after the account list; data below version 2 parses with
  ''' AssignedType None.
  ''' </summary>
  Private Const mciMessageVersion As Short = 2

  Public UserID As String
  Public AssignedType As AssignedType
  ''' <summary>
  ''' Holds MsgUserAccounts.Account items. Add is the only method that inserts into it, and Count,
  ''' Item and GetEnumerator expose it without a setter.
  ''' </summary>
  Private moCol As ArrayList

  Public Sub New()
    MyBase.New(MessageType.UserAccounts, MessageCategory.Account,
               mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short,
                 ByVal pbData As Byte())
    MyBase.New(MessageType.UserAccounts, MessageCategory.Account,
               piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Protected Overrides Sub InitMessageData()
    UserID = ""
    moCol = New ArrayList
  End Sub

  ''' <summary>
  ''' Layout: UserID, an Int32 count, then each account's ID and Allowed flag, then AssignedType as
  ''' one byte. With no accounts, the count is 0 and AssignedType follows it directly.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMem As New MemoryStream
    Dim loWrite As New BinaryWriter(loMem,
                                    System.Text.Encoding.UTF8)
    Dim loAcct As Account

    WriteShortString(loWrite, UserID)
    loWrite.Write(moCol.Count)
    ' For Each over the untyped ArrayList casts each item to Account, which holds because Add
    ' stores only Account objects.
    For Each loAcct In moCol
      WriteShortString(loWrite, loAcct.AccountID)
      WriteBoolean(loWrite, loAcct.Allowed)
    Next loAcct
    WriteInt(loWrite, Convert.ToInt32(AssignedType), IntSize.Byte)
    Return loMem.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
    Dim loMem As New MemoryStream(pbData)
    Dim loRead As New BinaryReader(loMem,
                                   System.Text.Encoding.UTF8)
    Dim lbAllowed As Boolean
    Dim liCount As Integer, liLoop As Integer
    Dim lsAccount As String

    ' A new list replaces whatever InitMessageData or an earlier parse left. Add then refills it
    ' in wire order, keeping duplicate account IDs as separate entries.
    moCol = New ArrayList
    UserID = ReadShortString(loRead)
    liCount = loRead.ReadInt32

    For liLoop = 0 To liCount - 1
      lsAccount = ReadShortString(loRead)
      lbAllowed = ReadBoolean(loRead)
      Add(lsAccount, lbAllowed)
    Next
    If MessageVersion > 1 Then
      ' The value from ReadInt is assigned to the enum without an explicit cast.
      AssignedType = ReadInt(loRead, IntSize.Byte)
    Else
      AssignedType = T4.AssignedType.None
    End If

  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loDoc As New XmlDocument
    Dim loNode As XmlNode
    Dim loRow As XmlNode
    Dim loAcct As Account

    loNode = loDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    loDoc.AppendChild(loNode)

    XMLUtil.SaveAttribute(loNode, "UserID", UserID)
    XMLUtil.SaveAttribute(loNode, "AssignedType", AssignedType.ToString)
    ' Count repeats the number of Account child elements that follow.
    XMLUtil.SaveAttribute(loNode, "Count", moCol.Count.ToString)
    For Each loAcct In moCol
      loRow = loDoc.CreateNode(XmlNodeType.Element, "Account", "")
      loNode.AppendChild(loRow)
      XMLUtil.SaveAttribute(loRow, "AccountID", loAcct.AccountID)
      XMLUtil.SaveAttribute(loRow, "Allowed", loAcct.Allowed.ToString)
    Next
    Return loNode.OuterXml
  End Function

  ''' <summary>
  ''' Appends without checking for an existing AccountID, so the order of calls is the order written
  ''' to the wire.
  ''' </summary>
  Public Sub Add(ByVal psAccountID As String,
                  ByVal pbAllowed As Boolean)
    moCol.Add(New Account(psAccountID, pbAllowed))
  End Sub

  Public ReadOnly Property Count As Integer
    Get
      Return moCol.Count
    End Get
  End Property

  ''' <summary>
  ''' Zero-based; an index outside 0 to Count-1 throws ArgumentOutOfRangeException from ArrayList.
  ''' </summary>
  Default Public ReadOnly Property Item(ByVal index As Integer) As Account
    Get
      Return CType(moCol.Item(index), Account)
    End Get
  End Property

  ''' <summary>
  ''' Hands out the list's own enumerator, yielding Account objects in insertion order.
  ''' </summary>
  Public Function GetEnumerator() As System.Collections.IEnumerator
    Return moCol.GetEnumerator
  End Function

  Public Class Account
    Public AccountID As String
    Public Allowed As Boolean
    Public Sub New(ByVal psAccountID As String,
                   ByVal pbAllowd As Boolean)
      AccountID = psAccountID
      Allowed = pbAllowd
    End Sub
  End Class

End Class

Public Class MsgUserSettings
  Inherits Message

  ''' <summary>
  ''' Layout version 2 adds UserID and version 3 adds Filename, both after Settings.
  ''' ParseMessageBytes gives them empty strings for older data.
  ''' </summary>
  Private Const mciMessageVersion As Short = 3

  Public Settings As String
  Public UserID As String
  Public Filename As String

  Public Sub New()
    MyBase.New(MessageType.UserSettings, MessageCategory.Misc,
               mciMessageVersion)
  End Sub

  Public Sub New(ByVal piMessageVersion As Short,
                 ByVal pbData As Byte())
    MyBase.New(MessageType.UserSettings, MessageCategory.Misc,
               piMessageVersion, mciMessageVersion, pbData, True, False)
  End Sub

  Protected Overrides Sub InitMessageData()
    Settings = ""
    UserID = ""
    Filename = ""
  End Sub

  Protected Overrides Function BuildMessageBytes() As Byte()
    Dim loMem As New MemoryStream
    Dim loWrite As New BinaryWriter(loMem,
                                    System.Text.Encoding.UTF8)

    ' Settings and UserID use BinaryWriter's length-prefixed strings. Filename, last, uses
    ' WriteShortString, and ParseMessageBytes reads each with the matching reader.
    loWrite.Write(IfNull(Settings, ""))
    loWrite.Write(IfNull(UserID, ""))
    WriteShortString(loWrite, Filename)

    Return loMem.ToArray
  End Function

  Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
    Dim loMem As New MemoryStream(pbData)
    Dim loRead As New BinaryReader(loMem,
                                   System.Text.Encoding.UTF8)

    Settings = loRead.ReadString
    If MessageVersion > 1 Then
      UserID = loRead.ReadString
    Else
      UserID = ""
    End If

    If MessageVersion > 2 Then
      Filename = ReadShortString(loRead)
    Else
      Filename = ""
    End If

  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim loDoc As New XmlDocument
    Dim loNode As XmlNode

    loNode = loDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
    loDoc.AppendChild(loNode)
    XMLUtil.SaveAttribute(loNode, "UserID", UserID)
    XMLUtil.SaveAttribute(loNode, "Filename", Filename)
    ' Settings becomes the element's inner XML rather than an attribute, so it must be well-formed
    ' XML content or setting InnerXml throws XmlException. An empty string leaves the element with
    ' attributes only.
    loNode.InnerXml = Settings
    Return loNode.OuterXml
  End Function

End Class
