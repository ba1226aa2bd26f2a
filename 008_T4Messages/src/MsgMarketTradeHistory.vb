' Carries a market's recent trades, each a Ticks value, volume and time, plus a trade date.
' Writers queue trades or a clear marker on moQueue, and FlushQueue drains it into a new list,
' newest first and kept to at most 100 entries, that replaces moList, so a list already handed out
' by GetList or being serialized is not changed in place by a flush. BuildMessageBytes and
' ParseMessageBytes share one binary layout, and BuildMessageXML renders the same list.
Imports T4.Messages
Public Class MsgMarketTradeHistory
    Inherits MsgMarketBase

    Private Const mciMessageVersion As Short = 2

#Region " Construction/Init "
    Public Sub New()
        MyBase.New(MessageType.MarketTradeHistory, MessageCategory.Depth, mciMessageVersion)
    End Sub
    Public Sub New(ByVal piMessageVersion As Int16, ByVal pbData() As Byte)
        MyBase.New(MessageType.MarketTradeHistory, MessageCategory.Depth, piMessageVersion, mciMessageVersion, pbData)
    End Sub
#End Region

#Region " Personality "
    ''' <summary>
    ''' Fields are read-only, so a merge in FlushQueue creates a new TradeHistory rather than
    ''' changing an existing one.
    ''' </summary>
    Public Class TradeHistory
        Public ReadOnly Ticks As Int32
        Public ReadOnly Volume As Int32
        Public ReadOnly Time As Date

        Friend Sub New(ByVal piTicks As Int32, ByVal piVolume As Int32, ByVal pdTime As Date)
            Ticks = piTicks
            Volume = piVolume
            Time = pdTime
        End Sub

    End Class

    Public TradeDate As Date
    Private moList As List(Of TradeHistory)
    ''' <summary>
    ''' Pending updates from QueueUpdateTrade and QueueClear, applied in queue order by FlushQueue.
    ''' </summary>
    Dim moQueue As New LockFreeQueue(Of TradeHistory)
#End Region

#Region " Serialization "

    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim oMem As New IO.MemoryStream
        Dim oWriter As New IO.BinaryWriter(oMem, System.Text.Encoding.UTF8)
        ' A local reference keeps one list for the whole write even if FlushQueue swaps moList
        ' meanwhile.
        Dim oList As List(Of TradeHistory) = moList

        ' Layout is MarketID as a length-prefixed string (empty when Nothing), an Int32 count, per
        ' trade an Int32 Ticks, Int32 Volume and Int64 time ticks, then an Int64 -2 and the
        ' TradeDate ticks.
        oWriter.Write(IfNull(MarketID, ""))
        oWriter.Write(oList.Count)

        Dim oItem As TradeHistory
        For i As Integer = 0 To oList.Count - 1
            oItem = oList(i)
            oWriter.Write(oItem.Ticks)
            oWriter.Write(oItem.Volume)
            oWriter.Write(oItem.Time.Ticks)
        Next

        oWriter.Write(Convert.ToInt64(-2))
        oWriter.Write(TradeDate.Ticks)

        Return oMem.ToArray
    End Function

    Protected Overrides Sub InitMessageData()
        moList = New List(Of TradeHistory)
    End Sub

    ''' <summary>
    ''' Fills moList directly: this runs from the base constructor, before the moQueue initialiser.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim oMem As New IO.MemoryStream(pbData)
        Dim oReader As New IO.BinaryReader(oMem, System.Text.Encoding.UTF8)
        Dim oList As New List(Of TradeHistory)
        Dim iCount As Integer

        MarketID = oReader.ReadString
        iCount = oReader.ReadInt32

        For i As Integer = 0 To iCount - 1
            oList.Add(New TradeHistory(oReader.ReadInt32, oReader.ReadInt32, New Date(oReader.ReadInt64)))
        Next

        ' Skips the Int64 written as -2 without checking its value.
        oReader.ReadInt64()
        TradeDate = New Date(oReader.ReadInt64)

        moList = oList
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim oDoc As New System.Xml.XmlDocument
        Dim oElem As System.Xml.XmlNode
        Dim oList As List(Of TradeHistory) = moList

        oElem = oDoc.CreateNode(Xml.XmlNodeType.Element, Me.MessageType.ToString, "")
        oDoc.AppendChild(oElem)


        XMLUtil.SaveAttribute(oElem, "MarketID", MarketID)
        XMLUtil.SaveAttribute(oElem, "MarketIdent", MarketIdent)
        XMLUtil.SaveAttribute(oElem, "TradeDate", TradeDate.ToString)

        XMLUtil.SaveAttribute(oElem, "Count", oList.Count.ToString)

        For Each oItem As TradeHistory In oList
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

    Public Sub QueueUpdateTrade(ByVal piTicks As Int32, ByVal piVolume As Int32, pdTime As Date)
        moQueue.Enqueue(New TradeHistory(piTicks, piVolume, pdTime))
    End Sub

    Public Function FlushQueue() As Boolean
        Dim oList As IEnumerable(Of TradeHistory) = moQueue.DequeueAll

        If Not oList Is Nothing Then
            ' The current list is copied, never edited, so the single swap below is the only
            ' change other readers can observe.
            Dim oTemp As List(Of TradeHistory) = moList
            Dim oNew As List(Of TradeHistory)

            oNew = New List(Of TradeHistory)
            For Each oItem In oTemp
                oNew.Add(oItem)
            Next

            For Each oItem In oList
                ' An all-zero item is the QueueClear marker and empties the list at that point in
                ' the queue, so trades queued after it survive.
                If oItem.Ticks = 0 AndAlso oItem.Volume = 0 AndAlso oItem.Time.Ticks = 0 Then
                    oNew.Clear()
                Else
                    ' A trade at the same Ticks as the newest entry merges into it: a head of
                    ' (105, 3) plus (105, 2) becomes (105, 5) with the later time; any other Ticks
                    ' is inserted at the front, and the oldest entry drops once the count passes
                    ' 100.
                    If oNew.Count > 0 AndAlso oNew(0).Ticks = oItem.Ticks Then
                        oNew(0) = New TradeHistory(oItem.Ticks, oNew(0).Volume + oItem.Volume, oItem.Time)
                        Continue For
                    End If

                    oNew.Insert(0, oItem)
                    If oNew.Count > 100 Then
                        oNew.RemoveAt(oNew.Count - 1)
                    End If
                End If
            Next

            moList = oNew

            Unprepared()
            Return True
        End If

        ' DequeueAll gave Nothing, so the list is left as it was.
        Return False
    End Function

    Public Sub QueueClear()
        moQueue.Enqueue(New TradeHistory(0, 0, New Date(0)))
    End Sub

    ''' <summary>
    ''' Returns the live reference; later flushes replace it rather than modify it.
    ''' </summary>
    Public Function GetList() As List(Of TradeHistory)
        Return moList
    End Function


End Class
