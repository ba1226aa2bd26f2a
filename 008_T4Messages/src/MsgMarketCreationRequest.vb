''' <summary>
''' Holds a market creation request (request and market IDs, expiry, last trading date, contract and
''' strategy types, creation time) plus an indexed list of legs, and turns it into a binary payload,
''' back from one, or into an XML string. BuildMessageBytes and ParseMessageBytes must agree field
''' for field and in the same order, since nothing in the payload names the fields. Legs are
''' written, read and rendered by index from 0 to Count-1, so the LegList keys must run contiguously
''' from zero. LegList.Validate is the check that reports when they do not.
''' </summary>
Public Class MsgMarketCreationRequest
    Inherits Message
    ''' <summary>
    ''' Version this class writes; the receiving constructor passes it to the base together with the
    ''' version that arrived with the data.
    ''' </summary>
    Private Const mciMessageVersion As Short = 2

    Public Class LegList
        ''' <summary>
        ''' Keyed by leg index rather than stored as a list, so Add can place or replace a leg at
        ''' any index, gaps included.
        ''' </summary>
        Private moCol As New Dictionary(Of Integer, LegItem)

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' An existing leg is replaced only when one of its three IDs differs. If all three match,
        ''' the old item is kept along with its Side, Price and other fields. A new item starts from
        ''' the LegItem defaults.
        ''' </summary>
        Public Sub Add(
        ByVal piIndex As Integer,
        ByVal psMarketID As String,
        ByVal psContractID As String,
        ByVal psExchangeID As String)

            Dim loItem As LegItem = Nothing
            If moCol.TryGetValue(piIndex, loItem) Then
                If loItem.MarketID = psMarketID AndAlso
                loItem.ContractID = psContractID AndAlso
                loItem.ExchangeID = psExchangeID Then
                Else
                    moCol(piIndex) = New LegItem(psMarketID, psContractID, psExchangeID)
                End If
            Else
                moCol.Add(
                piIndex,
                New LegItem(psMarketID, psContractID, psExchangeID))
            End If
        End Sub

        ''' <summary>
        ''' Returns Nothing for an index with no leg instead of throwing.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal index As Integer) As LegItem
            Get
                Dim loItem As LegItem = Nothing
                moCol.TryGetValue(index, loItem)
                Return loItem
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return moCol.Count
            End Get
        End Property

        ''' <summary>
        ''' Returns the live dictionary, so changes made through it skip the compare-and-replace
        ''' logic in Add.
        ''' </summary>
        Public ReadOnly Property Items() As Dictionary(Of Integer, LegItem)
            Get
                Return moCol
            End Get
        End Property

        ''' <summary>
        ''' Counts up from key 0 until a key is missing; reaching Count there means the keys are
        ''' exactly 0..Count-1. Example: keys {0,1,3} stop at 2 while Count is 3, giving "Index 2
        ''' returned no item, Leg count: 3". Nothing means valid.
        ''' </summary>
        Public Function Validate() As String
            Dim piIndex As Integer = 0
            Do
                Dim loItem As LegItem = Nothing
                If moCol.TryGetValue(piIndex, loItem) Then
                    piIndex += 1
                Else
                    If piIndex = moCol.Count Then
                        Return Nothing
                    Else
                        Return String.Format(
                        "Index {0} returned no item, Leg count: {1}",
                        piIndex,
                        moCol.Count)
                    End If
                End If
            Loop
        End Function
    End Class

    Public Class LegItem
        Public MarketID As String
        Public MarketIDSource As String
        Public MarketIDDescription As String
        Public ContractID As String
        Public ExchangeID As String
        Public RatioQuantity As Integer
        Public Side As BuySell
        Public Price As Integer
        Public OptionDelta As Double

        Public Sub New(
            psMarketID As String,
            psContractID As String,
             psExchangeID As String)
            ' Runs InitMessageData first so every field not passed in gets its default.
            Me.New()
            MarketID = psMarketID
            ContractID = psContractID
            ExchangeID = psExchangeID
        End Sub

        Public Sub New()
            Call InitMessageData()
        End Sub

        Public Sub InitMessageData()
            MarketID = ""
            MarketIDSource = ""
            MarketIDDescription = ""
            ContractID = ""
            ExchangeID = ""
            ' A ratio of 1 is the default, not 0, so a leg created with only IDs still carries a
            ' usable quantity.
            RatioQuantity = 1
            Side = 0
            Price = 0
            OptionDelta = 0
        End Sub

        ''' <summary>
        ''' Appends one Leg element under poRoot. Side is saved as its integer value, not its enum
        ''' name.
        ''' </summary>
        Public Sub BuildMessageXML(ByVal poRoot As Xml.XmlNode)
            Dim loEl As System.Xml.XmlNode
            loEl = poRoot.OwnerDocument.CreateNode(
                Xml.XmlNodeType.Element,
                "Leg",
                "")
            poRoot.AppendChild(loEl)

            XMLUtil.SaveAttribute(loEl, "MarketID", MarketID)
            XMLUtil.SaveAttribute(loEl, "MarketIDSource", MarketIDSource)
            XMLUtil.SaveAttribute(loEl, "MarketIDDescription", MarketIDDescription)
            XMLUtil.SaveAttribute(loEl, "ContractID", ContractID)
            XMLUtil.SaveAttribute(loEl, "ExchangeID", ExchangeID)
            XMLUtil.SaveAttribute(loEl, "RatioQuantity", RatioQuantity)
            XMLUtil.SaveAttribute(loEl, "Side", CInt(Side))
            XMLUtil.SaveAttribute(loEl, "Price", Price)
            XMLUtil.SaveAttribute(loEl, "OptionDelta", OptionDelta)
        End Sub

    End Class

    Public RequestID As String
    Public MarketID As String
    Public ExpiryDate As Integer
    Public LastTradingDate As Date
    Public ContractType As ContractType
    Public StrategyType As StrategyType
    Public CreationTime As DateTime

    Private moLegs As LegList

    Public Sub New()
        MyBase.New(
            MessageType.MarketCreationRequest,
            MessageCategory.Misc,
            mciMessageVersion)
    End Sub

    ''' <summary>
    ''' Used for received payloads; the base is given the incoming version and the data bytes.
    ''' </summary>
    Public Sub New(
        ByVal piMessageVersion As Int16,
        ByVal pbData() As Byte)

        MyBase.New(
            MessageType.MarketCreationRequest,
            MessageCategory.Misc,
            piMessageVersion,
            mciMessageVersion,
            pbData)
    End Sub

    ''' <summary>
    ''' Leaves the other header fields as they are, and starts an empty leg list.
    ''' </summary>
    Protected Overrides Sub InitMessageData()
        RequestID = ""
        MarketID = ""
        moLegs = New LegList
    End Sub

    ''' <summary>
    ''' Strings go through BinaryWriter.Write(String), which adds a length prefix. Dates are written
    ''' as their Int64 Ticks, and enums as Int32, followed by a leg count and the legs in index
    ''' order.
    ''' </summary>
    Protected Overrides Function BuildMessageBytes() As Byte()
        Dim loMS As New System.IO.MemoryStream
        Dim loWriter As New System.IO.BinaryWriter(loMS, System.Text.Encoding.UTF8)

        ' IfNull turns Nothing into an empty string, because BinaryWriter cannot write a null
        ' string.
        loWriter.Write(IfNull(RequestID, ""))
        loWriter.Write(IfNull(MarketID, ""))
        loWriter.Write(ExpiryDate)
        loWriter.Write(LastTradingDate.Ticks)
        loWriter.Write(Convert.ToInt32(ContractType))
        loWriter.Write(Convert.ToInt32(StrategyType))
        loWriter.Write(CreationTime.Ticks)

        loWriter.Write(moLegs.Count)
        ' Looks up keys 0..Count-1, so a gap in the keys yields a Nothing item here; Validate
        ' detects that case.
        For i As Integer = 0 To moLegs.Count - 1
            Dim loItem As LegItem = moLegs.Item(i)
            ' The three IDs use WriteShortString rather than Write(String), and the parser must
            ' read them with ReadShortString in this same order.
            WriteShortString(loWriter, loItem.MarketID)
            WriteShortString(loWriter, loItem.ContractID)
            WriteShortString(loWriter, loItem.ExchangeID)

            loWriter.Write(IfNull(loItem.MarketIDSource, ""))
            loWriter.Write(IfNull(loItem.MarketIDDescription, ""))
            loWriter.Write(loItem.RatioQuantity)
            loWriter.Write(Convert.ToInt32(loItem.Side))
            loWriter.Write(loItem.Price)
            loWriter.Write(loItem.OptionDelta)
        Next

        Return loMS.ToArray
    End Function

    ''' <summary>
    ''' Reads fields in exactly the order BuildMessageBytes writes them; a short payload makes the
    ''' reader throw at end of stream.
    ''' </summary>
    Protected Overrides Sub ParseMessageBytes(ByVal pbData() As Byte)
        Dim loMS As New System.IO.MemoryStream(pbData)
        Dim loReader As New System.IO.BinaryReader(loMS, System.Text.Encoding.UTF8)
        Dim liCount As Integer

        RequestID = loReader.ReadString
        MarketID = loReader.ReadString
        ExpiryDate = loReader.ReadInt32
        ' Rebuilding from ticks restores the value but not its DateTimeKind, which comes back as
        ' Unspecified.
        LastTradingDate = New Date(loReader.ReadInt64)
        ContractType = CType(loReader.ReadInt32, ContractType)
        StrategyType = CType(loReader.ReadInt32, StrategyType)
        CreationTime = New DateTime(loReader.ReadInt64)
        moLegs = New LegList
        liCount = loReader.ReadInt32
        For i As Integer = 0 To liCount - 1
            ' VB evaluates the arguments left to right, so the three reads yield MarketID,
            ' ContractID and ExchangeID in their written order. The list is new, so Add always
            ' inserts.
            moLegs.Add(i, ReadShortString(loReader), ReadShortString(loReader), ReadShortString(loReader))
            ' Fetches the leg just added so the remaining fields can be filled from the stream.
            Dim loItem As LegItem = moLegs.Item(i)
            loItem.MarketIDSource = loReader.ReadString
            loItem.MarketIDDescription = loReader.ReadString
            loItem.RatioQuantity = loReader.ReadInt32
            loItem.Side = CType(loReader.ReadInt32, BuySell)
            loItem.Price = loReader.ReadInt32
            loItem.OptionDelta = loReader.ReadDouble
        Next
    End Sub

    ''' <summary>
    ''' The root element is named after the message type, with the header as attributes and one Leg
    ''' child for each leg.
    ''' </summary>
    Protected Overrides Function BuildMessageXML() As String
        Dim loXMLDoc As New Xml.XmlDocument

        Dim loRoot As System.Xml.XmlNode
        loRoot = loXMLDoc.CreateNode(
            Xml.XmlNodeType.Element,
            MessageType.ToString(),
            "")
        loXMLDoc.AppendChild(loRoot)

        XMLUtil.SaveAttribute(loRoot, "RequestID", RequestID)
        XMLUtil.SaveAttribute(loRoot, "MarketID", MarketID)
        XMLUtil.SaveAttribute(loRoot, "ExpiryDate", ExpiryDate)
        ' Dates and enums are saved as ToString text (culture-formatted dates, enum names), so
        ' this XML does not mirror the binary layout.
        XMLUtil.SaveAttribute(loRoot, "LastTradingDate", LastTradingDate.ToString())
        XMLUtil.SaveAttribute(loRoot, "ContractType", ContractType.ToString())
        XMLUtil.SaveAttribute(loRoot, "StrategyType", StrategyType.ToString())
        XMLUtil.SaveAttribute(loRoot, "CreationTime", CreationTime.ToString())

        For i As Integer = 0 To moLegs.Count - 1
            ' Items(i) is a dictionary lookup, which throws KeyNotFoundException for a missing
            ' index, whereas Item returns Nothing.
            moLegs.Items(i).BuildMessageXML(loRoot)
        Next

        Return loRoot.OuterXml
    End Function
End Class
