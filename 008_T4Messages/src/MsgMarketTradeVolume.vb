' Carries a market's traded volume per Ticks value, one entry per distinct Ticks kept in ascending
' order in a SortedList, together with a Complete flag and a trade date. Updates are queued with
' an Increment flag, or as a clear marker, and FlushQueue applies them to a copy of moList before
' swapping it in, so a list already obtained from GetList or being serialized is not altered by a
' flush. The binary and XML forms both walk the sorted values, so entries come out lowest Ticks
' first.
Imports T4.Messages
Public Class MsgMarketTradeVolume
    Inherits MsgMarketBase

    Private Const mciMessageVersion As Short = 2

#Region " Construction/Init "
    Public Sub New()
        MyBase.New(MessageType.MarketTradeVolume, MessageCategory.Depth, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.MarketTradeVolume, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
    End Sub
#End Region

#Region " Personality "
    Public Class TradeVolume
        Public ReadOnly Ticks As Int32
        Public ReadOnly Volume As Int32
        Public ReadOnly Time As Date
        ''' <summary>
        ''' Used only while flushing queued updates; it is not serialized, so parsed entries and
        ''' merged results carry False.
        ''' </summary>
        Friend ReadOnly Increment As Boolean

        Friend Sub New(ByVal piTicks As Int32, ByVal piVolume As Int32, ByVal pdTime As Date)
            Ticks = piTicks
            Volume = piVolume
            Time = pdTime
            Increment = False
        End Sub

        Friend Sub New(ByVal piTicks As Int32, ByVal piVolume As Int32, ByVal pdTime As Date, ByVal pbIncrement As Boolean)
            Ticks = piTicks
            Volume = piVolume
            Time = pdTime
            Increment = pbIncrement
        End Sub


    End Class

    Public Complete As Boolean
    Public TradeDate As Date

    ''' <summary>
    ''' Keyed by each entry's own Ticks, which keeps one entry per Ticks value.
    ''' </summary>
    Private moList As SortedList(Of Integer, TradeVolume)
    Dim moQueue As New LockFreeQueue(Of TradeVolume)
#End Region

#Region " Serialization "

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMem As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oMem, System.Text.Encoding.UTF8)
        Dim oList As SortedList(Of Integer, TradeVolume) = moList

        ' Layout is the MarketID string, a Boolean Complete, an Int32 count, then per entry an
        ' Int32 Ticks, Int32 Volume and Int64 time ticks in ascending Ticks order, followed by an
        ' Int64 -2 and the TradeDate ticks.
        oWriter.Write(IfNull(MarketID, ""))
        oWriter.Write(Complete)
        oWriter.Write(oList.Count)

        For Each oItem As TradeVolume In oList.Values
            oWriter.Write(oItem.Ticks)
            oWriter.Write(oItem.Volume)
            oWriter.Write(oItem.Time.Ticks)
        Next

        oWriter.Write(Convert.ToInt64(-2))
        oWriter.Write(TradeDate.Ticks)

        Return oMem.ToArray
    End Function

    Protected Overrides Sub InitMessageData()
        moList = New SortedList(Of Integer, TradeVolume)
    End Sub

    ''' <summary>
    ''' Fills moList directly: this runs from the base constructor, before the moQueue initialiser.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMem As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oMem, System.Text.Encoding.UTF8)
        Dim oList As New SortedList(Of Integer, TradeVolume)
        Dim iCount As Integer

        MarketID = oReader.ReadString
        Complete = oReader.ReadBoolean
        iCount = oReader.ReadInt32

        For i As Integer = 0 To iCount - 1
            Dim oItem As New TradeVolume(oReader.ReadInt32, oReader.ReadInt32, New Date(oReader.ReadInt64))
            ' Indexer assignment means a repeated Ticks in the data keeps the last entry read
            ' instead of throwing.
            oList(oItem.Ticks) = oItem
        Next

        ' Skips the Int64 written as -2 without checking its value.
        oReader.ReadInt64()
        TradeDate = New Date(oReader.ReadInt64)

        moList = oList
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New System.Xml.XmlDocument
        Dim oElem As System.Xml.XmlNode
        Dim oList As SortedList(Of Integer, TradeVolume) = moList

        oElem = oDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oElem)


        XMLUtil.SaveAttribute(oElem, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oElem, "MarketIdent", MarketIdent)
        XMLUtil.SaveAttribute(oElem, "Complete", Complete.ToString)
        XMLUtil.SaveAttribute(oElem, "TradeDate", TradeDate.ToString)

        XMLUtil.SaveAttribute(oElem, "Count", oList.Count.ToString)

        For Each oItem As TradeVolume In oList.Values
            Dim oChild As System.Xml.XmlNode
            oChild = oDoc.CreateNode(Xml.XmlNodeType.Element, "Item", "")
            oElem.AppendChild(oChild)
            XMLUtil.SaveAttribute(oChild, "Ticks", oItem.Ticks.ToString)
            XMLUtil.SaveAttribute(oChild, "Volume", oItem.Volume.ToString)
            XMLUtil.SaveAttribute(oChild, "Time", oItem.Time.ToString)
        Next

        Return oElem.OuterXml
    End Function
#End Region

    Public Sub QueueUpdateTrade(ByVal piTicks As Int32, ByVal piVolume As Int32, pdTime As Date, pbIncrement As Boolean)
        moQueue.Enqueue(New TradeVolume(piTicks, piVolume, pdTime, pbIncrement))
    End Sub

    Public Function FlushQueue() As Boolean
        Dim oList As IEnumerable(Of TradeVolume) = moQueue.DequeueAll

        If Not oList Is Nothing Then
            Dim oTemp As SortedList(Of Integer, TradeVolume) = moList
            Dim oNew As SortedList(Of Integer, TradeVolume)

            oNew = New SortedList(Of Integer, TradeVolume)
            ' Copying with Add cannot hit a duplicate key because keys in the old SortedList are
            ' already unique.
            For Each oItem In oTemp.Values
                oNew.Add(oItem.Ticks, oItem)
            Next

            For Each oItem In oList
                ' The QueueClear marker empties the copy, so only updates queued after it remain.
                If oItem.Ticks = 0 AndAlso oItem.Volume = 0 AndAlso oItem.Time.Ticks = 0 Then
                    oNew.Clear()
                Else
                    ' Increment adds to an existing entry: (100, 10) followed by an increment of
                    ' (100, 5) becomes (100, 15) with the new time; with no entry at 100 the item
                    ' is added as it is.
                    If oItem.Increment Then
                        Dim oValues As TradeVolume = Nothing
                        oNew.TryGetValue(oItem.Ticks, oValues)
                        If Not oValues Is Nothing Then
                            oNew(oItem.Ticks) = New TradeVolume(oItem.Ticks, oValues.Volume + oItem.Volume, oItem.Time)
                        Else
                            oNew.Add(oItem.Ticks, oItem)
                        End If
                    Else
                        ' Without Increment the queued item replaces or creates the entry, so
                        ' (100, 10) followed by (100, 5) leaves (100, 5).
                        Dim oValues As TradeVolume = Nothing
                        oNew.TryGetValue(oItem.Ticks, oValues)
                        If Not oValues Is Nothing Then
                            oNew(oItem.Ticks) = oItem
                        Else
                            oNew.Add(oItem.Ticks, oItem)
                        End If
                    End If
                End If
            Next

            ' The finished copy is published in one assignment.
            moList = oNew

            Unprepared()
            Return True
        End If

        Return False
    End Function

    Public Sub QueueClear()
        moQueue.Enqueue(New TradeVolume(0, 0, New Date(0)))
    End Sub

    ''' <summary>
    ''' Returns the live reference; flushes replace it rather than change it.
    ''' </summary>
    Public Function GetList() As SortedList(Of Integer, TradeVolume)
        Return moList
    End Function


End Class
