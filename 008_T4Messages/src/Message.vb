' Base class for the binary protocol messages. It holds a message's type, category and version,
' keeps the serialised byte form in a cache, and leaves the reading and writing of fields to
' subclasses through overridable hooks. Received data goes through the parsing constructor, which
' stores the received bytes as the prepared form and calls ParseMessageBytes. Outgoing data goes
' through the Bytes property, which calls BuildMessageBytes only while the cache is marked
' unprepared, so any field change must be followed by Unprepared. GetMessageFromMessageType turns
' a numeric type code into the matching subclass and hands it the version and raw bytes. Shared
' helpers read and write integers at a chosen width, offset-encoded booleans and length-prefixed
' UTF-8 strings, and each Write helper must be paired with the Read helper of the same width.
Imports System.Xml
Imports T4.Core
Imports T4Definitions
Public Class Message

    ''' <summary>
    ''' Widths used by the integer helpers. Each member's value is its width in bytes (1, 2, 4, 8),
    ''' so GetMaxIntSize and GetMaxLongSize can pick the wider of two sizes by comparing the numbers
    ''' directly. Adding a member whose value is not its byte count would break that comparison.
    ''' </summary>
    Protected Enum IntSize
        [Byte] = 1
        [Short] = 2
        [Int] = 4
        [Long] = 8
    End Enum

    ''' <summary>
    ''' Fixed by the constructors. The public properties give no way to change the type later, while
    ''' the category has a setter.
    ''' </summary>
    Private menMessageType As MessageType
    ''' <summary>
    ''' Can be replaced through the MessageCategory setter at any time. Doing so does not touch the
    ''' cached bytes or the prepared flag.
    ''' </summary>
    Private menMessageCategory As MessageCategory
    ''' <summary>
    ''' The version that BuildMessageBytes is expected to serialise. After a parse it is moved to
    ''' the latest version, so a received older layout is rewritten in the newer one on the next
    ''' read of Bytes.
    ''' </summary>
    Private miMessageVersion As Short
    ''' <summary>
    ''' True while mbData holds the serialised form that should be sent. Bytes rebuilds only when
    ''' this is False, so a subclass or caller that changes field values must call Unprepared, or
    ''' the old bytes keep being returned.
    ''' </summary>
    Private mbPrepared As Boolean = False
    ''' <summary>
    ''' The cached serialised form. It is Nothing for a freshly created outgoing message until Bytes
    ''' runs, and it stays Nothing when BuildMessageBytes returns Nothing or no data was received.
    ''' </summary>
    Private mbData() As Byte
    Public TagData1, TagData2, TagData3 As Object           ' for general use of the message while it's queued

    ''' <summary>
    ''' Created together with the message object and read by TagAge. Protected Friend, so subclasses
    ''' and code in the same assembly can reach it.
    ''' </summary>
    Protected Friend moTagTimestamp As New PerformanceTimer(True) ' used to detect how long this message has been queueing
    ''' <summary>
    ''' Set from the received array in the constructors and from each rebuild in Bytes. Length
    ''' reports it, so it reads 0 until one of those has happened.
    ''' </summary>
    Private miParsedBytes As Integer ' how many bytes were in the byte array which was parsed

    Public FixFastTemplate As String

    ''' <summary>
    ''' ReadOnly, so it can be assigned only inside a constructor. Only the copying constructor sets
    ''' it to True; the other two leave the default False.
    ''' </summary>
    Public ReadOnly Clone As Boolean = False

    ''' <summary>
    ''' The byte width stores a value shifted by this offset so the signed range -128..127 fits an
    ''' unsigned byte 0..255. For example, -128 is written as 0, 0 as 128 and 127 as 255.
    ''' </summary>
    Private Const mciByteOffset As Integer = 128
    ''' <summary>
    ''' Bounds of the one-byte width used by GetIntSize. GetLongSize, WriteLong and ReadLong repeat
    ''' the same numbers as literals, so all of them must change together to keep the encoding
    ''' consistent.
    ''' </summary>
    Private Const mciByteMaxValue As Integer = 127
    ''' <summary>
    ''' Together with the maximum this gives 256 distinct values, exactly what one byte can hold
    ''' after adding mciByteOffset.
    ''' </summary>
    Private Const mciByteMinValue As Integer = -128

    ''' <summary>
    ''' The time since the Message was received * or created
    ''' </summary>
    ''' <value>Time elapsed</value>
    ''' <returns>Milliseconds elapsed</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property TagAge As Decimal
        Get
            ' The value comes straight from the timer's StopMilliseconds. The property keeps no
            ' state of its own.
            Return moTagTimestamp.StopMilliseconds
        End Get
    End Property

    ''' <summary>
    ''' Create a message using a MessageType enumeration value
    ''' </summary>
    ''' <param name="penType"></param>
    ''' <param name="penCategory"></param>
    ''' <remarks></remarks>
    Protected Sub New(penType As MessageType, penCategory As MessageCategory, piMessageVersion As Short)
        ' This constructor builds an outgoing message. Nothing is parsed, mbData stays Nothing and
        ' the message starts unprepared, so the first read of Bytes calls BuildMessageBytes.
        menMessageType = penType
        menMessageCategory = penCategory
        ' This version is stored as given and is the one BuildMessageBytes sees; no fallback to a
        ' latest version applies here.
        miMessageVersion = piMessageVersion
        ' InitMessageData is Overridable and called from the base constructor. Under Visual Basic
        ' rules an override therefore runs before the derived class's own field initialisers and
        ' constructor body, so it must not depend on anything those set.
        InitMessageData()
        mbPrepared = False
    End Sub

    ''' <summary>
    ''' Create a message using a given MessageType integer
    ''' </summary>
    ''' <param name="piReadMessageVersion">The version of the message to parse</param>
    ''' <param name="piLatestMessageVersion">The Version which should be used for serialisation by default in the future</param>
    ''' <remarks></remarks>
    Protected Sub New(penType As MessageType, penCategory As MessageCategory, piReadMessageVersion As Short, piLatestMessageVersion As Short, pbData() As Byte, Optional pbParse As Boolean = True, Optional pbKeepBinary As Boolean = False)
        ' This constructor builds a message from received bytes. The subclass passes the version
        ' read from the wire and the version it serialises by default.
        menMessageType = penType
        menMessageCategory = penCategory
        ' A read version of 0 or below is treated as "not given", and the latest is used. For
        ' example, with read 0 and latest 3 the message is version 3 from the start, and the
        ' version check at the end changes nothing, so the received bytes stay prepared.
        If piReadMessageVersion > 0 Then
            miMessageVersion = piReadMessageVersion
        Else
            ' Parsing below sees this value in MessageVersion, so the layout chosen by
            ' ParseMessageBytes follows the read version when one was given.
            miMessageVersion = piLatestMessageVersion
        End If
        ' Length is recorded before parsing, so it reports the received size even if parsing later
        ' fails. When pbData is Nothing it stays 0.
        If Not pbData Is Nothing Then
            miParsedBytes = pbData.Length
        End If
        ' The received array becomes the prepared form, so Bytes returns it unchanged instead of
        ' rebuilding. The exception is when the version check below marks the message unprepared.
        mbData = pbData
        ' Set before parsing, so a ParseMessageBytes override that reads Prepared sees True.
        mbPrepared = True

        ' With pbParse False the fields are only initialised, not read. The bytes are still
        ' cached, and Bytes returns them as received.
        If pbParse Then
            Try
                ' An empty or missing array is not parsed. InitMessageData runs instead, so the
                ' fields still get their initial values.
                If Not pbData Is Nothing AndAlso pbData.Length > 0 Then
                    ' parse the data
                    Dim oParseTimer As New PerformanceTimer(True)
                    ' ParseMessageBytes runs with miMessageVersion already set, so an override can
                    ' choose the layout that matches the received version.
                    ParseMessageBytes(pbData)
                    ' Slow parses are traced with a severity that grows with duration: over 1000
                    ' ms as Error, over 100 ms as Warning and over 10 ms as Timing. A parse of 10
                    ' ms or less is not traced.
                    If oParseTimer.StopMilliseconds > 1000 Then
                        Trace.WriteLine(String.Format("Message::New [{0}] Bytes Parse duration {1:0.0}ms, Length: {2}", MessageType.ToString, oParseTimer.ElapsedMilliseconds, pbData.Length), "Error")
                    ElseIf oParseTimer.StopMilliseconds > 100 Then
                        Trace.WriteLine(String.Format("Message::New [{0}] Bytes Parse duration {1:0.0}ms, Length: {2}", MessageType.ToString, oParseTimer.ElapsedMilliseconds, pbData.Length), "Warning")
                    ElseIf oParseTimer.StopMilliseconds > 10 Then
                        Trace.WriteLine(String.Format("Message::New [{0}] Bytes Parse duration {1:0.0}ms, Length: {2}", MessageType.ToString, oParseTimer.ElapsedMilliseconds, pbData.Length), "Timing")
                    End If
                Else
                    ' Same initialisation as the outgoing constructor, so an empty message ends
                    ' with the same starting field values as a new one.
                    InitMessageData()
                End If
            Catch ex As Exception
                ' The XML dump is best effort. A failure inside ToXML is swallowed, so the trace
                ' line below is still written, with an empty dump.
                Dim sMsg2 As String = ""
                Try
                    ' ToXML calls the overridable BuildMessageXML on a half-parsed object, so it
                    ' reports whatever fields were filled before the failure.
                    sMsg2 = ToXML()
                Catch ex2 As Exception
                End Try
                ' The trace carries the type, the full exception text, the raw input as Base64 and
                ' whatever XML was produced, each separated by a newline. This lets the failing
                ' input be reproduced from the log.
                Trace.WriteLine(String.Format("Message::New {0}{3}Error: {1}{3}pbData: {2}{3}{4}", menMessageType.ToString, ex.ToString, Convert.ToBase64String(pbData), Environment.NewLine, sMsg2), "Error")
                ' The bare Throw passes on the same exception with its stack intact, so whoever
                ' constructed the subclass sees the parse failure and gets no message object.
                Throw
            End Try
        Else
            ' Without parsing, the fields hold only what InitMessageData sets, even though mbData
            ' holds the received bytes.
            InitMessageData()
        End If
        ' Data may have been parsed between versions
        If miMessageVersion <> piLatestMessageVersion Then
            ' Example: with read version 1 and latest 3, the fields were parsed with the version 1
            ' layout. The version then becomes 3 and Prepared turns False, so the next read of
            ' Bytes serialises them in the version 3 layout instead of returning the received
            ' bytes.
            miMessageVersion = piLatestMessageVersion
            ' Dropping the cached bytes is what forces that rebuild. Without it the old-layout
            ' bytes would be sent under the new version number.
            mbPrepared = False
        End If
    End Sub

    ''' <summary></summary>
    ''' <remarks>Prepare a cloned instance of an existing message, copying all the data from the source</remarks>
    Public Sub New(poMessage As Message)
        ' Copies the header values and the byte cache only. This constructor parses no fields and
        ' does not call InitMessageData.
        menMessageType = poMessage.MessageType
        menMessageCategory = poMessage.MessageCategory
        ' The copy takes the source's current version, not a latest version, so it serialises as
        ' the source would.
        miMessageVersion = poMessage.MessageVersion
        ' Reading poMessage.Bytes serialises the source first if it is unprepared, which also
        ' marks the source prepared. Because arrays are reference types, the same array is then
        ' shared by both messages rather than duplicated.
        mbData = poMessage.Bytes
        ' Length is set only for a non-empty array; otherwise it stays 0.
        If Not mbData Is Nothing AndAlso mbData.Length > 0 Then
            miParsedBytes = mbData.Length
        End If
        ' Marked prepared, so Bytes on the copy returns the shared array and never calls
        ' BuildMessageBytes until Unprepared is called.
        mbPrepared = True
        ' Clone is ReadOnly, and this assignment is allowed only because it sits in a constructor.
        Clone = True
    End Sub

    ''' <summary></summary>
    ''' <value>MessageType enumeration value</value>
    ''' <returns>MessageType enumeration value</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property MessageType As MessageType
        Get
            Return menMessageType
        End Get
    End Property

    ''' <summary>
    ''' Changing the category leaves the prepared flag as it is. Call Unprepared if the category
    ''' affects what BuildMessageBytes writes.
    ''' </summary>
    Public Property MessageCategory As MessageCategory
        Get
            Return menMessageCategory
        End Get
        Set(value As MessageCategory)
            menMessageCategory = value
        End Set
    End Property

    ''' <summary>
    ''' Indicates which has been chosen of the protocol-defined forms of this message
    ''' </summary>
    ''' <value>Version of this Message which should be serialised</value>
    ''' <returns>Version of this Message which should be serialised</returns>
    ''' <remarks></remarks>
    Public Property MessageVersion As Short
        Get
            Return miMessageVersion
        End Get
        Set(value As Short)
            ' Changing the version does not invalidate the cached bytes. Call Unprepared as well
            ' when the new version must actually be serialised.
            miMessageVersion = value
        End Set
    End Property

    ''' <summary>
    ''' Does this message have a cached serialisation?
    ''' </summary>
    ''' <value>Boolean flag</value>
    ''' <returns>Boolean flag</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Prepared As Boolean
        Get
            Return mbPrepared
        End Get
    End Property

    ''' <summary>
    ''' Forces the next read of Bytes to call BuildMessageBytes. The cached array and Length keep
    ''' their values until that read happens.
    ''' </summary>
    Public Sub Unprepared()
        mbPrepared = False
    End Sub

    ''' <summary>
    ''' Get the binary data for this message, serialising on demand
    ''' </summary>
    ''' <value>Byte array</value>
    ''' <returns>Byte array</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Bytes() As Byte()
        Get
            ' Serialisation is lazy and happens once per change. While prepared, Bytes returns the
            ' cache without calling BuildMessageBytes.
            If Not mbPrepared Then
                ' Times the build only, not the property call as a whole, for the duration traces
                ' below.
                Dim oMsgTimer As New PerformanceTimer(True)
                Try
                    ' If BuildMessageBytes throws, the assignment never takes place. mbData keeps
                    ' its old array, mbPrepared stays False, and the next read tries to build
                    ' again.
                    mbData = BuildMessageBytes()
                    ' A subclass that builds Nothing gets Length 0, and Bytes returns Nothing to
                    ' its caller.
                    If Not mbData Is Nothing Then
                        miParsedBytes = mbData.Length
                    Else
                        miParsedBytes = 0
                    End If
                    ' Marked prepared only after a successful build.
                    mbPrepared = True
                    ' The thresholds are tighter than for parsing: over 1000 ms is traced as
                    ' Error, over 10 ms as Warning and over 1 ms as Timing. Each line records the
                    ' built length.
                    If oMsgTimer.StopMilliseconds > 1000 Then
                        Trace.WriteLine($"Message::Bytes [{MessageType.ToString}] Duration: {oMsgTimer.ElapsedMilliseconds:0.0}ms, Length: {miParsedBytes}", "Error")
                    ElseIf oMsgTimer.ElapsedMilliseconds > 10 Then
                        Trace.WriteLine($"Message::Bytes [{MessageType.ToString}] Duration: {oMsgTimer.ElapsedMilliseconds:0.0}ms, Length: {miParsedBytes}", "Warning")
                    ElseIf oMsgTimer.ElapsedMilliseconds > 1 Then
                        Trace.WriteLine($"Message::Bytes [{MessageType.ToString}] Duration: {oMsgTimer.ElapsedMilliseconds:0.0}ms, Length: {miParsedBytes}", "Timing")
                    End If
                Catch ex As Exception
                    ' The failure is traced with the message type and full exception text before
                    ' being thrown on to the caller.
                    Trace.WriteLine("Message::Bytes " & menMessageType.ToString & ", Error: " & ex.ToString, "Error")
                    Throw ex
                End Try
            End If
            ' Returns the cached array itself, so a caller that changes its contents changes what
            ' later reads of Bytes return.
            Return mbData
        End Get

    End Property

    ''' <summary>
    ''' Prepare all of the fields in the message to hold their values
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub InitMessageData()
        ' Perform any necessary message intialisation. This should instantiate any 
        ' custom objects (i.e. not fields) used in the Message object
    End Sub

    ''' <summary>
    ''' Build a Byte stream from the current values in a Message object
    ''' </summary>
    ''' <returns>Byte array</returns>
    ''' <remarks></remarks>
    Protected Overridable Function BuildMessageBytes() As Byte()
        ' Fill the data bytes array with the published message data 
        Return Nothing
    End Function

    ''' <summary>
    ''' Parse a Byte array of values into the current Message object 
    ''' </summary>
    ''' <param name="pbData">The Byte array with which to seed the object</param>
    ''' <remarks></remarks>
    Protected Overridable Sub ParseMessageBytes(pbData() As Byte)
        ' Parse the data bytes array into the respective class members' values
    End Sub


    ''' <summary>
    ''' The base version always throws, so only subclasses that override it can accept a tag number
    ''' and text value.
    ''' </summary>
    Public Overridable Sub ProcessTagValue(piTag As Integer, psValue As String)
        Throw New Exception("Message::ProcessTagValue not implemented")
    End Sub

    ''' <summary>
    ''' Provide a pre-serialized byte array to use as the message content and mark the message as serialised
    ''' </summary>
    ''' <param name="pbData">Byte array containing pre-serialised message data</param>
    ''' <remarks></remarks>
    Public Overridable Sub SetPreparedMessageBytes(pbData() As Byte)
        ' The array is taken as given and marked prepared, so Bytes returns it without building.
        ' Length is not updated here and keeps its earlier value.
        mbData = pbData
        mbPrepared = True
    End Sub

    ''' <summary>
    ''' Express the current Message object as the corresponding XML node
    ''' </summary>
    ''' <returns>String representation for XML data file</returns>
    ''' <remarks></remarks>
    Protected Overridable Function BuildMessageXML() As String
        ' The base form is an empty element named after the message type, with no namespace. For
        ' example, a Heartbeat message gives <Heartbeat />.
        Dim oXmlDoc As New XmlDocument
        Dim oXmlRoot = oXmlDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oXmlDoc.AppendChild(oXmlRoot)
        ' Only the element's markup is returned, with no XML declaration, so the result can be
        ' embedded in a larger document or a trace line.
        Return oXmlRoot.OuterXml
    End Function

    ''' <summary>
    ''' NotOverridable, so every message's string form is just its type name. Use ToXML for the XML
    ''' form.
    ''' </summary>
    Public NotOverridable Overrides Function ToString() As String
        Return menMessageType.ToString
    End Function

    ''' <summary>
    ''' Public entry to the overridable BuildMessageXML. The parsing constructor also calls it to
    ''' add the message to its error trace.
    ''' </summary>
    Public Function ToXML() As String
        Return BuildMessageXML()
    End Function

    ''' <summary>
    ''' Size (in bytes) of this message after serialisation. [value not set until serialisation]
    ''' </summary>
    ''' <value>An integer</value>
    ''' <returns>An integer</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Length As Integer
        Get
            ' Reports the received size, or the size of the last build through Bytes.
            Return miParsedBytes
        End Get
    End Property

    ''' <summary>
    ''' Create a message of class corresponding to the given message type
    ''' </summary>
    ''' <param name="penMsgType">The type of message to create</param>
    ''' <param name="piMsgVer">The version of message to create</param>
    ''' <param name="pbData">The data to parse into the message</param>
    ''' <returns>Message</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMessageFromMessageType(penMsgType As MessageType, piMsgVer As Short, pbData As Byte()) As Message
        ' The enum is narrowed to Int16 and dispatched through the Short overload, so both
        ' overloads share one table.
        Return GetMessageFromMessageType(CType(penMsgType, Int16), piMsgVer, pbData)
    End Function

    Public Shared Function GetMessageFromMessageType(piMsgType As Short, piMsgVer As Short, pbData As Byte()) As Message
        ' The code is widened to Int32 and compared with the MessageType members. The first match
        ' constructs that subclass with the given version and data, and any exception from its
        ' constructor passes to the caller.
        Select Case Convert.ToInt32(piMsgType)
            ' Every case passes the same version and data. How they are used is decided by each
            ' subclass's constructor, so adding a message type means adding its Case here with a
            ' matching two-argument constructor.
            Case MessageType.Compressed : Return New MsgCompressed(piMsgVer, pbData)
            Case MessageType.MessageArray : Return New MessageArray(piMsgVer, pbData)

            Case MessageType.Heartbeat : Return New MsgHeartbeat(piMsgVer, pbData)
            Case MessageType.HeartbeatResponse : Return New MsgHeartbeatResponse(piMsgVer, pbData)
            Case MessageType.Disconnecting : Return New MsgDisconnecting(piMsgVer, pbData)
            Case MessageType.Connecting : Return New MsgConnecting(piMsgVer, pbData)

            Case MessageType.Login : Return New MsgLogin(piMsgVer, pbData)
            Case MessageType.LoginResponse : Return New MsgLoginResponse(piMsgVer, pbData)
            Case MessageType.LoginResponse2 : Return New MsgLoginResponse2(piMsgVer, pbData)
            Case MessageType.LicenseCheck : Return New MsgLicenseCheck(piMsgVer, pbData)
            Case MessageType.ChangePassword : Return New MsgChangePassword(piMsgVer, pbData)
            Case MessageType.ChangePasswordResponse : Return New MsgChangePasswordResponse(piMsgVer, pbData)
            Case MessageType.UserSettings : Return New MsgUserSettings(piMsgVer, pbData)
            Case MessageType.UserAccounts : Return New MsgUserAccounts(piMsgVer, pbData)
            Case MessageType.ConnectionSettings : Return New MsgConnectionSettings(piMsgVer, pbData)

            Case MessageType.Notification : Return New MsgNotification(piMsgVer, pbData)
            Case MessageType.BanIP : Return New MsgBanIP(piMsgVer, pbData)
            Case MessageType.MissingResource : Return New MsgMissingResource(piMsgVer, pbData)

            ' Account Data
            Case MessageType.AccountList : Return New MsgAccountList(piMsgVer, pbData)
            Case MessageType.AccountList2 : Return New MsgAccountList2(piMsgVer, pbData)
            Case MessageType.AccountListComplete : Return New MsgAccountListComplete(piMsgVer, pbData)
            Case MessageType.AccountSnapshot : Return New MsgAccountSnapshot(piMsgVer, pbData)

            Case MessageType.AccountDetails : Return New MsgAccountDetails(piMsgVer, pbData)
            Case MessageType.AccountDetails2 : Return New MsgAccountDetails2(piMsgVer, pbData)
            Case MessageType.AccountInstruction : Return New MsgAccountInstruction(piMsgVer, pbData)

            Case MessageType.AccountSubscribe : Return New MsgAccountSubscribe(piMsgVer, pbData)
            Case MessageType.AccountComplete : Return New MsgAccountComplete(piMsgVer, pbData)
            Case MessageType.AccountUpdate2 : Return New MsgAccountUpdate2(piMsgVer, pbData)
            Case MessageType.AccountPosition2 : Return New MsgAccountPosition2(piMsgVer, pbData)

            Case MessageType.AccountDayChange : Return New MsgAccountDayChange(piMsgVer, pbData)
            Case MessageType.AccountName : Return New MsgAccountName(piMsgVer, pbData)
            Case MessageType.AccountBalance : Return New MsgAccountBalance(piMsgVer, pbData)
            Case MessageType.AccountNotify : Return New MsgAccountNotify(piMsgVer, pbData)
            Case MessageType.AccountDelete : Return New MsgAccountDelete(piMsgVer, pbData)
            Case MessageType.AccountExecutingGroup : Return New MsgAccountExecutingGroup(piMsgVer, pbData)
            Case MessageType.AccountExecutingGroupList : Return New MsgAccountExecutingGroupList(piMsgVer, pbData)
            Case MessageType.AccountLoadedList : Return New MsgAccountLoadedList(piMsgVer, pbData)
            Case MessageType.AccountLoad : Return New MsgAccountLoad(piMsgVer, pbData)
            Case MessageType.AccountOrderUpdate : Return New MsgAccountOrderUpdate(piMsgVer, pbData)
            Case MessageType.AccountCurrency : Return New MsgAccountCurrency(piMsgVer, pbData)
            Case MessageType.AccountContract : Return New MsgAccountContract(piMsgVer, pbData)
            Case MessageType.AccountBOPosition : Return New MsgAccountBOPosition(piMsgVer, pbData)

            Case MessageType.FirmDetails : Return New MsgFirmDetails(piMsgVer, pbData)
            Case MessageType.FirmContract : Return New MsgFirmContract(piMsgVer, pbData)
            Case MessageType.FirmUpdate : Return New MsgFirmUpdate(piMsgVer, pbData)
            Case MessageType.FirmBalance : Return New MsgFirmBalance(piMsgVer, pbData)
            Case MessageType.FirmClearingExchange : Return New MsgFirmClearingExchange(piMsgVer, pbData)

            ' Exchange Data
            Case MessageType.ExchangeLoginList : Return New MsgExchangeLoginList(piMsgVer, pbData)
            Case MessageType.ExchangeContractList : Return New MsgExchangeContractList(piMsgVer, pbData)
            Case MessageType.ExchangeQuotePull : Return New MsgExchangeQuotePull(piMsgVer, pbData)
            Case MessageType.ExchangeCreateStrategyMarket : Return New MsgExchangeCreateStrategyMarket(piMsgVer, pbData)
            Case MessageType.ExchangeShutdown : Return New MsgExchangeShutdown(piMsgVer, pbData)
            Case MessageType.ExchangeSnapshotComplete : Return New MsgExchangeSnapshotComplete(piMsgVer, pbData)

            Case MessageType.ExchangeRequest : Return New MsgExchangeRequest(piMsgVer, pbData)
            Case MessageType.ExchangeDetails2 : Return New MsgExchangeDetails2(piMsgVer, pbData)
            Case MessageType.ExchangeDetailsMulti : Return New MsgExchangeDetailsMulti(piMsgVer, pbData)
            Case MessageType.ContractRequest : Return New MsgContractRequest(piMsgVer, pbData)
            Case MessageType.ContractDetails2 : Return New MsgContractDetails2(piMsgVer, pbData)
            Case MessageType.ContractDetailsMulti : Return New MsgContractDetailsMulti(piMsgVer, pbData)

            Case MessageType.MarketCreationRequest : Return New MsgMarketCreationRequest(piMsgVer, pbData)
            Case MessageType.MarketFilterRequest : Return New MsgMarketFilterRequest(piMsgVer, pbData)
            Case MessageType.MarketDepthSubscribeReject : Return New MsgMarketDepthSubscribeReject(piMsgVer, pbData)
            Case MessageType.MarketDepth2 : Return New MsgMarketDepth2(piMsgVer, pbData)
            Case MessageType.MarketDepthTrade2 : Return New MsgMarketDepthTrade2(piMsgVer, pbData)
            Case MessageType.MarketSettlement : Return New MsgMarketSettlement(piMsgVer, pbData)
            Case MessageType.MarketSettlement2 : Return New MsgMarketSettlement2(piMsgVer, pbData)
            Case MessageType.MarketHighLow : Return New MsgMarketHighLow(piMsgVer, pbData)
            Case MessageType.MarketPriceLimits : Return New MsgMarketPriceLimits(piMsgVer, pbData)
            Case MessageType.MarketRFQ : Return New MsgMarketRFQ(piMsgVer, pbData)
            Case MessageType.CreateUDS : Return New MsgCreateUDS(piMsgVer, pbData)
            Case MessageType.CreateUDSResponse : Return New MsgCreateUDSResponse(piMsgVer, pbData)

            Case MessageType.MarketHighLow2 : Return New MsgMarketHighLow2(piMsgVer, pbData)
            Case MessageType.MarketTradeVolume : Return New MsgMarketTradeVolume(piMsgVer, pbData)
            Case MessageType.MarketTradeHistory : Return New MsgMarketTradeHistory(piMsgVer, pbData)
            Case MessageType.MarketDepthSubscribe : Return New MsgMarketDepthSubscribe(piMsgVer, pbData)
            Case MessageType.MarketIdent : Return New MsgMarketIdent(piMsgVer, pbData)
            Case MessageType.MarketDepthRequest : Return New MsgMarketDepthRequest(piMsgVer, pbData)
            Case MessageType.MarketSnapshot : Return New MsgMarketSnapshot(piMsgVer, pbData)

            Case MessageType.MarketDetails : Return New MsgMarketDetails(piMsgVer, pbData)
            Case MessageType.MarketDetailsMulti : Return New MsgMarketDetailsMulti(piMsgVer, pbData)

            Case MessageType.OrderSubmission : Return New MsgOrderSubmission(piMsgVer, pbData)
            Case MessageType.OrderRevision : Return New MsgOrderRevision(piMsgVer, pbData)
            Case MessageType.OrderPull : Return New MsgOrderPull(piMsgVer, pbData)
            Case MessageType.OrderSubmission2 : Return New MsgOrderSubmission2(piMsgVer, pbData)
            Case MessageType.OrderRevision2 : Return New MsgOrderRevision2(piMsgVer, pbData)
            Case MessageType.OrderPull2 : Return New MsgOrderPull2(piMsgVer, pbData)
            Case MessageType.OrderStatusRequest : Return New MsgOrderStatusRequest(piMsgVer, pbData)
            Case MessageType.OrderPerformance3 : Return New MsgOrderPerformance3(piMsgVer, pbData)
            Case MessageType.OrderTag : Return New MsgOrderTag(piMsgVer, pbData)
            Case MessageType.OrderAddPitTrade : Return New MsgOrderAddPitTrade(piMsgVer, pbData)

            Case MessageType.OrderUpdateMulti : Return New MsgOrderUpdateMulti(piMsgVer, pbData)
            Case MessageType.OrderUpdateMulti2 : Return New MsgOrderUpdateMulti2(piMsgVer, pbData)

            Case MessageType.OrderUpdate : Return New MsgOrderUpdate(piMsgVer, pbData)
            Case MessageType.OrderUpdate2 : Return New MsgOrderUpdate2(piMsgVer, pbData)

            Case MessageType.OrderUpdateFailed : Return New MsgOrderUpdateFailed(piMsgVer, pbData)
            Case MessageType.OrderUpdateFailed2 : Return New MsgOrderUpdateFailed2(piMsgVer, pbData)

            Case MessageType.OrderUpdateStatus : Return New MsgOrderUpdateStatus(piMsgVer, pbData)
            Case MessageType.OrderUpdateStatus2 : Return New MsgOrderUpdateStatus2(piMsgVer, pbData)

            Case MessageType.OrderUpdateTrade : Return New MsgOrderUpdateTrade(piMsgVer, pbData)
            Case MessageType.OrderUpdateTrade2 : Return New MsgOrderUpdateTrade2(piMsgVer, pbData)
            Case MessageType.OrderUpdateTradeLeg : Return New MsgOrderUpdateTradeLeg(piMsgVer, pbData)
            Case MessageType.OrderUpdateTradeLeg2 : Return New MsgOrderUpdateTradeLeg2(piMsgVer, pbData)

            Case MessageType.OrderHistory : Return New MsgOrderHistory(piMsgVer, pbData)
            Case MessageType.OrderHistory2 : Return New MsgOrderHistory2(piMsgVer, pbData)
            Case MessageType.OrderHistoryItem2 : Return New MsgOrderHistoryItem2(piMsgVer, pbData)
            Case MessageType.OrderHistoryRequest : Return New MsgOrderHistoryRequest(piMsgVer, pbData)

            Case MessageType.OrderTradeHistoryRequest : Return New MsgOrderTradeHistoryRequest(piMsgVer, pbData)
            Case MessageType.OrderTradeHistoryResponse : Return New MsgOrderTradeHistoryResponse(piMsgVer, pbData)

            Case MessageType.ExOrderUpdateMulti : Return New MsgExOrderUpdateMulti(piMsgVer, pbData)
            Case MessageType.ExOrderUpdatePull : Return New MsgExOrderUpdatePull(piMsgVer, pbData)
            Case MessageType.ExOrderUpdateRevision : Return New MsgExOrderUpdateRevision(piMsgVer, pbData)
            Case MessageType.ExOrderUpdateSubmission : Return New MsgExOrderUpdateSubmission(piMsgVer, pbData)
            Case MessageType.ExOrderUpdateSubmission2 : Return New MsgExOrderUpdateSubmission2(piMsgVer, pbData)
            Case MessageType.ExOrderUpdateSent : Return New MsgExOrderUpdateSent(piMsgVer, pbData)
            Case MessageType.ExOrderUpdateTrade : Return New MsgExOrderUpdateTrade(piMsgVer, pbData)
            Case MessageType.ExOrderUpdateTradeLeg : Return New MsgExOrderUpdateTradeLeg(piMsgVer, pbData)
            Case MessageType.ExOrderUpdateHandover : Return New MsgExOrderUpdateHandover(piMsgVer, pbData)
            Case MessageType.ExOrderUpdateStatus : Return New MsgExOrderUpdateStatus(piMsgVer, pbData)
            Case MessageType.ExOrderUpdateStatusText : Return New MsgExOrderUpdateStatusText(piMsgVer, pbData)

            Case MessageType.RDGetFile : Return New MsgRDGetFile(piMsgVer, pbData)
            Case MessageType.RDFile : Return New MsgRDFile(piMsgVer, pbData)
            Case MessageType.RDSaveFile : Return New MsgRDSaveFile(piMsgVer, pbData)

            Case MessageType.StatusSubscribe : Return New MsgStatusSubscribe(piMsgVer, pbData)
            Case MessageType.UserHandlerStatus : Return New MsgUserHandlerStatus(piMsgVer, pbData)

            Case MessageType.FIXFreeText : Return New MsgFIXFreeText(piMsgVer, pbData)
            Case MessageType.FIXEmail : Return New MsgFIXEmail(piMsgVer, pbData)
            Case MessageType.FIXLogin : Return New MsgFIXLogin(piMsgVer, pbData)
            Case MessageType.FIXHeartbeat : Return New MsgFIXHeartbeat(piMsgVer, pbData)
            Case MessageType.FIXTestRequest : Return New MsgFIXTestRequest(piMsgVer, pbData)
            Case MessageType.FIXResendRequest : Return New MsgFIXResendRequest(piMsgVer, pbData)
            Case MessageType.FIXRejectSession : Return New MsgFIXRejectSession(piMsgVer, pbData)
            Case MessageType.FIXSequenceReset : Return New MsgFIXSequenceReset(piMsgVer, pbData)
            Case MessageType.FIXLogout : Return New MsgFIXLogout(piMsgVer, pbData)
            Case MessageType.FIXNewOrder : Return New MsgFIXNewOrder(piMsgVer, pbData)
            Case MessageType.FIXCancel : Return New MsgFIXCancel(piMsgVer, pbData)
            Case MessageType.FIXCancelReplace : Return New MsgFIXCancelReplace(piMsgVer, pbData)
            Case MessageType.FIXStatusRequest : Return New MsgFIXStatusRequest(piMsgVer, pbData)
            Case MessageType.FIXCancelReject : Return New MsgFIXCancelReject(piMsgVer, pbData)
            Case MessageType.FIXExecutionReport : Return New MsgFIXExecutionReport(piMsgVer, pbData)
            Case MessageType.FIXNewOrderList : Return New MsgFIXNewOrderList(piMsgVer, pbData)
            Case MessageType.FIXListCancelRequest : Return New MsgFIXListCancelRequest(piMsgVer, pbData)
            Case MessageType.FIXBusinessReject : Return New MsgFIXBusinessReject(piMsgVer, pbData)
            Case MessageType.FIXSecurityDefinitionRequest : Return New MsgFIXSecurityDefinitionRequest(piMsgVer, pbData)
            Case MessageType.FIXSecurityDefinition : Return New MsgFIXSecurityDefinition(piMsgVer, pbData)
            Case MessageType.FIXMarketDataRequest : Return New MsgFIXMarketDataRequest(piMsgVer, pbData)
            Case MessageType.FIXMarketDataSnapshot : Return New MsgFIXMarketDataSnapshot(piMsgVer, pbData)
            Case MessageType.FIXMarketDataIncremental : Return New MsgFIXMarketDataIncremental(piMsgVer, pbData)
            Case MessageType.FIXMarketDataReject : Return New MsgFIXMarketDataReject(piMsgVer, pbData)
            Case MessageType.FIXSecurityStatus : Return New MsgFIXSecurityStatus(piMsgVer, pbData)
            Case MessageType.FIXTradingSessionStatusRequest : Return New MsgFIXTradingSessionStatusRequest(piMsgVer, pbData)
            Case MessageType.FIXTradingSessionStatus : Return New MsgFIXTradingSessionStatus(piMsgVer, pbData)
            Case MessageType.FIXNews : Return New MsgFIXNews(piMsgVer, pbData)
            Case MessageType.FIXQuoteRequest : Return New MsgFIXQuoteRequest(piMsgVer, pbData)
            Case MessageType.FIXQuoteAcknowledgment : Return New MsgFIXQuoteAcknowledgment(piMsgVer, pbData)

            Case MessageType.FIXTraderLogin : Return New MsgFIXTraderLogin(piMsgVer, pbData)
            Case MessageType.FIXTraderLogout : Return New MsgFIXTraderLogout(piMsgVer, pbData)
            Case MessageType.FIXTraderLoginResponse : Return New MsgFIXTraderLoginResponse(piMsgVer, pbData)
            Case MessageType.FIXTraderLogoutResponse : Return New MsgFIXTraderLogoutResponse(piMsgVer, pbData)

            Case MessageType.FIXGeneric : Return New MsgFIXGeneric(piMsgVer, pbData)
            Case MessageType.FIXSecurityListRequest : Return New MsgFIXSecurityListRequest(piMsgVer, pbData)
            Case MessageType.FIXSecurityList : Return New MsgFIXSecurityList(piMsgVer, pbData)
            Case MessageType.FIXSecurityStatusRequest : Return New MsgFIXSecurityStatusRequest(piMsgVer, pbData)
            Case MessageType.FixUserNotification : Return New MsgFIXUserNotification(piMsgVer, pbData)
            Case MessageType.FixContractAvailability : Return New MsgFIXContractAvailability(piMsgVer, pbData)
            Case MessageType.FIXCollateralInquiry : Return New MsgFIXCollateralInquiry(piMsgVer, pbData)
            Case MessageType.FIXCollateralInquiryAck : Return New MsgFIXCollateralInquiryAck(piMsgVer, pbData)
            Case MessageType.FIXCollateralReport : Return New MsgFIXCollateralReport(piMsgVer, pbData)
            Case MessageType.FIXMarketDataReport : Return New MsgFIXMarketDataReport(piMsgVer, pbData)
            Case MessageType.FIXSecurityMassStateChange : Return New MsgFIXSecurityMassStateChange(piMsgVer, pbData)
            Case MessageType.FIXMarketDataCrossRequest : Return New MsgFIXMarketDataCrossRequest(piMsgVer, pbData)
            Case MessageType.FIXSecurityDefinitionUpdateReport : Return New MsgFIXSecurityDefinitionUpdateReport(piMsgVer, pbData)
            Case MessageType.FIXMarketDefinition : Return New MsgFIXMarketDefinition(piMsgVer, pbData)

            Case MessageType.FIXUserDefinedStrategy : Return New MsgFIXUserDefinedStrategy(piMsgVer, pbData)

            ' Dummy Exchange Server messages
            Case MessageType.DUMMYConnectionData : Return New MsgDUMMYConnectionData(piMsgVer, pbData)
            Case MessageType.DUMMYExchangeData : Return New MsgDUMMYExchangeData(piMsgVer, pbData)
            Case MessageType.DUMMYContractData : Return New MsgDUMMYContractData(piMsgVer, pbData)
            Case MessageType.DUMMYContractMonthData : Return New MsgDUMMYContractMonthData(piMsgVer, pbData)
            Case MessageType.DUMMYMarketData : Return New MsgDUMMYMarketData(piMsgVer, pbData)
            Case MessageType.DUMMYMarketDepth : Return New MsgDUMMYMarketDepth(piMsgVer, pbData)
            Case MessageType.DUMMYMarketOrder : Return New MsgDUMMYMarketOrder(piMsgVer, pbData)
            Case MessageType.DUMMYMarketUpdate : Return New MsgDUMMYMarketUpdate(piMsgVer, pbData)
            Case MessageType.DUMMYMarketSettlement : Return New MsgDUMMYMarketSettlement(piMsgVer, pbData)
            Case MessageType.DUMMYControlMode : Return New MsgDUMMYControlMode(piMsgVer, pbData)
            Case MessageType.DUMMYControlStatus : Return New MsgDUMMYControlStatus(piMsgVer, pbData)
            Case MessageType.DUMMYOrderSubmit : Return New MsgDUMMYOrderSubmit(piMsgVer, pbData)
            Case MessageType.DUMMYOrderRevise : Return New MsgDUMMYOrderRevise(piMsgVer, pbData)
            Case MessageType.DUMMYOrderPull : Return New MsgDUMMYOrderPull(piMsgVer, pbData)
            Case MessageType.DUMMYOrderPullAll : Return New MsgDUMMYOrderPullAll(piMsgVer, pbData)
            Case MessageType.DUMMYOrderStatus : Return New MsgDUMMYOrderStatus(piMsgVer, pbData)
            Case MessageType.DUMMYOrderFill : Return New MsgDUMMYOrderFill(piMsgVer, pbData)

            Case MessageType.TraceMessage : Return New MsgTraceMessage(piMsgVer, pbData)
            Case MessageType.TraceSubscribe : Return New MsgTraceSubscribe(piMsgVer, pbData)
            Case MessageType.TracePerformance : Return New MsgTracePerformance(piMsgVer, pbData)
            Case MessageType.TracePerformanceMulti : Return New MsgTracePerformanceMulti(piMsgVer, pbData)
            Case MessageType.TracePortStatus : Return New MsgTracePortStatus(piMsgVer, pbData)

            Case MessageType.ChartDataRequest : Return New MsgChartDataRequest(piMsgVer, pbData)
            Case MessageType.ChartData : Return New MsgChartData(piMsgVer, pbData)
            Case MessageType.ChartContractDataRequest : Return New MsgChartContractDataRequest(piMsgVer, pbData)
            Case MessageType.ChartContractData : Return New MsgChartContractData(piMsgVer, pbData)
            Case MessageType.ChartTradeDataRequest : Return New MsgChartTradeDataRequest(piMsgVer, pbData)
            Case MessageType.ChartDataRequestDay : Return New MsgChartDataRequestDay(piMsgVer, pbData)
            Case MessageType.ChartDataDay : Return New MsgChartDataDay(piMsgVer, pbData)
            Case MessageType.ChartDataBatchRequest : Return New MsgChartDataBatchRequest(piMsgVer, pbData)
            Case MessageType.ChartDataBatch : Return New MsgChartDataBatch(piMsgVer, pbData)

            Case MessageType.RawData : Return New MsgRawData(piMsgVer, pbData)

            ' ICE Impact
            Case MessageType.ICEImpactLogin : Return New MsgICEImpactLogin(piMsgVer, pbData)
            Case MessageType.ICEImpactProductDefintion : Return New MsgICEImpactProductDefintion(piMsgVer, pbData)
            Case MessageType.ICEImpactMarketDataByMarketType : Return New MsgICEImpactMarketDataByMarketType(piMsgVer, pbData)
            Case MessageType.ICEImpactMarketDataByMarketID : Return New MsgICEImpactMarketDataByMarketID(piMsgVer, pbData)
            Case MessageType.ICEImpactDebug : Return New MsgICEImpactDebug(piMsgVer, pbData)
            Case MessageType.ICEImpactLogoutRequest : Return New MsgICEImpactLogoutRequest(piMsgVer, pbData)
            Case MessageType.ICEImpactLoginResponse : Return New MsgICEImpactLoginResponse(piMsgVer, pbData)
            Case MessageType.ICEImpactProductDefinitionResponse : Return New MsgICEImpactProductDefinitionResponse(piMsgVer, pbData)
            Case MessageType.ICEImpactMarketSnapshot : Return New MsgICEImpactMarketSnapshot(piMsgVer, pbData)
            Case MessageType.ICEImpactMarketSnapshotOrder : Return New MsgICEImpactMarketSnapshotOrder(piMsgVer, pbData)
            Case MessageType.ICEImpactAddModifyOrder : Return New MsgICEImpactAddModifyOrder(piMsgVer, pbData)
            Case MessageType.ICEImpactDeleteOrder : Return New MsgICEImpactDeleteOrder(piMsgVer, pbData)
            Case MessageType.ICEImpactTrade : Return New MsgICEImpactTrade(piMsgVer, pbData)
            Case MessageType.ICEImpactIntervalPriceLimits : Return New MsgICEImpactIntervalPriceLimits(piMsgVer, pbData)
            Case MessageType.ICEImpactInvestigatedTrade : Return New MsgICEImpactInvestigatedTrade(piMsgVer, pbData)
            Case MessageType.ICEImpactCancelledTrade : Return New MsgICEImpactCancelledTrade(piMsgVer, pbData)
            Case MessageType.ICEImpactMarketStatistics : Return New MsgICEImpactMarketStatistics(piMsgVer, pbData)
            Case MessageType.ICEImpactMarketStateChange : Return New MsgICEImpactMarketStateChange(piMsgVer, pbData)
            Case MessageType.ICEImpactSystemText : Return New MsgICEImpactSystemText(piMsgVer, pbData)
            Case MessageType.ICEImpactOpenInterest : Return New MsgICEImpactOpenInterest(piMsgVer, pbData)
            Case MessageType.ICEImpactOpenPrice : Return New MsgICEImpactOpenPrice(piMsgVer, pbData)
            Case MessageType.ICEImpactSettlementPrice : Return New MsgICEImpactSettlementPrice(piMsgVer, pbData)
            Case MessageType.ICEImpactMarketSnapshotOptionOrder : Return New MsgICEImpactMarketSnapshotOptionOrder(piMsgVer, pbData)
            Case MessageType.ICEImpactAddModifyOptionOrder : Return New MsgICEImpactAddModifyOptionOrder(piMsgVer, pbData)
            Case MessageType.ICEImpactOptionTrade : Return New MsgICEImpactOptionTrade(piMsgVer, pbData)
            Case MessageType.ICEImpactInvestigatedOptionTrade : Return New MsgICEImpactInvestigatedOptionTrade(piMsgVer, pbData)
            Case MessageType.ICEImpactCancelledOptionTrade : Return New MsgICEImpactCancelledOptionTrade(piMsgVer, pbData)
            Case MessageType.ICEImpactOptionMarketStatistics : Return New MsgICEImpactOptionMarketStatistics(piMsgVer, pbData)
            Case MessageType.ICEImpactDebugResponse : Return New MsgICEImpactDebugResponse(piMsgVer, pbData)
            Case MessageType.ICEImpactHeartbeat : Return New MsgICEImpactHeartbeat(piMsgVer, pbData)
            Case MessageType.ICEImpactErrorResponse : Return New MsgICEImpactErrorResponse(piMsgVer, pbData)
            Case MessageType.ICEImpactMessageBundleMarker : Return New MsgICEImpactMessageBundleMarker(piMsgVer, pbData)
            Case MessageType.ICEImpactOptionsProductDefinitionResponse : Return New MsgICEImpactOptionsProductDefinitionResponse(piMsgVer, pbData)
            Case MessageType.ICEImpactHistoricalReplay : Return New MsgICEImpactHistoricalReplay(piMsgVer, pbData)
            Case MessageType.ICEImpactHistoricalReplayResponse : Return New MsgICEImpactHistoricalReplayResponse(piMsgVer, pbData)
            Case MessageType.ICEImpactMarketEvent : Return New MsgICEImpactMarketEvent(piMsgVer, pbData)
            Case MessageType.ICEImpactStripInfo : Return New MsgICEImpactStripInfo(piMsgVer, pbData)
            Case MessageType.ICEImpactMarkerIndexPrices : Return New MsgICEImpactMarkerIndexPrices(piMsgVer, pbData)
            Case MessageType.ICEImpactEndOfDayMarketSummary : Return New MsgICEImpactEndOfDayMarketSummary(piMsgVer, pbData)
            Case MessageType.ICEImpactPreOpenPriceIndicator : Return New MsgICEImpactPreOpenPriceIndicator(piMsgVer, pbData)
            Case MessageType.ICEImpactOptionOpenInterest : Return New MsgICEImpactOptionOpenInterest(piMsgVer, pbData)
            Case MessageType.ICEImpactOptionSettlementPrice : Return New MsgICEImpactOptionSettlementPrice(piMsgVer, pbData)
            Case MessageType.ICEImpactSnapshotPriceLevel : Return New MsgICEImpactSnapshotPriceLevel(piMsgVer, pbData)
            Case MessageType.ICEImpactAddPriceLevel : Return New MsgICEImpactAddPriceLevel(piMsgVer, pbData)
            Case MessageType.ICEImpactChangePriceLevel : Return New MsgICEImpactChangePriceLevel(piMsgVer, pbData)
            Case MessageType.ICEImpactDeletePriceLevel : Return New MsgICEImpactDeletePriceLevel(piMsgVer, pbData)
            Case MessageType.ICEImpactOptionMarketDefinition : Return New MsgICEImpactOptionMarketDefinition(piMsgVer, pbData)
            Case MessageType.ICEImpactOptionStrategyDefinition : Return New MsgICEImpactOptionStrategyDefinition(piMsgVer, pbData)
            Case MessageType.ICEImpactFuturesStrategyDefinition : Return New MsgICEImpactFuturesStrategyDefinition(piMsgVer, pbData)

            ' News
            Case MessageType.NewsCategoryList : Return New MsgNewsCategoryList(piMsgVer, pbData)
            Case MessageType.NewsStory : Return New MsgNewsStory(piMsgVer, pbData)
            Case MessageType.NewsIndicator : Return New MsgNewsIndicator(piMsgVer, pbData)
            Case MessageType.NewsSubscribe : Return New MsgNewsSubscribe(piMsgVer, pbData)
            Case MessageType.NewsComplete : Return New MsgNewsComplete(piMsgVer, pbData)

            ' Nt KN
            Case MessageType.NtKNLogin : Return New MsgNtKNLogin(piMsgVer, pbData)
            Case MessageType.NtKNStatus : Return New MsgNtKNStatus(piMsgVer, pbData)
            Case MessageType.NtKNHeartbeat : Return New MsgNtKNHeartbeat(piMsgVer, pbData)
            Case MessageType.NtKNUpdate : Return New MsgNtKNUpdate(piMsgVer, pbData)
            Case MessageType.NtKNDelete : Return New MsgNtKNDelete(piMsgVer, pbData)
            Case MessageType.NtKNRequest : Return New MsgNtKNRequest(piMsgVer, pbData)

            Case MessageType.FirmContractDataRequest : Return New MsgFirmContractDataRequest(piMsgVer, pbData)
            Case MessageType.FirmContractData : Return New MsgFirmContractData(piMsgVer, pbData)
            Case MessageType.UserContractDataRequest : Return New MsgUserContractDataRequest(piMsgVer, pbData)
            Case MessageType.UserContractData : Return New MsgUserContractData(piMsgVer, pbData)
            Case MessageType.FirmContractDataHistoryRequest : Return New MsgFirmContractDataHistoryRequest(piMsgVer, pbData)
            Case MessageType.FirmContractDataHistory : Return New MsgFirmContractDataHistory(piMsgVer, pbData)
            Case MessageType.UserContractDataHistoryRequest : Return New MsgUserContractDataHistoryRequest(piMsgVer, pbData)
            Case MessageType.UserContractDataHistory : Return New MsgUserContractDataHistory(piMsgVer, pbData)

            Case MessageType.ContractSnapshotRequest : Return New MsgContractSnapshotRequest(piMsgVer, pbData)
            Case MessageType.ContractSnapshotResponse : Return New MsgContractSnapshotResponse(piMsgVer, pbData)
            Case MessageType.ContractTradeSubscribe : Return New MsgContractTradeSubscribe(piMsgVer, pbData)
            Case MessageType.ContractTrade : Return New MsgContractTrade(piMsgVer, pbData)

            ' WinTrader
            Case MessageType.WebTraderMessage : Return New WTMessage(MessageType.WebTraderMessage, piMsgVer, pbData)
            Case MessageType.WTAccountDetails : Return New MsgWTAccountDetails(piMsgVer, pbData)
            Case MessageType.WTAccountPosition : Return New MsgWTAccountPosition(piMsgVer, pbData)
            Case MessageType.WTHeartbeat : Return New MsgWTHeartbeat(piMsgVer, pbData)
            Case MessageType.WTMarketDepthUpdate : Return New MsgWTMarketDepthUpdate(piMsgVer, pbData)
            Case MessageType.WTOrderBookFinished : Return New MsgWTOrderBookFinished(piMsgVer, pbData)
            Case MessageType.WTOrderBookItem : Return New MsgWTOrderBookItem(piMsgVer, pbData)
            Case MessageType.WTOrderBookRemove : Return New MsgWTOrderBookRemove(piMsgVer, pbData)
            Case MessageType.WTOrderBookUpdate : Return New MsgWTOrderBookUpdate(piMsgVer, pbData)
            Case MessageType.WTPositionPLOnly : Return New MsgWTPositionPLOnly(piMsgVer, pbData)
            Case MessageType.WTUpdateCollection : Return New MsgWTUpdates(piMsgVer, pbData)
            Case MessageType.WTReportFailed : Return New MsgWTReportFailed(piMsgVer, pbData)
            Case MessageType.WTHistoryFailed : Return New MsgWTHistoryFailed(piMsgVer, pbData)
            Case MessageType.WTAuditTrailReady : Return New MsgWTAuditTrailReady(piMsgVer, pbData)
            Case MessageType.WTReportReady : Return New MsgWTReportReady(piMsgVer, pbData)
            Case MessageType.WTHistoryReady : Return New MsgWTHistoryReady(piMsgVer, pbData)
            Case MessageType.WTOrderHistoryReport : Return New MsgWTOrderHistoryReport(piMsgVer, pbData)
            Case MessageType.WTOrderFillReport : Return New MsgWTOrderFillReport(piMsgVer, pbData)
            Case MessageType.WTOrderLegReport : Return New MsgWTOrderLegReport(piMsgVer, pbData)
            Case MessageType.WTPositionHistoryReport : Return New MsgWTPositionHistoryReport(piMsgVer, pbData)
            Case MessageType.WTBadReportDate : Return New MsgWTBadReportDate(piMsgVer, pbData)
            Case MessageType.WTAccountNotify : Return New MsgWTAccountNotify(piMsgVer, pbData)
            Case MessageType.WTDayChangeNotify : Return New MsgWTDayChangeNotify(piMsgVer, pbData)
            Case MessageType.WTStatementReady : Return New MsgWTStatementReady(piMsgVer, pbData)
            Case MessageType.WTStatementLink : Return New MsgWTStatementLink(piMsgVer, pbData)

            ''''''''''''''''''''''''''''    LIFFE XDP MESSAGES    ''''''''''''''''''''''''''''''''''''''''''''

            ' Session Management Messages

            '' LiffeXDP Client Session Messages

            Case MessageType.LiffeXDPHeartbeat : Return New MsgLiffeXDPHeartbeat(piMsgVer, pbData)
            Case MessageType.LiffeXDPHeartbeatResponse : Return New MsgLiffeXDPHeartbeatResponse(piMsgVer, pbData)
            Case MessageType.LiffeXDPRefreshRequest : Return New MsgLiffeXDPRefreshRequest(piMsgVer, pbData)
            Case MessageType.LiffeXDPRefreshResponse : Return New MsgLiffeXDPRefreshResponse(piMsgVer, pbData)
            Case MessageType.LiffeXDPRetransmissionRequest : Return New MsgLiffeXDPRetransmissionRequest(piMsgVer, pbData)
            Case MessageType.LiffeXDPRetransmissionResponse : Return New MsgLiffeXDPRetransmissionResponse(piMsgVer, pbData)

            Case MessageType.LiffeXDPGenericDerivativesMessage : Return New MsgLiffeXDPGenericDerivativesMessage(piMsgVer, pbData)

            ' Liffe Derivatives Market Data Messages
            ' TradElect Session Management Messages

            Case MessageType.LiffeXDPExchangeMessage : Return New MsgLiffeXDPExchangeMessage(piMsgVer, pbData)

            Case MessageType.LiffeXDPMarketStatus : Return New MsgLiffeXDPMarketStatus(piMsgVer, pbData)
            Case MessageType.LiffeXDPMarketUpdate : Return New MsgLiffeXDPMarketUpdate(piMsgVer, pbData)
            Case MessageType.LiffeXDPOpenInterest : Return New MsgLiffeXDPOpenInterest(piMsgVer, pbData)
            Case MessageType.LiffeXDPOptionValuation : Return New MsgLiffeXDPOptionValuation(piMsgVer, pbData)
            Case MessageType.LiffeXDPOutrightStandingData : Return New MsgLiffeXDPOutrightStandingData(piMsgVer, pbData)
            Case MessageType.LiffeXDPProductAvailability : Return New MsgLiffeXDPProductAvailability(piMsgVer, pbData)
            Case MessageType.LiffeXDPSettlementPrices : Return New MsgLiffeXDPSettlementPrices(piMsgVer, pbData)
            Case MessageType.LiffeXDPStrategyStandingData : Return New MsgLiffeXDPStrategyStandingData(piMsgVer, pbData)
            Case MessageType.LiffeXDPValueAddedParameters : Return New MsgLiffeXDPValueAddedParameters(piMsgVer, pbData)

            ' CBOE CFE Simple Market Data Feed

            Case MessageType.CBOECSMHeartbeat : Return New MsgCBOECSMHeartbeat(piMsgVer, pbData)
            Case MessageType.CBOECSMSecurityDefinition : Return New MsgCBOECSMSecurityDefinition(piMsgVer, pbData)
            Case MessageType.CBOECSMMarketRefresh : Return New MsgCBOECSMMarketRefresh(piMsgVer, pbData)
            Case MessageType.CBOECSMMarketUpdate : Return New MsgCBOECSMMarketUpdate(piMsgVer, pbData)
            Case MessageType.CBOECSMTicker : Return New MsgCBOECSMTicker(piMsgVer, pbData)
            Case MessageType.CBOECSMEOP : Return New MsgCBOECSMEOP(piMsgVer, pbData)
            Case MessageType.CBOECSMIncrementalRefresh : Return New MsgCBOECSMIncrementalRefresh(piMsgVer, pbData)
            Case MessageType.CBOECSMSnapshotFullRefresh : Return New MsgCBOECSMSnapshotFullRefresh(piMsgVer, pbData)
            Case MessageType.CBOECSMSecurityStatus : Return New MsgCBOECSMESecurityStatus(piMsgVer, pbData)
            Case MessageType.CBOECSMMarketDataRefresh : Return New MsgCBOECSMMarketDataRefresh(piMsgVer, pbData)
            Case MessageType.CBOECSMRecapUpdate : Return New MsgCBOECSMRecapUpdate(piMsgVer, pbData)
            Case MessageType.CBOECSMIndexValue : Return New MsgCBOECSMIndexValue(piMsgVer, pbData)
            Case MessageType.CBOECSMSettlement : Return New MsgCBOECSMSettlement(piMsgVer, pbData)
            Case MessageType.CBOECSMSummary : Return New MsgCBOECSMSummary(piMsgVer, pbData)
            Case MessageType.CBOECSMMarketDataControl : Return New MsgCBOECSMMarketDataControl(piMsgVer, pbData)

            ' Eurex EOBI Messages

            Case MessageType.EurexETIConnectionGatewayRequest : Return New MsgEurexETIConnectionGatewayRequest(piMsgVer, pbData)
            Case MessageType.EurexETIConnectionGatewayResponse : Return New MsgEurexETIConnectionGatewayResponse(piMsgVer, pbData)
            Case MessageType.EurexETISessionLogon : Return New MsgEurexETISessionLogon(piMsgVer, pbData)
            Case MessageType.EurexETISessionLogonResponse : Return New MsgEurexETISessionLogonResponse(piMsgVer, pbData)
            Case MessageType.EurexETISessionLogout : Return New MsgEurexETISessionLogout(piMsgVer, pbData)
            Case MessageType.EurexETISessionLogoutResponse : Return New MsgEurexETISessionLogoutResponse(piMsgVer, pbData)
            Case MessageType.EurexETISessionLogoutNotification : Return New MsgEurexETISessionLogoutNotification(piMsgVer, pbData)
            Case MessageType.EurexETIHeartbeat : Return New MsgEurexETIHeartbeat(piMsgVer, pbData)
            Case MessageType.EurexETIHeartbeatNotification : Return New MsgEurexETIHeartbeatNotification(piMsgVer, pbData)
            Case MessageType.EurexETIUserLogon : Return New MsgEurexETIUserLogon(piMsgVer, pbData)
            Case MessageType.EurexETIUserLogonResponse : Return New MsgEurexETIUserLogonResponse(piMsgVer, pbData)
            Case MessageType.EurexETIUserLogout : Return New MsgEurexETIUserLogout(piMsgVer, pbData)
            Case MessageType.EurexETIUserLogoutResponse : Return New MsgEurexETIUserLogoutResponse(piMsgVer, pbData)
            Case MessageType.EurexETIThrottleUpdateNotification : Return New MsgEurexETIThrottleUpdateNotification(piMsgVer, pbData)
            Case MessageType.EurexETISubscribe : Return New MsgEurexETISubscribe(piMsgVer, pbData)
            Case MessageType.EurexETISubscribeResponse : Return New MsgEurexETISubscribeResponse(piMsgVer, pbData)
            Case MessageType.EurexETIUnsubscribe : Return New MsgEurexETIUnsubscribe(piMsgVer, pbData)
            Case MessageType.EurexETIUnsubscribeResponse : Return New MsgEurexETIUnsubscribeResponse(piMsgVer, pbData)
            Case MessageType.EurexETIRetransmit : Return New MsgEurexETIRetransmit(piMsgVer, pbData)
            Case MessageType.EurexETIRetransmitResponse : Return New MsgEurexETIRetransmitResponse(piMsgVer, pbData)
            Case MessageType.EurexETIRetransmitOrderQuote : Return New MsgEurexETIRetransmitOrderQuote(piMsgVer, pbData)
            Case MessageType.EurexETIRetransmitOrderQuoteResponse : Return New MsgEurexETIRetransmitOrderQuoteResponse(piMsgVer, pbData)
            Case MessageType.EurexETIReject : Return New MsgEurexETIReject(piMsgVer, pbData)
            Case MessageType.EurexETICreateStrategy : Return New MsgEurexETICreateStrategy(piMsgVer, pbData)
            Case MessageType.EurexETICreateStrategyResponse : Return New MsgEurexETICreateStrategyResponse(piMsgVer, pbData)
            Case MessageType.EurexETINewOrderSingle : Return New MsgEurexETINewOrderSingle(piMsgVer, pbData)
            Case MessageType.EurexETINewOrderMultiLeg : Return New MsgEurexETINewOrderMultiLeg(piMsgVer, pbData)
            Case MessageType.EurexETINewOrderResponse : Return New MsgEurexETINewOrderResponse(piMsgVer, pbData)
            Case MessageType.EurexETIImmediateExecutionResponse : Return New MsgEurexETIImmediateExecutionResponse(piMsgVer, pbData)
            Case MessageType.EurexETIBookOrderExecution : Return New MsgEurexETIBookOrderExecution(piMsgVer, pbData)
            Case MessageType.EurexETIReplaceOrderSingle : Return New MsgEurexETIReplaceOrderSingle(piMsgVer, pbData)
            Case MessageType.EurexETIReplaceOrderMultiLeg : Return New MsgEurexETIReplaceOrderMultiLeg(piMsgVer, pbData)
            Case MessageType.EurexETIReplaceOrderResponse : Return New MsgEurexETIReplaceOrderResponse(piMsgVer, pbData)
            Case MessageType.EurexETICancelOrderSingle : Return New MsgEurexETICancelOrderSingle(piMsgVer, pbData)
            Case MessageType.EurexETICancelOrderMultiLeg : Return New MsgEurexETICancelOrderMultiLeg(piMsgVer, pbData)
            Case MessageType.EurexETICancelOrderResponse : Return New MsgEurexETICancelOrderResponse(piMsgVer, pbData)
            Case MessageType.EurexETICancelOrderNotification : Return New MsgEurexETICancelOrderNotification(piMsgVer, pbData)
            Case MessageType.EurexETIOrderMassCancellationNotification : Return New MsgEurexETIOrderMassCancellationNotification(piMsgVer, pbData)
            Case MessageType.EurexETIExtendedOrderInformation : Return New MsgEurexETIExtendedOrderInformation(piMsgVer, pbData)
            Case MessageType.EurexETIQuoteRequest : Return New MsgEurexETIQuoteRequest(piMsgVer, pbData)
            Case MessageType.EurexETIQuoteRequestResponse : Return New MsgEurexETIQuoteRequestResponse(piMsgVer, pbData)
            Case MessageType.EurexETITradeNotification : Return New MsgEurexETITradeNotification(piMsgVer, pbData)
            Case MessageType.EurexETITradeNotificationStatus : Return New MsgEurexETITradeNotificationStatus(piMsgVer, pbData)
            Case MessageType.EurexETIServiceAvailability : Return New MsgEurexETIServiceAvailability(piMsgVer, pbData)
            Case MessageType.EurexETINews : Return New MsgEurexETINews(piMsgVer, pbData)
            Case MessageType.EurexETITradingSessionEvent : Return New MsgEurexETITradingSessionEvent(piMsgVer, pbData)
            Case MessageType.EurexETIEntitlementNotification : Return New MsgEurexETIEntitlementNotification(piMsgVer, pbData)
            Case MessageType.EurexETIRiskNotification : Return New MsgEurexETIRiskNotification(piMsgVer, pbData)
            Case MessageType.EurexETILegalNotification : Return New MsgEurexETILegalNotification(piMsgVer, pbData)
            Case MessageType.EurexETIMassCancellationEvent : Return New MsgEurexETIMassCancellationEvent(piMsgVer, pbData)
            Case MessageType.EurexETIGapFill : Return New MsgEurexETIGapFill(piMsgVer, pbData)

            ' An unrecognised code is traced and Nothing is returned instead of an exception, so
            ' callers must check the result for Nothing.
            Case Else
                Trace.WriteLine("Message::GetMessageFromMessageType Unrecognised message type: " & piMsgType, "Error")
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' Determine how many bytes are needed to represent the given Integer
    ''' </summary>
    ''' <param name="piData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shared Function GetIntSize(piData As Integer) As IntSize
        ' Picks the narrowest width whose signed range holds the value. For example, 100 gives
        ' Byte, 200 gives Short (past 127) and 40000 gives Int (past 32767). There is no Long
        ' result, because every Integer fits in four bytes.
        If (piData <= mciByteMaxValue) AndAlso (piData >= mciByteMinValue) Then
            Return IntSize.Byte
        ElseIf (piData <= 32767) AndAlso (piData >= -32768) Then
            ' The Short range is written as literals that match Int16's bounds, so CShort in
            ' WriteInt never overflows for a value sized here.
            Return IntSize.Short
        Else
            Return IntSize.Int
        End If
    End Function

    ''' <summary>
    ''' Determine how many bytes are needed to represent the given Long
    ''' </summary>
    ''' <param name="plData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shared Function GetLongSize(plData As Long) As IntSize
        ' Same steps as GetIntSize plus one more: values outside the Int32 range, such as
        ' 3000000000, need Long.
        If (plData <= 127) AndAlso (plData >= -128) Then
            Return IntSize.Byte
        ElseIf (plData <= 32767) AndAlso (plData >= -32768) Then
            Return IntSize.Short
        ElseIf (plData <= 2147483647) AndAlso (plData >= -2147483648) Then
            ' A value that fits four bytes is sized Int, so WriteLong's Convert.ToInt32 for that
            ' width receives only values it can hold.
            Return IntSize.Int
        Else
            Return IntSize.Long
        End If
    End Function

    ''' <summary>
    ''' Size appropriate for the given integer to be stored, but no less than the minimum specified size
    ''' </summary>
    ''' <param name="piData"></param>
    ''' <param name="penSize"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shared Function GetMaxIntSize(piData As Integer, penSize As IntSize) As IntSize
        ' The enum values are byte counts, so the larger number is the wider size.
        ' GetMaxIntSize(5, IntSize.Short) compares 1 with 2 and returns Short, while
        ' GetMaxIntSize(70000, IntSize.Short) compares 4 with 2 and returns Int.
        Return CType(Math.Max(Convert.ToInt32(GetIntSize(piData)), Convert.ToInt32(penSize)), IntSize)
    End Function

    ''' <summary>
    ''' Size appropriate for the given long to be stored, but no less than the minimum specified size
    ''' </summary>
    ''' <param name="plData"></param>
    ''' <param name="penSize"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Protected Shared Function GetMaxLongSize(plData As Long, penSize As IntSize) As IntSize
        ' Example: GetMaxLongSize(1, IntSize.Int) returns Int, keeping a minimum width even for
        ' small values, while GetMaxLongSize(5000000000, IntSize.Int) returns Long.
        Return CType(Math.Max(Convert.ToInt32(GetLongSize(plData)), Convert.ToInt32(penSize)), IntSize)
    End Function

    ''' <summary>
    ''' Writes exactly one byte per boolean.
    ''' </summary>
    Protected Shared Sub WriteBoolean(poWriter As System.IO.BinaryWriter, pbBool As Boolean)
        ' In Visual Basic CInt(True) is -1 and CInt(False) is 0, so True is written as the byte 0
        ' and False as the byte 1.
        poWriter.Write(CByte(CInt(pbBool) + 1))
    End Sub

    Protected Shared Function ReadBoolean(poReader As System.IO.BinaryReader) As Boolean
        ' Inverse of WriteBoolean: byte 0 gives -1, which CBool turns into True, and byte 1 gives
        ' 0, which is False. Any other byte value also reads as True, because only 0 converts to
        ' False.
        Return CBool(Convert.ToInt32(poReader.ReadByte) - 1)
    End Function

    ''' <summary>
    ''' The reader must pass the same size to ReadInt, because the width itself is not written to
    ''' the stream. A mismatch shifts every field read after it.
    ''' </summary>
    Protected Shared Sub WriteInt(poWriter As System.IO.BinaryWriter, piData As Integer, Optional penSize As IntSize = IntSize.Int)
        Try
            Select Case penSize
                ' The byte width adds the offset: -3 is written as 125 and 127 as 255. A value
                ' outside -128..127 makes CByte raise OverflowException.
                Case IntSize.Byte : poWriter.Write(CByte(piData + mciByteOffset))
                ' CShort raises OverflowException for a value outside -32768..32767. BinaryWriter
                ' writes this and the wider widths in little-endian order.
                Case IntSize.Short : poWriter.Write(CShort(piData))
                Case IntSize.Int : poWriter.Write(piData)
                ' An Integer always fits in Int64, so this width writes eight bytes and cannot
                ' overflow.
                Case IntSize.Long : poWriter.Write(Convert.ToInt64(piData))
            End Select
        Catch ex As OverflowException
            Trace.WriteLine(String.Format("Message::WriteInt OverflowException writing {0} into {1}", piData, penSize.ToString), "Error")
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' A size outside the four members matches no Case, so the function returns 0 without reading
    ''' anything.
    ''' </summary>
    Protected Shared Function ReadInt(poReader As System.IO.BinaryReader, penSize As IntSize) As Integer
        Select Case penSize
            ' Undoes the write offset, so a stored 125 gives -3 and a stored 0 gives -128.
            Case IntSize.Byte : Return Convert.ToInt32(poReader.ReadByte) - mciByteOffset
            Case IntSize.Short : Return Convert.ToInt32(poReader.ReadInt16)
            Case IntSize.Int : Return Convert.ToInt32(poReader.ReadInt32)
            ' Reads eight bytes but returns an Integer, so Convert.ToInt32 raises
            ' OverflowException for a stored value outside the Int32 range. The eight bytes have
            ' already been consumed by then.
            Case IntSize.Long : Return Convert.ToInt32(poReader.ReadInt64)
        End Select
    End Function

    ''' <summary>
    ''' The Long counterpart of WriteInt, without the overflow trace. A value too large for the
    ''' chosen width raises OverflowException straight to the caller.
    ''' </summary>
    Protected Shared Sub WriteLong(poWriter As System.IO.BinaryWriter, plData As Long, penSize As IntSize)
        Select Case penSize
            ' Uses the same offset as mciByteOffset, written as a literal, so 0 is stored as 128.
            Case IntSize.Byte : poWriter.Write(CByte(plData + 128))
            Case IntSize.Short : poWriter.Write(CShort(plData))
            ' Convert.ToInt32 raises OverflowException for a value outside the Int32 range, so
            ' size the value with GetLongSize or GetMaxLongSize first.
            Case IntSize.Int : poWriter.Write(Convert.ToInt32(plData))
            Case IntSize.Long : poWriter.Write(plData)
        End Select
    End Sub

    ''' <summary>
    ''' Must be called with the size used by WriteLong. Like ReadInt, an unknown size returns 0 and
    ''' reads nothing.
    ''' </summary>
    Protected Shared Function ReadLong(poReader As System.IO.BinaryReader, penSize As IntSize) As Long
        Select Case penSize
            ' Undoes the byte offset, so a stored 255 gives 127.
            Case IntSize.Byte : Return Convert.ToInt64(poReader.ReadByte) - 128
            Case IntSize.Short : Return Convert.ToInt64(poReader.ReadInt16)
            Case IntSize.Int : Return Convert.ToInt64(poReader.ReadInt32)
            Case IntSize.Long : Return Convert.ToInt64(poReader.ReadInt64)
        End Select
    End Function

    ''' <summary>
    ''' Nothing is written as an empty string, so it reads back as "", not Nothing.
    ''' </summary>
    Protected Shared Sub WriteShortString(poWriter As System.IO.BinaryWriter, psData As String)
        Dim sData As String = IfNull(psData, "")
        ' The prefix counts the UTF-8 bytes that follow, capped at 255, so ReadShortString
        ' consumes exactly what was written. "abc" goes out as the byte 3 followed by three
        ' bytes, and "Ü" as the byte 2 followed by its two bytes.
        Dim bData() As Byte = System.Text.Encoding.UTF8.GetBytes(sData)
        ' Because of the 255-byte cap, a longer string is cut, and ReadShortString can return less
        ' text than was passed in.
        Dim iDataLength As Integer = GetUTF8Length(bData, Byte.MaxValue)
        poWriter.Write(CByte(iDataLength))
        ' A zero prefix is written on its own, and ReadShortString returns an empty string for it
        ' without reading further.
        If iDataLength > 0 Then
            poWriter.Write(bData, 0, iDataLength)
        End If
    End Sub

    ''' <summary>
    ''' The number of bytes of pbData to write under a cap of piMax bytes, stepped back so the
    ''' cut never falls inside a UTF-8 character.
    ''' </summary>
    Private Shared Function GetUTF8Length(pbData() As Byte, piMax As Integer) As Integer
        ' When the data fits under the cap, iLength equals the full length and the loop below does
        ' not run.
        Dim iLength As Integer = Math.Min(pbData.Length, piMax)
        ' Bytes of the form 10xxxxxx continue a character, so the cut moves back until it lands on
        ' a lead byte. With a 255 cap and a two-byte character at indexes 254 and 255, the byte at
        ' index 255 is a continuation, so the length drops to 254 and that whole character is left
        ' out.
        Do While iLength < pbData.Length AndAlso (pbData(iLength) And &HC0) = &H80
            iLength -= 1
        Loop
        ' The result never exceeds piMax or pbData.Length, so the caller's Write of that many
        ' bytes stays inside the array.
        Return iLength
    End Function

    Protected Shared Function ReadShortString(poReader As System.IO.BinaryReader) As String
        ' The prefix is one unsigned byte, so at most 255 bytes follow.
        Dim iDataLength As Integer = Convert.ToInt32(poReader.ReadByte)
        If (iDataLength > 0) Then
            ' ReadBytes returns fewer bytes if the stream ends early, and the string is decoded
            ' from whatever it returned.
            Dim bData() As Byte = poReader.ReadBytes(iDataLength)
            Return System.Text.Encoding.UTF8.GetString(bData)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Nothing becomes empty here, as in WriteShortString.
    ''' </summary>
    Protected Shared Sub WriteMediumString(poWriter As System.IO.BinaryWriter, psData As String)
        Dim sData As String = IfNull(psData, "")
        ' This is the same layout as WriteShortString, with a two-byte unsigned prefix, so up
        ' to 65535 bytes are kept.
        Dim bData() As Byte = System.Text.Encoding.UTF8.GetBytes(sData)
        Dim iDataLength As Integer = GetUTF8Length(bData, UInt16.MaxValue)
        ' Convert.ToUInt16 cannot overflow here, because GetUTF8Length never returns more than
        ' 65535.
        poWriter.Write(Convert.ToUInt16(iDataLength))
        If iDataLength > 0 Then
            poWriter.Write(bData, 0, iDataLength)
        End If
    End Sub

    Protected Shared Function ReadMediumString(poReader As System.IO.BinaryReader) As String
        ' The two-byte prefix is read unsigned, matching the write, so lengths from 32768 to 65535
        ' are not taken as negative.
        Dim iDataLength As Integer = Convert.ToInt32(poReader.ReadUInt16)
        If (iDataLength > 0) Then
            ' At most 65535 bytes are requested; a stream that ends early yields a shorter string.
            Dim bData() As Byte = poReader.ReadBytes(iDataLength)
            Return System.Text.Encoding.UTF8.GetString(bData)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Use this form when a string may exceed 65535 UTF-8 bytes; its text is never shortened.
    ''' Nothing is again written as empty.
    ''' </summary>
    Protected Shared Sub WriteString(poWriter As System.IO.BinaryWriter, psData As String)
        Dim sData As String = IfNull(psData, "")
        ' There is no cap here: the whole UTF-8 byte length goes into a four-byte unsigned
        ' prefix, and a non-negative Integer always converts to UInt32.
        Dim bData() As Byte = System.Text.Encoding.UTF8.GetBytes(sData)
        Dim iDataLength As Integer = bData.Length
        poWriter.Write(Convert.ToUInt32(iDataLength))
        If iDataLength > 0 Then
            poWriter.Write(bData, 0, iDataLength)
        End If
    End Sub

    Protected Shared Function ReadString(poReader As System.IO.BinaryReader) As String
        ' Convert.ToInt32 raises OverflowException for a prefix above Int32.MaxValue, and in that
        ' case nothing after the prefix is read.
        Dim iDataLength As Integer = Convert.ToInt32(poReader.ReadUInt32)
        If (iDataLength > 0) Then
            ' A stream that cannot seek cannot report what is left, so the length from the prefix
            ' is used as it is.
            Dim oStream As System.IO.Stream = poReader.BaseStream
            If oStream IsNot Nothing AndAlso oStream.CanSeek Then
                ' never ask for more bytes than the stream still holds
                iDataLength = CInt(Math.Min(CLng(iDataLength), Math.Max(0L, oStream.Length - oStream.Position)))
            End If
            ' Example: a prefix of 1000 with 10 bytes left in a seekable stream reads those 10
            ' bytes and decodes them. The reader ends at the end of the stream instead of failing.
            Dim bData() As Byte = poReader.ReadBytes(iDataLength)
            Return System.Text.Encoding.UTF8.GetString(bData)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Used by the string writers so that a Nothing string is written the same way as an empty one,
    ''' giving a zero length prefix.
    ''' </summary>
    Protected Shared Function IfNull(psText As String, Optional psNullAlternate As String = "") As String
        If psText Is Nothing Then
            Return psNullAlternate
        Else
            Return psText
        End If
    End Function


End Class
