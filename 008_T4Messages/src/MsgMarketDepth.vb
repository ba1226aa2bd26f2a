' Holds one market's order book (bids, offers, and single-entry implied bids and offers) along
' with last-trade and session fields, and serializes it to a binary or XML message. Feed code
' changes the book through UpdateDepthItem, which replaces a level's volume, or
' IncrementDepthItem, which adds a delta. Each routes to one of four DepthList instances and
' returns a MsgMarketDepthUpdate listing the prices that changed, and the lowest list position
' touched becomes ChangeLevel. An instance built with another as AllDepth acts as a shell: it
' serializes the other instance's book using its own level limits and bandwidth. The binary output
' starts with an Int32 that decides which field sequence follows.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgMarketDepth : Inherits MsgMarketBase

    ''' <summary>
    ''' Version stamped on messages built here; the byte-array constructor passes it to the base
    ''' class together with the version it was handed.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 5

#Region " Public Members "

    Public Bandwidth As BandwidthType
    Public Time As Date
    Public Mode As MarketMode
    Public Flags As Int32
    Public TotalTradedVolume As Int32
    Public LastTradeTicks As Int32
    Public LastTradeVolume As Int32
    Public LastTradeTotalVolume As Int32
    Public LastTradeSpdTicks As Int32
    Public LastTradeSpdVolume As Int32
    Public LastTradeSpdTotalVolume As Int32
    ''' <summary>
    ''' Set by UpdateDepthItem and IncrementDepthItem from the update's Index: 0 gives One, 1 to 9
    ''' gives Ten, 10 or more gives All.
    ''' </summary>
    Public ChangeLevel As DepthLevels
    Public ChangeBuffer As DepthBuffer
    Public Sequence As Int64
    Public DueToSpread As Boolean
    Public AtBidOrOffer As BuySell
    ''' <summary>
    ''' Chooses how many levels per list the binary serializer writes (One, Ten or All), before
    ''' MaxDepthLevels caps it further.
    ''' </summary>
    Public DepthLevels As DepthLevels = DepthLevels.All
    ''' <summary>
    ''' Source book for a shell instance. Only the constructor that takes it sets this, and when it
    ''' is set the serializers read from it instead of this instance's lists.
    ''' </summary>
    Public ReadOnly AllDepth As MsgMarketDepth
    ''' <summary>
    ''' Upper bound on levels written per list. For example, DepthLevels.Ten with MaxDepthLevels 5
    ''' writes at most 5 levels.
    ''' </summary>
    Public MaxDepthLevels As Int32 = CInt(DepthLevels.All)

#End Region

    Public Sub New()
        MyBase.New(MessageType.MarketDepth, MessageCategory.Depth, mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Rebuilds a message from received bytes; the base class gets both the incoming version and
    ''' this class's current version.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData As Byte())
        MyBase.New(MessageType.MarketDepth, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Standalone book with custom level limits. An omitted bandwidth is Nothing, which for an enum
    ''' is its zero value.
    ''' </summary>
    Public Sub New(ByVal penDepthLevels As DepthLevels, ByVal piMaxDepthLevels As Integer, Optional ByVal penBandwidth As BandwidthType = Nothing)
        MyBase.New(MessageType.MarketDepth, MessageCategory.Depth, mciMessageVersion)
        Me.DepthLevels = penDepthLevels
        Me.MaxDepthLevels = piMaxDepthLevels
        Me.Bandwidth = penBandwidth
    End Sub

    ''' <summary>
    ''' Shell constructor. poAllDepth must not be Nothing, because its tag timestamp is read here.
    ''' </summary>
    Public Sub New(ByVal poAllDepth As MsgMarketDepth, ByVal penDepthLevels As DepthLevels, ByVal piMaxDepthLevels As Integer, Optional ByVal penBandwidth As BandwidthType = Nothing)
        MyBase.New(MessageType.MarketDepth, MessageCategory.Depth, MsgMarketDepth.mciMessageVersion)
        Me.AllDepth = poAllDepth
        Me.DepthLevels = penDepthLevels
        Me.MaxDepthLevels = piMaxDepthLevels
        Me.Bandwidth = penBandwidth
        Me.moTagTimestamp = poAllDepth.moTagTimestamp
    End Sub

    ''' <summary>
    ''' Resets level limits and bandwidth to their defaults and creates empty lists. The
    ''' constructors that take limits assign them after MyBase.New returns, so their values replace
    ''' these defaults.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Bandwidth = Nothing
        DepthLevels = DepthLevels.All
        MaxDepthLevels = CInt(DepthLevels.All)

        ' Buy lists use CompareBids (descending keys) and sell lists the default ascending order,
        ' so index 0 holds the best price on each side.
        moBids = New DepthList(Me, BuySell.Buy, False)
        moOffers = New DepthList(Me, BuySell.Sell, False)
        ' The implied flag gives these lists MaxItems 1, so each keeps only its best entry.
        moImpliedBids = New DepthList(Me, BuySell.Buy, True)
        moImpliedOffers = New DepthList(Me, BuySell.Sell, True)
        ImpliedLegs = New Dictionary(Of Integer, ImpliedLegItem)
    End Sub

#Region " Depth Items "

    Private moBids As DepthList
    Public ReadOnly Property Bids() As DepthList
        Get
            Return moBids
        End Get
    End Property

    Private moOffers As DepthList
    Public ReadOnly Property Offers() As DepthList
        Get
            Return moOffers
        End Get
    End Property

    Private moImpliedBids As DepthList
    Public ReadOnly Property ImpliedBids() As DepthList
        Get
            Return moImpliedBids
        End Get
    End Property

    Private moImpliedOffers As DepthList
    Public ReadOnly Property ImpliedOffers() As DepthList
        Get
            Return moImpliedOffers
        End Get
    End Property

    ''' <summary>
    ''' Replaces the volume at piSortKey on the list chosen by side and implied flag, then records
    ''' how deep the change reached in ChangeLevel. A volume of zero or less removes the level.
    ''' </summary>
    Public Function UpdateDepthItem(ByVal penBuySell As BuySell, ByVal piTicks As Integer, ByVal piVolume As Integer, ByVal piSortKey As Integer, ByVal plSequence As Int64, ByVal pbImplied As Boolean) As MsgMarketDepthUpdate

        Dim oUpdate As MsgMarketDepthUpdate

        If penBuySell = BuySell.Buy Then
            If pbImplied Then
                oUpdate = moImpliedBids.UpdateDepthItem(piTicks, piVolume, piSortKey, plSequence, Me)
            Else
                oUpdate = moBids.UpdateDepthItem(piTicks, piVolume, piSortKey, plSequence, Me)
            End If
        Else
            If pbImplied Then
                oUpdate = moImpliedOffers.UpdateDepthItem(piTicks, piVolume, piSortKey, plSequence, Me)
            Else
                oUpdate = moOffers.UpdateDepthItem(piTicks, piVolume, piSortKey, plSequence, Me)
            End If
        End If

        ' Example: a new bid inserted at position 4 returns Index 4, which is not below 1 but is
        ' below 10, so ChangeLevel becomes Ten.
        If oUpdate.Index < 1 Then
            ChangeLevel = DepthLevels.One
        ElseIf oUpdate.Index < 10 Then
            ChangeLevel = DepthLevels.Ten
        Else
            ChangeLevel = DepthLevels.All
        End If
        Return oUpdate
    End Function

    ''' <summary>
    ''' Same routing as UpdateDepthItem, but piVolume is a delta added to the existing volume. A
    ''' level whose volume drops to zero is removed.
    ''' </summary>
    Public Function IncrementDepthItem(ByVal penBuySell As BuySell, ByVal piTicks As Integer, ByVal piVolume As Integer, ByVal piSortKey As Integer, ByVal plSequence As Int64, ByVal pbImplied As Boolean) As MsgMarketDepthUpdate

        Dim oUpdate As MsgMarketDepthUpdate

        If penBuySell = BuySell.Buy Then
            If pbImplied Then
                oUpdate = moImpliedBids.IncrementDepthItem(piTicks, piVolume, piSortKey, plSequence, Me)
            Else
                oUpdate = moBids.IncrementDepthItem(piTicks, piVolume, piSortKey, plSequence, Me)
            End If
        Else
            If pbImplied Then
                oUpdate = moImpliedOffers.IncrementDepthItem(piTicks, piVolume, piSortKey, plSequence, Me)
            Else
                oUpdate = moOffers.IncrementDepthItem(piTicks, piVolume, piSortKey, plSequence, Me)
            End If
        End If

        ' Uses the same position-to-level mapping as UpdateDepthItem, so both paths report depth
        ' the same way.
        If oUpdate.Index < 1 Then
            ChangeLevel = DepthLevels.One
        ElseIf oUpdate.Index < 10 Then
            ChangeLevel = DepthLevels.Ten
        Else
            ChangeLevel = DepthLevels.All
        End If
        Return oUpdate
    End Function

#Region " Implied Leg Items "

    ''' <summary>
    ''' Keyed by leg index. Both serializers look up keys 0 to Count-1 in turn, so keys must form
    ''' that unbroken range.
    ''' </summary>
    Public ImpliedLegs As Dictionary(Of Integer, ImpliedLegItem)

    ''' <summary>
    ''' If piIndex is below Count it is treated as an existing key and edited in place; otherwise a
    ''' new entry is added. Example: with legs 0 and 1 present, index 1 updates and index 2 adds.
    ''' </summary>
    Public Sub UpdateImpliedLegItem(ByVal piIndex As Int32, ByVal piBidTicks As Integer, ByVal piOfferTicks As Integer)

        If ImpliedLegs.Count > piIndex Then
            Dim oItem As ImpliedLegItem = ImpliedLegs(piIndex)
            oItem.BidTicks = piBidTicks
            oItem.OfferTicks = piOfferTicks
        Else
            ImpliedLegs.Add(CInt(piIndex), New ImpliedLegItem(piBidTicks, piOfferTicks))
        End If
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Builds a standalone Message from this book using explicit level, change-level and
    ''' change-buffer values instead of the instance fields.
    ''' </summary>
    Public Function ToMessage(ByVal penDepthLevels As DepthLevels, ByVal penChangeLevel As MessageSupport.DepthLevels, ByVal penChangeBuffer As DepthBuffer) As Message

        ' Building happens inside the SyncCtl lock, and the Finally releases it even if
        ' serialization throws.
        SyncCtl.EnterLock("MsgMarketDepth::ToMessage")
        Try
            Return New Message(MessageType, MessageCategory, MessageVersion, mciMessageVersion, BuildMessageBytesImp(penDepthLevels, penChangeLevel, penChangeBuffer), False, False)
        Finally
            SyncCtl.ExitLock("MsgMarketDepth::ToMessage")
        End Try
    End Function

    ''' <summary>
    ''' A standalone book writes its own ChangeLevel and ChangeBuffer. A shell takes both from
    ''' AllDepth and keeps its own DepthLevels.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()

        If AllDepth Is Nothing Then
            Return BuildMessageBytesImp(DepthLevels, ChangeLevel, ChangeBuffer)
        Else
            ' Copies the source's market id so the MarketID that BuildMessageBytesImp reads from
            ' Me matches the book being written.
            MarketID = AllDepth.MarketID
            Return BuildMessageBytesImp(DepthLevels, AllDepth.ChangeLevel, AllDepth.ChangeBuffer)
        End If
    End Function

    ''' <summary>
    ''' Writes one of three layouts: full standalone, shell at low bandwidth, or shell at any other
    ''' bandwidth. Field order here is the wire format, so any change must be matched wherever these
    ''' bytes are parsed.
    ''' </summary>
    Private Function BuildMessageBytesImp(ByVal penDepthLevels As DepthLevels, ByVal penChangeLevel As MessageSupport.DepthLevels, ByVal penChangeBuffer As DepthBuffer) As Byte()

        'description: Builds a Depth Message

        Dim stream As New MemoryStream() 'Create the output stream
        Dim writer As New BinaryWriter(stream, Encoding.UTF8) 'Create a writer, to make our out stream easier to work with

        If AllDepth Is Nothing Then 'if we aren't a shell writing to the buffer...

            ' This slot is where a shell writes its bandwidth value, so the first Int32 tells a
            ' reader which layout follows.
            writer.Write(CInt(0)) 'Indicates that we are sending all the bandwidth 

            writer.Write(IfNull(Me.MarketID, ""))
            writer.Write(Me.Time.Ticks)
            writer.Write(CInt(Me.Mode))
            writer.Write(Me.Flags)
            writer.Write(Me.TotalTradedVolume)
            writer.Write(Me.LastTradeTicks)
            writer.Write(Me.LastTradeVolume)
            writer.Write(Me.LastTradeTotalVolume)

            ' The best implied bid and offer are written here as ticks/volume pairs, with 0,0
            ' standing in for an empty list, so a reader gets the top implied prices at fixed
            ' offsets.
            If moImpliedBids.Count > 0 Then
                Dim oFirstImpBid As DepthItem = moImpliedBids.GetByIndex(0)
                writer.Write(oFirstImpBid.Ticks)
                writer.Write(oFirstImpBid.Volume)
            Else
                writer.Write(CInt(0))
                writer.Write(CInt(0))
            End If

            If moImpliedOffers.Count > 0 Then
                Dim oFirstImpAsk As DepthItem = moImpliedOffers.GetByIndex(0)
                writer.Write(oFirstImpAsk.Ticks)
                writer.Write(oFirstImpAsk.Volume)
            Else
                writer.Write(CInt(0))
                writer.Write(CInt(0))
            End If

            ' ChangeLevel and ChangeBuffer precede the level lists so a reader can see which part
            ' changed before parsing them.
            writer.Write(CInt(penChangeLevel))
            writer.Write(CInt(penChangeBuffer))
            ' Each list writes a level count followed by that many ticks/volume pairs, limited by
            ' penDepthLevels and MaxDepthLevels.
            moBids.BuildMessageBytes(writer, penDepthLevels, MaxDepthLevels)
            moOffers.BuildMessageBytes(writer, penDepthLevels, MaxDepthLevels)
            writer.Write(Me.LastTradeSpdTicks)
            writer.Write(Me.LastTradeSpdVolume)
            writer.Write(Me.LastTradeSpdTotalVolume)
            writer.Write(Me.Sequence)
            ' Start index 1 skips the first implied entry, which was already written above. With
            ' MaxItems 1 only the count is written.
            moImpliedBids.BuildMessageBytes(writer, penDepthLevels, MaxDepthLevels, 1)
            moImpliedOffers.BuildMessageBytes(writer, penDepthLevels, MaxDepthLevels, 1)
            ' Capacities are sent so a reader can size its lists to match; implied lists send 1
            ' and the others Integer.MaxValue.
            writer.Write(moBids.MaxItems)
            writer.Write(moOffers.MaxItems)
            writer.Write(moImpliedBids.MaxItems)
            writer.Write(moImpliedOffers.MaxItems)
            writer.Write(DueToSpread)
            writer.Write(CInt(Me.AtBidOrOffer))

            ' The count comes first, then one BidTicks/OfferTicks pair per leg in key order 0 to
            ' Count-1.
            writer.Write(Me.ImpliedLegs.Count)
            For ii As Int32 = 0 To ImpliedLegs.Count - 1
                Dim oItem As ImpliedLegItem = ImpliedLegs(ii)
                writer.Write(oItem.BidTicks)
                writer.Write(oItem.OfferTicks)
            Next

        Else 'market depth shell is populated

            ' A shell's own Bandwidth picks its layout. When it was never set it is the enum's
            ' zero value.
            Dim penOutgoingBandwidth As BandwidthType = Bandwidth
            writer.Write(CInt(penOutgoingBandwidth))

            Select Case penOutgoingBandwidth

                ' The low-bandwidth layout leaves out Flags, ChangeLevel, ChangeBuffer, the
                ' spread-trade fields and the implied legs, and caps every list at 5 levels.
                Case MessageSupport.BandwidthType.Low
                    writer.Write(IfNull(Me.MarketID, "")) 'Market identifier (zero-length string means no market)
                    writer.Write(Me.AllDepth.Time.Ticks) 'Time of current market depth, in ticks
                    writer.Write(CInt(Me.AllDepth.Mode)) 'State of this market; see MarketMode enumeration
                    writer.Write(Me.AllDepth.TotalTradedVolume) 'Session volume for commodity, expressed in contracts
                    writer.Write(Me.AllDepth.LastTradeTicks) 'Tick value of last trade
                    writer.Write(Me.AllDepth.LastTradeVolume) 'Volume of last trade
                    writer.Write(Me.AllDepth.LastTradeTotalVolume) 'Session volume for commodity at last traded price, expressed in contracts

                    If AllDepth.ImpliedBids.Count > 0 Then
                        Dim oFirstImpBid As DepthItem = AllDepth.ImpliedBids.GetByIndex(0)
                        writer.Write(oFirstImpBid.Ticks) 'First implied bid price
                        writer.Write(oFirstImpBid.Volume) 'Volume traded in first implied bid
                    Else
                        writer.Write(CInt(0))
                        writer.Write(CInt(0))
                    End If

                    If AllDepth.ImpliedOffers.Count > 0 Then
                        Dim oFirstImpAsk As DepthItem = AllDepth.ImpliedOffers.GetByIndex(0)
                        writer.Write(oFirstImpAsk.Ticks) 'First implied offer price
                        writer.Write(oFirstImpAsk.Volume) 'Volume traded in first implied offer
                    Else
                        writer.Write(CInt(0))
                        writer.Write(CInt(0))
                    End If

                    ' The fixed cap of 5 replaces MaxDepthLevels here. For example,
                    ' DepthLevels.All with 30 bids writes 5.
                    AllDepth.Bids.BuildMessageBytes(writer, penDepthLevels, 
                                                    5)
                    AllDepth.Offers.BuildMessageBytes(writer, penDepthLevels, 5)
                    writer.Write(Me.AllDepth.Sequence) 'Global market data feed sequence number
                    ' As in the full layout, start index 1 leaves only the count for these
                    ' single-entry implied lists.
                    AllDepth.ImpliedBids.BuildMessageBytes(writer, penDepthLevels, 5, 1)
                    AllDepth.ImpliedOffers.BuildMessageBytes(writer, penDepthLevels, 5, 1)
                    writer.Write(AllDepth.Bids.MaxItems)
                    writer.Write(AllDepth.Offers.MaxItems)
                    writer.Write(AllDepth.ImpliedBids.MaxItems)
                    writer.Write(AllDepth.ImpliedOffers.MaxItems)
                    writer.Write(Me.AllDepth.DueToSpread)
                    writer.Write(CInt(Me.AllDepth.AtBidOrOffer))

                ' Every other bandwidth writes the same field sequence as the standalone layout,
                ' read from AllDepth, with the shell's own DepthLevels and MaxDepthLevels limiting
                ' the lists.
                Case Else
                    writer.Write(IfNull(Me.MarketID, "")) 'Market identifier (zero-length string means no market)
                    writer.Write(AllDepth.Time.Ticks) 'Time of current market depth, in ticks
                    writer.Write(CInt(AllDepth.Mode)) 'State of this market; see MarketMode enumeration
                    writer.Write(AllDepth.Flags)
                    writer.Write(AllDepth.TotalTradedVolume) 'Session volume for commodity, expressed in contracts
                    writer.Write(AllDepth.LastTradeTicks) 'Tick value of last trade
                    writer.Write(AllDepth.LastTradeVolume) 'Volume of last trade
                    writer.Write(AllDepth.LastTradeTotalVolume) 'Session volume for commodity at last traded price, expressed in contracts

                    If AllDepth.ImpliedBids.Count > 0 Then
                        Dim oFirstImpBid As DepthItem = AllDepth.ImpliedBids.GetByIndex(0)
                        writer.Write(oFirstImpBid.Ticks) 'First implied bid price
                        writer.Write(oFirstImpBid.Volume) 'Volume traded in first implied bid
                    Else
                        writer.Write(CInt(0))
                        writer.Write(CInt(0))
                    End If

                    If AllDepth.ImpliedOffers.Count > 0 Then
                        Dim oFirstImpAsk As DepthItem = AllDepth.ImpliedOffers.GetByIndex(0)
                        writer.Write(oFirstImpAsk.Ticks) 'First implied offer price
                        writer.Write(oFirstImpAsk.Volume) 'Volume traded in first implied offer
                    Else
                        writer.Write(CInt(0))
                        writer.Write(CInt(0))
                    End If

                    writer.Write(CInt(penChangeLevel)) 'Which depth levels are changing.  If only bid/ask changes then inner depth doesn't need to be parsed.
                    writer.Write(CInt(penChangeBuffer)) 'Which depth buffer are changing.  Only one will ever change at a time.

                    AllDepth.Bids.BuildMessageBytes(writer, penDepthLevels, MaxDepthLevels)
                    AllDepth.Offers.BuildMessageBytes(writer, penDepthLevels, MaxDepthLevels)

                    writer.Write(AllDepth.LastTradeSpdTicks)
                    writer.Write(AllDepth.LastTradeSpdVolume)
                    writer.Write(AllDepth.LastTradeSpdTotalVolume)

                    writer.Write(AllDepth.Sequence)
                    ' The implied lists follow the sequence number, just as in the standalone
                    ' layout, so both layouts can be parsed with the same reader code.
                    AllDepth.ImpliedBids.BuildMessageBytes(writer, penDepthLevels, MaxDepthLevels, 1)
                    AllDepth.ImpliedOffers.BuildMessageBytes(writer, penDepthLevels, MaxDepthLevels, 1)
                    writer.Write(AllDepth.Bids.MaxItems)
                    writer.Write(AllDepth.Offers.MaxItems)
                    writer.Write(AllDepth.ImpliedBids.MaxItems)
                    writer.Write(AllDepth.ImpliedOffers.MaxItems)
                    writer.Write(AllDepth.DueToSpread)
                    writer.Write(CInt(AllDepth.AtBidOrOffer))

                    ' AllDepth's legs are written with the same key-order rule as the standalone
                    ' path.
                    writer.Write(Me.AllDepth.ImpliedLegs.Count)
                    For ii As Int32 = 0 To AllDepth.ImpliedLegs.Count - 1
                        Dim oItem As ImpliedLegItem = AllDepth.ImpliedLegs(ii)
                        writer.Write(oItem.BidTicks)
                        writer.Write(oItem.OfferTicks)
                    Next

            End Select
        End If

        Return stream.ToArray() 'Return the message buffer
    End Function

    ''' <summary>
    ''' The XML form writes every item in every list and ignores DepthLevels and MaxDepthLevels,
    ''' unlike the binary form.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        If AllDepth Is Nothing Then

            Dim oXML As New XmlDocument

            Dim oTopNode As XmlNode = oXML.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
            oXML.AppendChild(oTopNode)
            XMLUtil.SaveAttribute(oTopNode, "MarketID", MarketID)
            XMLUtil.SaveAttribute(oTopNode, "MarketIdent", MarketIdent)
            XMLUtil.SaveAttribute(oTopNode, "Time", Time.ToString)
            XMLUtil.SaveAttribute(oTopNode, "Mode", Mode.ToString)
            XMLUtil.SaveAttribute(oTopNode, "Flags", Flags.ToString)
            XMLUtil.SaveAttribute(oTopNode, "TotalTradedVolume", TotalTradedVolume.ToString)
            XMLUtil.SaveAttribute(oTopNode, "LastTradeTicks", LastTradeTicks.ToString)
            XMLUtil.SaveAttribute(oTopNode, "LastTradeVolume", LastTradeVolume.ToString)
            XMLUtil.SaveAttribute(oTopNode, "LastTradeTotalVolume", LastTradeTotalVolume.ToString)
            XMLUtil.SaveAttribute(oTopNode, "ChangeLevel", ChangeLevel.ToString)
            XMLUtil.SaveAttribute(oTopNode, "ChangeBuffer", ChangeBuffer.ToString)
            XMLUtil.SaveAttribute(oTopNode, "LastTradeSpdTicks", LastTradeSpdTicks.ToString)
            XMLUtil.SaveAttribute(oTopNode, "LastTradeSpdVolume", LastTradeSpdVolume.ToString)
            XMLUtil.SaveAttribute(oTopNode, "LastTradeSpdTotalVolume", LastTradeSpdTotalVolume.ToString)
            XMLUtil.SaveAttribute(oTopNode, "Sequence", Sequence.ToString)
            XMLUtil.SaveAttribute(oTopNode, "Bandwidth", Bandwidth.ToString)
            XMLUtil.SaveAttribute(oTopNode, "DueToSpread", DueToSpread.ToString)
            XMLUtil.SaveAttribute(oTopNode, "AtBidOrOffer", AtBidOrOffer.ToString)

            ' Each list becomes a child element with a Count attribute and one Item per level, in
            ' the list's sort order.
            moBids.BuildMessageXML(oTopNode, "Bids")
            moOffers.BuildMessageXML(oTopNode, "Offers")
            moImpliedBids.BuildMessageXML(oTopNode, "ImpliedBids")
            moImpliedOffers.BuildMessageXML(oTopNode, "ImpliedOffers")

            Dim oImpliedLegsNode As XmlNode = oXML.CreateNode(XmlNodeType.Element, "ImpliedLegs", "")
            oTopNode.AppendChild(oImpliedLegsNode)
            XMLUtil.SaveAttribute(oImpliedLegsNode, "Count", ImpliedLegs.Count.ToString)

            ' Indexes the dictionary by 0 to Count-1, so it relies on the same unbroken key range
            ' as the binary writer.
            For ii As Int32 = 0 To ImpliedLegs.Count - 1
                Dim oItem As ImpliedLegItem = ImpliedLegs(ii)

                Dim oItemNode As XmlNode = oXML.CreateNode(XmlNodeType.Element, "Item", "")
                oImpliedLegsNode.AppendChild(oItemNode)
                XMLUtil.SaveAttribute(oItemNode, "BidTicks", oItem.BidTicks.ToString)
                XMLUtil.SaveAttribute(oItemNode, "OfferTicks", oItem.OfferTicks.ToString)
            Next

            Return XMLUtil.FormatXML(oTopNode.OuterXml)
        Else
            ' A shell has no XML of its own and returns its source book's XML unchanged.
            Return AllDepth.ToXML
        End If
    End Function


#Region " Supporting Classes "


    ''' <summary>
    ''' One price level. Ticks is fixed once created, so a price change means replacing the item,
    ''' while volume changes only through the Friend methods.
    ''' </summary>
    Public Class DepthItem
        Public ReadOnly Ticks As Int32
        Private miVolume As Int32
        Public SortKey As Int32

        Friend Sub New(ByVal piTicks As Integer, ByVal piVolume As Integer, ByVal piSortKey As Integer)
            Ticks = piTicks
            miVolume = piVolume
            SortKey = piSortKey
        End Sub

        Public ReadOnly Property Volume() As Int32
            Get
                Return miVolume
            End Get
        End Property

        Friend Sub UpdateVolume(ByVal piVolume As Int32)
            miVolume = piVolume
        End Sub

        Friend Sub IncrementVolume(ByVal piVolume As Int32)
            ' Clamped at zero. Example: volume 5 with delta -8 gives 0, not -3.
            miVolume = Math.Max(0, miVolume + piVolume)
        End Sub

    End Class

    ''' <summary>
    ''' A sorted set of price levels for one side, keyed by an Int32 sort key that the caller
    ''' supplies and that can differ from the item's ticks.
    ''' </summary>
    Public Class DepthList

        Private moSL As SortedList
        Private menBuySell As BuySell
        Private mbImplied As Boolean
        ''' <summary>
        ''' Set by the constructor: 1 for implied lists and Integer.MaxValue otherwise. The update
        ''' methods drop the last entry when Count exceeds it.
        ''' </summary>
        Public MaxItems As Int32
        Private moMessage As Message

        Friend Sub New(ByVal poMessage As Message, ByVal penBuySell As BuySell, ByVal pbImplied As Boolean)
            moMessage = poMessage
            menBuySell = penBuySell
            mbImplied = pbImplied

            If mbImplied Then
                MaxItems = 1
            Else
                MaxItems = Integer.MaxValue
            End If

            If menBuySell = BuySell.Sell Then
                moSL = New SortedList
            Else
                ' CompareBids puts the highest key first, so index 0 is the best bid.
                moSL = New SortedList(New CompareBids)
            End If
        End Sub

        ''' <summary>
        ''' Replaces the list with a new, empty ascending list, so any existing items are discarded
        ''' along with the bid ordering.
        ''' </summary>
        Public Sub UseAscendingSort()
            moSL = New SortedList
        End Sub

        ''' <summary>
        ''' Upserts a level and returns its position. An existing key keeps its original ticks and
        ''' only takes the new volume.
        ''' </summary>
        Public Function Add(ByVal piTicks As Integer, ByVal piVolume As Integer, ByVal piSortKey As Integer) As Integer
            If moSL.Contains(piSortKey) Then
                GetBySortKey(piSortKey).UpdateVolume(piVolume)
            Else
                moSL.Add(piSortKey, New DepthItem(piTicks, piVolume, piSortKey))
            End If
            Return moSL.IndexOfKey(piSortKey)
        End Function

        ''' <summary>
        ''' Adds without a duplicate check, so a key already present makes SortedList.Add throw.
        ''' </summary>
        Friend Function AddImp(ByVal piTicks As Integer, ByVal piVolume As Integer, ByVal piSortKey As Integer) As Integer
            moSL.Add(piSortKey, New DepthItem(piTicks, piVolume, piSortKey))
        End Function

        ''' <summary>
        ''' Applies an absolute volume for piSortKey and returns the changes as ticks/volume pairs,
        ''' where a volume of 0 means the price was removed. Index ends at the lowest position that
        ''' was touched.
        ''' </summary>
        Friend Function UpdateDepthItem(ByVal piTicks As Integer, ByVal piVolume As Integer, ByVal piSortKey As Integer, ByVal plSequence As Int64, ByVal poParent As MsgMarketDepth) As MsgMarketDepthUpdate
            Dim oDepthUpdate As New MsgMarketDepthUpdate

            oDepthUpdate.MarketID = poParent.MarketID
            oDepthUpdate.BuySell = Me.menBuySell
            oDepthUpdate.Time = Now()
            oDepthUpdate.Implied = mbImplied
            oDepthUpdate.Sequence = plSequence

            ' Zero or negative volume deletes the level. A missing key leaves the book unchanged
            ' and adds no pair.
            If piVolume <= 0 Then
                If moSL.Contains(piSortKey) Then

                    Dim oDepth As DepthItem = GetBySortKey(piSortKey)
                    oDepthUpdate.Add(oDepth.Ticks, 0)
                    ' The position is taken before removal, because after Remove the key has no
                    ' index.
                    oDepthUpdate.Index = Math.Min(oDepthUpdate.Index, moSL.IndexOfKey(piSortKey))
                    moSL.Remove(piSortKey)

                End If
            Else
                If moSL.Contains(piSortKey) Then

                    oDepthUpdate.Index = Math.Min(oDepthUpdate.Index, moSL.IndexOfKey(piSortKey))

                    Dim oDepth As DepthItem = GetBySortKey(piSortKey)
                    ' Ticks is read-only, so a new price at the same key is shown as the old price
                    ' going to 0, followed by the new price and its volume. Example: key 7 moving
                    ' from 100 to 101 reports (100,0) then (101,v).
                    If oDepth.Ticks <> piTicks Then
                        oDepthUpdate.Add(oDepth.Ticks, 0)
                        moSL.Remove(piSortKey)
                        moSL.Add(piSortKey, New DepthItem(piTicks, piVolume, piSortKey))
                    Else
                        oDepth.UpdateVolume(piVolume)
                    End If

                Else

                    moSL.Add(piSortKey, New DepthItem(piTicks, piVolume, piSortKey))
                    ' For an insert, the position is read after Add so it reflects the level's new
                    ' place in sort order.
                    oDepthUpdate.Index = Math.Min(oDepthUpdate.Index, moSL.IndexOfKey(piSortKey))

                End If

                oDepthUpdate.Add(piTicks, piVolume)
            End If

            ' Trims the worst entry once Count passes MaxItems. Example: an implied bid list
            ' holding 100 that receives 101 sorts 101 first, drops 100 and reports (100,0).
            If moSL.Count > MaxItems Then
                Dim oDepth As DepthItem = GetByIndex(moSL.Count - 1)
                oDepthUpdate.Add(oDepth.Ticks, 0)
                oDepthUpdate.Index = Math.Min(oDepthUpdate.Index, moSL.Count - 1)
                moSL.RemoveAt(moSL.Count - 1)
            End If

            Return oDepthUpdate
        End Function

        ''' <summary>
        ''' Adds piVolume to the level's current volume. Example: volume 10 with delta -4 reports
        ''' (ticks,6); with delta -12 the clamp gives 0, so the level is removed and reported as
        ''' (ticks,0).
        ''' </summary>
        Friend Function IncrementDepthItem(ByVal piTicks As Integer, ByVal piVolume As Integer, ByVal piSortKey As Integer, ByVal plSequence As Int64, ByVal poParent As MsgMarketDepth) As MsgMarketDepthUpdate
            Dim oDepthUpdate As New MsgMarketDepthUpdate

            oDepthUpdate.MarketID = poParent.MarketID
            oDepthUpdate.BuySell = Me.menBuySell
            oDepthUpdate.Time = Now()
            oDepthUpdate.Implied = mbImplied
            oDepthUpdate.Sequence = plSequence

            If moSL.Contains(piSortKey) Then

                oDepthUpdate.Index = Math.Min(oDepthUpdate.Index, moSL.IndexOfKey(piSortKey))

                Dim oDepth As DepthItem = GetBySortKey(piSortKey)
                ' A different price at the same key discards the old volume. The new level is
                ' created only when the delta is positive and takes the delta as its volume.
                If oDepth.Ticks <> piTicks Then
                    oDepthUpdate.Add(oDepth.Ticks, 0)
                    moSL.Remove(piSortKey)
                    If piVolume > 0 Then
                        oDepthUpdate.Add(piTicks, piVolume)
                        moSL.Add(piSortKey, New DepthItem(piTicks, piVolume, piSortKey))
                    End If
                Else
                    ' IncrementVolume clamps at zero, so the Volume check below cannot see a
                    ' negative value.
                    oDepth.IncrementVolume(piVolume)
                    If oDepth.Volume > 0 Then
                        oDepthUpdate.Add(oDepth.Ticks, oDepth.Volume)
                    Else
                        oDepthUpdate.Add(oDepth.Ticks, 0)
                        moSL.Remove(piSortKey)
                    End If
                End If

            ElseIf piVolume > 0 Then

                ' A key not yet in the list is added only for a positive delta; a zero or negative
                ' delta on an unknown key changes nothing.
                oDepthUpdate.Add(piTicks, piVolume)
                moSL.Add(piSortKey, New DepthItem(piTicks, piVolume, piSortKey))
                oDepthUpdate.Index = Math.Min(oDepthUpdate.Index, moSL.IndexOfKey(piSortKey))

            End If

            If moSL.Count > MaxItems Then
                Dim oDepth As DepthItem = GetByIndex(moSL.Count - 1)
                oDepthUpdate.Add(oDepth.Ticks, 0)
                oDepthUpdate.Index = Math.Min(oDepthUpdate.Index, moSL.Count - 1)
                moSL.RemoveAt(moSL.Count - 1)
            End If

            Return oDepthUpdate
        End Function

        ''' <summary>
        ''' Any exception, such as an out-of-range index, returns Nothing, so callers must check the
        ''' result.
        ''' </summary>
        Public Function GetByIndex(ByVal index As Int32) As DepthItem
            Try
                GetByIndex = moSL.GetByIndex(index)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Any failure, or a key that is not present, gives Nothing instead of throwing.
        ''' </summary>
        Public Function GetBySortKey(ByVal SortKey As Int32) As DepthItem
            Try
                GetBySortKey = moSL.Item(SortKey)
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Public ReadOnly Property Count() As Integer
            Get
                Return moSL.Count
            End Get
        End Property

        ''' <summary>
        ''' Yields DepthItem values in sort order, best price first.
        ''' </summary>
        Public Function GetEnumerator() As IEnumerator
            GetEnumerator = moSL.Values.GetEnumerator
        End Function

        Public Sub RemoveByIndex(ByVal index As Int32)
            moSL.RemoveAt(index)
        End Sub

        Public Sub RemoveBySortKey(ByVal SortKey As Int32)
            moSL.Remove(SortKey)
        End Sub

        Public Sub Clear()
            moSL.Clear()
        End Sub

        ''' <summary>
        ''' Writes a level count, then ticks/volume pairs from piStartIndex. The count always covers
        ''' the levels from index 0, so a reader must pass the same start index.
        ''' </summary>
        Friend Sub BuildMessageBytes(ByVal poWriter As BinaryWriter, ByVal penDepthLevels As DepthLevels, ByVal piMaxDepthLevels As Int32, Optional ByVal piStartIndex As Integer = 0)
            Dim iDepthLevels As Int32

            Select Case penDepthLevels
                Case DepthLevels.All
                    iDepthLevels = Me.Count
                Case DepthLevels.One
                    iDepthLevels = Math.Min(1, Me.Count)
                Case DepthLevels.Ten
                    iDepthLevels = Math.Min(10, Me.Count)
            End Select

            ' Example: DepthLevels.Ten with 25 levels and a cap of 5 gives Min(10,25)=10, then
            ' Min(10,5)=5. Any other DepthLevels value leaves the count at 0.
            iDepthLevels = Math.Min(iDepthLevels, piMaxDepthLevels)

            poWriter.Write(iDepthLevels)

            For ii As Int32 = piStartIndex To iDepthLevels - 1
                Dim oDepth As DepthItem = GetByIndex(ii)
                poWriter.Write(oDepth.Ticks)
                poWriter.Write(oDepth.Volume)
            Next
        End Sub

        ''' <summary>
        ''' Mirrors BuildMessageBytes: it reads the count, then count minus piStartIndex pairs. The
        ''' same start index the writer used must be passed here.
        ''' </summary>
        Friend Sub ParseMessageBytes(ByVal poReader As BinaryReader, Optional ByVal piStartIndex As Integer = 0)
            Dim iLevels As Int32 = poReader.ReadInt32
            For ii As Int32 = piStartIndex To iLevels - 1
                Dim iTicks As Int32 = poReader.ReadInt32
                Dim iVolume As Int32 = poReader.ReadInt32
                ' Parsed levels use their ticks as the sort key, so two levels with the same price
                ' make AddImp throw.
                AddImp(iTicks, iVolume, iTicks)
            Next
        End Sub

        ''' <summary>
        ''' Appends an element named psName with a Count attribute and one Item child per level. The
        ''' caller's node must belong to a document, since OwnerDocument creates the nodes.
        ''' </summary>
        Public Sub BuildMessageXML(ByVal poNode As XmlNode, ByVal psName As String)

            Dim oItemsNode As XmlNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, psName, "")
            poNode.AppendChild(oItemsNode)

            XMLUtil.SaveAttribute(oItemsNode, "Count", moSL.Count.ToString)

            Dim oItemNode As XmlNode
            For Each oDepth As DepthItem In moSL.Values
                oItemNode = poNode.OwnerDocument.CreateNode(XmlNodeType.Element, "Item", "")
                oItemsNode.AppendChild(oItemNode)
                XMLUtil.SaveAttribute(oItemNode, "Ticks", oDepth.Ticks.ToString)
                XMLUtil.SaveAttribute(oItemNode, "Volume", oDepth.Volume.ToString)
            Next
        End Sub

        ''' <summary>
        ''' Reverses the default ordering by subtracting x from y. Example: keys 100, 102 and 101
        ''' sort as 102, 101, 100.
        ''' </summary>
        Private Class CompareBids : Implements System.Collections.IComparer
            Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
                Return CInt(y) - CInt(x)
            End Function
        End Class
    End Class

    ''' <summary>
    ''' Bid and offer ticks for one implied leg. The fields are public so UpdateImpliedLegItem can
    ''' edit an existing entry in place.
    ''' </summary>
    Public Class ImpliedLegItem
        Public BidTicks As Int32
        Public OfferTicks As Int32
        Friend Sub New(ByVal piBidTicks As Integer, ByVal piOfferTicks As Integer)
            BidTicks = piBidTicks
            OfferTicks = piOfferTicks
        End Sub
    End Class

#End Region


End Class
