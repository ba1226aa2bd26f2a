' Returns an account's trade history for one trade date together with the reference data the
' trades point to: exchanges, contracts, markets and users, each kept in its own list of nested
' holder objects. The binary payload is the account ID and the date's tick count, then five
' sections in fixed order (exchanges, contracts, markets, users, trades). Each section is a 32-bit
' count followed by that many records, with their fields in a set order. ParseMessageBytes must
' mirror BuildMessageBytes field for field, since nothing in the payload marks where a field or
' record ends. BuildMessageXML renders the same content as one child element per record.
Imports System.IO
Imports System.Xml

Public Class MsgOrderTradeHistoryResponse
    Inherits Message

#Region " Class members "

    Private Const mciMessageVersion As Short = 1

    Public AccountID As String
    Public TradeDate As DateTime

    ''' <summary>
    ''' Reference lists sent alongside Trades; a trade links to them only through ID strings such as
    ''' MarketID and UserID, and nothing here checks that each ID has a matching entry.
    ''' </summary>
    Public Exchanges As List(Of Exchange)
    Public Contracts As List(Of Contract)
    Public Markets As List(Of Market)
    Public Users As List(Of User)
    Public Trades As List(Of Trade)

#End Region

#Region " Constructors "

    Public Sub New()
        MyBase.New(MessageType.OrderTradeHistoryResponse, MessageCategory.Order, MsgOrderTradeHistoryResponse.mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.OrderTradeHistoryResponse, MessageCategory.Order, piMessageVersion, MsgOrderTradeHistoryResponse.mciMessageVersion, pbData, True)
    End Sub

#End Region

    ''' <summary>
    ''' Gives each list a fresh empty instance so BuildMessageBytes and BuildMessageXML can read
    ''' Count and enumerate without meeting Nothing; TradeDate is left as it is.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        AccountID = ""
        Exchanges = New List(Of Exchange)
        Contracts = New List(Of Contract)
        Markets = New List(Of Market)
        Users = New List(Of User)
        Trades = New List(Of Trade)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim msData As New MemoryStream
        Dim mbw As New BinaryWriter(msData, System.Text.Encoding.UTF8)

        WriteShortString(mbw, AccountID)
        mbw.Write(TradeDate.Ticks)

        ' The count goes out as a 4-byte Int32 ahead of the records, and that is how the parser
        ' knows how many to read. For example, two exchanges give the value 2 followed by two
        ' pairs of short strings, and an empty list writes only a 4-byte zero.
        mbw.Write(Exchanges.Count)
        For Each mExchange As Exchange In Exchanges
            WriteShortString(mbw, mExchange.ExchangeID)
            WriteShortString(mbw, mExchange.Description)
        Next

        mbw.Write(Contracts.Count)
        For Each mContract As Contract In Contracts
            WriteShortString(mbw, mContract.ExchangeID)
            WriteShortString(mbw, mContract.ContractID)
            WriteShortString(mbw, mContract.Description)
            WriteShortString(mbw, mContract.Currency)
            ' Double, 8 bytes; read back with ReadDouble.
            mbw.Write(mContract.CurrencyRate)
        Next

        mbw.Write(Markets.Count)
        For Each mMarket As Market In Markets
            WriteShortString(mbw, mMarket.MarketID)
            WriteShortString(mbw, mMarket.ExchangeID)
            WriteShortString(mbw, mMarket.ContractID)
            WriteShortString(mbw, mMarket.Description)
            ' ExpiryDate is an Integer, not a Date, so it goes out as 4 plain bytes, while
            ' LastTradingDate on the next line goes out as 64-bit ticks.
            mbw.Write(mMarket.ExpiryDate)
            WriteShortString(mbw, mMarket.Details)
            mbw.Write(mMarket.LastTradingDate.Ticks)
            ' Enums are written through WriteInt at IntSize.Byte and read back with ReadInt at the
            ' same size before being cast to the enum, so both sides must keep the same size for
            ' every enum field.
            WriteInt(mbw, CType(mMarket.ContractType, Integer), IntSize.Byte)
            WriteInt(mbw, CType(mMarket.StrategyType, Integer), IntSize.Byte)
            ' OrderTypes, Denominator, Numerator and their RTS counterparts are Integers of 4
            ' bytes each, and TickValue and RTSTickValue are 8-byte Doubles. Both the plain and
            ' the RTS price sets are written for every market, whether or not they differ.
            mbw.Write(mMarket.OrderTypes)
            mbw.Write(mMarket.Denominator)
            mbw.Write(mMarket.Numerator)
            WriteShortString(mbw, mMarket.PriceCode)
            mbw.Write(mMarket.TickValue)
            mbw.Write(mMarket.RTSDenominator)
            mbw.Write(mMarket.RTSNumerator)
            WriteShortString(mbw, mMarket.RTSPriceCode)
            mbw.Write(mMarket.RTSTickValue)
        Next

        mbw.Write(Users.Count)
        For Each mUser As User In Users
            WriteShortString(mbw, mUser.UserID)
            WriteShortString(mbw, mUser.Username)
        Next

        mbw.Write(Trades.Count)
        For Each mTrade As Trade In Trades
            WriteShortString(mbw, mTrade.UniqueID)
            WriteShortString(mbw, mTrade.AccountID)
            WriteShortString(mbw, mTrade.MarketID)
            WriteShortString(mbw, mTrade.UserID)
            WriteInt(mbw, CType(mTrade.BuySell, Integer), IntSize.Byte)
            ' Trade.Ticks is the trade's own Integer field and goes out as 4 bytes. It is not the
            ' DateTime tick count used for Time and SubmitTime on the following lines, which are
            ' 8-byte Int64 values.
            mbw.Write(mTrade.Ticks)
            mbw.Write(mTrade.Volume)
            mbw.Write(mTrade.SequenceOrder)
            mbw.Write(mTrade.Time.Ticks)
            mbw.Write(mTrade.SubmitTime.Ticks)
            WriteInt(mbw, CType(mTrade.PriceType, Integer), IntSize.Byte)
            ' RTS goes through WriteBoolean and must be read back with ReadBoolean.
            WriteBoolean(mbw, mTrade.RTS)
        Next

        Return msData.ToArray
    End Function

    ''' <summary>
    ''' Each list is rebuilt from scratch just before its section is read, so earlier contents are
    ''' discarded. Each loop runs 0 To count - 1, so a count of zero or a negative value reads
    ''' nothing. A payload shorter than its counts promise makes BinaryReader throw
    ''' EndOfStreamException mid-section, leaving the sections already read replaced and the later
    ''' lists untouched.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim msData As New MemoryStream(pbData)
        Dim mbr As New BinaryReader(msData, System.Text.Encoding.UTF8)
        Dim miCount As Integer

        AccountID = ReadShortString(mbr)
        TradeDate = New DateTime(mbr.ReadInt64)

        Exchanges = New List(Of Exchange)
        ' The count is taken from the payload as is; a large value makes the loop keep reading
        ' records until the data runs out.
        miCount = mbr.ReadInt32
        For i As Integer = 0 To miCount - 1
            Dim mExchange As New Exchange
            mExchange.ExchangeID = ReadShortString(mbr)
            mExchange.Description = ReadShortString(mbr)
            Exchanges.Add(mExchange)
        Next

        Contracts = New List(Of Contract)
        miCount = mbr.ReadInt32
        For i As Integer = 0 To miCount - 1
            Dim mContract As New Contract
            mContract.ExchangeID = ReadShortString(mbr)
            mContract.ContractID = ReadShortString(mbr)
            mContract.Description = ReadShortString(mbr)
            mContract.Currency = ReadShortString(mbr)
            mContract.CurrencyRate = mbr.ReadDouble
            Contracts.Add(mContract)
        Next

        Markets = New List(Of Market)
        miCount = mbr.ReadInt32
        For i As Integer = 0 To miCount - 1
            Dim mMarket As New Market
            mMarket.MarketID = ReadShortString(mbr)
            mMarket.ExchangeID = ReadShortString(mbr)
            mMarket.ContractID = ReadShortString(mbr)
            mMarket.Description = ReadShortString(mbr)
            mMarket.ExpiryDate = mbr.ReadInt32
            mMarket.Details = ReadShortString(mbr)
            ' New Date(Int64) restores the tick count; the result has Kind Unspecified.
            mMarket.LastTradingDate = New Date(mbr.ReadInt64)
            mMarket.ContractType = CType(ReadInt(mbr, IntSize.Byte), ContractType)
            mMarket.StrategyType = CType(ReadInt(mbr, IntSize.Byte), StrategyType)
            mMarket.OrderTypes = mbr.ReadInt32
            ' Denominator and Numerator are both 4-byte Integers, so swapping their order here
            ' without doing the same in BuildMessageBytes would exchange their values with no
            ' error.
            mMarket.Denominator = mbr.ReadInt32
            mMarket.Numerator = mbr.ReadInt32
            mMarket.PriceCode = ReadShortString(mbr)
            mMarket.TickValue = mbr.ReadDouble
            mMarket.RTSDenominator = mbr.ReadInt32
            mMarket.RTSNumerator = mbr.ReadInt32
            mMarket.RTSPriceCode = ReadShortString(mbr)
            mMarket.RTSTickValue = mbr.ReadDouble
            Markets.Add(mMarket)
        Next

        Users = New List(Of User)
        miCount = mbr.ReadInt32
        For i As Integer = 0 To miCount - 1
            Dim mUser As New User
            mUser.UserID = ReadShortString(mbr)
            mUser.Username = ReadShortString(mbr)
            Users.Add(mUser)
        Next

        Trades = New List(Of Trade)
        miCount = mbr.ReadInt32
        For i As Integer = 0 To miCount - 1
            Dim mTrade As New Trade
            mTrade.UniqueID = ReadShortString(mbr)
            mTrade.AccountID = ReadShortString(mbr)
            mTrade.MarketID = ReadShortString(mbr)
            mTrade.UserID = ReadShortString(mbr)
            ' The byte-sized integer is cast straight to BuySell; a value that matches no named
            ' member still casts without error, and the same holds for the other enum casts in
            ' this method.
            mTrade.BuySell = CType(ReadInt(mbr, IntSize.Byte), BuySell)
            mTrade.Ticks = mbr.ReadInt32
            mTrade.Volume = mbr.ReadInt32
            mTrade.SequenceOrder = mbr.ReadInt32
            mTrade.Time = New Date(mbr.ReadInt64)
            mTrade.SubmitTime = New Date(mbr.ReadInt64)
            mTrade.PriceType = CType(ReadInt(mbr, IntSize.Byte), PriceType)
            mTrade.RTS = ReadBoolean(mbr)
            Trades.Add(mTrade)
        Next
    End Sub

    ''' <summary>
    ''' Builds a root element named after MessageType with AccountID and TradeDate attributes, then
    ''' appends child elements in the same section order as the binary form: Exchange, Contract,
    ''' Market, User, Trade. No counts are written here; the number of children of each name gives
    ''' them.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim mXML As New XmlDocument
        Dim mXMLNode As XmlNode
        Dim mXMLExchangeNode As XmlNode
        Dim mXMLContractNode As XmlNode
        Dim mXMLMarketNode As XmlNode
        Dim mXMLUserNode As XmlNode
        Dim mXMLTradeNode As XmlNode

        mXMLNode = mXML.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        mXML.AppendChild(mXMLNode)
        XMLUtil.SaveAttribute(mXMLNode, "AccountID", AccountID)
        XMLUtil.SaveAttribute(mXMLNode, "TradeDate", TradeDate)

        For Each mExchange As Exchange In Exchanges
            mXMLExchangeNode = mXML.CreateNode(XmlNodeType.Element, "Exchange", "")
            mXMLNode.AppendChild(mXMLExchangeNode)
            XMLUtil.SaveAttribute(mXMLExchangeNode, "ExchangeID", mExchange.ExchangeID)
            XMLUtil.SaveAttribute(mXMLExchangeNode, "Description", mExchange.Description)
        Next

        For Each mContract As Contract In Contracts
            mXMLContractNode = mXML.CreateNode(XmlNodeType.Element, "Contract", "")
            mXMLNode.AppendChild(mXMLContractNode)
            XMLUtil.SaveAttribute(mXMLContractNode, "ExchangeID", mContract.ExchangeID)
            XMLUtil.SaveAttribute(mXMLContractNode, "ContractID", mContract.ContractID)
            XMLUtil.SaveAttribute(mXMLContractNode, "Description", mContract.Description)
            XMLUtil.SaveAttribute(mXMLContractNode, "Currency", mContract.Currency)
            XMLUtil.SaveAttribute(mXMLContractNode, "CurrencyRate", mContract.CurrencyRate)
        Next

        For Each mMarket As Market In Markets
            mXMLMarketNode = mXML.CreateNode(XmlNodeType.Element, "Market", "")
            mXMLNode.AppendChild(mXMLMarketNode)
            XMLUtil.SaveAttribute(mXMLMarketNode, "MarketID", mMarket.MarketID)
            XMLUtil.SaveAttribute(mXMLMarketNode, "ExchangeID", mMarket.ExchangeID)
            XMLUtil.SaveAttribute(mXMLMarketNode, "ContractID", mMarket.ContractID)
            XMLUtil.SaveAttribute(mXMLMarketNode, "Description", mMarket.Description)
            XMLUtil.SaveAttribute(mXMLMarketNode, "ExpiryDate", mMarket.ExpiryDate)
            XMLUtil.SaveAttribute(mXMLMarketNode, "Details", mMarket.Details)
            XMLUtil.SaveAttribute(mXMLMarketNode, "LastTradingDate", mMarket.LastTradingDate)
            ' Market enums go out as their integer values.
            XMLUtil.SaveAttribute(mXMLMarketNode, "ContractType", CType(mMarket.ContractType, Integer))
            XMLUtil.SaveAttribute(mXMLMarketNode, "StrategyType", CType(mMarket.StrategyType, Integer))
            XMLUtil.SaveAttribute(mXMLMarketNode, "OrderTypes", mMarket.OrderTypes)
            XMLUtil.SaveAttribute(mXMLMarketNode, "Denominator", mMarket.Denominator)
            XMLUtil.SaveAttribute(mXMLMarketNode, "Numerator", mMarket.Numerator)
            XMLUtil.SaveAttribute(mXMLMarketNode, "PriceCode", mMarket.PriceCode)
            XMLUtil.SaveAttribute(mXMLMarketNode, "TickValue", mMarket.TickValue)
            XMLUtil.SaveAttribute(mXMLMarketNode, "RTSDenominator", mMarket.RTSDenominator)
            XMLUtil.SaveAttribute(mXMLMarketNode, "RTSNumerator", mMarket.RTSNumerator)
            XMLUtil.SaveAttribute(mXMLMarketNode, "RTSPriceCode", mMarket.RTSPriceCode)
            XMLUtil.SaveAttribute(mXMLMarketNode, "RTSTickValue", mMarket.RTSTickValue)
        Next

        For Each mUser As User In Users
            mXMLUserNode = mXML.CreateNode(XmlNodeType.Element, "User", "")
            mXMLNode.AppendChild(mXMLUserNode)
            XMLUtil.SaveAttribute(mXMLUserNode, "UserID", mUser.UserID)
            XMLUtil.SaveAttribute(mXMLUserNode, "Username", mUser.Username)
        Next

        For Each mTrade As Trade In Trades
            mXMLTradeNode = mXML.CreateNode(XmlNodeType.Element, "Trade", "")
            mXMLNode.AppendChild(mXMLTradeNode)
            XMLUtil.SaveAttribute(mXMLTradeNode, "UniqueID", mTrade.UniqueID)
            XMLUtil.SaveAttribute(mXMLTradeNode, "AccountID", mTrade.AccountID)
            XMLUtil.SaveAttribute(mXMLTradeNode, "MarketID", mTrade.MarketID)
            XMLUtil.SaveAttribute(mXMLTradeNode, "UserID", mTrade.UserID)
            XMLUtil.SaveAttribute(mXMLTradeNode, "BuySell", CType(mTrade.BuySell, Integer))
            XMLUtil.SaveAttribute(mXMLTradeNode, "Ticks", mTrade.Ticks)
            XMLUtil.SaveAttribute(mXMLTradeNode, "Volume", mTrade.Volume)
            XMLUtil.SaveAttribute(mXMLTradeNode, "SequenceOrder", mTrade.SequenceOrder)
            XMLUtil.SaveAttribute(mXMLTradeNode, "Time", mTrade.Time)
            XMLUtil.SaveAttribute(mXMLTradeNode, "SubmitTime", mTrade.SubmitTime)
            ' PriceType is written as its enum name via ToString, while BuySell above and the
            ' Market enums are written as integers, so readers of this XML see a name for one and
            ' numbers for the others.
            XMLUtil.SaveAttribute(mXMLTradeNode, "PriceType", mTrade.PriceType.ToString)
            XMLUtil.SaveAttribute(mXMLTradeNode, "RTS", mTrade.RTS)
        Next

        Return mXMLNode.OuterXml
    End Function

    ''' <summary>
    ''' Plain field holders for one record each, with no logic of their own; the wire layout is set
    ''' by the field order in the serializers, not by the order declared here.
    ''' </summary>
    Public Class Exchange
        Public ExchangeID As String
        Public Description As String
    End Class

    Public Class Contract
        Public ExchangeID As String
        Public ContractID As String
        Public Description As String
        Public Currency As String
        Public CurrencyRate As Double
    End Class

    Public Class Market
        Public MarketID As String
        Public ExchangeID As String
        Public ContractID As String
        Public Description As String
        Public ExpiryDate As Integer
        Public Details As String
        Public LastTradingDate As Date
        Public ContractType As ContractType
        Public StrategyType As StrategyType
        Public OrderTypes As Integer
        Public Denominator As Integer
        Public Numerator As Integer
        Public PriceCode As String
        Public TickValue As Double
        Public RTSDenominator As Integer
        Public RTSNumerator As Integer
        Public RTSPriceCode As String
        Public RTSTickValue As Double
    End Class

    Public Class User
        Public UserID As String
        Public Username As String
    End Class

    Public Class Trade
        Public UniqueID As String
        Public AccountID As String
        Public MarketID As String
        Public UserID As String
        Public BuySell As BuySell
        Public Ticks As Integer
        Public Volume As Integer
        Public SequenceOrder As Integer
        Public Time As Date
        Public SubmitTime As Date
        Public PriceType As PriceType
        Public RTS As Boolean
    End Class
End Class
