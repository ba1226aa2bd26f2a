' Translates between the program's order, contract and message enums and the string codes of FIX
' tag=value messages, and also compresses payloads and parses timing and timestamp text. The
' nested classes of String constants hold the FIX codes. The shared Msg…/FIX… functions and the
' constructors of OrderStatusInfo and SecurityTypeInfo return or store those codes. APICompression
' turns byte arrays into a blocked zlib layout or a raw deflate stream and back, using ZLibFrame
' and CalculateAddler32BitCRC to add or strip the zlib header and checksum. The shared text
' helpers work on raw SOH-delimited messages: checksum, tag lookup, tag removal and UTC timestamp
' conversion. None of the shared functions keep state between calls; instance data lives only in
' OrderStatusInfo, SecurityTypeInfo, ZLibFrame and ExecutionPerformance.
#Region "Imports"

Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Net
Imports System.IO
Imports System.IO.Compression
Imports System.Globalization

#End Region

''' <summary>
''' Acts only as a container: every class-level function is Shared and the nested types are created
''' on their own, so no call here depends on an earlier one.
''' </summary>
Public Class FIXUtil

#Region "Nested Classes"
   ''' <summary>
   ''' This is the one integer Enum among the market-data code sets; the sets that follow are String
   ''' constants, so they can go straight into, or be matched against, the text of a tag=value
   ''' field.
   ''' </summary>
   Public Enum FixMarketDataQuoteType
      NONE = 0
      TICKS = 1
      [DECIMAL] = 2
   End Enum

   ''' <summary>
   ''' Every code is a single character except NONE, whose "-1" lies outside the code range. Letters
   ''' are case-significant here ("d" and "t" sit beside upper-case codes), so comparisons must stay
   ''' exact string matches.
   ''' </summary>
   Public Class FixMarketDataEntryType
      'FIX MarketData Updates for CBOE and Nadex use MDEntryType = 0
      Public Const BID As String = "0"
      Public Const OFFER As String = "1"
      Public Const IMPLIED_BID As String = "2"
      Public Const IMPLIED_OFFER As String = "3"
      Public Const LAST_TRADE As String = "4"
      Public Const SETTLEMENT As String = "6"
      Public Const SESSION_HIGH As String = "7"
      Public Const SESSION_LOW As String = "8"
      Public Const LIMIT_HIGH As String = "K"
      Public Const LIMIT_LOW As String = "L"
      Public Const TRADE_VOLUME As String = "B"
      Public Const CHART_DATA As String = "X"
      Public Const CHART_DATA_BATCH As String = "Y"
      Public Const CHART_DATA_CONTRACT As String = "Z"
      Public Const CHART_DATA_DAY As String = "U"
      Public Const PACKET_DEPTH_ENCODED As String = "d"
      Public Const PACKET_TRADE_ENCODED As String = "t"
      Public Const NONE As String = "-1"
   End Class

   ''' <summary>
   ''' Each update mode is a single decimal digit from "0" to "9", so the value can be written as
   ''' the field text as it stands.
   ''' </summary>
   Public Class FixMarketDataUpdateType
      Public Const FULL_REFRESH As String = "0"
      Public Const INCREMENTAL_REFRESH As String = "1"
      Public Const SLOW_TRADE As String = "2"
      Public Const SMART_TRADE As String = "3"
      Public Const SLOW_SMART As String = "4"
      Public Const SMART As String = "5"
      Public Const FAST_SMART As String = "6"
      Public Const ALL As String = "7"
      Public Const FAST_TRADE As String = "8"
      Public Const TRADE_ONLY As String = "9"
   End Class

   ''' <summary>
   ''' Action codes for each entry of an incremental update, from adding an entry ("0") to deleting
   ''' ("2") or overlaying ("3") it.
   ''' </summary>
   Public Class FixMarketDataUpdateActionType
      Public Const [NEW] As String = "0"
      Public Const CHANGE As String = "1"
      Public Const DELETE As String = "2"
      Public Const OVERLAY As String = "3"
   End Class

   ''' <summary>
   ''' No constant exists for "2" or "7", and the last code, "10", is two characters long, so match
   ''' these values by whole-string comparison and never by first character.
   ''' </summary>
   Public Class FixMarketDataRejectionType
      Public Const UNKNOWN_SYMBOL As String = "0"
      Public Const DUPLICATE_MD_REQUEST_ID As String = "1"
      Public Const INSUFFICIENT_PERMISSIONS As String = "3"
      Public Const UNSUPPORTED_SUBSCRIPTION_REQUEST_TYPE As String = "4"
      Public Const UNSUPPORTED_MARKET_DEPTH As String = "5"
      Public Const UNSUPPORTED_MDUPDATE_TYPE As String = "6"
      Public Const UNSUPPORTED_MDENTRY_TYPE As String = "8"
      Public Const MAXIMUM_LIMIT_EXCEEDED As String = "9"
      Public Const CHART_DATA_REQUESTS_NOT_ENABLED As String = "10"
   End Class

   Public Class FixMarketDataChartType
      Public Const TICK As String = "0"
      Public Const SECOND As String = "1"
      Public Const MINUTE As String = "2"
      Public Const HOUR As String = "3"
      Public Const DAY As String = "4"
      Public Const TPO As String = "5"
      Public Const TICKCHANGE As String = "6"
   End Class

   ''' <summary>
   ''' Numeric codes ("-1" to "2") and letter codes share this set. Each of the compressed letters C
   ''' and T has a ZLIB partner, Y and Z.
   ''' </summary>
   Public Class FixMarketDataFormat
      Public Const STANDARD As String = "-1"
      Public Const CSV As String = "0"
      Public Const T4C As String = "1"
      Public Const T4BIN As String = "2"
      Public Const UNCOMPRESSED As String = "U"
      Public Const UNCOMPRESSED_ENCODED As String = "E"
      Public Const COMPRESSED As String = "C"
      Public Const COMPRESSED_ZLIB As String = "Y"
      Public Const COMPRESSEDTAGS As String = "T"
      Public Const COMPRESSEDTAGS_ZLIB As String = "Z"
   End Class

   ''' <summary>
   ''' NONE ("-1") lies outside the digit codes "0" to "7", in the same way as NONE in
   ''' FixMarketDataEntryType and FixResponseTransportType.
   ''' </summary>
   Public Class FixSubscriptionRequestType
      Public Const SNAPSHOT As String = "0"
      Public Const SUBSCRIBE As String = "1"
      Public Const UNSUBSCRIBE As String = "2"
      Public Const TIMEANDSALES_DATA As String = "3"
      Public Const TIMEANDSALES_DATA_BATCH As String = "4"
      Public Const TIMEANDSALES_DATA_CONTRACT As String = "5"
      Public Const TIMEANDSALES_DATA_DAY As String = "6"
      Public Const SUBSCRIBE_INCREMENTAL As String = "7"
      Public Const NONE As String = "-1"
   End Class

   Public Class FixResponseTransportType
      Public Const IN_BAND As String = "0"
      Public Const OUT_OF_BAND As String = "1"
      Public Const NONE As String = "-1"
   End Class

   Public Class FixSecurityRequestType
      Public Const REQUEST_SECURITY_IDENTITY_AND_SPECIFICATIONS As String = "0"
      Public Const REQUEST_SECURITY_IDENTITY_FOR_SPECIFICATIONS As String = "1"
      Public Const REQUEST_LIST_SECURITY_TYPES As String = "2"
      Public Const REQUEST_LIST_SECURITIES As String = "3"
      Public Const REQUEST_LIST_SECURITIES_INCLUDING_EXPIRED As String = "4"
      Public Const REQUEST_CREATE_UDS As String = "5"
   End Class

   Public Class FixSecurityResponseType
      Public Const ACCEPT_AS_IS As String = "1"
      Public Const ACCEPT_WITH_REVISIONS As String = "2"
      Public Const LIST_OF_SECURITY_TYPES_RETURNED_PER_REQUEST As String = "3"
      Public Const LIST_OF_SECURITIES_RETURNED_PER_REQUEST As String = "4"
      Public Const REJECT_SECURITY_PROPOSAL As String = "5"
      Public Const CANNOT_MATCH_SELECTION_CRITERIA As String = "6"
   End Class

   Public Class FixMarketDataBookType
      Public Const TOP_OF_BOOK As String = "1"
      Public Const PRICE_DEPTH As String = "2"
      Public Const ORDER_DEPTH As String = "3"
   End Class

   ''' <summary>
   ''' SecurityTypeInfo stores these values in PutOrCall. CALL is "1" and PUT is "0", so the order
   ''' here does not follow the numbers.
   ''' </summary>
   Public Class FixOptionType
      Public Const [CALL] As String = "1"
      Public Const PUT As String = "0"
      Public Const NONE As String = "-1"
   End Class

   ''' <summary>
   ''' These are the values MsgBuySideToFIXSide returns; NONE ("0") is its fallback for any BuySell
   ''' value other than Buy or Sell.
   ''' </summary>
   Public Class FixSideType
      Public Const BUY As String = "1"
      Public Const SELL As String = "2"
      Public Const NONE As String = "0"
   End Class

   ''' <summary>
   ''' These are the three- or four-letter codes that SecurityTypeInfo's constructor picks from a
   ''' ContractType, with NONE for anything unrecognised.
   ''' </summary>
   Public Class FixSecurityType
      Public Const FUTURE As String = "FUT"
      Public Const [OPTION] As String = "OPT"
      Public Const STOCK As String = "STK"
      Public Const SYNTHETIC As String = "SYN"
      Public Const BINARY_OPTION As String = "BIN"
      Public Const NONE As String = "NONE"
   End Class

   Public Class FixSecuritySubType
      Public Const UDS_COVERED As String = "COVERED"
      Public Const UDS_COMBO As String = "COMBO"
   End Class

   ''' <summary>
   ''' Codes "4" through "10" filter an account's orders by state, and "11" and "12" pick fills and
   ''' overnight positions. No code "2" is defined.
   ''' </summary>
   Public Class FixInquiryQualifier
      Public Const USER_ACCOUNTS As String = "0"
      Public Const USER_EXCHANGES As String = "1"
      Public Const ORDER_HISTORY As String = "3"

      Public Const ACCOUNT_ORDERS As String = "4"
      Public Const ACCOUNT_ORDERS_WORKING As String = "5"
      Public Const ACCOUNT_ORDERS_CANCELED As String = "6"
      Public Const ACCOUNT_ORDERS_FILLED As String = "7"
      Public Const ACCOUNT_ORDERS_REJECTED As String = "8"
      Public Const ACCOUNT_ORDERS_SUSPENDED As String = "9"
      Public Const ACCOUNT_ORDERS_UNDETERMINED As String = "10"

      Public Const ACCOUNT_FILLS As String = "11"
      Public Const ACCOUNT_OVERNIGHTS As String = "12"
   End Class

   ''' <summary>
   ''' MsgPriceTypeToOrderType and FIXOrderTypeToPriceType write these same codes as literals and do
   ''' not refer to the constants, so changing a value here means changing those two functions as
   ''' well.
   ''' </summary>
   Public Class FixOrderType
      Public Const NONE As String = "0"
      Public Const MARKET As String = "1"
      Public Const LIMIT As String = "2"
      Public Const [STOP] As String = "3"
      Public Const STOP_LIMIT As String = "4"
      Public Const MARKET_IF_TOUCHED As String = "J"
      Public Const OVERNIGHT As String = "O"
      Public Const BACKOFFICE As String = "B"
      Public Const PIT As String = "T"
      Public Const FLATTEN As String = "F"
      Public Const JOIN As String = "N"
      Public Const HIT As String = "H"
   End Class

   ''' <summary>
   ''' MsgTimeTypeToTimeInForce never produces GOOD_TIL_DATE ("6"), and no constant exists for "5".
   ''' </summary>
   Public Class FixTimeInForce
      Public Const DAY As String = "0"
      Public Const GOOD_TIL_CANCEL As String = "1"
      Public Const AT_THE_OPENING As String = "2"
      Public Const IMMEDIATE_OR_CANCEL As String = "3"
      Public Const FILL_OR_KILL As String = "4"
      Public Const GOOD_TIL_DATE As String = "6"
      Public Const AT_THE_CLOSE As String = "7"
   End Class

   Public Class FixOpenClose
      Public Const CLOSE As String = "C"
      Public Const OPEN As String = "O"
   End Class

   Public Class FixCustomerOrFirm
      Public Const CUSTOMER As String = "0"
      Public Const FIRM As String = "1"
   End Class

   Public Class FixHandlingInstructions
      Public Const AUTOMATED_EXECUTION_NO_INTERVENTION As String = "1"
      Public Const AUTOMATED_EXECUTION_INTERVENTION_OK As String = "2"
      Public Const MANUAL_ORDER As String = "3"
   End Class

   Public Class FixExecTransType
      Public Const OVERNIGHT_POSITION As String = "0"
      Public Const BACKOFFICE_POSITION As String = "2"
      Public Const PIT_POSITION As String = "3"
   End Class

   ''' <summary>
   ''' Together with FixExecType, these are the status codes that the OrderStatusInfo constructor
   ''' assigns. Codes run "0" to "9", then letters, with "X" for a state it cannot place.
   ''' </summary>
   Public Class FixOrderStatus
      Public Const [NEW] As String = "0"
      Public Const PARTIALLY_FILLED As String = "1"
      Public Const FILLED As String = "2"
      Public Const DONE_FOR_THE_DAY As String = "3"
      Public Const CANCELED As String = "4"
      Public Const REPLACED As String = "5"
      Public Const PENDING_CANCEL As String = "6"
      Public Const STOPPED As String = "7"
      Public Const REJECTED As String = "8"
      Public Const SUSPENDED As String = "9"
      Public Const PENDING_NEW As String = "A"
      Public Const CALCULATED As String = "B"
      Public Const EXPIRED As String = "C"
      Public Const ACCEPTED_FOR_BIDDING As String = "D"
      Public Const PENDING_REPLACE As String = "E"
      Public Const UNDETERMINED As String = "X"
   End Class

   ''' <summary>
   ''' No exec type exists for "1" or "2"; fills are reported with TRADE ("F"), and busted fills
   ''' with TRADE_CANCEL ("H").
   ''' </summary>
   Public Class FixExecType
      Public Const [NEW] As String = "0"
      Public Const DONE_FOR_THE_DAY As String = "3"
      Public Const CANCELED As String = "4"
      Public Const REPLACE As String = "5"
      Public Const PENDING_CANCEL As String = "6"
      Public Const STOPPED As String = "7"
      Public Const REJECTED As String = "8"
      Public Const SUSPENDED As String = "9"
      Public Const PENDING_NEW As String = "A"
      Public Const CALCULATED As String = "B"
      Public Const EXPIRED As String = "C"
      Public Const RESTATED As String = "D"
      Public Const PENDING_REPLACE As String = "E"
      Public Const TRADE As String = "F"
      Public Const TRADE_CORRECT As String = "G"
      Public Const TRADE_CANCEL As String = "H"
      Public Const ORDER_STATUS As String = "I"
   End Class

   Public Class FixPartyRole
      Public Const ORDER_ID As String = "3"
      Public Const CUSTOMER_ACCOUNT As String = "24"
   End Class

   ''' <summary>
   ''' Seven consecutive codes, "1" to "7", each naming a kind of account, exchange or market
   ''' notification.
   ''' </summary>
   Public Class FixQuantityType
      Public Const ACCOUNT_LIST As String = "1"
      Public Const ACCOUNT_DETAILS As String = "2"
      Public Const ACCOUNT_UPDATE As String = "3"
      Public Const ACCOUNT_POSITION_UPDATE As String = "4"
      Public Const ACCOUNT_NOTIFICATION As String = "5"
      Public Const EXCHANGE_NOTIFICATION As String = "6"
      Public Const MARKET_RFQ As String = "7"
   End Class

   Public Class FixMultiLegReportingType
      Public Const SINGLE_SECURITY As String = "1"
      Public Const INDIVIDUAL_LEG_OF_A_MULTI_LEG_SECURITY As String = "2"
      Public Const MULTI_LEG_SECURITY As String = "3"
   End Class

   Public Class FixActivationType
      Public Const IMMEDIATE As String = "1"
      Public Const AT_OR_ABOVE_TRADEPRICE As String = "2"
      Public Const AT_OR_BELOW_TRADEPRICE As String = "3"
      Public Const ON_MARKET_MODE As String = "4"
      Public Const AT_OR_AFTER_TIME As String = "5"
      Public Const QUEUE As String = "6"
   End Class

   ''' <summary>
   ''' Codes "10" through "16" are two characters long, so a prefix or single-character test would
   ''' confuse them with "1".
   ''' </summary>
   Public Class FixSecurityStatus
      Public Const UNDEFINED As String = "0"
      Public Const PRE_OPEN As String = "1"
      Public Const OPEN As String = "2"
      Public Const RESTRICTED_OPEN As String = "3"
      Public Const PRE_CLOSED As String = "4"
      Public Const CLOSED As String = "5"
      Public Const SUSPENDED As String = "6"
      Public Const HALTED As String = "7"
      Public Const FAILED As String = "8"
      Public Const PRE_CROSS As String = "9"
      Public Const CROSS As String = "10"
      Public Const EXPIRED As String = "11"
      Public Const REJECTED As String = "12"
      Public Const UNAVAILABLE As String = "13"
      Public Const NO_PERMISSION As String = "14"
      Public Const EXCEEDS_LIMIT As String = "15"
      Public Const SUCCESS As String = "16"
   End Class

   Public Class FixContingencyType
      Public Const NONE As String = "0"
      Public Const OCO As String = "1"
      Public Const AUTO_OCO As String = "2"
      Public Const SPARK As String = "3"
      Public Const SYNTHETIC As String = "4"
      Public Const SPARK2 As String = "5"
      Public Const CHAIN As String = "6"
   End Class

   Public Class FixTickDirection
      Public Const PLUS_TICK As String = "0"
      Public Const ZERO_PLUS_TICK As String = "1"
      Public Const MINUS_TICK As String = "2"
      Public Const ZERO_MINUS_TICK As String = "3"
   End Class

   ''' <summary>
   ''' Both values repeat codes from FixSecurityResponseType: REJECTED matches
   ''' REJECT_SECURITY_PROPOSAL ("5") and ACCEPTED matches ACCEPT_WITH_REVISIONS ("2").
   ''' </summary>
   Public Class FixUDSResponseType
      Public Const REJECTED As String = "5"
      Public Const ACCEPTED As String = "2"
   End Class

   Public Class FixEventType
      Public Const DAY_CHANGE As String = "1"
      Public Const DAY_CHANGE_EXCEPTION As String = "2"
   End Class

   ''' <summary>
   ''' Turns a pair of internal OrderStatus and OrderChange values into an order status code, an
   ''' exec type code and a text, all set once by the constructor. The setters let a caller override
   ''' any of the three afterwards. Pairs the constructor does not list can leave some or all three
   ''' as Nothing, so readers must allow for that.
   ''' </summary>
   Public Class OrderStatusInfo
      Private msOrderStatus As String = Nothing
      Public Property OrderStatus() As String
         Get
            Return msOrderStatus
         End Get
         Set(ByVal value As String)
            msOrderStatus = value
         End Set
      End Property

      Private msExecType As String = Nothing
      Public Property ExecType() As String
         Get
            Return msExecType
         End Get
         Set(ByVal value As String)
            msExecType = value
         End Set
      End Property

      Private msDescription As String = Nothing
      Public Property Description() As String
         Get
            Return msDescription
         End Get
         Set(ByVal value As String)
            msDescription = value
         End Set
      End Property
      '
      Public Sub New(ByVal poOrderStatus As OrderStatus, ByVal poOrderChange As OrderChange)
         '
         Select Case poOrderStatus
            ' The enum is written as T4.OrderStatus because, in expressions inside this class, the
            ' bare name OrderStatus resolves to the property of the same name. For a Working order
            ' every listed change sets all three fields, and Case Else catches the rest, so this
            ' branch never leaves a field Nothing.
            Case T4.OrderStatus.Working
               Select Case poOrderChange
                  Case OrderChange.SubmissionSuccess
                     msOrderStatus = FixOrderStatus.[NEW]
                     msExecType = FixExecType.[NEW]
                     msDescription = "SubmissionSuccess. Order is working"
                  Case OrderChange.SubmissionRiskSuccess
                     msOrderStatus = FixOrderStatus.PENDING_NEW
                     msExecType = FixExecType.PENDING_NEW
                     msDescription = "SubmissionRiskSuccess"
                  Case OrderChange.SubmissionSent
                     msOrderStatus = FixOrderStatus.PENDING_NEW
                     msExecType = FixExecType.PENDING_NEW
                     msDescription = "SubmissionSent"
                  Case OrderChange.RevisionRiskSuccess
                     msOrderStatus = FixOrderStatus.PENDING_REPLACE
                     msExecType = FixExecType.PENDING_REPLACE
                     msDescription = "RevisionRiskSuccess. Revision passed risk management"
                  Case OrderChange.RevisionSent
                     msOrderStatus = FixOrderStatus.PENDING_REPLACE
                     msExecType = FixExecType.PENDING_REPLACE
                     msDescription = "RevisionSent. Revision was submitted to the exchange"
                  Case OrderChange.RevisionSuccess
                     msOrderStatus = FixOrderStatus.REPLACED
                     msExecType = FixExecType.REPLACE
                     msDescription = "RevisionSuccess. Order has been revised"
                  Case OrderChange.PullRiskSuccess
                     msOrderStatus = FixOrderStatus.PENDING_CANCEL
                     msExecType = FixExecType.PENDING_CANCEL
                     msDescription = "PullRiskSuccess. Pull passed risk management"
                  Case OrderChange.PullSent
                     msOrderStatus = FixOrderStatus.PENDING_CANCEL
                     msExecType = FixExecType.PENDING_CANCEL
                     msDescription = "PullSent. Pull was submitted to the exchange"
                  ' A fill on an order that is still Working counts as a partial fill; a fill that
                  ' ends the order arrives under Finished as TradeCompleted and maps to FILLED.
                  Case OrderChange.Trade
                     msOrderStatus = FixOrderStatus.PARTIALLY_FILLED
                     msExecType = FixExecType.TRADE
                     msDescription = "Trade. Order has received a fill"
                  ' A busted fill moves the status back to NEW and reports the reversal through
                  ' exec type TRADE_CANCEL rather than through the status.
                  Case OrderChange.TradeBusted
                     msOrderStatus = FixOrderStatus.[NEW]
                     msExecType = FixExecType.TRADE_CANCEL
                     msDescription = "TradeBusted. Order has received a busted fill notification"
                  Case OrderChange.StatusRequestSuccess
                     msExecType = FIXUtil.FixExecType.ORDER_STATUS
                     msOrderStatus = FIXUtil.FixOrderStatus.[NEW]
                     msDescription = "StatusRequestSuccess. Status Request succeeded"
                     '
                  Case OrderChange.RevisionRiskFailed
                     ' A failed or rejected revision or pull on a live order reports exec type
                     ' REJECTED but keeps status NEW, because the order is still Working; only the
                     ' requested change was refused.
                     msDescription = "RevisionRiskFailed. Revision failed risk management (cash or clip)"
                     msOrderStatus = FixOrderStatus.[NEW]
                     msExecType = FixExecType.REJECTED
                  Case OrderChange.RevisionFailed
                     msDescription = "RevisionFailed. Revision failed to send to the exchange (not logged in etc)"
                     msOrderStatus = FixOrderStatus.[NEW]
                     msExecType = FixExecType.REJECTED
                  Case OrderChange.RevisionRejected
                     msDescription = "RevisionRejected. Submitted revision was rejected by the exchange"
                     msExecType = FixExecType.REJECTED
                     msOrderStatus = FixOrderStatus.[NEW]
                  Case OrderChange.PullRiskFailed
                     msDescription = "PullRiskFailed. Pull failed risk management (cash or clip)"
                     msOrderStatus = FixOrderStatus.[NEW]
                     msExecType = FixExecType.REJECTED
                  Case OrderChange.PullFailed
                     msDescription = "PullFailed. Pull failed to send to the exchange (not logged in etc)"
                     msOrderStatus = FixOrderStatus.[NEW]
                     msExecType = FixExecType.REJECTED
                  Case OrderChange.PullRejected
                     msDescription = "PullRejected. Pull was rejected by the exchange, order state unchanged"
                     msOrderStatus = FixOrderStatus.[NEW]
                     msExecType = FixExecType.REJECTED
                  Case Else
                     ' Any change not listed above, on a Working order, reads as NEW/NEW with this
                     ' text.
                     msDescription = "Activation pending"
                     msOrderStatus = FixOrderStatus.[NEW]
                     msExecType = FixExecType.[NEW]
               End Select
            ' Only TradeCompleted and PullSuccess assign values here. PullRejected, Trade and any
            ' other change leave status, exec type and description all Nothing.
            Case T4.OrderStatus.Finished
               '
               Select Case poOrderChange
                  Case OrderChange.TradeCompleted
                     msOrderStatus = FixOrderStatus.FILLED
                     msExecType = FixExecType.TRADE
                     msDescription = "TradeCompleted. Order has received a fill and has now completed"
                  Case OrderChange.PullSuccess
                     msOrderStatus = FixOrderStatus.CANCELED
                     msExecType = FixExecType.CANCELED
                     msDescription = "PullSuccess. Order was pulled"
                  Case OrderChange.PullRejected
                  Case OrderChange.Trade
               End Select
               '
            Case T4.OrderStatus.Rejected
               '
               msOrderStatus = FixOrderStatus.REJECTED
               ' Status and exec type are set before the inner Select, so every change on a
               ' Rejected order reports REJECTED/REJECTED. The inner Select chooses only the text,
               ' and a change it does not list leaves Description Nothing.
               msExecType = FixExecType.REJECTED
               '
               Select Case poOrderChange
                  Case OrderChange.SubmissionRiskRejected
                     msDescription = "SubmissionRiskRejected.Order rejected by risk management (cash or clip)"
                  Case OrderChange.SubmissionFailed
                     msDescription = "SubmissionFailed. Submission to the exchange failed (not logged in, invalid params etc)"
                  Case OrderChange.SubmissionRejected
                     msDescription = "SubmissionRejected. Submitted order was rejected by the exchange"
                  Case OrderChange.RevisionRiskFailed
                     msDescription = "RevisionRiskFailed. Revision failed risk management (cash or clip)"
                  Case OrderChange.RevisionFailed
                     msDescription = "RevisionFailed. Revision failed to send to the exchange (not logged in etc)"
                  Case OrderChange.RevisionRejected
                     msDescription = "RevisionRejected. Submitted revision was rejected by the exchange"
                  Case OrderChange.PullRiskFailed
                     msDescription = "PullRiskFailed. Pull failed risk management (cash or clip)"
                  Case OrderChange.PullFailed
                     msDescription = "PullFailed. Pull failed to send to the exchange (not logged in etc)"
                  Case OrderChange.PullRejected
                     msDescription = "PullRejected. Pull was rejected by the exchange, order state unchanged"
                  Case OrderChange.Failed
                     msOrderStatus = FixOrderStatus.REJECTED
                     msDescription = "Failed. An unexpected error occurred processing the order"
                  Case OrderChange.StatusRequestFailed
                     msDescription = "StatusRequestFailed. Status Request failed to send to the exchange (not logged in etc)"
                  Case OrderChange.StatusRequestRejected
                     msDescription = "StatusRequestRejected. Status Request was rejected by the exchange, order state unchanged"
                     '
                  Case OrderChange.StatusRequestRiskFailed
                     msDescription = "StatusRequestRiskFailed. Status Request failed risk management (shouldn't occur)"
                     '
               End Select
               '
            Case T4.OrderStatus.Held
               '
               Select Case poOrderChange
                  ' A Held order always ends as SUSPENDED/SUSPENDED. The text comes from the
                  ' change plus ". Order Held", so a change not listed here gives just ". Order
                  ' Held", because Nothing joins as an empty string.
                  Case OrderChange.RevisionRiskSuccess
                     msDescription = "RevisionRiskSuccess"
                  Case OrderChange.RevisionSent
                     msDescription = "RevisionSent"
                  Case OrderChange.PullRiskSuccess
                     msDescription = "PullRiskSuccess"
                  Case OrderChange.PullSent
                     msDescription = "PullSent"
                  Case OrderChange.SubmissionRiskSuccess
                     msDescription = "SubmissionRiskSuccess"
                  Case OrderChange.SubmissionSent
                     msDescription = "SubmissionSent"
               End Select
               msDescription &= ". Order Held"
               msOrderStatus = FixOrderStatus.SUSPENDED
               msExecType = FixExecType.SUSPENDED
               '
            Case Else
               '
               msOrderStatus = FIXUtil.FixOrderStatus.UNDETERMINED
               ' Any other order status starts from UNDETERMINED/REJECTED, and the cases below
               ' override it. For example, SubmissionSent becomes PENDING_NEW/PENDING_NEW,
               ' SubmissionFailed becomes REJECTED with exec type REJECTED, and RevisionFailed
               ' keeps status UNDETERMINED with exec type REJECTED.
               msExecType = FIXUtil.FixExecType.REJECTED
               '
               Select Case poOrderChange
                  Case OrderChange.SubmissionRiskSuccess
                     msOrderStatus = FixOrderStatus.PENDING_NEW
                     msExecType = FixExecType.PENDING_NEW
                     msDescription = "SubmissionRiskSuccess. Order passed risk management"
                  Case OrderChange.SubmissionSent
                     msOrderStatus = FixOrderStatus.PENDING_NEW
                     msExecType = FixExecType.PENDING_NEW
                     msDescription = "SubmissionSent. Order was submitted to the exchange"
                  Case OrderChange.SubmissionFailed
                     msDescription = "SubmissionFailed. Submission to the exchange failed (not logged in, invalid params etc)"
                     msOrderStatus = FIXUtil.FixOrderStatus.REJECTED
                  Case OrderChange.SubmissionRejected
                     msDescription = "SubmissionRejected. Submitted order was rejected by the exchange"
                     msOrderStatus = FIXUtil.FixOrderStatus.REJECTED
                  Case OrderChange.RevisionRiskFailed
                     msDescription = "RevisionRiskFailed. Revision failed risk management (cash or clip)"
                  Case OrderChange.RevisionFailed
                     msDescription = "RevisionFailed. Revision failed to send to the exchange (not logged in etc)"
                  Case OrderChange.RevisionRejected
                     msDescription = "RevisionRejected. Submitted revision was rejected by the exchange"
                  Case OrderChange.PullRiskFailed
                     msDescription = "PullRiskFailed. Pull failed risk management (cash or clip)"
                  Case OrderChange.PullFailed
                     msDescription = "PullFailed. Pull failed to send to the exchange (not logged in etc)"
                  Case OrderChange.PullRejected
                     msDescription = "PullRejected. Pull was rejected by the exchange, order state unchanged"
                  Case OrderChange.Failed
                     msOrderStatus = FixOrderStatus.REJECTED
                     msDescription = "Failed. An unexpected error occurred processing the order"
                  Case OrderChange.StatusRequestFailed
                     msDescription = "StatusRequestFailed. Status Request failed to send to the exchange (not logged in etc)"
                  Case OrderChange.StatusRequestRejected
                     msDescription = "StatusRequestRejected. Status Request was rejected by the exchange, order state unchanged"
                  Case OrderChange.StatusRequestRiskFailed
                     msDescription = "StatusRequestRiskFailed. Status Request failed risk management (shouldn't occur)"
               End Select

               '
         End Select
         '
      End Sub
      '
   End Class
   '
   Public Class SecurityTypeInfo
      ''' <summary>
      ''' Maps a ContractType to a FixSecurityType code, adds a FixOptionType code for call and put
      ''' options, and splits an optional strike list for option-family contracts. All values are
      ''' fixed at construction; only SecurityType and PutOrCall have setters.
      ''' </summary>
      Private msSecurityType As String = Nothing
      Public Property SecurityType() As String
         Get
            Return msSecurityType
         End Get
         Set(ByVal value As String)
            msSecurityType = value
         End Set
      End Property
      ''' <summary>
      ''' Set only for OptionCall and OptionPut. CallSpread, BinaryOption and every non-option
      ''' contract leave it Nothing.
      ''' </summary>
      Private msPutOrCall As String = Nothing
      Public Property PutOrCall() As String
         Get
            Return msPutOrCall
         End Get
         Set(ByVal value As String)
            msPutOrCall = value
         End Set
      End Property
      '
      Private Const msStrikeSeparator As String = ";"
      ''' <summary>
      ''' Stays Nothing unless the contract is option-family and the details text is not blank, so
      ''' each strike accessor checks for Nothing first.
      ''' </summary>
      Private msStrikes() As String = Nothing
      ''' <summary>
      ''' With no strikes the getter returns Nothing, which an Integer property turns into 0, so
      ''' callers see a count of 0 instead of an error.
      ''' </summary>
      Public ReadOnly Property NumberOfStrikes() As Integer
         Get
            If msStrikes IsNot Nothing Then
               Return msStrikes.Length
            Else
               Return Nothing
            End If
         End Get
      End Property
      ''' <summary>
      ''' Any index outside 0 to Length-1, or a call with no strikes at all, returns Nothing rather
      ''' than throwing.
      ''' </summary>
      Public ReadOnly Property Strikes(ByVal piIndex As Integer) As String
         Get
            If msStrikes IsNot Nothing Then
               If piIndex > -1 And piIndex < msStrikes.Length Then
                  Return msStrikes(piIndex)
               End If
            End If
            '
            Return Nothing
            '
         End Get
      End Property
      ''' <summary>
      ''' Joins the strikes back with the same separator the constructor split on. For example,
      ''' details "100;105" give a count of 2, Strikes(1) = "105" and this property = "100;105".
      ''' With no strikes the result is Nothing, not an empty string.
      ''' </summary>
      Public ReadOnly Property Strikes() As String
         Get
            '
            Dim lsValue As String = Nothing
            '
            If msStrikes IsNot Nothing Then
               For liIndex As Integer = 0 To msStrikes.Length - 1
                  If liIndex > 0 Then
                     lsValue &= msStrikeSeparator
                  End If
                  lsValue &= msStrikes(liIndex)
               Next
            End If
            '
            Return lsValue
            '
         End Get
      End Property
      '
      Public Sub New(ByVal pContractType As ContractType, ByVal Optional psDetails As String = Nothing)
         '
         Select Case pContractType
            ' Binary options get the BIN code; OptionCall, OptionPut and CallSpread all share OPT.
            Case ContractType.BinaryOption, ContractType.OptionCall, ContractType.OptionPut, ContractType.CallSpread
               If pContractType = ContractType.BinaryOption Then
                  msSecurityType = FixSecurityType.BINARY_OPTION
               Else
                  msSecurityType = FixSecurityType.[OPTION]
               End If
               '
               Select Case pContractType
                  ' Only the two single options get a put/call code; BinaryOption and CallSpread
                  ' match neither case.
                  Case ContractType.OptionCall
                     msPutOrCall = FixOptionType.[CALL]
                  Case ContractType.OptionPut
                     msPutOrCall = FixOptionType.PUT
               End Select
               '
               If Not String.IsNullOrWhiteSpace(psDetails) Then
                  ' Split keeps empty entries, so "100;;105" stores three strikes with an empty
                  ' middle one. Details passed for non-option contract types are ignored.
                  msStrikes = psDetails.Split(msStrikeSeparator.ToCharArray())
               End If
            Case ContractType.Future
               msSecurityType = FIXUtil.FixSecurityType.FUTURE
            Case ContractType.Stock
               msSecurityType = FixSecurityType.STOCK
            Case ContractType.Synthetic
               msSecurityType = FixSecurityType.SYNTHETIC
            Case Else
               ' Any ContractType not handled above, including ones added to the enum later, maps
               ' to the NONE code.
               msSecurityType = FixSecurityType.NONE
         End Select
         '
      End Sub
      '
   End Class
   '
   Public Class APICompression
      ' DeflateStream
      Public Class ZLibFrame
         ' ZLIB Frame
         '
         ' Default ZLib Header is (x78x9c)
         ' '
         Private mbaHeader() As Byte = {0, 0}
         ''' <summary>
         ''' ZLibFrame splits a zlib frame into its two header bytes, an optional four-byte
         ''' dictionary id, the deflate body and the four trailing checksum bytes, and exposes the
         ''' header's bit fields. The arrays start zero-filled, so Header, Dictionary and CRC return
         ''' arrays even before a body is parsed, and Dictionary stays zeros unless the FDICT bit is
         ''' set.
         ''' </summary>
         Private mbaDictionary() As Byte = {0, 0, 0, 0}
         ' '
         Private mbCMF As Byte    ' Compression Methed and Flag (1 byte)
         ''' <summary>
         ''' In a zlib header, the low nibble of CMF is CM and its high nibble is CINFO. The low
         ''' five bits of FLG are the check bits, bit 5 is FDICT and the top two bits are FLEVEL;
         ''' Frame splits them out that way.
         ''' </summary>
         Private mbFLG As Byte    ' FLaG (1 bytes)
         Private mbCM As Byte     ' Compression Method
         Private mbCINFO As Byte  ' LZ77 Compression Info
         Private mbCHECKBITS As Byte
         ''' <summary>
         ''' Holds the masked bit in place, so its value is 0 or 32 (0x20), not 0 or 1. Frame tests
         ''' it only for being nonzero.
         ''' </summary>
         Private mbFDICT As Byte  ' (sub-byte 1 bit in FLG)
         Private mbFLEVEL As Byte ' (sub-byte 2 bits in FLG)
         ' '
         Private mbaDeflateStream() As Byte
         ''' <summary>
         ''' Stays all zeros, and the deflate body stays Nothing, until Frame parses a frame longer
         ''' than its two header bytes.
         ''' </summary>
         Private mbaAddler32() As Byte = {0, 0, 0, 0}
         ' '
         Public Sub New()
            ' The default header, 0x78 0x9C, gives CM 8 and CINFO 7 with no dictionary. With
            ' nothing after the header, DeflateStream stays Nothing.
            Me.New(New Byte() {&H78, &H9C})
         End Sub
         '
         Public Sub New(ByVal pbaZlibFrame() As Byte)
            ' Parsing happens in the constructor, so an array shorter than two bytes throws here
            ' when the header is read.
            Frame(pbaZlibFrame)
         End Sub
         '
         Public Sub Frame(ByVal pbaZlibFrame() As Byte)
            ' Can be called again on the same instance. A second frame of only two bytes replaces
            ' the header fields but keeps the previous body and checksum, because those are
            ' reassigned only when the frame is longer.
            Dim liPosition As Integer
            Dim liDeflateSize As Integer

            mbaHeader = New Byte() {pbaZlibFrame(0), pbaZlibFrame(1)}

            mbCMF = pbaZlibFrame(0)
            mbFLG = pbaZlibFrame(1)

            mbCM = mbCMF And &HF
            ' The masked bits are shifted down. For 0x78, CINFO reads 7.
            mbCINFO = CByte((mbCMF And &HF0) >> 4)
            mbCHECKBITS = mbFLG And &H1F
            mbFDICT = mbFLG And &H20
            ' FLEVEL is also shifted down. For 0x9C, FLEVEL reads 2 and CHECKBITS reads
            ' 0x1C.
            mbFLEVEL = CByte((mbFLG And &HC0) >> 6)
            '
            If (pbaZlibFrame.Length > 2) Then
               ' x78x9c03xxxxcrc
               liPosition = 2
               '
               ' Only 4 bytes for CRC at the end
               liDeflateSize = pbaZlibFrame.Length - liPosition - 4
               ' FDICT - Number of bytes for dictionary
               If (mbFDICT) Then
                  ' With FDICT set, the four bytes after the header are the dictionary id, and the
                  ' body starts four bytes later and is four bytes shorter.
                  mbaDictionary = New Byte() {pbaZlibFrame(2), pbaZlibFrame(3), pbaZlibFrame(4), pbaZlibFrame(5)}
                  liPosition += 4
                  liDeflateSize -= 4
               End If
               '
               ReDim mbaDeflateStream(liDeflateSize - 1)
               '
               Array.Copy(pbaZlibFrame, liPosition, mbaDeflateStream, 0, liDeflateSize)
               ' The checksum is always the last four bytes. For example, a 10-byte frame with no
               ' dictionary gives header bytes 0-1, a body of bytes 2-5 and a checksum of bytes
               ' 6-9.
               Array.Copy(pbaZlibFrame, pbaZlibFrame.Length - 4, mbaAddler32, 0, 4)
               '
            End If
            '
         End Sub
         ' ZLIB frame header contains compression in first byte
         Public ReadOnly Property Header() As Byte()
            Get
               If (mbaHeader IsNot Nothing) Then
                  Return mbaHeader
               End If
               Return Nothing
            End Get
         End Property
         Public ReadOnly Property Dictionary() As Byte()
            Get
               If (mbaDictionary IsNot Nothing) Then
                  Return mbaDictionary
               End If
               Return Nothing
            End Get
         End Property
         ''' <summary>
         ''' Returns the internal array itself, so changing the returned bytes changes this frame's
         ''' body.
         ''' </summary>
         Public ReadOnly Property DeflateStream() As Byte()
            Get
               If mbaDeflateStream IsNot Nothing Then
                  Return mbaDeflateStream
               End If
               '
               Return Nothing
               '
            End Get
         End Property
         ''' <summary>
         ''' The four checksum bytes as stored at the end of the frame, in the same
         ''' most-significant-first order that CalculateAddler32BitCRC returns.
         ''' </summary>
         Public ReadOnly Property CRC() As Byte()
            Get
               If mbaAddler32 IsNot Nothing Then
                  Return mbaAddler32
               End If
               '
               Return Nothing
               '
            End Get
         End Property
         ' FIXUTIL ZLib Frame
         Public ReadOnly Property CMF() As Byte
            Get
               Return mbCMF
            End Get
         End Property
         Public ReadOnly Property FLG() As Byte
            Get
               Return mbFLG
            End Get
         End Property
         Public ReadOnly Property CM() As Byte
            Get
               Return mbCM
            End Get
         End Property
         Public ReadOnly Property CINFO() As Byte
            Get
               Return mbCINFO
            End Get
         End Property
         Public ReadOnly Property CHECKBITS() As Byte
            Get
               Return mbCHECKBITS
            End Get
         End Property
         Public ReadOnly Property FDICT() As Byte
            Get
               Return mbFDICT
            End Get
         End Property
         Public ReadOnly Property FLEVEL() As Byte
            Get
               Return mbFLEVEL
            End Get
         End Property
      End Class
      '
      Public Function CompressionZlib(ByVal pbUnOperated() As Byte, ByVal peCompressionLevel As CompressionMode, Optional ByRef pdblCompressionRatio As Double = -1, _
                                      Optional ByVal bBlocking As Boolean = True) As Byte()
         ' Compress mode with bBlocking writes: a little-endian Int32 input length, an Int16 block
         ' count, then for each block an Int32 compressed length and the compressed bytes from
         ' ZipUtil. Decompress mode reads the same layout back. Without bBlocking there is no
         ' header and no length prefix, and the whole input is one block. The ByRef ratio is
         ' written only if the caller passes a value other than -1.
         Dim byte_out As Byte() = New Byte() {}
         Try
            If (peCompressionLevel = CompressionMode.Compress) Then
               ' Every block except the last covers exactly this many input bytes. The decompress
               ' path relies on that, because it places block n at offset n × 30000.
               Dim liBlockSize As Integer = 30000
               Using ms As MemoryStream = New MemoryStream()
                  Dim bw As BinaryWriter = New BinaryWriter(ms, Text.Encoding.UTF8)

                  '
                  '' Write uncompressed length

                  If (bBlocking) Then
                     bw.Write(pbUnOperated.Length)
                  End If
                  ' block count
                  Dim lNumBlocks As Int16 = 1

                  If (bBlocking) Then
                     ' Int(length / 30000) + 1 gives one block more than the number of full
                     ' blocks. For example, 45000 bytes give 2 blocks (30000 + 15000); 60000 bytes
                     ' give 3, the last holding 0 bytes; 0 bytes give 1 empty block. Past 32767
                     ' blocks the Int16 conversion throws, and the Catch returns the still-empty
                     ' byte_out.
                     lNumBlocks = CType(Int((pbUnOperated.Length / liBlockSize)) + 1, Int16)
                  End If
                  '
                  If (bBlocking) Then
                     bw.Write(lNumBlocks)
                  End If
                  Dim liTempBlockSize As Integer = 0
                  liTempBlockSize = pbUnOperated.Length
                  '
                  Dim liBlockIndex As System.Int32
                  For liBlockIndex = 0 To (lNumBlocks - 1)
                     If (bBlocking) Then
                        ' The last block takes whatever remains. In the 45000-byte example, block
                        ' 1 gets Min(30000, 45000 - 30000) = 15000.
                        liTempBlockSize = Math.Min(liBlockSize, pbUnOperated.Length - (liBlockIndex * liBlockSize))
                     End If
                     ' check for empty array
                     If (liTempBlockSize > 0) Then
                        'Create Compression Block
                        Dim lpbBlock() As Byte
                        Dim lpbCompress() As Byte
                        If Not bBlocking Then
                           ' Without blocking there is a single block at offset 0, so the block
                           ' size used for the copy offset and for ZipUtil becomes the whole input
                           ' length.
                           liBlockSize = pbUnOperated.Length
                        End If
                        ReDim lpbBlock((liTempBlockSize - 1))
                        Array.Copy(pbUnOperated, (liBlockIndex * liBlockSize), lpbBlock, 0, liTempBlockSize)
                        lpbCompress = ZipUtil.CompressBytes(lpbBlock, liBlockSize)
                        If (bBlocking) Then
                           bw.Write(lpbCompress.Length)
                        End If
                        bw.Write(lpbCompress)
                     Else
                        ' An empty block is written as an Int32 zero with no data, which the
                        ' reader skips. Even without blocking, an empty input produces these four
                        ' zero bytes.
                        bw.Write(0)
                     End If
                  Next
                  byte_out = ms.ToArray()
               End Using
               ' Compression reports output size over input size, so 1000 bytes compressed to 250
               ' give 0.25. An empty input leaves the caller's value untouched, avoiding division
               ' by zero.
               If ((pdblCompressionRatio <> -1) AndAlso (pbUnOperated.Length > 0)) Then
                  pdblCompressionRatio = CDbl(byte_out.Length) / CDbl(pbUnOperated.Length)
               End If
            Else
               ' Reads the layout the compress branch writes. bBlocking must match the value used
               ' when compressing, since it decides whether the length, count and per-block
               ' prefixes are read.
               Dim ms As MemoryStream = New MemoryStream(pbUnOperated)
               Using (ms)
                  Dim br As BinaryReader = New BinaryReader(ms, Text.Encoding.UTF8)
                  Dim liUncompressedLength As Integer = 0

                  If (bBlocking) Then
                     liUncompressedLength = br.ReadInt32()
                  End If

                  Dim lNumCompressBlocks As Int16 = 1

                  If (bBlocking) Then
                     lNumCompressBlocks = br.ReadInt16()
                  End If
                  '
                  Dim liBlockSize As Integer = 30000
                  '
                  If (bBlocking) Then
                     ' every block carries a 4 byte length and holds at most one block size of data
                     If (liUncompressedLength < 0) OrElse _
                        (CLng(lNumCompressBlocks) * 4 > ms.Length - ms.Position) OrElse _
                        (CLng(liUncompressedLength) > CLng(lNumCompressBlocks) * liBlockSize) Then
                        ' These checks come before byte_out is sized from a length read off the
                        ' input. A negative length, a count whose four-byte prefixes alone exceed
                        ' the bytes left, or a length above count × 30000 is refused. For example,
                        ' length 45000 with 2 blocks passes (limit 60000), while 70000 with 2
                        ' fails. A negative count always fails, and a count of 0 passes only with
                        ' length 0.
                        Throw New InvalidDataException("Invalid compressed block header")
                     End If
                     ' A declared length of 0 gives an empty array, and the loop then writes
                     ' nothing into it.
                     ReDim byte_out(liUncompressedLength - 1)
                  End If
                  '
                  Dim liTempBlockSize As Integer = 0
                  Dim liBlockIndex As System.Int32
                  '
                  ' loop through the blocks
                  For liBlockIndex = 0 To (lNumCompressBlocks - 1)
                     '
                     '
                     liTempBlockSize = pbUnOperated.Length

                     If (bBlocking) Then
                        ' In blocking mode each block's compressed length comes from its own
                        ' prefix; without blocking the whole input is taken as the single block.
                        liTempBlockSize = br.ReadInt32()
                     End If
                     '
                     'test to make sure block exist with more than 0 length
                     If (liTempBlockSize > 0) Then
                        Dim lpbBlock() As Byte

                        ' ReadBytes returns fewer bytes than asked if the input ends early, so a
                        ' truncated block reaches the decompressor short instead of throwing here.
                        lpbBlock = br.ReadBytes(liTempBlockSize)
                        Dim lpbUncompress() As Byte = ZipUtil.UncompressBytes(lpbBlock, liBlockSize, False)
                        '
                        If Not bBlocking Then
                           ' Without blocking there is no declared length, so the output is sized
                           ' to whatever the single block decompresses to.
                           ReDim byte_out(lpbUncompress.Length - 1)
                        End If

                        ' Block n lands at offset n × 30000, so a block that decompresses to more
                        ' than the room left makes Array.Copy throw, which is traced and rethrown.
                        ' A block with a zero or negative length is skipped and its slot stays
                        ' zero-filled.
                        Array.Copy(lpbUncompress, 0, byte_out, (liBlockIndex * liBlockSize), lpbUncompress.Length)
                     End If
                  Next
               End Using
               ' Decompression reports compressed size over decompressed size, the same direction
               ' as compression, so 250 bytes expanding to 1000 also give 0.25.
               If ((pdblCompressionRatio <> -1) AndAlso (byte_out.Length > 0)) Then
                  pdblCompressionRatio = CDbl(pbUnOperated.Length) / CDbl(byte_out.Length)
               End If
            End If
         Catch ex As Exception
            ' A decompression failure is traced and rethrown. For compression, the caller gets
            ' whatever byte_out held at that point, which may be empty or partly filled.
            Trace.WriteLine("Decompression/Compression - Error: " + ex.ToString())
            If peCompressionLevel <> CompressionMode.Compress Then Throw
            Return byte_out
         End Try

         Return (byte_out)
      End Function
      '
      Public Function CalculateAddler32BitCRC(ByVal pbytes() As Byte) As Byte()
         ' s1 starts at 1 and adds each byte; s2 adds each new s1; both are reduced modulo 65521.
         ' For the single byte 97, s1 = 98 and s2 = 98, giving 0x00620062. An empty array gives 1.
         Const prime As UInt32 = 65521                          ' largest prime smaller than 65536
         '
         ' Calculates Addler 32 bit CRC
         Dim s1 As UInt32 = 1
         Dim s2 As UInt32 = 0
         '
         For Each b As Byte In pbytes
            s1 = (s1 + b) Mod prime
            s2 = (s2 + s1) Mod prime
         Next
         '
         Dim lnNumber As UInt64
         ' s2 is below 65521, so shifting it 16 bits stays within 32 bits and the sum equals the
         ' 32-bit Adler value.
         lnNumber = (s2 << 16) + s1

         Dim lbNBytes As Byte() = BitConverter.GetBytes(lnNumber)

         Dim lui32BigNumberChecksum As UInt32 = BitConverter.ToUInt32(lbNBytes, 0)
         ' The UInt32 widens to the Int64 overload of HostToNetworkOrder. On a little-endian
         ' machine the eight bytes come back as four zeros followed by the checksum
         ' most-significant byte first; for the example above that is 00 00 00 00 00 62 00 62.
         Dim lbaAddler32 As Byte() = BitConverter.GetBytes(IPAddress.HostToNetworkOrder(lui32BigNumberChecksum))

         Dim lbaReverseAddler32() As Byte
         lbaReverseAddler32 = New Byte() {0, 0, 0, 0}

         ' Bytes 4 to 7 of that array are the checksum in big-endian order, the order a zlib
         ' trailer stores it. The example returns 00 62 00 62.
         Array.Copy(lbaAddler32, 4, lbaReverseAddler32, 0, 4)
         Return lbaReverseAddler32
      End Function
      '
      Public Function FrameDeflateStreamForZLibDecompression(ByRef pbaCompressed() As Byte, Optional ByRef pbaAddlerCRC() As Byte = Nothing) As Byte()
         ' Construct a valid  zlib frame to decompresss a raw deflated stream
         Dim lbaCRC() As Byte = New Byte() {}
         '
         If (pbaAddlerCRC IsNot Nothing) Then
            ' A supplied checksum is used as given and must have at least four bytes, since the
            ' last four frame bytes are copied from its start. Without one, the checksum is
            ' computed from the bytes passed in.
            lbaCRC = pbaAddlerCRC
         Else
            lbaCRC = CalculateAddler32BitCRC(pbaCompressed)
         End If
         '
         Dim lbaZlibFramed() As Byte = New Byte() {&H78, &H9C}
         '
         If (pbaCompressed.Length > 0) Then
            ' The upper bound Length + 5 gives Length + 6 bytes: two header bytes, the body, and
            ' four checksum bytes. For example, a 10-byte body makes a 16-byte frame with the body
            ' at 2-11 and the checksum at 12-15. An empty body returns only the two header bytes.
            ReDim Preserve lbaZlibFramed(pbaCompressed.Length + 5)
            Array.Copy(pbaCompressed, 0, lbaZlibFramed, 2, pbaCompressed.Length)
            Array.Copy(lbaCRC, 0, lbaZlibFramed, lbaZlibFramed.Length - 4, 4)
         End If
         Return lbaZlibFramed
      End Function
      '
      Public Function StripZLibFrameForDeflateDecompression(ByRef pbaCompressed() As Byte) As Byte()
         ' Seven bytes is the smallest frame with a non-empty body (2 header + 1 + 4 checksum);
         ' anything shorter, or Nothing, returns an empty array. A non-empty body wrapped by
         ' FrameDeflateStreamForZLibDecompression comes back unchanged here, because header 0x9C
         ' has FDICT clear.
         Dim lbaDeflateStream() As Byte = New Byte() {}

         If (pbaCompressed Is Nothing) OrElse (pbaCompressed.Length < 7) Then
            Return lbaDeflateStream
         End If
         '
         Dim lZLibFrame As APICompression.ZLibFrame = New APICompression.ZLibFrame(pbaCompressed)
         lbaDeflateStream = lZLibFrame.DeflateStream
         Return lbaDeflateStream
      End Function
      '
      Public Function Compression(ByVal pbUnOperated() As Byte, ByVal peCompressionLevel As CompressionMode, Optional ByRef pdblCompressionRatio As Double = -1) As Byte()
         '
         ' Compress method takes an array of bytes and compresses it as a stream without a
         ' zlib header and adler CRC.  The Decompress() will accept only a deflate stream
         ' in its current implementation.  If you need to decompress a stream that includes
         ' a zlib header you will need to Strip and adler crc.
         Dim byte_out() As Byte = New Byte() {}
         ' Unlike CompressionZlib, there is no block header, so decompression here expects a
         ' single raw deflate stream and inflates it in one pass.
         Try
            If (peCompressionLevel = CompressionMode.Compress) Then
               Using sm As MemoryStream = New MemoryStream()
                  ' leaveOpen True keeps the memory stream usable after the deflate stream is
                  ' disposed, which is when the last compressed block is written.
                  Using compresss_stream As DeflateStream = New DeflateStream(sm, peCompressionLevel, True)
                     ' write array into a stream
                     compresss_stream.Write(pbUnOperated, 0, pbUnOperated.Length)
                     '
                     compresss_stream.Flush()
                     compresss_stream.Close()
                  End Using

                  ' Read only after the deflate stream has closed, so the output includes the
                  ' final block.
                  byte_out = sm.ToArray()
                  '
                  If ((pdblCompressionRatio <> -1) AndAlso (pbUnOperated.Length > 0)) Then
                     pdblCompressionRatio = CDbl(byte_out.Length) / CDbl(pbUnOperated.Length)
                  End If
                  '
               End Using
            Else

               '
               Dim msDest As MemoryStream = New MemoryStream()
               Using msSrc As MemoryStream = New MemoryStream(pbUnOperated)
                  ' The CompressionMode argument also tells DeflateStream which way to work, so
                  ' this stream inflates what it reads from msSrc.
                  Using dcDstream As DeflateStream = New DeflateStream(msSrc, peCompressionLevel, True)
                     dcDstream.CopyTo(msDest)
                     ' CopyTo has already drained the whole inflated stream, so the array is
                     ' complete before the stream is closed.
                     byte_out = msDest.ToArray()
                     dcDstream.Flush()
                     dcDstream.Close()
                  End Using
                  ' Same direction as compression: compressed size over decompressed size. An
                  ' empty result leaves the caller's value unchanged.
                  If ((pdblCompressionRatio <> -1) AndAlso (byte_out.Length > 0)) Then
                     pdblCompressionRatio = CDbl(pbUnOperated.Length) / CDbl(byte_out.Length)
                  End If
               End Using
               '
            End If
         Catch ex As Exception
            ' As in CompressionZlib, a decompression error is traced and rethrown, while a
            ' compression error returns a partial or empty result.
            Trace.WriteLine("Decompression/Compression - Error: " + ex.ToString())
            If peCompressionLevel <> CompressionMode.Compress Then Throw
            Return byte_out
         End Try
         Return byte_out
         '
      End Function
      '
   End Class
   '
   Public Class ExecutionPerformance
      'execution rount trips
      Private mbComplete As Boolean
      ''' <summary>
      ''' Holds four round-trip timings, each -1 until known. Complete is True only while none of
      ''' the four is -1. Update fills three of them from an execution report's text, and only the
      ''' APIRoundTrip setter fills the fourth.
      ''' </summary>
      Private miAPIExecuted As Integer
      Private miRiskAssesed As Integer
      Private miExchangeSubmitted As Integer
      Private miExchangeExecuted As Integer
      '
      Public Sub New()
         ' Starting from Clear puts every timing at -1 and Complete at False, the state that the
         ' completeness test reads as unknown.
         Clear()
      End Sub
      Public Sub New(ByVal poMsg As T4.Messages.MsgFIXExecutionReport)
         ' Clear must run first so that timings the message lacks read as -1 rather than 0.
         Clear()
         Update(poMsg)
      End Sub
      '
      Friend Sub Clear()
         'execution round trips
         miAPIExecuted = -1
         ' Resets the API timing too, so a later Update cannot keep an API value set earlier.
         miRiskAssesed = -1
         miExchangeSubmitted = -1
         miExchangeExecuted = -1
         mbComplete = False
      End Sub

      ''' <summary>
      ''' A blank ExecutionInformation skips Clear, keeps the earlier values and returns False.
      ''' Otherwise every timing is reset and refilled from space-separated integers: the first is
      ''' the risk check, the second the exchange submission, the third the exchange execution.
      ''' Returns True only if the text had timings and all four values, the API one included, are
      ''' set.
      ''' </summary>
      Friend Function Update(poMessage As MsgFIXExecutionReport) As Boolean
         Dim lbHasPerformanceInfo As Boolean = False
         'assign execution
         If Not String.IsNullOrWhiteSpace(poMessage.ExecutionInformation) Then
            Clear()
            '
            Dim lsarrExecutionRoundTrips() As String = poMessage.ExecutionInformation.Split(CChar(" "))
            If (lsarrExecutionRoundTrips.Length > 0) Then
               lbHasPerformanceInfo = True

               ' Each token goes through CInt, so a non-numeric token, or the empty token produced
               ' by a leading or doubled space, throws out of Update.
               miRiskAssesed = CInt(lsarrExecutionRoundTrips(0))

               If (lsarrExecutionRoundTrips.Length > 1) Then
                  miExchangeSubmitted = CInt(lsarrExecutionRoundTrips(1))
                  If (lsarrExecutionRoundTrips.Length > 2) Then
                     miExchangeExecuted = CInt(lsarrExecutionRoundTrips(2))
                  End If
               End If
            End If
         End If
         '
         mbComplete = True
         ' Recomputed from all four fields, so one -1 anywhere, including the API timing that
         ' Clear just reset, makes Complete False.
         If miAPIExecuted = -1 OrElse miRiskAssesed = -1 OrElse miExchangeSubmitted = -1 OrElse miExchangeExecuted = -1 Then
            mbComplete = False
         End If
         If Not lbHasPerformanceInfo OrElse Not mbComplete Then
            Return False
         End If
         Return True
      End Function
      '
      Public Property APIRoundTrip() As Integer
         Get
            ' The only way the API timing gets a value, since Update never assigns it.
            Return miAPIExecuted
         End Get
         Set(ByVal value As Integer)
            miAPIExecuted = value
            mbComplete = True
            ' Each setter recomputes completeness from all four fields, so setting any timing back
            ' to -1 clears Complete.
            If miAPIExecuted = -1 OrElse miRiskAssesed = -1 OrElse miExchangeSubmitted = -1 OrElse miExchangeExecuted = -1 Then
               mbComplete = False
            End If
         End Set
      End Property
      '
      Public Property RiskAssesedRoundTrip() As Integer
         Get
            Return miRiskAssesed
         End Get
         Set(ByVal value As Integer)
            miRiskAssesed = value
            mbComplete = True
            If miAPIExecuted = -1 OrElse miRiskAssesed = -1 OrElse miExchangeSubmitted = -1 OrElse miExchangeExecuted = -1 Then
               mbComplete = False
            End If
         End Set
      End Property
      '
      Public Property ExchangeSubmittedRoundTrip() As Integer
         Get
            Return miExchangeSubmitted
         End Get
         Set(ByVal value As Integer)
            miExchangeSubmitted = value
            mbComplete = True
            If miAPIExecuted = -1 OrElse miRiskAssesed = -1 OrElse miExchangeSubmitted = -1 OrElse miExchangeExecuted = -1 Then
               mbComplete = False
            End If
         End Set
      End Property
      '
      Public Property ExchangeExecutedRoundTrip() As Integer
         Get
            Return miExchangeExecuted
         End Get
         Set(ByVal value As Integer)
            miExchangeExecuted = value
            mbComplete = True
            If miAPIExecuted = -1 OrElse miRiskAssesed = -1 OrElse miExchangeSubmitted = -1 OrElse miExchangeExecuted = -1 Then
               mbComplete = False
            End If
         End Set
      End Property
      '
      Public ReadOnly Property Complete() As Boolean
         Get
            ' Complete is never set directly; it changes only as Update or a setter recomputes it.
            Return mbComplete
         End Get
      End Property
      '
   End Class
   ''' <summary>
   ''' Standard FIX tag numbers of the session, security and quote fields.
   ''' </summary>
   Public Enum Tags
      ''' <summary>
      ''' The Integer values are tag numbers. Enum.ToString returns the member name, not the number,
      ''' so convert through Integer before building a key for GetTagValue or RemoveTag, e.g.
      ''' CInt(Tags.Symbol).ToString() gives "55".
      ''' </summary>
      BeginSeqNo = 7
      CFICode = 461
      EncodedText = 355
      EncodedTextLen = 354
      EndSeqNo = 16
      GapFillFlag = 123
      HaltReason = 327
      HighPx = 332
      InstAttribType = 871
      InstAttribValue = 872
      InstrumentScopeProductComplex = 1544
      LastPx = 31
      LowPx = 333
      ManualOrderIndicator = 1028
      MarketSegmentID = 1300
      MaturityDay = 205
      MaturityMonthYear = 200
      NewSeqNo = 36
      NoInstAttrib = 870
      NoRelatedSym = 146
      NoUnderlyingSecurityAltID = 457
      NoUnderlyings = 711
      OptPayoutType = 1482
      OrderQty = 38
      Product = 460
      PutOrCall = 201
      QuoteReqID = 131
      QuoteType = 537
      RefMsgType = 372
      RefSeqNum = 45
      RefTagID = 371
      SecurityDesc = 107
      SecurityExchange = 207
      SecurityID = 48
      SecurityIDSource = 22
      SecurityMassTradingStatus = 1679
      SecurityReqID = 320
      SecurityRequestType = 321
      SecurityStatus = 965
      SecurityStatusReqID = 324
      SecurityTradingEvent = 1174
      SecurityTradingStatus = 326
      SecurityType = 167
      SessionRejectReason = 373
      Side = 54
      StrikePrice = 202
      SubscriptionRequestType = 263
      Symbol = 55
      Text = 58
      TradeDate = 75
      TradingSessionID = 336
      TransactTime = 60
      UnderlyingEndValue = 886
      UnderlyingSecurityAltID = 458
      UnderlyingSecurityAltIDSource = 459
      UnderlyingSymbol = 311
      UnsolicitedIndicator = 325
   End Enum
   ''' <summary>
   ''' Standard FIX tag numbers of the collateral, fee and party fields.
   ''' </summary>
   Public Enum FixTags
      ''' <summary>
      ''' Several members repeat numbers from Tags (Symbol 55, SecurityID 48, PutOrCall 201,
      ''' StrikePrice 202), so values from either enum produce the same tag key once converted to
      ''' Integer.
      ''' </summary>
      Account = 1
      AccountType = 581
      CashOutstanding = 901
      CollInquiryID = 909
      CollInquiryQualifier = 896
      CollInquiryResult = 946
      CollInquiryStatus = 945
      CollReportID = 908
      CollStatus = 910
      CommType = 13
      Commission = 12
      Currency = 15
      EndCash = 922
      LastReportRequested = 912
      MarginExcess = 899
      MaturityMonthYear = 200
      MiscFeeAmt = 137
      MiscFeeBasis = 891
      MiscFeeCurr = 138
      MiscFeeType = 139
      NoMiscFees = 136
      NoPartyIDs = 453
      PartyID = 448
      PartyRole = 452
      PutOrCall = 201
      Quantity = 53
      QuantityType = 465
      ResponseTransportType = 725
      SecurityExchange = 207
      SecurityID = 48
      SecurityType = 167
      StartCash = 921
      StrikePrice = 202
      SubscriptionRequestType = 263
      Symbol = 55
      Text_58 = 58
      TotNumReports = 911
      TotalNetValue = 900
      TradeDate = 75
   End Enum
   ''' <summary>
   ''' Values are explicit and skip 11, so each member's number stays fixed whatever the declaration
   ''' order, and no member maps to 11.
   ''' </summary>
   Public Enum FixMessageVersion
      Unknown = 0
      CME = 1
      ICE = 2
      CME_FIXFAST = 3
      LME = 4
      NADEX = 5
      CBOE = 6
      LiffeUTP = 7
      T4 = 8
      EurexEDS = 9
      EurexEMDI = 10
      EurexRDI = 12
      T1 = 13
      T7 = 14
      T9 = 15
      ASX = 16
      HKOMD = 17
      CTIForts = 18
      SAXESophisFullService = 19
      CME_GBOX = 20
      BSE = 21
      HKEX = 22
      TMXVAN = 23
      TT = 24
      CME_European = 25
      BAX = 26
   End Enum
   '
#End Region

#Region "Constants"
   '
   Public Const Delim As String = Chr(&H1)
   ''' <summary>
   ''' Delim is the SOH character (code 1) that separates tag=value fields; DelimAsc is its numeric
   ''' code for byte- or character-level comparisons.
   ''' </summary>
   Public Const DelimAsc As Integer = Asc(Delim)
   '
   Public Const BeginString42 As String = "8=FIX.4.2"
   Public Const BeginString43 As String = "8=FIX.4.3"
   Public Const BeginString44 As String = "8=FIX.4.4"
   Public Const BeginStringT11 As String = "8=FIXT.1.1"
   ''' <summary>
   ''' Holds the same text as BeginString42, so a message built with either starts the same way.
   ''' </summary>
   Public Const BeginStringT4 As String = "8=FIX.4.2"
   '
#End Region

#Region "Functions"
   ''' <summary>
   ''' The literals mirror FixOrderType. Any PriceType not listed returns "0" (FixOrderType.NONE),
   ''' which FIXOrderTypeToPriceType maps back to Undefined rather than to the original value.
   ''' </summary>
   Public Shared Function MsgPriceTypeToOrderType(ByVal pePriceType As PriceType) As String
      Select Case (pePriceType)
         Case PriceType.Market
            Return "1"
         Case PriceType.Limit
            Return "2"
         Case PriceType.StopMarket
            Return "3"
         Case PriceType.StopLimit
            Return "4"
         Case PriceType.MarketIfTouched
            Return "J"
         Case PriceType.OvernightPosition
            Return "O"
         Case PriceType.BackOfficePosition
            Return "B"
         Case PriceType.Pit
            Return "T"
         Case PriceType.Flatten
            Return "F"
         Case PriceType.Join
            Return "N"
         Case PriceType.Hit
            Return "H"
         Case Else
            Return "0"
      End Select
   End Function
   '
   Public Shared Function FIXOrderTypeToPriceType(ByVal psType As String) As PriceType
      ' Letter codes match case-sensitively, so "j" or "n" are not read as "J" or "N".
      Select Case (psType)
         Case "1" : Return PriceType.Market
         Case "2" : Return PriceType.Limit
         Case "3" : Return PriceType.StopMarket
         Case "4" : Return PriceType.StopLimit
         Case "J" : Return PriceType.MarketIfTouched
         Case "O" : Return PriceType.OvernightPosition
         Case "B" : Return PriceType.BackOfficePosition
         Case "T" : Return PriceType.Pit
         Case "F" : Return PriceType.Flatten
         Case "N" : Return PriceType.Join
         Case "H" : Return PriceType.Hit
      End Select
      ' An unknown code returns PriceType.Undefined, so callers must check for it.
      Return PriceType.Undefined
   End Function
   '
   Public Shared Function MsgTimeTypeToTimeInForce(ByVal peTimeType As TimeType) As String
      ' Unknown time types fall back to "0", the same code as Normal, so the two cannot be told
      ' apart afterwards. "6" (good till date) is never produced.
      Select Case peTimeType
         Case TimeType.Normal
            Return "0"
         Case TimeType.GoodTillCancelled
            Return "1"
         Case TimeType.MarketOnOpen
            Return "2"
         Case TimeType.ImmediateAndCancel
            Return "3"
         Case TimeType.CompleteVolume
            Return "4"
         Case TimeType.MarketOnClose
            Return "7"
         Case Else
            Return "0"
      End Select
   End Function
   '
   Public Shared Function MsgOpenCloseToFIXOpenClose(ByVal peOpenClose As OpenClose) As String
      ' Any value other than Close, including an unset one, is sent as opening ("O").
      Select Case peOpenClose
         Case OpenClose.Close
            Return "C"
         Case OpenClose.Open
            Return "O"
         Case Else
            Return "O"
      End Select
   End Function
   '
   Public Shared Function MsgOriginToCustomerOrFirm(ByVal peOrigin As Origin) As String
      Select peOrigin
         ' Firm, Broker and EoiE all map to firm ("1"); Customer and any unlisted origin map to
         ' customer ("0").
         Case Origin.Customer
            Return "0"
         Case Origin.Firm
            Return "1"
         Case Origin.Broker
            Return "1"
         Case Origin.EoiE
            Return "1"
         Case Else
            Return "0"
      End Select
   End Function
   '
   Public Shared Function MsgBuySideToFIXSide(ByVal peBuySell As BuySell) As String
      ' Any value other than Buy or Sell returns "0", FixSideType.NONE.
      Select Case peBuySell
         Case BuySell.Buy
            Return "1"
         Case BuySell.Sell
            Return "2"
         Case Else
            Return "0"
      End Select
   End Function
   '
   Public Shared Function MsgTypeToFIX(ByVal penType As MessageType) As String
      ' Message type codes differ by case ("B" news vs "b" quote acknowledgment, "D" vs "d"), so
      ' they must be written exactly. An unmapped type returns an empty string, which callers
      ' building a header must check for.
      Select Case penType
         Case MessageType.FIXLogin
            Return "A"
         Case MessageType.FIXHeartbeat
            Return "0"
         Case MessageType.FIXTestRequest
            Return "1"
         Case MessageType.FIXResendRequest
            Return "2"
         Case MessageType.FIXRejectSession
            Return "3"
         Case MessageType.FIXSequenceReset
            Return "4"
         Case MessageType.FIXLogout
            Return "5"
         Case MessageType.FIXNewOrder
            Return "D"
         Case MessageType.FIXCancel
            Return "F"
         Case MessageType.FIXCancelReplace
            Return "G"
         Case MessageType.FIXStatusRequest
            Return "H"
         Case MessageType.FIXCancelReject
            Return "9"
         Case MessageType.FIXExecutionReport
            Return "8"
         Case MessageType.FIXNewOrderList
            Return "E"
         Case MessageType.FIXListCancelRequest
            Return "K"
         Case MessageType.FIXBusinessReject
            Return "j"
         Case MessageType.FIXSecurityDefinitionRequest
            Return "c"
         Case MessageType.FIXSecurityDefinition
            Return "d"
         Case MessageType.FIXMarketDataRequest
            Return "V"
         Case MessageType.FIXMarketDataSnapshot
            Return "W"
         Case MessageType.FIXMarketDataIncremental
            Return "X"
         Case MessageType.FIXMarketDataReject
            Return "Y"
         Case MessageType.FIXSecurityStatus
            Return "f"
         Case MessageType.FIXTradingSessionStatusRequest
            Return "g"
         Case MessageType.FIXTradingSessionStatus
            Return "h"
         Case MessageType.FIXNews
            Return "B"
         Case MessageType.FIXQuoteRequest
            Return "R"
         Case MessageType.FIXQuoteAcknowledgment
            Return "b"
         Case MessageType.FIXTraderLogin
            ' Outgoing trader login and logout codes use the "U"-prefixed form, while FIXToMsgType
            ' accepts both forms.
            Return "UCG"
         Case MessageType.FIXTraderLogout
            Return "UCH"
         Case MessageType.FIXTraderLoginResponse
            Return "UCI"
         Case MessageType.FIXTraderLogoutResponse
            Return "UCJ"
         Case MessageType.FIXSecurityListRequest
            Return "x"
         Case MessageType.FIXSecurityList
            Return "y"
         Case MessageType.FIXSecurityStatusRequest
            Return "e"
         Case MessageType.FixUserNotification
            Return "CB"
         Case MessageType.FixContractAvailability
            Return "UC"
         Case MessageType.FIXCollateralInquiry
            Return "BB"
         Case MessageType.FIXCollateralInquiryAck
            Return "BG"
         Case MessageType.FIXCollateralReport
            Return "BA"
         Case MessageType.FIXMarketDataReport
            Return "U20"
         Case MessageType.FIXSecurityMassStateChange
            Return "CO"
         Case MessageType.FIXMarketDataCrossRequest
            Return "U16"
         Case MessageType.FIXSecurityDefinitionUpdateReport
            Return "BP"
         Case MessageType.FIXMarketDefinition
            Return "BU"
         Case MessageType.FIXUserDefinedStrategy
            Return "UDS"
         Case Else
            Return ""
      End Select
   End Function
   '
   Public Shared Function FIXToMsgType(ByVal psType As String) As MessageType
      ' The inverse of MsgTypeToFIX. Any code it does not know, including an empty string, becomes
      ' FIXGeneric rather than raising an error.
      Select Case psType
         Case "A"
            Return MessageType.FIXLogin
         Case "0"
            Return MessageType.FIXHeartbeat
         Case "1"
            Return MessageType.FIXTestRequest
         Case "2"
            Return MessageType.FIXResendRequest
         Case "3"
            Return MessageType.FIXRejectSession
         Case "4"
            Return MessageType.FIXSequenceReset
         Case "5"
            Return MessageType.FIXLogout
         Case "D"
            Return MessageType.FIXNewOrder
         Case "F"
            Return MessageType.FIXCancel
         Case "G"
            Return MessageType.FIXCancelReplace
         Case "H"
            Return MessageType.FIXStatusRequest
         Case "9"
            Return MessageType.FIXCancelReject
         Case "8"
            Return MessageType.FIXExecutionReport
         Case "E"
            Return MessageType.FIXNewOrderList
         Case "K"
            Return MessageType.FIXListCancelRequest
         Case "j"
            Return MessageType.FIXBusinessReject
         Case "c"
            Return MessageType.FIXSecurityDefinitionRequest
         Case "d"
            Return MessageType.FIXSecurityDefinition
         Case "V"
            Return MessageType.FIXMarketDataRequest
         Case "W"
            Return MessageType.FIXMarketDataSnapshot
         Case "X"
            Return MessageType.FIXMarketDataIncremental
         Case "Y"
            Return MessageType.FIXMarketDataReject
         Case "f"
            Return MessageType.FIXSecurityStatus
         Case "g"
            Return MessageType.FIXTradingSessionStatusRequest
         Case "h"
            Return MessageType.FIXTradingSessionStatus
         Case "B"
            Return MessageType.FIXNews
         Case "R"
            Return MessageType.FIXQuoteRequest
         Case "b"
            Return MessageType.FIXQuoteAcknowledgment
         ' Both the two-letter and the "U"-prefixed three-letter forms map to the same type, so
         ' incoming messages are accepted in either form.
         Case "CG", "UCG"  ' login
            Return MessageType.FIXTraderLogin
         Case "CH", "UCH"
            Return MessageType.FIXTraderLogout
         Case "CI", "UCI"  ' login response
            Return MessageType.FIXTraderLoginResponse
         Case "CJ", "UCJ"
            Return MessageType.FIXTraderLogoutResponse
         Case "x"
            Return MessageType.FIXSecurityListRequest
         Case "y"
            Return MessageType.FIXSecurityList
         Case "e"
            Return MessageType.FIXSecurityStatusRequest
         Case "CB"
            Return MessageType.FixUserNotification
         Case "UC"
            Return MessageType.FixContractAvailability
         Case "BB"
            Return MessageType.FIXCollateralInquiry
         Case "BG"
            Return MessageType.FIXCollateralInquiryAck
         Case "BA"
            Return MessageType.FIXCollateralReport
         Case "U20"
            Return MessageType.FIXMarketDataReport
         Case "CO"
            Return MessageType.FIXSecurityMassStateChange
         Case "U16"
            Return MessageType.FIXMarketDataCrossRequest
         Case "BP"
            Return MessageType.FIXSecurityDefinitionUpdateReport
         Case "BU"
            Return MessageType.FIXMarketDefinition
         Case "UDS"
            Return MessageType.FIXUserDefinedStrategy
         Case Else
            Return MessageType.FIXGeneric
      End Select
   End Function

   '
   Public Shared Function CalcChecksum(ByVal psData As String) As String
      ' Sums the character codes and keeps the sum modulo 256 as three digits. For example, "35=0"
      ' followed by SOH sums to 51+53+61+48+1 = 214 and gives "214"; a total of 263 gives "007".
      Dim liChecksum As Integer = 0
      '
      For liIndex As Integer = 0 To psData.Length - 1
         liChecksum += Asc(psData.Substring(liIndex, 1))
      Next
      '
      Return Right(Format(liChecksum Mod 256, "000"), 3)
   End Function
   '
   ' use when accumulating checksum for a mult-line message
   Public Shared Function IncChecksum(ByVal piChecksum As Integer, ByVal psData As String) As Integer
      ' Keeps the raw sum with no modulo so that pieces can be added in any number of calls. For
      ' example, IncChecksum(0, "35=0") = 213, then adding SOH gives 214, and FormatChecksum(214)
      ' gives "214", the same as CalcChecksum on the whole text.
      Dim liChecksum As Integer = piChecksum
      For liIndex As Integer = 0 To psData.Length - 1
         liChecksum += Asc(psData.Substring(liIndex, 1))
      Next
      '
      Return liChecksum
   End Function
   '
   Public Shared Function FormatChecksum( _
       ByVal piChecksum As Integer) As String
      ' Applies the modulo and zero-padding that IncChecksum leaves out; a running total of 512
      ' gives "000".
      Return Right(Format(piChecksum Mod 256, "000"), 3)
   End Function
   '
   Public Shared Function GetTagValue(ByVal psMsg As String, ByVal psTag As String) As String
      ' Adds a leading SOH to both message and key so the first field matches like the others and
      ' a tag cannot match inside a longer one. For example, "55=" never matches "455=". With
      ' message "35=D", SOH, "55=ES", SOH and tag "55", the key is found at 6, the value starts at
      ' 10, the next SOH is at 12, so the result is "ES".
      Dim liOffset As Integer
      Dim psMsgPadded As String = Delim & psMsg
      Dim psTagPadded As String = Delim & psTag & "="
      ' Only the first occurrence is returned, so a tag repeated inside a group yields its first
      ' value. A missing tag and an empty value both return "".
      liOffset = InStr(psMsgPadded, psTagPadded, Microsoft.VisualBasic.CompareMethod.Text)
      '
      If liOffset > 0 Then
         liOffset += psTagPadded.Length
         Dim liEndPos As Integer = InStr(liOffset, psMsgPadded, Delim, Microsoft.VisualBasic.CompareMethod.Text)
         '
         If liEndPos > 0 Then
            Return Mid(psMsgPadded, liOffset, liEndPos - liOffset)
         Else
            Return Mid(psMsgPadded, liOffset)
         End If
      End If
      '
      Return ""
      '
   End Function
   '
   Public Shared Function RemoveTag(ByVal psMsg As String, ByVal psTag As String) As String
      ' Removes only the first occurrence of the tag, using the same SOH padding as GetTagValue so
      ' that tag boundaries hold.
      Dim liOffset As Integer
      Dim psMsgPadded As String = Delim & psMsg
      Dim psTagPadded As String = Delim & psTag & "="
      liOffset = InStr(psMsgPadded, psTagPadded, Microsoft.VisualBasic.CompareMethod.Text)
      Dim psMsgClean As String
      '
      If liOffset > 0 Then
         Dim liEndPos As Integer = InStr(liOffset + psTagPadded.Length, psMsgPadded, Delim, Microsoft.VisualBasic.CompareMethod.Text)
         '
         If liEndPos > 0 Then
            ' Left keeps everything up to and including the SOH before the field, and Mid resumes
            ' after the field's closing SOH. For example, removing 55 from "35=D", SOH, "55=ES",
            ' SOH, "60=X" gives "35=D", SOH, "60=X".
            psMsgClean = Left(psMsgPadded, liOffset) & Mid(psMsgPadded, liEndPos + Delim.Length)
         Else
            ' When the removed field is the last one with no closing SOH, the result keeps the SOH
            ' that preceded it, e.g. "35=D" followed by SOH.
            psMsgClean = Left(psMsgPadded, liOffset)
         End If
      Else
         psMsgClean = psMsgPadded
      End If
      '
      If Left(psMsgClean, 1) = Delim Then
         ' Drops the SOH that the padding added at the front, so the result starts the same way
         ' the input did.
         psMsgClean = Mid(psMsgClean, 2)
      End If
      '
      Return psMsgClean
      '
   End Function
   '
   Public Shared Function DateTimeToFIXUTCDateTime(ByVal pdDateTime As DateTime) As String
      ' A Local or Unspecified DateTime is converted from local time; one already marked Utc is
      ' left unchanged.
      Dim ldUTC As DateTime = pdDateTime.ToUniversalTime()

      ' Always 21 characters: eight date digits, a dash, HH:mm:ss, a dot and three millisecond
      ' digits. Invariant culture keeps the colons literal whatever the machine's time separator.
      Return String.Format(CultureInfo.InvariantCulture, "{0:yyyyMMdd-HH:mm:ss}.{1:000}", ldUTC, ldUTC.Millisecond)
   End Function

   '
   Public Shared Function FIXUTCDateTimeToDateTime(ByVal psDateTime As String) As DateTime
      '
      If Not String.IsNullOrEmpty(psDateTime) Then
         ' Reads fixed positions: year at 1-4, month at 5-6, day at 7-8, hours at 10-11, minutes
         ' at 13-14, seconds at 16-17. Text that is shorter or not numeric throws from
         ' Convert.ToInt32 or the DateTime constructor.
         Dim ldDate As New DateTime(Convert.ToInt32(Left(psDateTime, 4)), Convert.ToInt32(Mid(psDateTime, 5, 2)), Convert.ToInt32(Mid(psDateTime, 7, 2)))
         Dim ldTime As TimeSpan
         ' Milliseconds are read from positions 19-21 only when the text is longer than 18
         ' characters; otherwise the time ends at whole seconds.
         If ((psDateTime.Length > 18)) Then
            ldTime = New TimeSpan(0, Convert.ToInt32(Mid(psDateTime, 10, 2)), Convert.ToInt32(Mid(psDateTime, 13, 2)), Convert.ToInt32(Mid(psDateTime, 16, 2)), Convert.ToInt32(Mid(psDateTime, 19, 3)))
         Else
            ldTime = New TimeSpan(0, Convert.ToInt32(Mid(psDateTime, 10, 2)), Convert.ToInt32(Mid(psDateTime, 13, 2)), Convert.ToInt32(Mid(psDateTime, 16, 2)))
         End If
         ' The result has Kind Unspecified, which ToLocalTime treats as UTC, so the returned value
         ' is the local time of that UTC instant.
         Dim ldUTC As DateTime = ldDate.Add(ldTime)
         '
         Return ldUTC.ToLocalTime()
         '
      Else
         ' An empty or Nothing input returns the current local time rather than a sentinel, so
         ' callers cannot tell it apart from a real timestamp.
         Return Now()
      End If
      '
   End Function

   ''' <summary>
   ''' Accepts HH:mm:ss with or without .fff. Empty input returns Now, but text that fails to parse
   ''' returns DateTime.MinValue, because TryParseExact overwrites the variable on failure.
   ''' </summary>
   Public Shared Function FIXTimeOnlyToDateTime(ByVal psTimeOnly As String, Optional penGlobalization As DateTimeStyles = DateTimeStyles.None) As DateTime
      Dim lsTimeFormats As String() = {"HH\:mm\:ss\.fff", "HH\:mm\:ss"}
      Dim ldtParsedTime As DateTime = Now

      If Not String.IsNullOrEmpty(psTimeOnly) Then
         Dim lUsCulture As New CultureInfo("en-US")

         ' The parsed time is placed on the current date unless the caller passes
         ' NoCurrentDateDefault, which uses the earliest date instead. The Boolean result is not
         ' checked, so a parse failure does not throw.
         DateTime.TryParseExact(psTimeOnly.Trim(), lsTimeFormats, lUsCulture, penGlobalization, ldtParsedTime)
      End If

      Return ldtParsedTime
   End Function
   ''' <summary>
   ''' Parses eight-digit yyyyMMdd text to midnight of that date. Empty input returns Now, time of
   ''' day included, and unparsable text returns DateTime.MinValue.
   ''' </summary>
   Public Shared Function FIXDateOnlyToDateTime(ByVal psDateOnly As String, Optional penGlobalization As DateTimeStyles = DateTimeStyles.None) As DateTime
      Dim lsDateFormats As String() = {"yyyyMMdd"}
      Dim ldtParsedTime As DateTime = Now

      If Not String.IsNullOrEmpty(psDateOnly) Then
         Dim lUsCulture As New CultureInfo("en-US")

         DateTime.TryParseExact(psDateOnly.Trim(), lsDateFormats, lUsCulture, penGlobalization, ldtParsedTime)
      End If

      Return ldtParsedTime
   End Function
   '
#End Region

End Class
