' Submits a batch of orders to one market: a tag, the market ID, a list of order requests and a
' time stamp. Requests are immutable Order records in a private ArrayList that Add and
' ParseMessageBytes fill and that Item, Count and GetEnumerator read. The binary layout written by
' BuildMessageBytes has no field names, so ParseMessageBytes must read it back in exactly the same
' sequence.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgDUMMYOrderSubmit
    Inherits Message

    ' Order Submit message
    ' Submits orders to a market

    ' Determines message version - only used when message is received.
    ' The message version used when sending is always the current version.
    Private Const mciMessageVersion As Short = 1

    ' **************************************************************************
    ' PROPERTIES
    ' **************************************************************************

    ' Overall tag.
    Public Tag As String

    ' Identifies market/security
    Public MarketID As String

    ''' <summary>
    ''' Immutable request record; BuySell is a plain Integer, so nothing in this class limits it to
    ''' particular values.
    ''' </summary>
    Public Class Order
        ' Buy/Sell
        Public ReadOnly BuySell As Integer

        ' Order volume
        Public ReadOnly Volume As Integer

        ' Order price, expressed in ticks
        Public ReadOnly Ticks As Integer

        ' Fill And Kill / Day
        Public ReadOnly TimeType As TimeType

        Public Sub New(ByVal piBuySell As Integer, ByVal piVolume As Integer, ByVal piTicks As Integer, ByVal penTimeType As TimeType)
            Me.BuySell = piBuySell
            Volume = piVolume
            Ticks = piTicks
            ' The Me qualifier names the field rather than the TimeType type that shares its name.
            Me.TimeType = penTimeType
        End Sub
    End Class

    ' Collection of orders submitted
    Private moCol As ArrayList

    ' Market time, in ticks
    Public Time As Long

    ' **************************************************************************
    ' CONSTRUCTORS
    ' **************************************************************************

    Public Sub New()
        MyBase.New(MessageType.DUMMYOrderSubmit, MessageCategory.Order, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.DUMMYOrderSubmit, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Resets to empty strings, an empty list and the current local time as DateTime ticks.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Tag = ""
        MarketID = ""
        moCol = New ArrayList()
        Time = Now.Ticks
    End Sub

    ''' <summary>
    ''' Layout: Tag and MarketID as length-prefixed UTF-8 strings, an Int32 count, then four Int32
    ''' values per order (BuySell, Volume, Ticks, TimeType), then Time as Int64. With empty strings
    ''' and two orders this is 1+1+4+2×16+8 = 46 bytes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim mso As MemoryStream = New MemoryStream()
        Dim bw As BinaryWriter = New BinaryWriter(mso, Encoding.UTF8)
        Dim i As Integer

        ' The strings pass through IfNull with an empty fallback because
        ' BinaryWriter.Write(String) throws ArgumentNullException on Nothing.
        bw.Write(IfNull(Tag, ""))
        bw.Write(IfNull(MarketID, ""))

        bw.Write(moCol.Count)
        For i = 0 To moCol.Count - 1
            With Me(i)
                bw.Write(.BuySell)
                bw.Write(.Volume)
                bw.Write(.Ticks)
                ' TimeType travels as its underlying Int32, so changing that enum's member values
                ' alters the meaning of orders already encoded.
                bw.Write(CInt(.TimeType))
            End With
        Next

        bw.Write(Time)

        Return (mso.ToArray)
    End Function

    ''' <summary>
    ''' Truncated data makes BinaryReader throw EndOfStreamException partway through, after some
    ''' fields have already been replaced.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim mso As MemoryStream = New MemoryStream(pbData)
        Dim br As BinaryReader = New BinaryReader(mso, Encoding.UTF8)

        Dim liBuySell As Integer
        Dim liVolume As Integer
        Dim liTicks As Integer
        Dim lenTimeType As TimeType

        Dim i, lNum As Integer

        Tag = br.ReadString
        MarketID = br.ReadString

        moCol = New ArrayList
        lNum = br.ReadInt32
        ' A count of zero or less skips the loop and reads Time next.
        For i = 0 To lNum - 1
            liBuySell = br.ReadInt32
            liVolume = br.ReadInt32
            liTicks = br.ReadInt32
            ' CType accepts any Int32 here, including values that match no named TimeType member.
            lenTimeType = CType(br.ReadInt32, TimeType)
            moCol.Add(New Order(liBuySell, liVolume, liTicks, lenTimeType))
        Next

        Time = br.ReadInt64
    End Sub

    Protected Overrides Function BuildMessageXML() As String
        Dim lxml As XmlDocument = New XmlDocument
        Dim lxmlTop As XmlNode
        Dim lxmlSub As XmlNode
        Dim i As Integer

        lxmlTop = lxml.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        lxml.AppendChild(lxmlTop)

        XMLUtil.SaveAttribute(lxmlTop, "Tag", Tag)
        XMLUtil.SaveAttribute(lxmlTop, "MarketID", MarketID)
        XMLUtil.SaveAttribute(lxmlTop, "Time", Time.ToString)
        XMLUtil.SaveAttribute(lxmlTop, "Count", moCol.Count.ToString)

        For i = 0 To moCol.Count - 1
            With Me(i)
                lxmlSub = lxml.CreateNode(XmlNodeType.Element, "Order", "")
                lxmlTop.AppendChild(lxmlSub)
                XMLUtil.SaveAttribute(lxmlSub, "BuySell", .BuySell.ToString)
                XMLUtil.SaveAttribute(lxmlSub, "Volume", .Volume.ToString)
                XMLUtil.SaveAttribute(lxmlSub, "Ticks", .Ticks.ToString)
                XMLUtil.SaveAttribute(lxmlSub, "TimeType", .TimeType.ToString)
           End With
        Next

        Return (lxmlTop.OuterXml)
    End Function

    ''' <summary>
    ''' Appends in call order, which is also the order Item indexes and the order BuildMessageBytes
    ''' writes.
    ''' </summary>
    Public Sub Add(ByVal piBuySell As Integer, ByVal piVolume As Integer, ByVal piTicks As Integer, ByVal penTimeType As TimeType)
        moCol.Add(New Order(piBuySell, piVolume, piTicks, penTimeType))
    End Sub

    ''' <summary>
    ''' The index is zero-based; an index outside 0 to Count-1 makes the ArrayList throw
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As Order
        Get
            Return CType(moCol(index), Order)
        End Get
    End Property

    Public ReadOnly Property Count() As Integer
        Get
            Return moCol.Count
        End Get
    End Property

    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return moCol.GetEnumerator
    End Function
End Class
