' Reports the outcome of a batch of orders for one market: a tag, the market ID, the requested
' action, a list of per-order results and a time stamp. Results are immutable Order records in a
' private ArrayList that only Add, ParseMessageBytes and InitMessageData change, and that Item,
' Count and GetEnumerator read. The binary form carries no field names, so ParseMessageBytes must
' read fields in exactly the sequence BuildMessageBytes writes them.
Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgDUMMYOrderStatus
    Inherits Message

    ' Order Status message
    ' Reports the outcome of orders in a market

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

    ' Submit/Revise/Pull
    Public Enum ActionType
        ''' <summary>
        ''' Encoded as the underlying Int32 (Submit 0, Revise 1, Pull 2), so reordering or inserting
        ''' members changes how existing byte streams decode.
        ''' </summary>
        Submit
        Revise
        Pull
    End Enum
    Public Action As ActionType

    ''' <summary>
    ''' Every field is set once in the constructor, whose parameters follow the same sequence
    ''' BuildMessageBytes writes them in.
    ''' </summary>
    Public Class Order
        ' ID of a previously submitted order
        Public ReadOnly OrderID As Long

        ' Order outcome: success=true, failure=false
        Public ReadOnly Success As Boolean

        ' Order volume (for success report)
        Public ReadOnly Volume As Integer

        ' Claim ticks of order (for success report)
        Public ReadOnly Ticks As Integer

        ' Failure reason (for failure report)
        Public ReadOnly Reason As String

        Public Sub New(ByVal plOrderID As Long, ByVal pbSuccess As Boolean, ByVal piVolume As Integer, ByVal piTicks As Integer, ByVal psReason As String)
            OrderID = plOrderID
            Success = pbSuccess
            Volume = piVolume
            Ticks = piTicks
            Reason = psReason
        End Sub
    End Class

    ' Collection of orders returned
    Private moCol As ArrayList

    ' Market time, in ticks
    Public Time As Long

    ' **************************************************************************
    ' CONSTRUCTORS
    ' **************************************************************************

    Public Sub New()
        MyBase.New(MessageType.DUMMYOrderStatus, MessageCategory.Order, mciMessageVersion)
    End Sub

    Public Sub New(ByVal piMessageVersion As Short, ByVal pbData As Byte())
        MyBase.New(MessageType.DUMMYOrderStatus, MessageCategory.Order, piMessageVersion, mciMessageVersion, pbData, True, False)
    End Sub

    ''' <summary>
    ''' Gives empty strings rather than Nothing, an empty list, and Time from the local clock as
    ''' DateTime ticks (100-nanosecond units). Action is not set here, so on a new object it keeps
    ''' Submit, the enum's zero value.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        Tag = ""
        MarketID = ""
        moCol = New ArrayList()
        Time = Now.Ticks
    End Sub

    ''' <summary>
    ''' Layout: Tag and MarketID as length-prefixed UTF-8 strings, Action and the order count as
    ''' Int32, then per order an Int64 ID, a one-byte Boolean, two Int32 values and a
    ''' length-prefixed reason, then Time as Int64. With empty strings and one order with an empty
    ''' reason this is 1+1+4+4+(8+1+4+4+1)+8 = 36 bytes.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim mso As MemoryStream = New MemoryStream()
        Dim bw As BinaryWriter = New BinaryWriter(mso, Encoding.UTF8)
        Dim i As Integer

        ' BinaryWriter.Write(String) throws on Nothing, which is why each string goes through
        ' IfNull with an empty fallback first.
        bw.Write(IfNull(Tag, ""))
        bw.Write(IfNull(MarketID, ""))

        bw.Write(CInt(Action))

        bw.Write(moCol.Count)
        For i = 0 To moCol.Count - 1
            With Me(i)
                bw.Write(.OrderID)
                bw.Write(.Success)
                bw.Write(.Volume)
                bw.Write(.Ticks)
                bw.Write(IfNull(.Reason, ""))
            End With
        Next

        bw.Write(Time)

        Return (mso.ToArray)
    End Function

    ''' <summary>
    ''' If the data ends early, BinaryReader throws EndOfStreamException, and any fields already
    ''' read keep their new values.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData As Byte())
        Dim mso As MemoryStream = New MemoryStream(pbData)
        Dim br As BinaryReader = New BinaryReader(mso, Encoding.UTF8)

        Dim liOrderID As Long
        Dim lbSuccess As Boolean
        Dim liVolume As Integer
        Dim liTicks As Integer
        Dim lsReason As String

        Dim i, j As Integer

        Tag = br.ReadString
        MarketID = br.ReadString

        ' CType does not check the range, so an Int32 outside 0 to 2 is stored as an unnamed
        ' ActionType value rather than rejected.
        Action = CType(br.ReadInt32, ActionType)

        moCol = New ArrayList
        j = br.ReadInt32
        For i = 0 To j - 1
            liOrderID = br.ReadInt64
            lbSuccess = br.ReadBoolean
            liVolume = br.ReadInt32
            liTicks = br.ReadInt32
            lsReason = br.ReadString
            moCol.Add(New Order(liOrderID, lbSuccess, liVolume, liTicks, lsReason))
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
                XMLUtil.SaveAttribute(lxmlSub, "OrderID", .OrderID.ToString)
                XMLUtil.SaveAttribute(lxmlSub, "Success", .Success.ToString)
                XMLUtil.SaveAttribute(lxmlSub, "Volume", .Volume.ToString)
                XMLUtil.SaveAttribute(lxmlSub, "Ticks", .Ticks.ToString)
                XMLUtil.SaveAttribute(lxmlSub, "Reason", .Reason)
            End With
        Next

        Return (lxmlTop.OuterXml)
    End Function

    Public Sub Add(ByVal plOrderID As Long, ByVal pbSuccess As Boolean, ByVal piVolume As Integer, ByVal piTicks As Integer, ByVal psReason As String)
        moCol.Add(New Order(plOrderID, pbSuccess, piVolume, piTicks, psReason))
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

    ''' <summary>
    ''' Lets For Each walk the results; items come back typed as Object and must be cast to Order.
    ''' </summary>
    Public Function GetEnumerator() As System.Collections.IEnumerator
        Return moCol.GetEnumerator
    End Function
End Class
