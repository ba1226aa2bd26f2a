''' <summary>
''' Holds one market's depth book, last-trade figures and market mode, and converts them to and from
''' a binary payload and an XML view. BuildMessageBytesImp copies a capped number of lines from each
''' of the four line lists. It turns every price except the spread trade price into an offset from
''' that price divided by Numerator, and picks one integer width for prices and one for volumes. It
''' writes fields in a fixed order that ParseMessageBytes reads back, restoring absolute prices, so
''' the two must change together. The nested types carry the state, and DepthData caches its best
''' lines on first read.
''' </summary>
Public Class MsgMarketDepth2
    Inherits MsgMarketBase

    ''' <summary>
    ''' Current payload version given to the base class; the byte-array constructor passes it
    ''' together with the version the data arrived with.
    ''' </summary>
    Private Const mciMessageVersion As Short = 4 ' 23 Aug 2012
    ' 1 -        Original
    ' 2 - 13Jun12 Added sequence number
    ' 3 - 14Aug12 Added mode
    ' 4 - 23Aug12 Added flags

#Region " Public members "

    ''' <summary>
    ''' Divisor for every relative price in the payload; it is read back before any line so that
    ''' ReadDepthLine can scale prices up again.
    ''' </summary>
    Public Numerator As Integer
    ''' <summary>
    ''' Cap on how many lines of each list BuildMessageBytes sends; its numeric value is used
    ''' directly as a line count.
    ''' </summary>
    Public DepthLevels As DepthLevels
    Public ReadOnly Property ChangeLevel() As DepthLevels
        Get
            Return menChangeLevel
        End Get
    End Property
    Public ReadOnly Property ChangeBuffer() As DepthBuffer
        Get
            Return menChangeBuffer
        End Get
    End Property

    Public Sub SetChangeLevel(ByVal penValue As DepthLevels)
        menChangeLevel = penValue
    End Sub
    Public Sub SetChangeBuffer(ByVal penValue As DepthBuffer)
        menChangeBuffer = penValue
    End Sub
    Public Function GetDepth() As DepthData
        Return moDepth
    End Function
    Public Sub SetDepth(ByVal poDepth As DepthData)
        moDepth = poDepth
    End Sub
    Public Function GetTrade() As TradeData
        Return moTrade
    End Function
    Public Sub SetTrade(ByVal poTrade As TradeData)
        moTrade = poTrade
    End Sub
    Public Function GetMode() As ModeData
        Return moMode
    End Function
    Public Sub SetMode(ByVal poMode As ModeData)
        moMode = poMode
    End Sub

    ''' <summary>
    ''' Sent as its Int64 tick count and rebuilt with New Date(ticks), so the value comes back
    ''' exactly but its DateTimeKind does not.
    ''' </summary>
    Public Time As Date

#End Region

#Region " Private members "

    Private menChangeLevel As DepthLevels
    Private menChangeBuffer As DepthBuffer
    Private moDepth As DepthData
    Private moTrade As TradeData
    Private moMode As ModeData
#End Region

    ''' <summary>
    ''' DepthLevels keeps its zero value here, so BuildMessageBytes copies no lines until the caller
    ''' sets it.
    ''' </summary>
    Public Sub New()
        MyBase.New(MessageType.MarketDepth2, MessageCategory.Depth, mciMessageVersion)

        moDepth = New DepthData
        moTrade = New TradeData
        moMode = New ModeData
    End Sub
    ''' <summary>
    ''' Depth, trade and mode objects are not created here; ParseMessageBytes creates fresh ones
    ''' when it reads the payload.
    ''' </summary>
    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData() As Byte)
        MyBase.New(MessageType.MarketDepth2, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
    End Sub
    ''' <summary>
    ''' Starts with empty depth, trade and mode objects and a change level of zero; lines are added
    ''' to GetDepth's lists afterwards.
    ''' </summary>
    Public Sub New(ByVal piMarketIdent As Integer, ByVal piNumerator As Integer, ByVal penDepthLevels As DepthLevels)
        MyBase.New(MessageType.MarketDepth2, MessageCategory.Depth, mciMessageVersion)

        Me.MarketIdent = piMarketIdent
        Me.Numerator = piNumerator
        moDepth = New DepthData
        moTrade = New TradeData
        moMode = New ModeData
        Me.DepthLevels = penDepthLevels
        menChangeLevel = CType(0, DepthLevels)
    End Sub
    ''' <summary>
    ''' Turns a subscribe reject into a depth message with an empty book, all levels and
    ''' ChangeBuffer ModeAndLevels. Numerator 1 keeps relative prices unscaled, and the reject's
    ''' market, time and mode are carried across.
    ''' </summary>
    Public Sub New(ByVal poReject As MsgMarketDepthSubscribeReject)
        MyBase.New(MessageType.MarketDepth2, MessageCategory.Depth, mciMessageVersion)

        Me.MarketIdent = poReject.MarketIdent
        Me.MarketID = poReject.MarketID
        Me.Numerator = 1
        moDepth = New DepthData
        moTrade = New TradeData
        moMode = New ModeData
        Me.DepthLevels = DepthLevels.All
        menChangeLevel = CType(1, DepthLevels)
        menChangeBuffer = DepthBuffer.ModeAndLevels
        Me.Time = poReject.Time

        ' Mode is the only trade or mode value taken from the reject; all other trade figures stay
        ' at zero.
        moMode.Mode = poReject.Mode
    End Sub

    Protected Overrides Sub InitMessageData()
        ' Nothing to do
    End Sub

    ''' <summary>
    ''' Uses the stored DepthLevels, ChangeLevel and ChangeBuffer; the ToMessage overloads call the
    ''' same builder with other values.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Return BuildMessageBytesImp(Me.DepthLevels, Me.ChangeLevel, Me.ChangeBuffer)
    End Function
    ''' <summary>
    ''' Builds in two passes: first scaled copies of the trade and lines are made while the needed
    ''' integer widths are gathered, then everything is written so the widths can appear ahead of
    ''' the values. Any exception is traced with the XML view and rethrown.
    ''' </summary>
    Private Function BuildMessageBytesImp(ByVal penDepthLevels As DepthLevels, ByVal penChangeLevel As DepthLevels, ByVal penChangeBuffer As DepthBuffer) As Byte()
        Dim bRetVal() As Byte
        Dim bDepthData As Boolean
        Dim dtNow As Date
        Dim eIntSizeTimes As Message.IntSize
        Dim eIntSizeTradedVolumes As Message.IntSize
        Dim iImplied As Integer
        Dim iTicks As Integer
        Dim iVolume As Integer
        Dim oMS As System.IO.MemoryStream
        Dim oNewDepth As DepthData
        Dim oNewTrade As TradeData
        Dim oDepth As DepthData
        Dim oTrade As TradeData
        Dim oMode As ModeData
        Dim oLine As DepthLine
        Dim oBW As System.IO.BinaryWriter
        Dim iLoop As Integer
        Dim iRelativeTicksBase As Integer

        Try
            oMS = New System.IO.MemoryStream
            oBW = New System.IO.BinaryWriter(oMS, System.Text.Encoding.UTF8)

            oDepth = moDepth
            oTrade = moTrade
            oMode = moMode
            dtNow = Me.Time

            ' Scratch copies hold the relative, scaled values; moDepth and moTrade are left
            ' unchanged.
            oNewDepth = New DepthData
            oNewTrade = New TradeData

            '---------------------------------------------------------------------------
            eIntSizeTimes = Message.IntSize.Byte
            ' Both widths start at Message.IntSize.Byte and each value later written with a width
            ' is passed through Message.GetMaxIntSize with the running width. One width then
            ' serves every price and one every volume in the message.
            eIntSizeTradedVolumes = Message.IntSize.Byte

            iImplied = 0
            ' The spread trade price is the base for every other price and is itself sent as a
            ' plain Int32.
            iRelativeTicksBase = oTrade.LastTradeSpdTicks
            oNewTrade.LastTradeSpdTicks = oTrade.LastTradeSpdTicks
            oNewTrade.LastTradeSpdTotalVolume = oTrade.LastTradeSpdTotalVolume

            eIntSizeTradedVolumes = Message.GetMaxIntSize(oNewTrade.LastTradeSpdTotalVolume, eIntSizeTradedVolumes)

            oNewTrade.LastTradeSpdVolume = oTrade.LastTradeSpdVolume
            eIntSizeTradedVolumes = Message.GetMaxIntSize(oNewTrade.LastTradeSpdVolume, eIntSizeTradedVolumes)

            ' When the last trade matches the spread trade in price, total volume and volume, only
            ' the spread trade is sent; ParseMessageBytes then copies the spread values into the
            ' last-trade fields.
            If oTrade.LastTradeTicks = oTrade.LastTradeSpdTicks AndAlso _
               oTrade.LastTradeTotalVolume = oTrade.LastTradeSpdTotalVolume AndAlso _
               oTrade.LastTradeVolume = oTrade.LastTradeSpdVolume Then

                bDepthData = False
            Else
                bDepthData = True

                ' Example: base 10000, LastTradeTicks 10050, Numerator 25 gives (50) / 25 = 2, and
                ' the reader restores 2 * 25 + 10000 = 10050.
                oNewTrade.LastTradeTicks = CInt((oTrade.LastTradeTicks - iRelativeTicksBase) / Numerator)
                eIntSizeTimes = Message.GetMaxIntSize(oNewTrade.LastTradeTicks, eIntSizeTimes)

                oNewTrade.LastTradeTotalVolume = oTrade.LastTradeTotalVolume
                eIntSizeTradedVolumes = Message.GetMaxIntSize(oNewTrade.LastTradeTotalVolume, eIntSizeTradedVolumes)

                oNewTrade.LastTradeVolume = oTrade.LastTradeVolume
                eIntSizeTradedVolumes = Message.GetMaxIntSize(oNewTrade.LastTradeVolume, eIntSizeTradedVolumes)
            End If

            ' TotalTradedVolume is later written as a full Int32, so it does not affect the volume
            ' width.
            oNewTrade.TotalTradedVolume = oTrade.TotalTradedVolume
            oNewTrade.DueToSpread = oTrade.DueToSpread
            oNewTrade.AtBidOrOffer = oTrade.AtBidOrOffer

            ' At most CInt(penDepthLevels) lines are taken from each list, always from index 0.
            ' Division is done in Double and CInt rounds to the nearest whole number, halves to
            ' even. Base 10000, Numerator 25, ticks 10030 gives 1.2, sent as 1 and read back as
            ' 10025.
            For iLoop = 0 To Math.Min(oDepth.Bids.Count, CInt(penDepthLevels)) - 1
                oLine = oDepth.Bids.Item(iLoop)

                iTicks = CInt((oLine.Ticks - iRelativeTicksBase) / Numerator)
                eIntSizeTimes = Message.GetMaxIntSize(iTicks, eIntSizeTimes)

                iVolume = oLine.Volume
                eIntSizeTradedVolumes = Message.GetMaxIntSize(iVolume, eIntSizeTradedVolumes)

                oNewDepth.Bids.Add(New DepthLine(iTicks, iVolume))
            Next
            For iLoop = 0 To Math.Min(oDepth.Offers.Count, CInt(penDepthLevels)) - 1
                oLine = oDepth.Offers.Item(iLoop)

                iTicks = CInt((oLine.Ticks - iRelativeTicksBase) / Numerator)
                eIntSizeTimes = Message.GetMaxIntSize(iTicks, eIntSizeTimes)

                iVolume = oLine.Volume
                eIntSizeTradedVolumes = Message.GetMaxIntSize(iVolume, eIntSizeTradedVolumes)

                oNewDepth.Offers.Add(New DepthLine(iTicks, iVolume))
            Next
            ' iImplied becomes 1 when at least one implied bid line is copied.
            For iLoop = 0 To Math.Min(oDepth.ImpliedBids.Count, CInt(penDepthLevels)) - 1
                iImplied = 1
                oLine = oDepth.ImpliedBids.Item(iLoop)

                iTicks = CInt((oLine.Ticks - iRelativeTicksBase) / Numerator)
                eIntSizeTimes = Message.GetMaxIntSize(iTicks, eIntSizeTimes)

                iVolume = oLine.Volume
                eIntSizeTradedVolumes = Message.GetMaxIntSize(iVolume, eIntSizeTradedVolumes)

                oNewDepth.ImpliedBids.Add(New DepthLine(iTicks, iVolume))
            Next
            ' The implied-offer bit is added on top: 0 becomes 2 and 1 becomes 3. So 1 means bids
            ' only, 2 means offers only and 3 means both.
            For iLoop = 0 To Math.Min(oDepth.ImpliedOffers.Count, CInt(penDepthLevels)) - 1
                If iImplied = 1 Then
                    iImplied = 3
                ElseIf iImplied = 0 Then
                    iImplied = 2
                End If
                oLine = oDepth.ImpliedOffers.Item(iLoop)

                iTicks = CInt((oLine.Ticks - iRelativeTicksBase) / Numerator)
                eIntSizeTimes = Message.GetMaxIntSize(iTicks, eIntSizeTimes)

                iVolume = oLine.Volume
                eIntSizeTradedVolumes = Message.GetMaxIntSize(iVolume, eIntSizeTradedVolumes)

                oNewDepth.ImpliedOffers.Add(New DepthLine(iTicks, iVolume))
            Next

            '---------------------------------------------------------------------------
            oBW.Write(Me.MarketIdent)
            ' MarketIdent and Numerator are written as plain Int32 values, matching the two
            ' ReadInt32 calls that begin ParseMessageBytes.
            oBW.Write(Me.Numerator)

            '---------------------------------------------------------------------------
            Message.WriteInt(oBW, CInt(eIntSizeTimes), Message.IntSize.Byte)
            Message.WriteInt(oBW, CInt(eIntSizeTradedVolumes), Message.IntSize.Byte)

            ' Only Mode is sent; ModeData.Flags never appears in the payload.
            Message.WriteInt(oBW, CInt(oMode.Mode), Message.IntSize.Byte)
            oBW.Write(dtNow.Ticks)    ' Writes Time as Int64

            oBW.Write(oNewTrade.TotalTradedVolume)

            ' Implied and sequence marker
            oBW.Write(CLng(-2))

            ' Use the sum of modes.  That way, if send change at Top of Book, but then full update, a connection will only
            ' get the full (even though the const will show only top of book supported).  IE a connection must always accept
            ' a FULL book
            Message.WriteInt(oBW, penChangeBuffer, Message.IntSize.Byte)

            ' A change level of All is sent as Normal, so a parsed message shows Normal in that
            ' case.
            If penChangeLevel = DepthLevels.All Then
                Message.WriteInt(oBW, DepthLevels.Normal, Message.IntSize.Byte)
            Else
                Message.WriteInt(oBW, penChangeLevel, Message.IntSize.Byte)
            End If


            ' Written before any relative value because the reader needs it as the base for all
            ' later prices.
            oBW.Write(oNewTrade.LastTradeSpdTicks)
            Message.WriteInt(oBW, oNewTrade.LastTradeSpdTotalVolume, eIntSizeTradedVolumes)
            Message.WriteInt(oBW, oNewTrade.LastTradeSpdVolume, eIntSizeTradedVolumes)

            ' Flag telling the reader whether a separate last trade follows.
            Message.WriteBoolean(oBW, bDepthData)

            If bDepthData Then
                Message.WriteInt(oBW, oNewTrade.LastTradeTicks, eIntSizeTimes)
                Message.WriteInt(oBW, oNewTrade.LastTradeTotalVolume, eIntSizeTradedVolumes)
                Message.WriteInt(oBW, oNewTrade.LastTradeVolume, eIntSizeTradedVolumes)
            End If


            ' The best implied bid and offer go out ahead of the line lists when present, using
            ' the same widths as other lines.
            Message.WriteInt(oBW, iImplied, Message.IntSize.Byte)
            If iImplied = 1 OrElse iImplied = 3 Then
                oLine = oNewDepth.ImpliedBids.Item(0)
                Message.WriteInt(oBW, oLine.Ticks, eIntSizeTimes)
                Message.WriteInt(oBW, oLine.Volume, eIntSizeTradedVolumes)
            End If
            If iImplied = 2 OrElse iImplied = 3 Then
                oLine = oNewDepth.ImpliedOffers.Item(0)
                Message.WriteInt(oBW, oLine.Ticks, eIntSizeTimes)
                Message.WriteInt(oBW, oLine.Volume, eIntSizeTradedVolumes)
            End If

            ' Counts come from the capped copies, not from moDepth, and are written in byte size.
            Message.WriteInt(oBW, oNewDepth.Bids.Count, Message.IntSize.Byte)
            For iLoop = 0 To oNewDepth.Bids.Count - 1
                oLine = oNewDepth.Bids.Item(iLoop)
                Message.WriteInt(oBW, oLine.Ticks, eIntSizeTimes)
                Message.WriteInt(oBW, oLine.Volume, eIntSizeTradedVolumes)
            Next
            Message.WriteInt(oBW, oNewDepth.Offers.Count, Message.IntSize.Byte)
            For iLoop = 0 To oNewDepth.Offers.Count - 1
                oLine = oNewDepth.Offers.Item(iLoop)
                Message.WriteInt(oBW, oLine.Ticks, eIntSizeTimes)
                Message.WriteInt(oBW, oLine.Volume, eIntSizeTradedVolumes)
            Next

            ' Implied lines start at 1 because 0-th line is already written above
            Message.WriteInt(oBW, oNewDepth.ImpliedBids.Count, Message.IntSize.Byte)
            For iLoop = 1 To oNewDepth.ImpliedBids.Count - 1
                oLine = oNewDepth.ImpliedBids.Item(iLoop)
                Message.WriteInt(oBW, oLine.Ticks, eIntSizeTimes)
                Message.WriteInt(oBW, oLine.Volume, eIntSizeTradedVolumes)
            Next
            Message.WriteInt(oBW, oNewDepth.ImpliedOffers.Count, Message.IntSize.Byte)
            For iLoop = 1 To oNewDepth.ImpliedOffers.Count - 1
                oLine = oNewDepth.ImpliedOffers.Item(iLoop)
                Message.WriteInt(oBW, oLine.Ticks, eIntSizeTimes)
                Message.WriteInt(oBW, oLine.Volume, eIntSizeTradedVolumes)
            Next

            ' These trailing trade fields are not scaled.
            Message.WriteBoolean(oBW, oNewTrade.DueToSpread)
            Message.WriteInt(oBW, CInt(oNewTrade.AtBidOrOffer), Message.IntSize.Byte)

            ' ParseMessageBytes always assigns MarketID from this field, so with a nonzero
            ' MarketIdent the reader gets the empty string here.
            If Me.MarketIdent = 0 Then
                ' Send MarketID, just in case it's used for the setup name
                Message.WriteShortString(oBW, MarketID)
            Else
                Message.WriteShortString(oBW, "")
            End If


            bRetVal = oMS.ToArray
        Catch ex As Exception
            Dim sXML As String

            ' ToXML has its own Try so that a failure while describing the message cannot replace
            ' the original exception.
            Try
                sXML = ToXML()
            Catch ex2 As Exception
                sXML = "Error generating xml: " & ex2.ToString()
            End Try

            Trace.WriteLine("MsgMarketDepth2::ToMessage [" & MarketID & "] Error building message: " & vbCrLf & ex.ToString() & vbCrLf & "XML: " & sXML, "Error")
            Throw ex
        End Try

        Return bRetVal
    End Function

    ''' <summary>
    ''' Reads the layout of BuildMessageBytesImp and turns relative prices back into absolute
    ''' ones (value * Numerator + last spread trade price). The line cap is not on the wire, so
    ''' DepthLevels is set to take every line when the message is built again.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMS As New System.IO.MemoryStream(pbData)
        Dim oBR As New System.IO.BinaryReader(oMS, System.Text.Encoding.UTF8)
        Dim eIntSizeTimes As Message.IntSize
        Dim eIntSizeTradedVolumes As Message.IntSize
        Dim iRelativeTicksBase As Integer
        Dim iImplied As Integer
        Dim iCount As Integer
        Dim iLoop As Integer

        ' Fresh objects ensure lines from an earlier parse or constructor are not mixed into the
        ' lists being appended to.
        moDepth = New DepthData
        moTrade = New TradeData
        moMode = New ModeData
        Me.DepthLevels = DepthLevels.All

        ' Every read below must follow the writer's order and sizes exactly; one step out of place
        ' shifts all later fields.
        Me.MarketIdent = oBR.ReadInt32
        Me.Numerator = oBR.ReadInt32

        ' The widths come first so every later sized value can be read with the right size.
        eIntSizeTimes = CType(Message.ReadInt(oBR, Message.IntSize.Byte), Message.IntSize)
        eIntSizeTradedVolumes = CType(Message.ReadInt(oBR, Message.IntSize.Byte), Message.IntSize)

        ' Flags is not on the wire, so after parsing it stays 0 from the new ModeData.
        moMode.Mode = CType(Message.ReadInt(oBR, Message.IntSize.Byte), MarketMode)
        Me.Time = New Date(oBR.ReadInt64)

        ' Fixed Int32, matching oBW.Write of an Integer in the builder.
        moTrade.TotalTradedVolume = oBR.ReadInt32

        ' Implied and sequence marker
        oBR.ReadInt64()

        menChangeBuffer = CType(Message.ReadInt(oBR, Message.IntSize.Byte), DepthBuffer)
        ' A ChangeLevel of All cannot appear here, because the builder sends it as Normal.
        menChangeLevel = CType(Message.ReadInt(oBR, Message.IntSize.Byte), DepthLevels)

        ' This raw Int32 is both the stored spread trade price and the base for every relative
        ' price below.
        iRelativeTicksBase = oBR.ReadInt32
        moTrade.LastTradeSpdTicks = iRelativeTicksBase
        moTrade.LastTradeSpdTotalVolume = Message.ReadInt(oBR, eIntSizeTradedVolumes)
        moTrade.LastTradeSpdVolume = Message.ReadInt(oBR, eIntSizeTradedVolumes)

        ' False means the last trade is the spread trade.
        If Message.ReadBoolean(oBR) Then
            ' Example: value 2, Numerator 25, base 10000 gives 10050.
            moTrade.LastTradeTicks = Message.ReadInt(oBR, eIntSizeTimes) * Numerator + iRelativeTicksBase
            moTrade.LastTradeTotalVolume = Message.ReadInt(oBR, eIntSizeTradedVolumes)
            moTrade.LastTradeVolume = Message.ReadInt(oBR, eIntSizeTradedVolumes)
        Else
            moTrade.LastTradeTicks = moTrade.LastTradeSpdTicks
            moTrade.LastTradeTotalVolume = moTrade.LastTradeSpdTotalVolume
            moTrade.LastTradeVolume = moTrade.LastTradeSpdVolume
        End If

        ' The best implied lines come first; their lists below start at line 1.
        iImplied = Message.ReadInt(oBR, Message.IntSize.Byte)
        ' With 3 the bid line is read before the offer line, the order the builder writes them in.
        If iImplied = 1 OrElse iImplied = 3 Then
            moDepth.ImpliedBids.Add(ReadDepthLine(oBR, eIntSizeTimes, eIntSizeTradedVolumes, iRelativeTicksBase))
        End If
        If iImplied = 2 OrElse iImplied = 3 Then
            moDepth.ImpliedOffers.Add(ReadDepthLine(oBR, eIntSizeTimes, eIntSizeTradedVolumes, iRelativeTicksBase))
        End If

        ' Each list is preceded by its line count in byte size; bids come before offers.
        iCount = Message.ReadInt(oBR, Message.IntSize.Byte)
        For iLoop = 0 To iCount - 1
            moDepth.Bids.Add(ReadDepthLine(oBR, eIntSizeTimes, eIntSizeTradedVolumes, iRelativeTicksBase))
        Next
        iCount = Message.ReadInt(oBR, Message.IntSize.Byte)
        For iLoop = 0 To iCount - 1
            moDepth.Offers.Add(ReadDepthLine(oBR, eIntSizeTimes, eIntSizeTradedVolumes, iRelativeTicksBase))
        Next

        iCount = Message.ReadInt(oBR, Message.IntSize.Byte)
        For iLoop = 1 To iCount - 1
            moDepth.ImpliedBids.Add(ReadDepthLine(oBR, eIntSizeTimes, eIntSizeTradedVolumes, iRelativeTicksBase))
        Next
        iCount = Message.ReadInt(oBR, Message.IntSize.Byte)
        For iLoop = 1 To iCount - 1
            moDepth.ImpliedOffers.Add(ReadDepthLine(oBR, eIntSizeTimes, eIntSizeTradedVolumes, iRelativeTicksBase))
        Next

        moTrade.DueToSpread = Message.ReadBoolean(oBR)
        ' Stored as a byte and cast back to BuySell.
        moTrade.AtBidOrOffer = CType(Message.ReadInt(oBR, Message.IntSize.Byte), BuySell)

        Me.MarketID = Message.ReadShortString(oBR)
    End Sub
    ''' <summary>
    ''' Reads one line: a relative price in the price width, then a volume in the volume width.
    ''' </summary>
    Private Function ReadDepthLine(ByVal poReader As System.IO.BinaryReader, ByVal penIntSizeTimes As Message.IntSize, ByVal penIntSizeTradedVolumes As Message.IntSize, ByVal piRelativeTicksBase As Integer) As DepthLine
        ' Numerator must already be set, and the price must be read before the volume because both
        ' consume the stream in order.
        Dim iTicks As Integer = Message.ReadInt(poReader, penIntSizeTimes) * Numerator + piRelativeTicksBase

        Return New DepthLine(iTicks, Message.ReadInt(poReader, penIntSizeTradedVolumes))
    End Function

    ''' <summary>
    ''' Shows absolute values from moDepth and moTrade with every line, ignoring DepthLevels. It
    ''' also includes Flags, which the binary form does not carry.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim xmlDoc As New System.Xml.XmlDocument
        Dim xmlParent As System.Xml.XmlNode = xmlDoc.CreateNode(System.Xml.XmlNodeType.Element, Me.MessageType.ToString, "")

        xmlDoc.AppendChild(xmlParent)

        Dim oDepth As DepthData = moDepth
        Dim oTrade As TradeData = moTrade
        Dim oMode As ModeData = moMode

        XMLUtil.SaveAttribute(xmlParent, "MarketID", MarketID)
        XMLUtil.SaveAttribute(xmlParent, "MarketIdent", MarketIdent)
        XMLUtil.SaveAttribute(xmlParent, "Numerator", Numerator)
        XMLUtil.SaveAttribute(xmlParent, "DepthLevels", DepthLevels.ToString)
        ' Date.ToString uses the current culture, so this text varies between machines.
        XMLUtil.SaveAttribute(xmlParent, "Time", Time.ToString)
        XMLUtil.SaveAttribute(xmlParent, "Mode", oMode.Mode.ToString)
        XMLUtil.SaveAttribute(xmlParent, "Flags", oMode.Flags.ToString)
        XMLUtil.SaveAttribute(xmlParent, "TotalTradedVolume", oTrade.TotalTradedVolume.ToString)
        XMLUtil.SaveAttribute(xmlParent, "LastTradeTicks", oTrade.LastTradeTicks.ToString)
        XMLUtil.SaveAttribute(xmlParent, "LastTradeVolume", oTrade.LastTradeVolume.ToString)
        XMLUtil.SaveAttribute(xmlParent, "LastTradeTotalVolume", oTrade.LastTradeTotalVolume.ToString)
        XMLUtil.SaveAttribute(xmlParent, "ChangeLevel", ChangeLevel.ToString)
        XMLUtil.SaveAttribute(xmlParent, "ChangeBuffer", ChangeBuffer.ToString)
        XMLUtil.SaveAttribute(xmlParent, "LastTradeSpdTicks", oTrade.LastTradeSpdTicks.ToString)
        XMLUtil.SaveAttribute(xmlParent, "LastTradeSpdVolume", oTrade.LastTradeSpdVolume.ToString)
        XMLUtil.SaveAttribute(xmlParent, "LastTradeSpdTotalVolume", oTrade.LastTradeSpdTotalVolume.ToString)
        XMLUtil.SaveAttribute(xmlParent, "DueToSpread", oTrade.DueToSpread.ToString)
        XMLUtil.SaveAttribute(xmlParent, "AtBidOrOffer", oTrade.AtBidOrOffer.ToString)
        BuildDepthLineXML(xmlParent, "Bids", oDepth.Bids)
        BuildDepthLineXML(xmlParent, "Offers", oDepth.Offers)
        BuildDepthLineXML(xmlParent, "ImpliedBids", oDepth.ImpliedBids)
        BuildDepthLineXML(xmlParent, "ImpliedOffers", oDepth.ImpliedOffers)

        Return xmlParent.OuterXml
    End Function
    ''' <summary>
    ''' Adds one child element named psName with a Count attribute and one Item per line holding its
    ''' Ticks and Volume.
    ''' </summary>
    Private Sub BuildDepthLineXML(ByVal poNode As System.Xml.XmlNode, ByVal psName As String, ByVal poLines As List(Of DepthLine))
        Dim xmlDepth As System.Xml.XmlNode = poNode.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, psName, "")
        Dim xmlItem As System.Xml.XmlNode

        poNode.AppendChild(xmlDepth)
        XMLUtil.SaveAttribute(xmlDepth, "Count", poLines.Count.ToString)

        For Each oLine As DepthLine In poLines
            xmlItem = poNode.OwnerDocument.CreateNode(System.Xml.XmlNodeType.Element, "Item", "")
            xmlDepth.AppendChild(xmlItem)
            XMLUtil.SaveAttribute(xmlItem, "Ticks", oLine.Ticks.ToString)
            XMLUtil.SaveAttribute(xmlItem, "Volume", oLine.Volume.ToString)
        Next

    End Sub

    ''' <summary>
    ''' Builds with the given cap and change settings without storing them, so the fields used by
    ''' BuildMessageBytes stay as they were.
    ''' </summary>
    Public Function ToMessage(ByVal penDepthLevels As DepthLevels, ByVal penChangeLevel As DepthLevels, ByVal penChangeBuffer As DepthBuffer) As Message
        Return New Message(MessageType, MessageCategory, MessageVersion, mciMessageVersion, BuildMessageBytesImp(penDepthLevels, penChangeLevel, penChangeBuffer), False, False)
    End Function

    ''' <summary>
    ''' Only the line cap differs from BuildMessageBytes; the stored ChangeLevel and ChangeBuffer
    ''' are used.
    ''' </summary>
    Public Function ToMessage(ByVal penDepthLevels As DepthLevels) As Message
        Return New Message(MessageType, MessageCategory, MessageVersion, mciMessageVersion, BuildMessageBytesImp(penDepthLevels, Me.ChangeLevel, Me.ChangeBuffer), False, False)
    End Function

#Region " DepthData "

#Region " DepthLine "
    ' *************************************************************************
    ' DepthLine
    '
    ' *************************************************************************
    Public Class DepthLine
        ''' <summary>
        ''' Both fields are ReadOnly, so a line can be shared between lists and the best-line caches
        ''' without being altered.
        ''' </summary>
        Public ReadOnly Ticks As Integer
        Public ReadOnly Volume As Integer

        Public Sub New(ByVal piTicks As Integer, ByVal piVolume As Integer)
            Me.Ticks = piTicks
            Me.Volume = piVolume
        End Sub

        ''' <summary>
        ''' Returns False only when both price and volume match; passing Nothing throws
        ''' NullReferenceException.
        ''' </summary>
        Public Function IsDifferentFrom(ByVal poLine As DepthLine) As Boolean
            If poLine.Ticks = Ticks AndAlso _
               poLine.Volume = Volume Then

                Return False
            End If

            Return True
        End Function
        ''' <summary>
        ''' Note that a depth line with a blank Volume, but a valid price indicates a gap in the book for EDX
        ''' </summary>
        Public ReadOnly Property IsEmpty() As Boolean
            Get
                ' Volume 0 is also how the best-line properties mark a missing line, since they
                ' return DepthLine(0, 0).
                Return Volume = 0
            End Get
        End Property
    End Class
#End Region

#Region " Depth "
    ' *************************************************************************
    ' DepthData
    '
    ' *************************************************************************
    Public Class DepthData
        ''' <summary>
        ''' The list references are fixed but their contents are not; index 0 of each list is taken
        ''' as its best line.
        ''' </summary>
        Public ReadOnly Bids As New List(Of DepthLine)
        Public ReadOnly Offers As New List(Of DepthLine)
        Public ReadOnly ImpliedBids As New List(Of DepthLine)
        Public ReadOnly ImpliedOffers As New List(Of DepthLine)

        ''' <summary>
        ''' Each cache is filled on first read and only assigned in its getter. Lines added
        ''' afterwards do not change the cached result, so read the best lines only after the lists
        ''' are complete.
        ''' </summary>
        Private moBestRealBid As DepthLine = Nothing
        Private moBestRealOffer As DepthLine = Nothing
        Private moBestImpliedBid As DepthLine = Nothing
        Private moBestImpliedOffer As DepthLine = Nothing
        Private moBestRealAndImpliedBid As DepthLine = Nothing
        Private moBestRealAndImpliedOffer As DepthLine = Nothing

        ''' <summary>
        ''' Example: Depth with a limit of 5 copies up to five bids and five offers and leaves both
        ''' implied lists empty. Caches are not copied and are worked out again on the copy.
        ''' </summary>
        Public Function Copy(ByVal pbitInclude As IncludeInCopy, ByVal piMaxDepthLines As Integer) As DepthData
            Dim oCopy As New DepthData

            If pbitInclude.HasFlag(IncludeInCopy.Depth) Then
                CopyDepthLines(Bids, oCopy.Bids, piMaxDepthLines)
                CopyDepthLines(Offers, oCopy.Offers, piMaxDepthLines)
            End If
            If pbitInclude.HasFlag(IncludeInCopy.Implied) Then
                CopyDepthLines(ImpliedBids, oCopy.ImpliedBids, piMaxDepthLines)
                CopyDepthLines(ImpliedOffers, oCopy.ImpliedOffers, piMaxDepthLines)
            End If

            Return oCopy
        End Function
        Private Sub CopyDepthLines(ByVal poSrc As List(Of DepthLine), ByVal poDest As List(Of DepthLine), ByVal piMaxDepthLines As Integer)
            Dim oSrc As DepthLine = Nothing
            Dim iLoop As Integer

            ' A limit of zero or less makes the upper bound negative, so nothing is copied.
            For iLoop = 0 To Math.Min(piMaxDepthLines, poSrc.Count) - 1
                oSrc = poSrc.Item(iLoop)

                poDest.Add(New DepthLine(oSrc.Ticks, oSrc.Volume))
            Next

        End Sub

        ''' <summary>
        ''' An empty list yields a cached DepthLine(0, 0) rather than Nothing.
        ''' </summary>
        Public ReadOnly Property BestRealBid() As DepthLine
            Get
                If moBestRealBid Is Nothing Then
                    If Bids.Count > 0 Then
                        moBestRealBid = Bids(0)
                    Else
                        moBestRealBid = New DepthLine(0, 0)
                    End If
                End If
                Return moBestRealBid
            End Get
        End Property
        Public ReadOnly Property BestRealOffer() As DepthLine
            Get
                If moBestRealOffer Is Nothing Then
                    If Offers.Count > 0 Then
                        moBestRealOffer = Offers(0)
                    Else
                        moBestRealOffer = New DepthLine(0, 0)
                    End If
                End If
                Return moBestRealOffer
            End Get
        End Property
        Public ReadOnly Property BestImpliedBid() As DepthLine
            Get
                If moBestImpliedBid Is Nothing Then
                    If ImpliedBids.Count > 0 Then
                        moBestImpliedBid = ImpliedBids(0)
                    Else
                        moBestImpliedBid = New DepthLine(0, 0)
                    End If
                End If
                Return moBestImpliedBid
            End Get
        End Property
        Public ReadOnly Property BestImpliedOffer() As DepthLine
            Get
                If moBestImpliedOffer Is Nothing Then
                    If ImpliedOffers.Count > 0 Then
                        moBestImpliedOffer = ImpliedOffers(0)
                    Else
                        moBestImpliedOffer = New DepthLine(0, 0)
                    End If
                End If
                Return moBestImpliedOffer
            End Get
        End Property
        ''' <summary>
        ''' Uses the real and implied best lines, so reading it also fills those two caches.
        ''' </summary>
        Public ReadOnly Property BestRealAndImpliedBid() As DepthLine
            Get
                If moBestRealAndImpliedBid Is Nothing Then
                    moBestRealAndImpliedBid = GetBestRealAndImpliedBid()
                End If

                Return moBestRealAndImpliedBid
            End Get
        End Property
        Public ReadOnly Property BestRealAndImpliedOffer() As DepthLine
            Get
                If moBestRealAndImpliedOffer Is Nothing Then
                    moBestRealAndImpliedOffer = GetBestRealAndImpliedOffer()
                End If

                Return moBestRealAndImpliedOffer
            End Get
        End Property

        ''' <summary>
        ''' For bids the higher price wins, and a zero-volume side counts as absent.
        ''' </summary>
        Private Function GetBestRealAndImpliedBid() As DepthLine
            Dim oReal As DepthLine
            Dim oImplied As DepthLine

            oReal = Me.BestRealBid
            oImplied = Me.BestImpliedBid

            If oReal.Volume = 0 AndAlso oImplied.Volume = 0 Then
                Return New DepthLine(0, 0)
            End If

            If oImplied.Volume = 0 Then
                Return oReal
            End If

            If oReal.Volume = 0 Then
                Return oImplied
            End If

            If oImplied.Ticks > oReal.Ticks Then
                Return oImplied
            End If

            ' Equal prices merge: real 100 with volume 5 and implied 100 with volume 3 give 100
            ' with volume 8.
            If oImplied.Ticks = oReal.Ticks Then
                Return New DepthLine(oReal.Ticks, oImplied.Volume + oReal.Volume)
            End If

            Return oReal
        End Function
        ''' <summary>
        ''' Mirror of the bid rule, except that the lower price wins.
        ''' </summary>
        Private Function GetBestRealAndImpliedOffer() As DepthLine
            Dim oReal As DepthLine
            Dim oImplied As DepthLine

            oReal = Me.BestRealOffer
            oImplied = Me.BestImpliedOffer

            If oReal.Volume = 0 AndAlso oImplied.Volume = 0 Then
                Return New DepthLine(0, 0)
            End If

            If oImplied.Volume = 0 Then
                Return oReal
            End If

            If oReal.Volume = 0 Then
                Return oImplied
            End If

            If oImplied.Ticks < oReal.Ticks Then
                Return oImplied
            End If

            If oImplied.Ticks = oReal.Ticks Then
                Return New DepthLine(oReal.Ticks, oImplied.Volume + oReal.Volume)
            End If

            Return oReal
        End Function
    End Class
#End Region

#Region " Trade "
    ' *************************************************************************
    ' TradeData
    '
    ' *************************************************************************
    Public Class TradeData
        ''' <summary>
        ''' The spread-trade fields double as the price base and as the values that stand for the
        ''' last trade when the two are the same.
        ''' </summary>
        Public TotalTradedVolume As Integer
        Public LastTradeTicks As Integer
        Public LastTradeVolume As Integer
        Public LastTradeTotalVolume As Integer
        Public LastTradeSpdTicks As Integer
        Public LastTradeSpdVolume As Integer
        Public LastTradeSpdTotalVolume As Integer
        Public DueToSpread As Boolean
        Public AtBidOrOffer As BuySell

        ''' <summary>
        ''' Copies all nine fields; none of them is a reference type.
        ''' </summary>
        Public Function Copy() As TradeData
            Dim oCopy As New TradeData

            oCopy.TotalTradedVolume = Me.TotalTradedVolume
            oCopy.LastTradeTicks = Me.LastTradeTicks
            oCopy.LastTradeVolume = Me.LastTradeVolume
            oCopy.LastTradeTotalVolume = Me.LastTradeTotalVolume
            oCopy.LastTradeSpdTicks = Me.LastTradeSpdTicks
            oCopy.LastTradeSpdVolume = Me.LastTradeSpdVolume
            oCopy.LastTradeSpdTotalVolume = Me.LastTradeSpdTotalVolume
            oCopy.DueToSpread = Me.DueToSpread
            oCopy.AtBidOrOffer = Me.AtBidOrOffer

            Return oCopy
        End Function

    End Class
#End Region

#Region " ModeData "
    ' *************************************************************************
    ' ModeData
    '
    ' *************************************************************************
    Public Class ModeData
        ''' <summary>
        ''' Mode is sent as one byte; Flags is kept only in memory and in XML.
        ''' </summary>
        Public Mode As MarketMode
        Public Flags As Int32

        Public Function Copy() As ModeData
            Dim oCopy As New ModeData

            oCopy.Mode = Me.Mode
            oCopy.Flags = Me.Flags

            Return oCopy
        End Function

    End Class
#End Region

    ''' <summary>
    ''' DepthAndImplied equals Depth Or Implied, and Copy tests each bit separately with HasFlag.
    ''' </summary>
    <Flags()>
    Public Enum IncludeInCopy
        None = 0
        Depth = 1
        Implied = 2
        DepthAndImplied = 3
    End Enum

#End Region

End Class
