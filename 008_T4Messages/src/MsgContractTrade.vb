''' <summary>
''' Batch of trades for one contract under a single market mode. Each Trade carries its own
''' MarketID.
''' </summary>
Public Class MsgContractTrade
    Inherits Message

    ''' <summary>
    ''' Version number this class writes; both constructors without byte data pass it to the base
    ''' class as the message version.
    ''' </summary>
    Private Const mciMessageVersion As Short = 1
    Public ExchangeID As String
    Public ContractID As String
    Public Mode As MarketMode
    Public Trades As List(Of Trade)

    Public Sub New()
        MyBase.New(MessageType.ContractTrade, MessageCategory.Depth, MsgContractTrade.mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        ' Used for received bytes: it passes both the version the data was written with and this
        ' class's current version to the base class.
        MyBase.New(MessageType.ContractTrade, MessageCategory.Depth, piMessageVersion, MsgContractTrade.mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Takes only the exchange and contract from a snapshot request. Mode starts as None.
    ''' </summary>
    Public Sub New(ByVal poMessage As MsgContractSnapshotRequest)
        MyBase.New(MessageType.ContractTrade, MessageCategory.Depth, MsgContractTrade.mciMessageVersion)
        ExchangeID = poMessage.ExchangeID
        ContractID = poMessage.ContractID
        Mode = MarketMode.Undefined
    End Sub
    ''' <summary>
    ''' After this runs, Trades is an empty list rather than Nothing, so the loop in BuildMessageXML
    ''' writes no Trade elements instead of failing.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        ExchangeID = ""
        ContractID = ""
        Mode = MarketMode.Undefined
        Trades = New List(Of Trade)
    End Sub

    ''' <summary>
    ''' Builds one root element carrying the exchange, contract and mode, with one Trade child per
    ''' list entry in list order; for example, two trades give a root with two Trade children, and
    ''' an empty list gives only the root with its three attributes.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim oDocument As New Xml.XmlDocument
        Dim oMsgNode As Xml.XmlNode
        Dim oChildNode As Xml.XmlNode

        oMsgNode = oDocument.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDocument.AppendChild(oMsgNode)

        XMLUtil.SaveAttribute(oMsgNode, NameOf(ExchangeID), ExchangeID)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(ContractID), ContractID)
        ' Mode is written by its name, unlike AtBidOrOffer below, which is written as a number.
        XMLUtil.SaveAttribute(oMsgNode, NameOf(Mode), Mode.ToString)

        For Each loTrade As Trade In Trades
            ' Element and attribute names come from NameOf, so renaming the Trade class or any of
            ' its fields also renames it in the XML output.
            oChildNode = oDocument.CreateNode(Xml.XmlNodeType.Element, NameOf(Trade), "")
            oMsgNode.AppendChild(oChildNode)
            XMLUtil.SaveAttribute(oChildNode, NameOf(Trade.MarketID), loTrade.MarketID)
            XMLUtil.SaveAttribute(oChildNode, NameOf(Trade.Time), loTrade.Time)
            XMLUtil.SaveAttribute(oChildNode, NameOf(Trade.TotalTradedVolume), loTrade.TotalTradedVolume)
            XMLUtil.SaveAttribute(oChildNode, NameOf(Trade.LastTradeTicks), loTrade.LastTradeTicks)
            XMLUtil.SaveAttribute(oChildNode, NameOf(Trade.LastTradeVolume), loTrade.LastTradeVolume)
            XMLUtil.SaveAttribute(oChildNode, NameOf(Trade.DueToSpread), loTrade.DueToSpread)
            ' AtBidOrOffer goes to XML as its numeric value, not its name.
            XMLUtil.SaveAttribute(oChildNode, NameOf(Trade.AtBidOrOffer), CInt(loTrade.AtBidOrOffer))
        Next

        ' OuterXml of the root alone is returned, so the text has no XML declaration.
        Return oMsgNode.OuterXml
    End Function

    ''' <summary>
    ''' One trade in the batch.
    ''' </summary>
    Public Class Trade

        ''' <summary>
        ''' The fields match those copied from a depth trade message in the constructor below, one
        ''' field for each.
        ''' </summary>
        Public MarketID As String
        Public Time As Date
        Public TotalTradedVolume As Integer
        Public LastTradeTicks As Integer
        Public LastTradeVolume As Integer
        Public DueToSpread As Boolean
        Public AtBidOrOffer As BuySell

        Public Sub New()
        End Sub
        ''' <summary>
        ''' Copies every field of one depth trade message into this entry.
        ''' </summary>
        Public Sub New(ByVal poMessage As MsgMarketDepthTrade2)
            MarketID = poMessage.MarketID
            Time = poMessage.Time
            TotalTradedVolume = poMessage.TotalTradedVolume
            LastTradeTicks = poMessage.LastTradeTicks
            LastTradeVolume = poMessage.LastTradeVolume
            DueToSpread = poMessage.DueToSpread
            AtBidOrOffer = poMessage.AtBidOrOffer
        End Sub
    End Class

End Class
