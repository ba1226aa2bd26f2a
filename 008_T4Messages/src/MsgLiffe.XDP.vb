' Converts several kinds of real-time exchange data record between three forms: public string
' fields, an ASCII byte message of tag=value fields each ended by the character ChrW(1), and an
' XML element. Each concrete class relies on MsgLiffeXDPRealTimeBase, which owns tag 0 (MsgType),
' splits incoming bytes into fields and routes every other tag to the class's ParseTag. Each class
' writes its own tags in BuildMessageBytes after the base prefix. Parsing starts by calling
' InitMessageData, so fields and lists are reset before any tag is applied. Repeating groups are
' written as a count tag followed by one run of tags per entry. On read the count is ignored and
' the first tag of each run starts a new list entry, so tags must arrive in the order they were
' written.
Imports System.Text
Imports System.Xml

'=======================================================================================================================
Public Class MsgLiffeXDPMarketStatus
    Inherits MsgLiffeXDPRealTimeBase

    ''' <summary>
    ''' All fields are kept as raw strings, never parsed into numbers or dates; tags 1 to 4 carry
    ''' these four values in declaration order, starting from SourceTime.
    ''' </summary>
    Public SourceTime As String
    Public SymbolIndex As String
    Public SecurityIDSource As String
    Public SecurityID As String
    ''' <summary>
    ''' Holds one entry per tag 6 field; the list is written after a tag 5 count equal to its
    ''' length, and on read it is filled only from tag 6 fields.
    ''' </summary>
    Public MarketModeUpdates As List(Of String)

    '===================================================================================================================
    Public Sub New()
        ' Builds an empty message for sending; the base stamps it with its own fixed version
        ' constant and this class passes the Depth category.
        MyBase.New(MessageType.LiffeXDPMarketStatus, MessageCategory.Depth)
    End Sub
    ''' <summary>
    ''' Rebuilds a received message from its bytes; the version and data go straight to the base,
    ''' which hands them on to Message.
    ''' </summary>
    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.LiffeXDPMarketStatus, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    '===================================================================================================================
    Protected Overrides Sub InitMessageData()

        ' Runs the inherited step first, then gives every field an empty string and a fresh list,
        ' so a parse never sees values or entries left from an earlier one.
        MyBase.InitMessageData()
        SourceTime = ""
        SymbolIndex = ""
        SecurityIDSource = ""
        SecurityID = ""
        MarketModeUpdates = New List(Of String)

    End Sub

    '===================================================================================================================
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oSB As New StringBuilder
        ' Output starts with the base prefix, which is the tag 0 MsgType field, so tag 0 always
        ' precedes this class's tags.
        oSB.Append(BaseBuildMessage)
        AddTag(oSB, "1", SourceTime)
        AddTag(oSB, "2", SymbolIndex)
        AddTag(oSB, "3", SecurityIDSource)
        AddTag(oSB, "4", SecurityID)
        ' The count is for the receiver only: ParseTag ignores tag 5 and rebuilds the list from
        ' the tag 6 fields themselves. With two modes A and B the tail reads 5=2, 6=A, 6=B, each
        ' field followed by ChrW(1).
        AddTag(oSB, "5", CStr(MarketModeUpdates.Count))

        For Each sMarketMode As String In MarketModeUpdates
            AddTag(oSB, "6", sMarketMode)
        Next

        ' ASCII encoding turns any character outside the 7-bit range into a question mark, so such
        ' values do not survive a round trip.
        Return System.Text.Encoding.ASCII.GetBytes(oSB.ToString())

    End Function

    '=========================================================================================================
    Protected Overrides Sub ParseTag(piTag As Integer, psValue As String)

        ' Called once per field by ProcessTagValue, after tag 0 has been taken by the base and a
        ' null value has been replaced with an empty string.
        Select Case piTag

            Case 1
                SourceTime = psValue
            Case 2
                SymbolIndex = psValue
            Case 3
                SecurityIDSource = psValue
            Case 4
                SecurityID = psValue
            ' The count is neither stored nor checked; after parsing, the list length equals the
            ' number of tag 6 fields received, whatever tag 5 said.
            Case 5
                'do nothing
            Case 6
                ' Each tag 6 appends, so repeated modes are kept in arrival order, duplicates
                ' included.
                MarketModeUpdates.Add(psValue)
            Case Else
                ' Unknown tags are dropped; only those carrying a non-empty value are traced at
                ' Error level, so an empty stray field passes silently.
                If Not String.IsNullOrEmpty(psValue) Then
                    Trace.WriteLine(String.Format("MsgLiffeXDPMarketStatus.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
                End If

        End Select

    End Sub

    '===================================================================================================================
    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As XmlDocument
        Dim oRoot As XmlNode
        Dim oNode As XmlNode

        oDoc = New XmlDocument()
        ' The root element is named after the MessageType enum value, so each message kind yields
        ' its own element name.
        oRoot = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oRoot)
        ' Tag 0 goes out as the MsgType attribute before this class's own attributes.
        SaveBaseAttributes(oRoot)

        ' The False argument is passed to XMLUtil.SaveAttribute for every scalar field here, while
        ' the list items below use the call without it.
        XMLUtil.SaveAttribute(oRoot, "SourceTime", SourceTime, False)
        XMLUtil.SaveAttribute(oRoot, "SymbolIndex", SymbolIndex, False)
        XMLUtil.SaveAttribute(oRoot, "SecurityIDSource", SecurityIDSource, False)
        XMLUtil.SaveAttribute(oRoot, "SecurityID", SecurityID, False)

        ' Each mode becomes a MarketModeUpdate child element; no count attribute is written
        ' because the number of children already gives it.
        For Each sMarketMode As String In MarketModeUpdates
            oNode = oDoc.CreateNode(XmlNodeType.Element, "MarketModeUpdate", "")
            oRoot.AppendChild(oNode)
            XMLUtil.SaveAttribute(oNode, "MarketMode", sMarketMode)
        Next

        ' Only the root element's markup is returned, not the XmlDocument, so the result is a
        ' single element string with no XML declaration.
        Return oRoot.OuterXml

    End Function

End Class

'=======================================================================================================================
Public Class MsgLiffeXDPMarketUpdate
    Inherits MsgLiffeXDPRealTimeBase

    ''' <summary>
    ''' Tags 1 to 6 carry these six values in declaration order, from SymbolIndex to SnapshotFlag.
    ''' </summary>
    Public SymbolIndex As String
    Public SecurityIDSource As String
    Public SecurityID As String
    Public SourceTime As String
    Public SeriesSequenceNumber As String
    Public SnapshotFlag As String


    ''' <summary>
    ''' One repeating-group entry; its four values travel as tags 8 to 11, and a tag 8 always opens
    ''' a new entry.
    ''' </summary>
    Public Class Update
        Public UpdateType As String
        Public StrategyCode As String
        Public Price As String
        Public Volume As String
    End Class

    ''' <summary>
    ''' Written after a tag 7 count equal to its length, then four tags per entry.
    ''' </summary>
    Public Updates As List(Of Update)

    '===================================================================================================================
    Public Sub New()
        MyBase.New(MessageType.LiffeXDPMarketUpdate, MessageCategory.Depth)
    End Sub
    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.LiffeXDPMarketUpdate, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    '===================================================================================================================
    Protected Overrides Sub InitMessageData()

        MyBase.InitMessageData()
        SymbolIndex = ""
        SecurityIDSource = ""
        SecurityID = ""
        SourceTime = ""
        SeriesSequenceNumber = ""
        SnapshotFlag = ""

        Updates = New List(Of Update)

    End Sub

    '===================================================================================================================
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oSB As New StringBuilder
        oSB.Append(BaseBuildMessage)
        AddTag(oSB, "1", SymbolIndex)
        AddTag(oSB, "2", SecurityIDSource)
        AddTag(oSB, "3", SecurityID)
        AddTag(oSB, "4", SourceTime)
        AddTag(oSB, "5", SeriesSequenceNumber)
        AddTag(oSB, "6", SnapshotFlag)
        ' For two updates, the body after tag 6 reads 7=2, then tags 8, 9, 10 and 11 for the first
        ' entry and 8, 9, 10 and 11 again for the second.
        AddTag(oSB, "7", CStr(Updates.Count))

        ' All four tags are written even when a value is empty, which keeps every entry starting
        ' with tag 8 so the reader can tell entries apart.
        For Each u As Update In Updates
            AddTag(oSB, "8", u.UpdateType)
            AddTag(oSB, "9", u.StrategyCode)
            AddTag(oSB, "10", u.Price)
            AddTag(oSB, "11", u.Volume)
        Next

        Return System.Text.Encoding.ASCII.GetBytes(oSB.ToString())

    End Function

    '=========================================================================================================
    Protected Overrides Sub ParseTag(piTag As Integer, psValue As String)

        Select Case piTag


            Case 1
                SymbolIndex = psValue
            Case 2
                SecurityIDSource = psValue
            Case 3
                SecurityID = psValue
            Case 4
                SourceTime = psValue
            Case 5
                SeriesSequenceNumber = psValue
            Case 6
                SnapshotFlag = psValue
            ' Ignored like every count tag; the number of entries comes from how many tag 8 fields
            ' arrive.
            Case 7
                'do nothing
            Case 8
                ' Tag 8 is the group's leading tag, so it creates the entry and the tags that
                ' follow fill it.
                Updates.Add(New Update)
                Updates(Updates.Count - 1).UpdateType = psValue
            Case 9
                ' Tags 9 to 11 write into the most recent entry. If one arrives before any tag 8,
                ' Count - 1 is -1 and the list indexer throws ArgumentOutOfRangeException. A
                ' second tag 9 before the next tag 8 overwrites the first.
                Updates(Updates.Count - 1).StrategyCode = psValue
            Case 10
                Updates(Updates.Count - 1).Price = psValue
            Case 11
                Updates(Updates.Count - 1).Volume = psValue

            Case Else
                If Not String.IsNullOrEmpty(psValue) Then
                    Trace.WriteLine(String.Format("MsgLiffeXDPMarketUpdate.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
                End If

        End Select

    End Sub

    '===================================================================================================================
    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As XmlDocument
        Dim oRoot As XmlNode
        Dim oNode As XmlNode

        oDoc = New XmlDocument()
        oRoot = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oRoot)
        SaveBaseAttributes(oRoot)

        XMLUtil.SaveAttribute(oRoot, "SymbolIndex", SymbolIndex, False)
        XMLUtil.SaveAttribute(oRoot, "SecurityIDSource", SecurityIDSource, False)
        XMLUtil.SaveAttribute(oRoot, "SecurityID", SecurityID, False)
        XMLUtil.SaveAttribute(oRoot, "SourceTime", SourceTime, False)
        XMLUtil.SaveAttribute(oRoot, "SeriesSequenceNumber", SeriesSequenceNumber, False)
        XMLUtil.SaveAttribute(oRoot, "SnapshotFlag", SnapshotFlag, False)

        ' Each entry becomes an Update child element holding its four values as attributes, in
        ' written order.
        For Each u As Update In Updates
            oNode = oDoc.CreateNode(XmlNodeType.Element, "Update", "")
            oRoot.AppendChild(oNode)
            XMLUtil.SaveAttribute(oNode, "UpdateType", u.UpdateType)
            XMLUtil.SaveAttribute(oNode, "StrategyCode", u.StrategyCode)
            XMLUtil.SaveAttribute(oNode, "Price", u.Price)
            XMLUtil.SaveAttribute(oNode, "Volume", u.Volume)
        Next

        Return oRoot.OuterXml

    End Function

End Class

'=======================================================================================================================
Public Class MsgLiffeXDPOpenInterest
    Inherits MsgLiffeXDPRealTimeBase

    Public SourceTime As String
    Public InfoBlockType As String
    Public InfoBlock As String

    Public Class Update
        Public SymbolIndex As String
        Public SecurityIDSource As String
        Public SecurityID As String
        Public OpenInterest As String
        Public OpenInterestDate As String
    End Class

    ''' <summary>
    ''' Filled from repeating groups of tags 5 to 9; tag 5 (SymbolIndex) opens each entry.
    ''' </summary>
    Public Updates As List(Of Update)

    '===================================================================================================================
    Public Sub New()
        MyBase.New(MessageType.LiffeXDPOpenInterest, MessageCategory.Depth)
    End Sub
    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.LiffeXDPOpenInterest, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    '===================================================================================================================
    Protected Overrides Sub InitMessageData()

        MyBase.InitMessageData()
        SourceTime = ""
        InfoBlockType = ""
        InfoBlock = ""
        Updates = New List(Of Update)

    End Sub

    '===================================================================================================================
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oSB As New StringBuilder
        oSB.Append(BaseBuildMessage)
        AddTag(oSB, "1", SourceTime)
        AddTag(oSB, "2", InfoBlockType)
        AddTag(oSB, "3", InfoBlock)

        ' Count tag 4 is written before the loop, so for three entries the receiver sees 4=3
        ' followed by fifteen group fields.
        AddTag(oSB, "4", CStr(Updates.Count))
        For Each u As Update In Updates
            AddTag(oSB, "5", u.SymbolIndex)
            AddTag(oSB, "6", u.SecurityIDSource)
            AddTag(oSB, "7", u.SecurityID)
            AddTag(oSB, "8", u.OpenInterest)
            AddTag(oSB, "9", u.OpenInterestDate)
        Next

        Return System.Text.Encoding.ASCII.GetBytes(oSB.ToString())

    End Function

    '=========================================================================================================
    Protected Overrides Sub ParseTag(piTag As Integer, psValue As String)

        Select Case piTag


            Case 1
                SourceTime = psValue
            Case 2
                InfoBlockType = psValue
            Case 3
                InfoBlock = psValue
            ' The count is ignored; entries are formed from tag 5 fields.
            Case 4
                'do nothing
            Case 5
                ' A tag 5 always starts a new entry, even if the same SymbolIndex was seen before,
                ' so duplicates become separate entries.
                Updates.Add(New Update)
                Updates(Updates.Count - 1).SymbolIndex = psValue
            ' Tags 6 to 9 fill the latest entry and need a prior tag 5; without one the index is
            ' -1 and the list throws.
            Case 6
                Updates(Updates.Count - 1).SecurityIDSource = psValue
            Case 7
                Updates(Updates.Count - 1).SecurityID = psValue
            Case 8
                Updates(Updates.Count - 1).OpenInterest = psValue
            Case 9
                Updates(Updates.Count - 1).OpenInterestDate = psValue

            Case Else
                If Not String.IsNullOrEmpty(psValue) Then
                    Trace.WriteLine(String.Format("MsgLiffeXDPOpenInterest.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
                End If

        End Select

    End Sub

    '===================================================================================================================
    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As XmlDocument
        Dim oRoot As XmlNode
        Dim oNode As XmlNode

        oDoc = New XmlDocument()
        oRoot = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oRoot)
        SaveBaseAttributes(oRoot)

        XMLUtil.SaveAttribute(oRoot, "SourceTime", SourceTime, False)
        XMLUtil.SaveAttribute(oRoot, "InfoBlockType", InfoBlockType, False)
        XMLUtil.SaveAttribute(oRoot, "InfoBlock", InfoBlock, False)

        For Each u As Update In Updates
            oNode = oDoc.CreateNode(XmlNodeType.Element, "Update", "")
            oRoot.AppendChild(oNode)
            XMLUtil.SaveAttribute(oNode, "SymbolIndex", u.SymbolIndex)
            XMLUtil.SaveAttribute(oNode, "SecurityIDSource", u.SecurityIDSource)
            XMLUtil.SaveAttribute(oNode, "SecurityID", u.SecurityID)
            XMLUtil.SaveAttribute(oNode, "OpenInterest", u.OpenInterest)
            XMLUtil.SaveAttribute(oNode, "OpenInterestDate", u.OpenInterestDate)
        Next

        Return oRoot.OuterXml

    End Function

End Class

'=======================================================================================================================
Public Class MsgLiffeXDPOptionValuation
    Inherits MsgLiffeXDPRealTimeBase

    ''' <summary>
    ''' Holds ten scalar values, sent as tags 1 to 10 in declaration order; this message has no
    ''' repeating group.
    ''' </summary>
    Public SymbolIndex As String
    Public SecurityIDSource As String
    Public SecurityID As String
    Public SourceTime As String
    Public TheoreticalBidPrice As String
    Public TheoreticalAskPrice As String
    Public Delta As String
    Public Vega As String
    Public DeltaScaleCode As String
    Public VegaScaleCode As String

    '===================================================================================================================
    Public Sub New()
        MyBase.New(MessageType.LiffeXDPOptionValuation, MessageCategory.Depth)
    End Sub
    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.LiffeXDPOptionValuation, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    '===================================================================================================================
    Protected Overrides Sub InitMessageData()

        MyBase.InitMessageData()
        SymbolIndex = ""
        SecurityIDSource = ""
        SecurityID = ""
        SourceTime = ""
        TheoreticalBidPrice = ""
        TheoreticalAskPrice = ""
        Delta = ""
        Vega = ""
        DeltaScaleCode = ""
        VegaScaleCode = ""

    End Sub

    '===================================================================================================================
    Protected Overrides Function BuildMessageBytes() As Byte()

        ' Fixed layout: the base prefix, then exactly ten fields, every one written even when
        ' empty.
        Dim oSB As New StringBuilder
        oSB.Append(BaseBuildMessage)
        AddTag(oSB, "1", SymbolIndex)
        AddTag(oSB, "2", SecurityIDSource)
        AddTag(oSB, "3", SecurityID)
        AddTag(oSB, "4", SourceTime)
        AddTag(oSB, "5", TheoreticalBidPrice)
        AddTag(oSB, "6", TheoreticalAskPrice)
        AddTag(oSB, "7", Delta)
        AddTag(oSB, "8", Vega)
        AddTag(oSB, "9", DeltaScaleCode)
        AddTag(oSB, "10", VegaScaleCode)

        ' Encoded as ASCII like the other messages, so the base parser can split it on ChrW(1).
        Return System.Text.Encoding.ASCII.GetBytes(oSB.ToString())

    End Function

    '=========================================================================================================
    Protected Overrides Sub ParseTag(piTag As Integer, psValue As String)

        Select Case piTag


            Case 1
                SymbolIndex = psValue
            Case 2
                SecurityIDSource = psValue
            Case 3
                SecurityID = psValue
            Case 4
                SourceTime = psValue
            Case 5
                TheoreticalBidPrice = psValue
            Case 6
                TheoreticalAskPrice = psValue
            Case 7
                Delta = psValue
            Case 8
                Vega = psValue
            Case 9
                DeltaScaleCode = psValue
            Case 10
                VegaScaleCode = psValue

            Case Else
                If Not String.IsNullOrEmpty(psValue) Then
                    Trace.WriteLine(String.Format("MsgLiffeXDPOptionValuation.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
                End If

        End Select

    End Sub

    '===================================================================================================================
    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As XmlDocument
        Dim oRoot As XmlNode

        oDoc = New XmlDocument()
        oRoot = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oRoot)
        SaveBaseAttributes(oRoot)

        ' Every value is saved with the same False argument; this element has no child elements.
        XMLUtil.SaveAttribute(oRoot, "SymbolIndex", SymbolIndex, False)
        XMLUtil.SaveAttribute(oRoot, "SecurityIDSource", SecurityIDSource, False)
        XMLUtil.SaveAttribute(oRoot, "SecurityID", SecurityID, False)
        XMLUtil.SaveAttribute(oRoot, "SourceTime", SourceTime, False)
        XMLUtil.SaveAttribute(oRoot, "TheoreticalBidPrice", TheoreticalBidPrice, False)
        XMLUtil.SaveAttribute(oRoot, "TheoreticalAskPrice", TheoreticalAskPrice, False)
        XMLUtil.SaveAttribute(oRoot, "Delta", Delta, False)
        XMLUtil.SaveAttribute(oRoot, "Vega", Vega, False)
        XMLUtil.SaveAttribute(oRoot, "DeltaScaleCode", DeltaScaleCode, False)
        XMLUtil.SaveAttribute(oRoot, "VegaScaleCode", VegaScaleCode, False)

        Return oRoot.OuterXml

    End Function

End Class

'=======================================================================================================================
Public Class MsgLiffeXDPOutrightStandingData
    Inherits MsgLiffeXDPRealTimeBase

    Public SourceTime As String
    Public SymbolIndex As String
    Public ExchangeCode As String
    Public ProductCode As String
    Public ExpiryDate As String
    Public ExercisePrice As String
    Public LotSize As String
    Public ContractType As String
    Public OptionType As String

    Public Class SecurityID
        Public SecurityIDSource As String
        Public SecurityID As String
    End Class

    ''' <summary>
    ''' Pairs of source and identifier, sent as tags 11 and 12 after a tag 10 count; a tag 11 opens
    ''' each pair.
    ''' </summary>
    Public SecurityIDs As List(Of SecurityID)

    '===================================================================================================================
    Public Sub New()
        MyBase.New(MessageType.LiffeXDPOutrightStandingData, MessageCategory.Depth)
    End Sub
    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.LiffeXDPOutrightStandingData, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    '===================================================================================================================
    Protected Overrides Sub InitMessageData()

        MyBase.InitMessageData()
        SourceTime = ""
        SymbolIndex = ""
        ExchangeCode = ""
        ProductCode = ""
        ExpiryDate = ""
        ExercisePrice = ""
        LotSize = ""
        SourceTime = ""
        ContractType = ""
        OptionType = ""

        SecurityIDs = New List(Of SecurityID)

    End Sub

    '===================================================================================================================
    Protected Overrides Function BuildMessageBytes() As Byte()

        Dim oSB As New StringBuilder
        oSB.Append(BaseBuildMessage)
        AddTag(oSB, "1", SourceTime)
        AddTag(oSB, "2", SymbolIndex)
        AddTag(oSB, "3", ExchangeCode)
        AddTag(oSB, "4", ProductCode)
        AddTag(oSB, "5", ExpiryDate)
        AddTag(oSB, "6", ExercisePrice)
        AddTag(oSB, "7", LotSize)
        AddTag(oSB, "8", ContractType)
        AddTag(oSB, "9", OptionType)

        ' Nine scalar tags come before the count, so the group tags start at 11.
        AddTag(oSB, "10", CStr(SecurityIDs.Count))

        For Each s As SecurityID In SecurityIDs
            AddTag(oSB, "11", s.SecurityIDSource)
            AddTag(oSB, "12", s.SecurityID)
        Next

        Return System.Text.Encoding.ASCII.GetBytes(oSB.ToString())

    End Function

    '=========================================================================================================
    Protected Overrides Sub ParseTag(piTag As Integer, psValue As String)

        Select Case piTag


            Case 1
                SourceTime = psValue
            Case 2
                SymbolIndex = psValue
            Case 3
                ExchangeCode = psValue
            Case 4
                ProductCode = psValue
            Case 5
                ExpiryDate = psValue
            Case 6
                ExercisePrice = psValue
            Case 7
                LotSize = psValue
            Case 8
                ContractType = psValue
            Case 9
                OptionType = psValue
            Case 10
                'do nothing
            Case 11
                ' Tag 11 creates the pair, so a pair's tag 12 must follow its tag 11.
                SecurityIDs.Add(New SecurityID)
                SecurityIDs(SecurityIDs.Count - 1).SecurityIDSource = psValue
            Case 12
                ' Fills the latest pair. A tag 12 with no preceding tag 11 makes the index -1 and
                ' throws, and a second tag 12 overwrites the first.
                SecurityIDs(SecurityIDs.Count - 1).SecurityID = psValue

            Case Else
                If Not String.IsNullOrEmpty(psValue) Then
                    Trace.WriteLine(String.Format("MsgLiffeXDPOutrightStandingData.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
                End If

        End Select

    End Sub

    '===================================================================================================================
    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As XmlDocument
        Dim oRoot As XmlNode
        Dim oNode As XmlNode

        oDoc = New XmlDocument()
        oRoot = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oRoot)
        SaveBaseAttributes(oRoot)

        XMLUtil.SaveAttribute(oRoot, "SourceTime", SourceTime, False)
        XMLUtil.SaveAttribute(oRoot, "SymbolIndex", SymbolIndex, False)
        XMLUtil.SaveAttribute(oRoot, "ExchangeCode", ExchangeCode, False)
        XMLUtil.SaveAttribute(oRoot, "ProductCode", ProductCode, False)
        XMLUtil.SaveAttribute(oRoot, "ExpiryDate", ExpiryDate, False)
        XMLUtil.SaveAttribute(oRoot, "ExercisePrice", ExercisePrice, False)
        XMLUtil.SaveAttribute(oRoot, "LotSize", LotSize, False)
        XMLUtil.SaveAttribute(oRoot, "ContractType", ContractType, False)
        XMLUtil.SaveAttribute(oRoot, "OptionType", OptionType, False)

        ' Each pair becomes a SecurityID child element with both values as attributes.
        For Each s As SecurityID In SecurityIDs
            oNode = oDoc.CreateNode(XmlNodeType.Element, "SecurityID", "")
            oRoot.AppendChild(oNode)
            XMLUtil.SaveAttribute(oNode, "SecurityIDSource", s.SecurityIDSource)
            XMLUtil.SaveAttribute(oNode, "SecurityID", s.SecurityID)
        Next

        Return oRoot.OuterXml

    End Function

End Class

'=======================================================================================================================
Public Class MsgLiffeXDPProductAvailability
    Inherits MsgLiffeXDPRealTimeBase

    ''' <summary>
    ''' Six scalar values carried as tags 1 to 6 in declaration order; there is no repeating group.
    ''' </summary>
    Public SourceTime As String
    Public InfoBlockType As String
    Public InfoBlock As String
    Public TradingDay As String
    Public TradingAvailableFlag As String
    Public ThrottleSize As String

    '===================================================================================================================
    Public Sub New()
        MyBase.New(MessageType.LiffeXDPProductAvailability, MessageCategory.Depth)
    End Sub
    Public Sub New(piMessageVersion As Int16, pbData As Byte())
        MyBase.New(MessageType.LiffeXDPProductAvailability, MessageCategory.Depth, piMessageVersion, pbData)
    End Sub

    '===================================================================================================================
    Protected Overrides Sub InitMessageData()

        MyBase.InitMessageData()
        SourceTime = ""
        InfoBlockType = ""
        InfoBlock = ""
        TradingDay = ""
        TradingAvailableFlag = ""
        ThrottleSize = ""

    End Sub

    '===================================================================================================================
    Protected Overrides Function BuildMessageBytes() As Byte()

        ' Fixed layout of the base prefix and six fields, each ended by ChrW(1).
        Dim oSB As New StringBuilder
        oSB.Append(BaseBuildMessage)
        AddTag(oSB, "1", SourceTime)
        AddTag(oSB, "2", InfoBlockType)
        AddTag(oSB, "3", InfoBlock)
        AddTag(oSB, "4", TradingDay)
        AddTag(oSB, "5", TradingAvailableFlag)
        AddTag(oSB, "6", ThrottleSize)

        Return System.Text.Encoding.ASCII.GetBytes(oSB.ToString())

    End Function

    '=========================================================================================================
    Protected Overrides Sub ParseTag(piTag As Integer, psValue As String)

        ' Tags 1 to 6 map one-to-one onto the fields; any other tag goes to the trace check below.
        Select Case piTag


            Case 1
                SourceTime = psValue
            Case 2
                InfoBlockType = psValue
            Case 3
                InfoBlock = psValue
            Case 4
                TradingDay = psValue
            Case 5
                TradingAvailableFlag = psValue
            Case 6
                ThrottleSize = psValue

            Case Else
                If Not String.IsNullOrEmpty(psValue) Then
                    Trace.WriteLine(String.Format("MsgLiffeXDPProductAvailability.ParseTag(), Tag={0}, Value={1} not expected for this message.", piTag, psValue), "Error")
                End If

        End Select

    End Sub

    '===================================================================================================================
    Protected Overrides Function BuildMessageXML() As String

        Dim oDoc As XmlDocument
        Dim oRoot As XmlNode

        oDoc = New XmlDocument()
        oRoot = oDoc.CreateNode(XmlNodeType.Element, MessageType.ToString, "")
        oDoc.AppendChild(oRoot)
        SaveBaseAttributes(oRoot)

        XMLUtil.SaveAttribute(oRoot, "SourceTime", SourceTime, False)
        XMLUtil.SaveAttribute(oRoot, "InfoBlockType", InfoBlockType, False)
        XMLUtil.SaveAttribute(oRoot, "InfoBlock", InfoBlock, False)
        XMLUtil.SaveAttribute(oRoot, "TradingDay", TradingDay, False)
        XMLUtil.SaveAttribute(oRoot, "TradingAvailableFlag", TradingAvailableFlag, False)
        XMLUtil.SaveAttribute(oRoot, "ThrottleSize", ThrottleSize, False)

        Return oRoot.OuterXml

    End Function

End Class


'=======================================================================================================================
Public MustInherit Class MsgLiffeXDPRealTimeBase
    Inherits Message

#Region "Enums, Constants and Data Members"


    ''' <summary>
    ''' Version given to the Message base by the constructor used for new outgoing messages.
    ''' </summary>
    Private Const mciMessageVersion As Int16 = 1
    ''' <summary>
    ''' Field terminator, the control character with code 1, appended after every tag=value pair,
    ''' including the last one.
    ''' </summary>
    Private Const mcDelim As Char = ChrW(1)

    ''' <summary>
    ''' Travels as tag 0 at the front of every message and as the MsgType XML attribute.
    ''' </summary>
    Public MsgType As String


#End Region

#Region "Abstract Base Methods"

    ''' <summary>
    ''' Receives every tag other than 0, with a value that is never null; each subclass maps its own
    ''' tag numbers onto its fields.
    ''' </summary>
    Protected MustOverride Sub ParseTag(piTag As Integer, psValue As String)

#End Region

#Region "Constructors"

    '===================================================================================================================
    Public Sub New(penMsgType As MessageType, penCategory As MessageCategory)
        ' Used for messages built in code; the version is the class constant rather than one read
        ' from data.
        MyBase.New(penMsgType, penCategory, mciMessageVersion)

    End Sub
    Public Sub New(penMsgType As MessageType, penCategory As MessageCategory, piMessageVersion As Int16, pbData As Byte())
        ' Passes the received version for both version arguments, together with the raw bytes; the
        ' two True flags are interpreted by Message.
        MyBase.New(penMsgType, penCategory, piMessageVersion, piMessageVersion, pbData, True, True)

    End Sub

#End Region

#Region "Base Methods"

    '===================================================================================================================
    Protected Sub BaseInitMessageData()

        ' Resets only the tag 0 value.
        MsgType = ""

    End Sub
    '===================================================================================================================
    Protected Function BaseBuildMessage() As String

        Dim oSB As New StringBuilder

        ' AddTag is called without pbOptional, so even an empty MsgType is written as 0= followed
        ' by ChrW(1).
        AddTag(oSB, "0", MsgType)

        Return oSB.ToString

    End Function

    '=========================================================================================================
    Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

        Dim sBytes As String
        Dim sField() As String
        Dim sData() As String
        Dim iField As Integer

        ' State is cleared before any tag is applied, so list entries from an earlier parse of the
        ' same object are not appended to.
        InitMessageData()

        ' Bytes are read as ASCII to match the encoding used by BuildMessageBytes.
        sBytes = System.Text.Encoding.ASCII.GetString(pbData)
        ' Because every field ends with the delimiter, the split leaves an empty last element. For
        ' the two fields 0=a and 1=b, each followed by ChrW(1), it gives 0=a, 1=b and an empty
        ' string.
        sField = sBytes.Split(mcDelim)

        For iField = 0 To sField.Length - 1
            ' Empty pieces, such as the one after the final delimiter, are skipped. A field
            ' written as 5= is not empty and still reaches ProcessTagValue with an empty value.
            If (sField(iField) <> "") Then '<<Trim last delim
                ' The limit of 2 splits only at the first equals sign, so a value may itself
                ' contain '=': 1=a=b gives tag 1 and value a=b. A piece with no '=' yields one
                ' element, and reading sData(1) then throws IndexOutOfRangeException.
                sData = sField(iField).Split(New Char() {"="c}, 2)
                ' Convert.ToInt32 throws FormatException on a non-numeric tag, so one malformed
                ' field stops the rest of the parse while fields already applied stay set.
                ProcessTagValue(Convert.ToInt32(sData(0)), sData(1))
            End If
        Next

    End Sub

    '=========================================================================================================
    Public Overrides Sub ProcessTagValue(piTag As Integer, psValue As String)

        Dim sValue As String

        ' Null becomes an empty string, so subclasses never receive Nothing.
        If psValue Is Nothing Then sValue = "" Else sValue = psValue

        Select Case piTag

            ' Tag 0 stops here, so a subclass case for tag 0 would never be reached.
            Case 0
                MsgType = sValue
            Case Else
                ' Every other tag, including count tags and unknown ones, is left to the subclass.
                ParseTag(piTag, sValue)

        End Select


    End Sub

    '===================================================================================================================
    Protected Sub SaveBaseAttributes(poRoot As XmlNode)

        ' Called by each subclass's BuildMessageXML before its own attributes, so MsgType is the
        ' first attribute on the root.
        XMLUtil.SaveAttribute(poRoot, "MsgType", MsgType, False)

    End Sub

    '=========================================================================================================
    Protected Sub AddTag(ByRef psBuilder As StringBuilder, psTagName As String, psValue As String, Optional pbOptional As Boolean = False)

        Dim sValue As String

        ' The value passes through IfNull with an empty-string fallback before the emptiness check
        ' below.
        sValue = IfNull(psValue, "")

        ' A field is skipped only when pbOptional is True and its value is empty. Every call in
        ' these classes leaves pbOptional False, so each field is always written, empty or not.
        ' Example: tag 3 with value x appends 3=x and then ChrW(1).
        If (Not pbOptional OrElse (sValue <> "")) Then
            psBuilder.Append(psTagName)
            psBuilder.Append("=")
            psBuilder.Append(sValue)
            psBuilder.Append(mcDelim)
        End If

    End Sub

#End Region

End Class
