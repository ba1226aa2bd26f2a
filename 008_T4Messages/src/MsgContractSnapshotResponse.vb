''' <summary>
''' Carries the answer to a contract snapshot request: the request's identifiers and Include flags,
''' a Result code, and per-market figures keyed by market ID. It converts these to and from a binary
''' payload and an XML string. The binary layout is a fixed header, then the list of market IDs,
''' then one optional section per group of Include flags. Each section walks the markets in the
''' order their IDs were written. BuildMessageBytes and ParseMessageBytes must agree on that order
''' and on which values follow a zero or negative marker, so a change to one needs the same change
''' in the other.
''' </summary>
Public Class MsgContractSnapshotResponse
    Inherits Message

    'Persistent Message Data:
    Private Const mciMessageVersion As Short = 1

    ''' <summary>
    ''' Comes from the request in the request-based constructor, otherwise from a new upper-case
    ''' GUID in InitMessageData, which ties a response to the request it was built from.
    ''' </summary>
    Public RequestID As String
    Public ExchangeID As String
    Public ContractID As String
    ''' <summary>
    ''' Travels as a plain 4-byte integer in both the binary and the XML form, with no date
    ''' conversion done here.
    ''' </summary>
    Public ExpiryDate As Integer
    Public StrategyType As StrategyType
    ''' <summary>
    ''' A flag set in which each payload section is present when any one of its flags is set; for
    ''' example, BestVolumes alone is enough to emit the best bid/offer section for every market.
    ''' </summary>
    Public Include As SnapshotInclude
    Public Result As SnapshotResult
    ''' <summary>
    ''' The dictionary key itself is never written; MarketID is written instead, and on parse the
    ''' key is rebuilt from MarketID.
    ''' </summary>
    Public Markets As Dictionary(Of String, Market)

    Public Sub New()
        MyBase.New(MessageType.ContractSnapshotResponse, MessageCategory.Depth, MsgContractSnapshotResponse.mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.ContractSnapshotResponse, MessageCategory.Depth, piMessageVersion, MsgContractSnapshotResponse.mciMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Copies the request's identifiers and Include and sets Result to Subscribed, but does not
    ''' touch Markets. Because Include drives BuildMessageBytes, the response carries exactly the
    ''' sections the request asked for.
    ''' </summary>
    Public Sub New(ByVal poMessage As MsgContractSnapshotRequest)
        MyBase.New(MessageType.ContractSnapshotResponse, MessageCategory.Depth, MsgContractSnapshotResponse.mciMessageVersion)
        RequestID = poMessage.RequestID
        ExchangeID = poMessage.ExchangeID
        ContractID = poMessage.ContractID
        ExpiryDate = poMessage.ExpiryDate
        StrategyType = poMessage.StrategyType
        Include = poMessage.Include
        Result = SnapshotResult.Subscribed
    End Sub

    Protected Overrides Sub InitMessageData()
        RequestID = UCase(Guid.NewGuid.ToString)
        ExchangeID = ""
        ContractID = ""
        ExpiryDate = 0
        StrategyType = StrategyType.None
        Include = SnapshotInclude.None
        Result = SnapshotResult.Subscribed
        ' An empty dictionary makes BuildMessageBytes write a count of 0 and no market rows in any
        ' section.
        Markets = New Dictionary(Of String, Market)
    End Sub

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loDataStream As New IO.MemoryStream
        Dim loDataWriter As New IO.BinaryWriter(loDataStream, System.Text.Encoding.UTF8)

        WriteShortString(loDataWriter, RequestID)
        WriteShortString(loDataWriter, ExchangeID)
        WriteShortString(loDataWriter, ContractID)
        loDataWriter.Write(ExpiryDate)
        ' StrategyType takes one byte through WriteInt's Byte size, while Include and Result take
        ' four bytes each; ParseMessageBytes reads them with the same widths and in the same
        ' order.
        WriteInt(loDataWriter, CInt(StrategyType), Message.IntSize.Byte)
        loDataWriter.Write(CInt(Include))
        loDataWriter.Write(CInt(Result))
        loDataWriter.Write(Markets.Count)
        ' Snapshots the dictionary's enumeration once so that every later section visits markets
        ' in exactly the order their IDs were written, which is how the parser pairs values back
        ' to markets.
        Dim lMarkets As New List(Of Market)
        For Each loMarket As Market In Markets.Values
            WriteShortString(loDataWriter, loMarket.MarketID)
            lMarkets.Add(loMarket)
        Next

        ' Ticks follow a volume only when that volume is positive. Example: BestBidVolume 0 and
        ' BestOfferVolume 3 write 0, 3 and the offer ticks, which is 12 bytes instead of 16.
        If Include.HasFlag(SnapshotInclude.BestOrders) OrElse Include.HasFlag(SnapshotInclude.BestVolumes) Then
            For Each loMarket In lMarkets
                loDataWriter.Write(loMarket.BestBidVolume)
                If loMarket.BestBidVolume > 0 Then
                    loDataWriter.Write(loMarket.BestBidTicks)
                End If
                loDataWriter.Write(loMarket.BestOfferVolume)
                If loMarket.BestOfferVolume > 0 Then
                    loDataWriter.Write(loMarket.BestOfferTicks)
                End If
            Next
        End If

        If Include.HasFlag(SnapshotInclude.Last) OrElse Include.HasFlag(SnapshotInclude.LastVolume) Then
            For Each loMarket In lMarkets
                loDataWriter.Write(loMarket.LastTradeVolume)
                If loMarket.LastTradeVolume > 0 Then
                    loDataWriter.Write(loMarket.LastTradeTicks)
                End If
            Next
        End If

        ' Writes one unconditional Int32 per market, with no marker.
        If Include.HasFlag(SnapshotInclude.PostOnly) Then
            For Each loMarket In lMarkets
                loDataWriter.Write(loMarket.TotalTradedVolume)
            Next
        End If

        ' SettlementTime goes out as its Int64 tick count. A count of 0, the default Date, means
        ' no Settlement value follows.
        If Include.HasFlag(SnapshotInclude.Settlement) OrElse Include.HasFlag(SnapshotInclude.Settlement2) Then
            For Each loMarket In lMarkets
                loDataWriter.Write(loMarket.SettlementTime.Ticks)
                If loMarket.SettlementTime.Ticks > 0 Then
                    loDataWriter.Write(loMarket.Settlement)
                End If
            Next
        End If

        ' The check is >= 0, so only a negative count suppresses its time; zero still writes one.
        ' Example: OpenInterest -1 and PrevOpenInterest 500 write 4 + 4 + 8 = 16 bytes.
        If Include.HasFlag(SnapshotInclude.OpenInterest) Then
            For Each loMarket In lMarkets
                loDataWriter.Write(loMarket.OpenInterest)
                If loMarket.OpenInterest >= 0 Then
                    loDataWriter.Write(loMarket.OpenInterestTime.Ticks)
                End If
                loDataWriter.Write(loMarket.PrevOpenInterest)
                If loMarket.PrevOpenInterest >= 0 Then
                    loDataWriter.Write(loMarket.PrevOpenInterestTime.Ticks)
                End If
            Next
        End If

        Return loDataStream.ToArray
    End Function

    ''' <summary>
    ''' Reads the market list, then each section that Include says BuildMessageBytes wrote, in the
    ''' same market order.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loDataStream As New IO.MemoryStream(pbData)
        Dim loDataReader As New IO.BinaryReader(loDataStream, System.Text.Encoding.UTF8)
        Dim liCount As Integer

        ' Header fields are read back in the exact order and widths BuildMessageBytes used; any
        ' mismatch shifts every later read.
        RequestID = ReadShortString(loDataReader)
        ExchangeID = ReadShortString(loDataReader)
        ContractID = ReadShortString(loDataReader)
        ExpiryDate = loDataReader.ReadInt32
        StrategyType = CType(ReadInt(loDataReader, Message.IntSize.Byte), StrategyType)
        Include = CType(loDataReader.ReadInt32, SnapshotInclude)
        Result = CType(loDataReader.ReadInt32, SnapshotResult)

        ' Replaces any existing dictionary, so parsing never merges with markets already held.
        Markets = New Dictionary(Of String, Market)
        Dim lMarkets As New List(Of Market)
        liCount = loDataReader.ReadInt32
        For i As Integer = 0 To liCount - 1
            Dim loMarket As New Market
            loMarket.MarketID = ReadShortString(loDataReader)
            ' If two entries share a MarketID, the dictionary keeps the last one, but the list
            ' keeps both so the section reads stay aligned with the writer.
            Markets(loMarket.MarketID) = loMarket
            lMarkets.Add(loMarket)
        Next

        If Include.HasFlag(SnapshotInclude.BestOrders) OrElse Include.HasFlag(SnapshotInclude.BestVolumes) Then
            For Each loMarket In lMarkets
                loMarket.BestBidVolume = loDataReader.ReadInt32
                ' When no ticks were written, BestBidTicks stays at the 0 that a new Market starts
                ' with.
                If loMarket.BestBidVolume > 0 Then
                    loMarket.BestBidTicks = loDataReader.ReadInt32
                End If
                loMarket.BestOfferVolume = loDataReader.ReadInt32
                If loMarket.BestOfferVolume > 0 Then
                    loMarket.BestOfferTicks = loDataReader.ReadInt32
                End If
            Next
        End If
        If Include.HasFlag(SnapshotInclude.Last) OrElse Include.HasFlag(SnapshotInclude.LastVolume) Then
            For Each loMarket In lMarkets
                loMarket.LastTradeVolume = loDataReader.ReadInt32
                If loMarket.LastTradeVolume > 0 Then
                    loMarket.LastTradeTicks = loDataReader.ReadInt32
                End If
            Next
        End If
        If Include.HasFlag(SnapshotInclude.PostOnly) Then
            For Each loMarket In lMarkets
                loMarket.TotalTradedVolume = loDataReader.ReadInt32
            Next
        End If
        If Include.HasFlag(SnapshotInclude.Settlement) OrElse Include.HasFlag(SnapshotInclude.Settlement2) Then
            For Each loMarket In lMarkets
                ' Rebuilds the Date from the raw tick count; a count of 0 gives the default Date,
                ' and Settlement is then left at 0.
                loMarket.SettlementTime = New Date(loDataReader.ReadInt64)
                If loMarket.SettlementTime.Ticks > 0 Then
                    loMarket.Settlement = loDataReader.ReadInt32
                End If
            Next
        End If
        If Include.HasFlag(SnapshotInclude.OpenInterest) Then
            For Each loMarket In lMarkets
                loMarket.OpenInterest = loDataReader.ReadInt32
                ' Mirrors the writer's >= 0 test, so a negative count leaves OpenInterestTime at
                ' its default.
                If loMarket.OpenInterest >= 0 Then
                    loMarket.OpenInterestTime = New Date(loDataReader.ReadInt64)
                End If
                loMarket.PrevOpenInterest = loDataReader.ReadInt32
                If loMarket.PrevOpenInterest >= 0 Then
                    loMarket.PrevOpenInterestTime = New Date(loDataReader.ReadInt64)
                End If
            Next
        End If
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDocument As New Xml.XmlDocument
        Dim oMsgNode As Xml.XmlNode
        Dim oChildNode As Xml.XmlNode

        oMsgNode = oDocument.CreateNode(Xml.XmlNodeType.Element, MessageType.ToString, "")
        oDocument.AppendChild(oMsgNode)

        XMLUtil.SaveAttribute(oMsgNode, NameOf(RequestID), RequestID)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(ExchangeID), ExchangeID)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(ContractID), ContractID)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(ExpiryDate), ExpiryDate)
        ' StrategyType is stored as its integer value here, while Include and Result are stored as
        ' enum names.
        XMLUtil.SaveAttribute(oMsgNode, NameOf(StrategyType), CInt(StrategyType))
        XMLUtil.SaveAttribute(oMsgNode, NameOf(Include), Include.ToString)
        XMLUtil.SaveAttribute(oMsgNode, NameOf(Result), Result.ToString)

        For Each loMarket In Markets.Values
            oChildNode = oDocument.CreateNode(Xml.XmlNodeType.Element, NameOf(Market), "")
            oMsgNode.AppendChild(oChildNode)
            XMLUtil.SaveAttribute(oChildNode, NameOf(Market.MarketID), loMarket.MarketID)
            ' Unlike the binary form, all four best-price fields are written whatever the volumes
            ' are, so zero ticks appear next to zero volumes.
            If Include.HasFlag(SnapshotInclude.BestOrders) OrElse Include.HasFlag(SnapshotInclude.BestVolumes) Then
                XMLUtil.SaveAttribute(oChildNode, NameOf(Market.BestBidTicks), loMarket.BestBidTicks)
                XMLUtil.SaveAttribute(oChildNode, NameOf(Market.BestBidVolume), loMarket.BestBidVolume)
                XMLUtil.SaveAttribute(oChildNode, NameOf(Market.BestOfferTicks), loMarket.BestOfferTicks)
                XMLUtil.SaveAttribute(oChildNode, NameOf(Market.BestOfferVolume), loMarket.BestOfferVolume)
            End If

            If Include.HasFlag(SnapshotInclude.Last) OrElse Include.HasFlag(SnapshotInclude.LastVolume) Then
                XMLUtil.SaveAttribute(oChildNode, NameOf(Market.LastTradeTicks), loMarket.LastTradeTicks)
                XMLUtil.SaveAttribute(oChildNode, NameOf(Market.LastTradeVolume), loMarket.LastTradeVolume)
            End If

            If Include.HasFlag(SnapshotInclude.PostOnly) Then
                XMLUtil.SaveAttribute(oChildNode, NameOf(Market.TotalTradedVolume), loMarket.TotalTradedVolume)
            End If

            If Include.HasFlag(SnapshotInclude.Settlement) OrElse Include.HasFlag(SnapshotInclude.Settlement2) Then
                XMLUtil.SaveAttribute(oChildNode, NameOf(Market.Settlement), loMarket.Settlement)
                XMLUtil.SaveAttribute(oChildNode, NameOf(Market.SettlementTime), loMarket.SettlementTime)
            End If

            If Include.HasFlag(SnapshotInclude.OpenInterest) Then
                XMLUtil.SaveAttribute(oChildNode, NameOf(Market.OpenInterest), loMarket.OpenInterest)
                XMLUtil.SaveAttribute(oChildNode, NameOf(Market.OpenInterestTime), loMarket.OpenInterestTime)
                XMLUtil.SaveAttribute(oChildNode, NameOf(Market.PrevOpenInterest), loMarket.PrevOpenInterest)
                XMLUtil.SaveAttribute(oChildNode, NameOf(Market.PrevOpenInterestTime), loMarket.PrevOpenInterestTime)
            End If

        Next

        ' Returns only the message element's markup, not a full document with a declaration.
        Return oMsgNode.OuterXml
    End Function

    ''' <summary>
    ''' Plain per-market record with no validation. A zero volume, a zero settlement time or a
    ''' negative open interest is the marker the binary format uses to omit the paired value.
    ''' </summary>
    Public Class Market
        Public MarketID As String
        Public BestBidTicks As Integer
        Public BestBidVolume As Integer
        Public BestOfferTicks As Integer
        Public BestOfferVolume As Integer
        Public LastTradeTicks As Integer
        Public LastTradeVolume As Integer
        Public TotalTradedVolume As Integer
        Public Settlement As Integer
        Public SettlementTime As Date
        Public OpenInterest As Integer
        Public OpenInterestTime As Date
        Public PrevOpenInterest As Integer
        Public PrevOpenInterestTime As Date
    End Class

End Class
